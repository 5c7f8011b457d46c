Partial Public Class ControllerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own database, MDI parent
    ''' and controller.
    ''' </summary>
    Private ReadOnly Db As New TestDatabase()
    Private ReadOnly ParentForm As New Form With {.IsMdiContainer = True}
    Private ReadOnly Ctl As New Controller With {.MdiParentForm = ParentForm}

    ''' <summary>
    ''' The controller goes first, while its parent form and database still exist.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Ctl.Dispose()
        ParentForm.Dispose()
        Db.Dispose()
    End Sub

    Private Function Logon(ByVal logonName As String, ByVal password As String, ByRef user As UserSessionData) As String
        Return Ctl.LogonSqlDirect(New SqlEngine(Db.Connection), logonName, password, user)
    End Function

    ''' <summary>
    ''' Logs on as anna and checks that LogonInitialiseSqlDirect hands back the same user object it
    ''' was given.
    ''' </summary>
    Private Sub LogonInitialise()
        Dim user As UserSessionData = Nothing
        Assert.Equal("", Logon("anna", "pass1", user))
        Assert.Same(user, Ctl.LogonInitialiseSqlDirect(ParentForm, "SVR1", New SqlEngine(Db.Connection), user, "master", "settings"))
    End Sub

    <Fact>
    Public Sub LogonSqlDirectAcceptsAPlainAndAStoredPassword()
        Dim user As UserSessionData = Nothing
        ' Spaces around the password are ignored.
        Assert.Equal("", Logon("anna", " pass1 ", user))
        Assert.Equal("Anna Admin", user.FullName)
        Assert.Equal(1, user.UserID)
        Assert.Equal(1, user.ProfileID)
        Assert.Equal("ANA", user.UserCode)

        ' ben's password is stored in the "$" form, yet the plain password logs on; giving a "$"
        ' text as the password is refused.
        Assert.Equal("", Logon("ben", "secret", user))
        Assert.Equal("ben", user.LogonName)
        Assert.Equal("Password incorrect", Logon("ben", "$2YIK14ymWiSYQNavulM0rA==", user))
    End Sub

    <Fact>
    Public Sub LogonSqlDirectRefusesEachFault()
        Dim user As UserSessionData = Nothing
        Assert.Equal("User could not be found", Logon("nobody", "x", user))
        ' Only the beginning of this message is fixed.
        Assert.StartsWith("User could not be uniquly identified", Logon("twin", "x", user))
        Assert.Equal("User found but not ACTIVE", Logon("carl", "pass3", user))
        Assert.Equal("Password not set for user", Logon("dora", "", user))
        Assert.Equal("Password incorrect", Logon("anna", "wrong", user))
        ' A logon name carrying quotes and OR is matched as it stands and finds no user.
        Assert.Equal("User could not be found", Logon("x' OR '1'='1", "x", user))
        ' After these refusals user is still an object, but its LogonName is null.
        Assert.Null(user.LogonName)
    End Sub

    <Fact>
    Public Sub LogonInitialiseSqlDirectGivesTheUserSettingsAndDatabase()
        LogonInitialise()
        Assert.Equal("anna", Ctl.GetLogoName())
        Assert.Equal("Welra", Ctl.GetSystemSetting("CompanyName", "none"))
        Assert.Equal("none", Ctl.GetSystemSetting("Missing", "none"))
        ' DbFilePath gives the database file, not the "master" or "settings" paths passed to the
        ' logon.
        Assert.Equal(Db.FilePath, Ctl.DbFilePath())
    End Sub

    <Fact>
    Public Sub LogonInitialiseNxQueriesThroughTheNxEngine()
        Dim user As UserSessionData = Nothing
        Logon("anna", "pass1", user)
        ' LogonInitialiseNx takes an NxEngine in place of the SqlEngine; later queries then go
        ' through it.
        Ctl.LogonInitialiseNx(ParentForm, "SVR1", New NxEngine(Db.Connection), user, "master", "settings", False)
        ' The date is written as a #…# literal, and the key comes back as a Long, 2L.
        Dim bookings As DeltaDB8.DataSet = Ctl.GetDataset("SELECT TourBookID FROM TourBooking WHERE StartDateTime > #1/10/2010#")
        Assert.Equal(2L, bookings.Field("TourBookID"))
        bookings.MoveNext()
        Assert.True(bookings.EOF)
        Assert.Equal("anna", Ctl.GetLogoName())
    End Sub

    <Fact>
    Public Sub ClientLogicInRequestFiresAroundEachRequest()
        Dim states As New List(Of Boolean)
        AddHandler Ctl.ClientLogicInRequest, Sub(enabled) states.Add(enabled)
        LogonInitialise()
        states.Clear()
        Ctl.GetDataset("SELECT * FROM Product")
        ' Each request raises the event with False before it runs and True after, so one query
        ' gives exactly False, True.
        Assert.Equal({False, True}, states)
    End Sub

    <Fact>
    Public Sub MenuItemsForCurrentUserListTheProfilesItems()
        LogonInitialise()
        ' Sorted here so the assertions do not depend on the order MenuItemsForCurrentUser
        ' returns.
        Dim items As List(Of NxMenuItem) = Ctl.MenuItemsForCurrentUser().OrderBy(Function(item) item.SysMenuID).ToList()
        Assert.Equal({5, 6}, items.Select(Function(item) item.SysMenuID))
        Assert.Equal("booking", items(0).ProgCode)
        Assert.Equal("Bookings", items(0).MenuData)
        Assert.Equal("Sales", items(0).ProgModule)
        Assert.Equal("F2", items(0).HotKey)
        Assert.True(items(0).MenuEnabled)
        Assert.False(items(1).MenuEnabled)
    End Sub

    <Fact>
    Public Sub ToBoolReadsFlagsOfEachKind()
        ' 2.5 counts as true because any non-zero number does; " -1 " is trimmed before the
        ' comparison.
        For Each value As Object In {True, 1, -1L, 2.5, "TRUE", "Yes", "1", " -1 "}
            Assert.True(StringEx.ToBool(value), CStr(value))
        Next
        ' "2" is false because strings are only compared with the listed words; DBNull and Nothing
        ' are false as well.
        For Each value As Object In {False, 0, "no", "2", "", DBNull.Value, Nothing}
            Assert.False(StringEx.ToBool(value))
        Next
    End Sub

    <Fact>
    Public Sub MessagingUsersAreOnlineOnlyWhileLoggedOnToday()
        ' Logon history rows: user 1 logged on today without logging off, user 2 logged off one
        ' second after logging on, IDs 9 and 8 logged on days ago, ID 7 today, and user 3's row
        ' carries a logon message instead of ".".
        Dim today As String = Date.Today.ToString("yyyy-MM-dd HH:mm:ss")
        Dim sql As String = "INSERT INTO sysLogonHistory VALUES (@p0, @p1, @p2, @p3)"
        Db.Execute(sql, 1, today, DBNull.Value, ".")
        Db.Execute(sql, 2, today, Date.Today.AddSeconds(1).ToString("yyyy-MM-dd HH:mm:ss"), ".")
        Db.Execute(sql, 9, Date.Today.AddDays(-3).ToString("yyyy-MM-dd HH:mm:ss"), DBNull.Value, ".")
        Db.Execute(sql, 8, Date.Today.AddDays(-20).ToString("yyyy-MM-dd HH:mm:ss"), DBNull.Value, ".")
        Db.Execute(sql, 7, today, DBNull.Value, ".")
        Db.Execute(sql, 3, today, DBNull.Value, "Password incorrect")
        LogonInitialise()

        Dim users As List(Of MessagingUser) = Ctl.MessagingUsers()
        Assert.Equal({"ANA", "BEN", "FAY"}, users.Select(Function(u) u.UserCode).OrderBy(Function(code) code))
        ' ANA, user 1 in the logon test, is the only one online.
        Assert.Equal({"ANA"}, users.Where(Function(u) u.IsOnline).Select(Function(u) u.UserCode))
        Assert.All(users, Sub(u) Assert.Equal("SVR1", u.SvrCode))
        ' UserName here is the messaging name, not the FullName "Anna Admin" seen at logon.
        Assert.Equal("Anna", users.Single(Function(u) u.UserCode = "ANA").UserName)
    End Sub

    <Fact>
    Public Sub GetBookItemsSumsTheOptionsOfEachProductAndAgent()
        LogonInitialise()
        ' The first ten days of January give one line per option, Adult and Child, sorted here by
        ' item name.
        Dim items As List(Of BookingItem) = Ctl.GetBookItems(#1/1/2010#, #1/10/2010#).OrderBy(Function(item) item.ItemName).ToList()
        Assert.Equal({"Adult", "Child"}, items.Select(Function(item) item.ItemName))
        Assert.Equal(3, items(0).Units)
        Assert.Equal(150.5D, items(0).GrossValue)
        Assert.Equal("Kayak Tour", items(0).Product)
        Assert.Equal("SVR1", items(0).SystemName)
        Assert.Equal("Water", items(0).ProductGroup)
        Assert.Equal("Agent One", items(0).Agent)
        Assert.Equal("Agents", items(0).AgentGroup)
        ' A later window holds one line with 4 units.
        Assert.Equal(4, Ctl.GetBookItems(#1/20/2010#, #2/10/2010#).Single().Units)
    End Sub

    <Fact>
    Public Sub ShowFormHostsTheScreenAndPassesItsCalls()
        LogonInitialise()
        Dim booking As VbControlForm = CType(Ctl.ShowForm("Bookings", "Booking", 5), VbControlForm)
        Assert.Same(ParentForm, booking.MdiParent)
        Assert.Equal("Bookings", booking.Text)
        Assert.IsType(Of AxNxForms.AxBooking)(booking.EmbeddedControl)
        Assert.Equal("Bookings", booking.EmbeddedControl.ScreenKey)
        Assert.NotNull(booking.EmbeddedControl.ClientLogic)
        ' Opening the screen calls its Execute with "SysMenu#" and the menu ID, and empty other
        ' arguments.
        Assert.Equal("Execute(SysMenu#5, , )", booking.EmbeddedControl.LastCall)

        ' FormExecute and NotifyListener pass their arguments on to the hosted screen's Execute
        ' and DataSourceChanged.
        Ctl.FormExecute(booking, "Menu", "TourBookID", 42)
        Assert.Equal("Execute(Menu, TourBookID, 42)", booking.EmbeddedControl.LastCall)
        Ctl.NotifyListener(booking, "Customer", "Menu", "7")
        Assert.Equal("DataSourceChanged(Customer, Menu, 7)", booking.EmbeddedControl.LastCall)

        ' With False as the fourth argument the form gets no MDI parent and the screen gets no
        ' Execute call; the test then disposes the form itself.
        Dim print As VbControlForm = CType(Ctl.ShowForm("Print", "printtoscreen", 6, False), VbControlForm)
        Assert.Null(print.MdiParent)
        Assert.Equal("", print.EmbeddedControl.LastCall)
        print.Dispose()

        ' A program code with no screen throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() Ctl.ShowForm("X", "nosuchscreen", 1))
    End Sub

    <Fact>
    Public Sub BuildDatasetFillsTheFieldsFromEachObject()
        Dim rows As New List(Of Object) From {New NxMenuItem With {.SysMenuID = 5, .ProgCode = "booking"}, New NxMenuItem With {.SysMenuID = 6, .ProgCode = Nothing}}
        ' The field list is split on commas and trimmed, giving two fields; a Nothing property
        ' becomes DBNull.
        Dim data As DeltaDB8.DataSet = CType(Ctl.BuildDataset("SysMenuID, ProgCode", rows), DeltaDB8.DataSet)
        Assert.Equal(2, data.FieldCount)
        Assert.Equal("ProgCode", data.FieldName(1))
        Assert.Equal(DBNull.Value, data.Field("ProgCode"))

        ' The raw form holds one object array per source object, the values in field order.
        Dim raw As Object()() = CType(Ctl.BuildDatasetRawData("SysMenuID, ProgCode", rows), Object()())
        Assert.Equal(New Object() {5, "booking"}, raw(0))
        Assert.Equal(2, raw.Length)
    End Sub

    <Fact>
    Public Sub DisposeLetsGoOfTheClientLogicAndParent()
        LogonInitialise()
        Ctl.Dispose()
        ' Dispose clears MdiParentForm and drops the client logic, so a later GetLogoName throws
        ' NullReferenceException.
        Assert.Null(Ctl.MdiParentForm)
        Assert.Throws(Of NullReferenceException)(Function() Ctl.GetLogoName())
    End Sub
End Class
