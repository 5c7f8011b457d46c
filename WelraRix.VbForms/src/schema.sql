-- The tables that WelraRix.VbForms reads, for SQLite. Dates are stored as text 'yyyy-MM-dd HH:mm:ss'.
CREATE TABLE SysUser (SysUserID INTEGER PRIMARY KEY, LogonName TEXT, FullName TEXT, PublicName TEXT, UserCode TEXT, Password TEXT, Active BIT, SysProfileID INTEGER);
CREATE TABLE sysLogonHistory (UserID INTEGER, LogonTime DATETIME, LogOffTime DATETIME, ErrorDescription TEXT);
CREATE TABLE sysMenu (SysMenuID INTEGER PRIMARY KEY, ProgModule TEXT, ProgCode TEXT, MenuData TEXT, SpeedBar TEXT, HotKey TEXT);
CREATE TABLE sysProfileMenu (sysProfileID INTEGER, SysMenuID INTEGER, Allow BIT);
CREATE TABLE sysSettings (SettingName TEXT, SettingValue TEXT, WriteTime DATETIME);
CREATE TABLE Account (AccountCode TEXT PRIMARY KEY, AccountName TEXT, AccountGroup TEXT);
CREATE TABLE Product (gkProdCode TEXT PRIMARY KEY, ProdSvrCode TEXT, ProdName TEXT, GroupType1 TEXT);
CREATE TABLE TourHeader (TourHeaderID INTEGER PRIMARY KEY, AccountCodeAgent TEXT);
CREATE TABLE TourBooking (TourBookID INTEGER PRIMARY KEY, TourHeaderID INTEGER, gkProdCode TEXT, StartDateTime DATETIME);
CREATE TABLE TourBookDetail (TourBookID INTEGER, OptionName TEXT, Units INTEGER, AmountInc NUMERIC);
CREATE TABLE Resource (ResourceID INTEGER PRIMARY KEY, ResourceName TEXT);
CREATE TABLE ResourceAvail (ResAvailKey INTEGER PRIMARY KEY, ResourceID INTEGER, StartDateTime DATETIME, EndDateTime DATETIME, Note TEXT);
CREATE TABLE Reservation (ReservationKey INTEGER PRIMARY KEY, ResourceID INTEGER, TourBookID INTEGER, StartDateTime DATETIME, EndDateTime DATETIME);
CREATE VIEW View_OptionAnalysis AS
    SELECT TourBooking.gkProdCode, TourBookDetail.OptionName, substr(TourBooking.StartDateTime, 1, 10) || ' 00:00:00' AS BookDay,
        Sum(TourBookDetail.Units) AS Units, Sum(TourBookDetail.AmountInc) AS AmountInc
    FROM TourBooking INNER JOIN TourBookDetail ON TourBooking.TourBookID = TourBookDetail.TourBookID
    GROUP BY TourBooking.gkProdCode, TourBookDetail.OptionName, substr(TourBooking.StartDateTime, 1, 10);
