''' <summary>A temporary SQLite file made from schema.sql, with a few rows of each table.</summary>
Public Class TestDatabase
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own GUID-named file in the temp folder, so tests running side by side
    ''' never share a database. SQLite creates the file when the connection first opens it.
    ''' </summary>
    Public ReadOnly FilePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
    Public ReadOnly Connection As SqliteConnection

    Public Sub New()
        ' The connection stays open for the object's whole life. Execute, Count and the seeding
        ' below all run on it.
        Connection = New SqliteConnection("Data Source=" & FilePath)
        Connection.Open()
        ' schema.sql is read from the test binaries' folder, so it must be copied to the output.
        ' If it is missing, File.ReadAllText throws before any row is inserted.
        Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        ' Microsoft.Data.Sqlite runs each statement of this one string in turn. The VALUES lists
        ' are positional, so they follow the column order in schema.sql. Dates are written as
        ' yyyy-MM-dd HH:mm:ss text, the same format DeltaEngine writes for Date parameters and
        ' Access or CONVERT literals. Two users share the logon 'twin'.
        Execute("INSERT INTO SysUser VALUES (1, 'anna', 'Anna Admin', 'Anna', 'ANA', 'pass1', 1, 1);" &
                "INSERT INTO SysUser VALUES (2, 'ben', 'Ben Booker', 'Ben', 'BEN', '$2YIK14ymWiSYQNavulM0rA==', 1, 1);" &
                "INSERT INTO SysUser VALUES (3, 'carl', 'Carl Gone', 'Carl', 'CRL', 'pass3', 0, 1);" &
                "INSERT INTO SysUser VALUES (4, 'dora', 'Dora New', 'Dora', 'DOR', '', 1, 1);" &
                "INSERT INTO SysUser VALUES (5, 'twin', 'Twin One', 'Twin', 'TW1', 'x', 1, 1);" &
                "INSERT INTO SysUser VALUES (6, 'twin', 'Twin Two', 'Twin', 'TW2', 'x', 1, 1);" &
                "INSERT INTO SysUser VALUES (7, 'Startup', 'Startup', 'Startup', 'STA', 'x', 1, 1);" &
                "INSERT INTO SysUser VALUES (8, 'ed', 'Ed Old', 'Ed', 'ED', 'x', 1, 1);" &
                "INSERT INTO SysUser VALUES (9, 'fay', 'Fay Away', 'Fay', 'FAY', 'x', 1, 1);" &
                "INSERT INTO sysMenu VALUES (5, 'Sales', 'booking', 'Bookings', 'Y', 'F2');" &
                "INSERT INTO sysMenu VALUES (6, 'Reports', 'printtoscreen', 'Print', 'N', 'F3');" &
                "INSERT INTO sysMenu VALUES (7, 'Admin', 'user', 'Users', 'N', 'F4');" &
                "INSERT INTO sysProfileMenu VALUES (1, 5, 1); INSERT INTO sysProfileMenu VALUES (1, 6, 0); INSERT INTO sysProfileMenu VALUES (2, 7, 1);" &
                "INSERT INTO sysSettings VALUES ('CompanyLogo', 'logo.png', '2024-01-02 00:00:00');" &
                "INSERT INTO sysSettings VALUES ('CompanyName', 'Welra', '2024-01-01 00:00:00');" &
                "INSERT INTO sysSettings VALUES ('TaxRate', '15', '2024-01-03 00:00:00');" &
                "INSERT INTO Account VALUES ('AG1', 'Agent One', 'Agents');" &
                "INSERT INTO Product VALUES ('P1', 'SVR1', 'Kayak Tour', 'Water'); INSERT INTO Product VALUES ('P2', 'SVR1', 'Bus Tour', 'Land');" &
                "INSERT INTO TourHeader VALUES (1, 'AG1');" &
                "INSERT INTO TourBooking VALUES (1, 1, 'P1', '2010-01-05 09:00:00'); INSERT INTO TourBooking VALUES (2, 1, 'P1', '2010-02-01 09:00:00');" &
                "INSERT INTO TourBookDetail VALUES (1, 'Adult', 2, 100.5); INSERT INTO TourBookDetail VALUES (1, 'Adult', 1, 50);" &
                "INSERT INTO TourBookDetail VALUES (1, 'Child', 1, 20); INSERT INTO TourBookDetail VALUES (2, 'Adult', 4, 200);" &
                "INSERT INTO Resource VALUES (1, 'Kayak'); INSERT INTO Resource VALUES (2, 'Bus');" &
                "INSERT INTO ResourceAvail VALUES (1, 1, '2024-05-01 09:00:00', '2024-05-01 12:00:00', 'morning');" &
                "INSERT INTO ResourceAvail VALUES (2, 2, '2024-05-01 13:00:00', '2024-05-01 17:00:00', NULL);" &
                "INSERT INTO ResourceAvail VALUES (3, 1, '2024-05-02 09:00:00', '2024-05-02 12:00:00', 'next day');" &
                "INSERT INTO Reservation VALUES (1, 1, 1, '2024-05-01 09:00:00', '2024-05-01 10:00:00');")
    End Sub

    Public Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
        Using command As New SqliteCommand(sql, Connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' ExecuteScalar gives the first column of the first row, and SQLite returns COUNT as a 64-bit
    ''' integer, which CInt narrows. A query with no rows gives Nothing, which CInt turns into 0,
    ''' while a NULL result throws InvalidCastException.
    ''' </summary>
    Public Function Count(ByVal sql As String) As Integer
        Using command As New SqliteCommand(sql, Connection)
            Return CInt(command.ExecuteScalar())
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The connection is disposed first so this object no longer holds the file when it is
        ' deleted. File.Delete does nothing if the file is already gone.
        Connection.Dispose()
        File.Delete(FilePath)
    End Sub
End Class
