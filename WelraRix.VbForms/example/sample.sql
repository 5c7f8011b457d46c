-- The example's own sample rows: two users of profile 1 (admin's password is stored as a "$"
-- password for "secret"), their menu and logons, and a few settings and bookings.
INSERT INTO SysUser VALUES (1, 'admin', 'Ada Admin', 'Ada', 'ADA', '$2YIK14ymWiSYQNavulM0rA==', 1, 1);
INSERT INTO SysUser VALUES (2, 'desk', 'Dev Desk', 'Dev', 'DEV', 'desk', 1, 1);
INSERT INTO sysLogonHistory VALUES (1, datetime('now', 'localtime'), NULL, '.');
INSERT INTO sysLogonHistory VALUES (2, datetime('now', 'localtime', '-1 hour'), datetime('now', 'localtime', '-30 minutes'), '.');
INSERT INTO sysMenu VALUES (1, 'Sales', 'booking', 'Bookings', 'Y', 'F2');
INSERT INTO sysMenu VALUES (2, 'Sales', 'customerlist', 'Customers', 'Y', 'F3');
INSERT INTO sysMenu VALUES (3, 'Reports', 'rptbookings', 'Booking report', 'N', 'F4');
INSERT INTO sysMenu VALUES (4, 'Admin', 'user', 'Users', 'N', 'F5');
INSERT INTO sysProfileMenu VALUES (1, 1, 1);
INSERT INTO sysProfileMenu VALUES (1, 2, 1);
INSERT INTO sysProfileMenu VALUES (1, 3, 1);
INSERT INTO sysProfileMenu VALUES (1, 4, 0);
INSERT INTO sysSettings VALUES ('CompanyName', 'Welra Tours', datetime('now', 'localtime'));
INSERT INTO Account VALUES ('AG1', 'Harbour Agents', 'Agents');
INSERT INTO Product VALUES ('P1', 'WELRA', 'Harbour Kayak', 'Water');
INSERT INTO TourHeader VALUES (1, 'AG1');
INSERT INTO TourBooking VALUES (1, 1, 'P1', datetime('now', 'localtime'));
INSERT INTO TourBookDetail VALUES (1, 'Adult', 2, 120);
