Partial Public Class ControllerTests

    ''' <summary>
    ''' The sample data's day; the tests below add hours to it to name its times.
    ''' </summary>
    Private ReadOnly May1 As New Date(2024, 5, 1)

    <Fact>
    Public Sub NxGetProductListAndResourceListReadEveryRow()
        LogonInitialise()
        Dim products As List(Of App.DataObjects.ProductCDO) = Ctl.NxGetProductList()
        ' Products come ordered by name, so P2 precedes P1, and products(1) is the Kayak Tour.
        Assert.Equal({"P2", "P1"}, products.Select(Function(p) p.ProdCode))
        Assert.Equal("Kayak Tour", products(1).ProdName)
        Assert.Equal("SVR1", products(1).ProdSvrCode)
        Assert.Equal("Water", products(1).ProdGroup)

        Dim resources As List(Of App.DataObjects.ResourceCDO) = Ctl.NxGetServiceResourceList()
        Assert.Equal({2, 1}, resources.Select(Function(r) r.ResourceID))
        Assert.Equal({"Bus", "Kayak"}, resources.Select(Function(r) r.ResourceName))
    End Sub

    <Fact>
    Public Sub NxGetServiceResAvailListTakesTheDaysFromTheDatesDay()
        LogonInitialise()
        ' 15:00 is cut to midnight, so both available times of 1 May are still found.
        Dim available As List(Of App.DataObjects.AvailableResourceCDO) = Ctl.NxGetServiceResAvailList(May1.AddHours(15), 1)
        Assert.Equal({1, 2}, available.Select(Function(a) a.ResAvailKey))
        Assert.Equal(May1.AddHours(9), available(0).StartDateTime)
        Assert.Equal(May1.AddHours(12), available(0).EndDateTime)
        Assert.Equal("morning", available(0).Note)
        Assert.Equal(2, available(1).ResourceID)
        ' A null note comes back as an empty string.
        Assert.Equal("", available(1).Note)
        ' Two days from 1 May also take in the third row, key 3, which starts on 2 May.
        Assert.Equal(3, Ctl.NxGetServiceResAvailList(May1, 2).Count)
    End Sub

    <Fact>
    Public Sub NxDeleteServiceResAvailListsTheFilteredRowsAndDeletesUnlessListOnly()
        LogonInitialise()
        ' Filters match without case and listOnly deletes nothing, so all three rows remain.
        Assert.Equal({"Kayak 2024-05-01 09:00-12:00 morning"}, Ctl.NxDeleteServiceResAvail(May1, "kay", True))
        Assert.Equal({"Bus 2024-05-01 13:00-17:00"}, Ctl.NxDeleteServiceResAvail(May1, "bus", True))
        Assert.Equal(3, Db.Count("SELECT COUNT(*) FROM ResourceAvail"))

        ' An empty filter takes every row of 1 May; only key 3 on 2 May is left, the value the
        ' next query returns.
        Assert.Equal(2, Ctl.NxDeleteServiceResAvail(May1, "", False).Count)
        Assert.Equal(3, Db.Count("SELECT ResAvailKey FROM ResourceAvail"))
    End Sub

    <Fact>
    Public Sub NxCopyServiceResAvailCopiesTheDayAtTheSameTimes()
        LogonInitialise()
        Dim june10 As New Date(2024, 6, 10)
        ' The 20:00 in the source date is ignored; both rows of 1 May are copied.
        Assert.Equal(2, Ctl.NxCopyServiceResAvail(May1.AddHours(20), june10))
        Dim copied As List(Of App.DataObjects.AvailableResourceCDO) = Ctl.NxGetServiceResAvailList(june10, 1)
        ' The copies get keys 4 and 5, continuing from the highest key 3.
        Assert.Equal({4, 5}, copied.Select(Function(a) a.ResAvailKey))
        Assert.Equal({june10.AddHours(9), june10.AddHours(13)}, copied.Select(Function(a) a.StartDateTime))
        Assert.Equal(june10.AddHours(17), copied(1).EndDateTime)
        Assert.Equal("morning", copied(0).Note)
        Assert.Equal(1, copied(0).ResourceID)
    End Sub

    <Fact>
    Public Sub NxSetServiceResAvailAddsARowOrChangesTheListedRows()
        LogonInitialise()
        Dim june1 As New Date(2024, 6, 1, 8, 0, 0)
        ' With no keys a row is added under key 4.
        Assert.Equal({4}, Ctl.NxSetServiceResAvail(june1, june1.AddHours(2), 2, "new", ""))
        Dim added As App.DataObjects.AvailableResourceCDO = Ctl.NxGetServiceResAvailList(june1, 1).Single()
        Assert.Equal(june1.AddHours(2), added.EndDateTime)
        Assert.Equal("new", added.Note)

        ' With keys 1 and 2 both rows are changed to the new values and no row is added, so the
        ' count stays 4.
        Assert.Equal({1, 2}, Ctl.NxSetServiceResAvail(june1, june1.AddHours(1), 1, "moved", "1,2"))
        Assert.Equal(4, Db.Count("SELECT COUNT(*) FROM ResourceAvail"))
        Dim moved As List(Of App.DataObjects.AvailableResourceCDO) = Ctl.NxGetServiceResAvailList(june1, 1)
        Assert.Equal({1, 2, 4}, moved.Select(Function(a) a.ResAvailKey).OrderBy(Function(k) k))
        Assert.All(moved.Where(Function(a) a.ResAvailKey < 3), Sub(a) Assert.Equal("moved", a.Note))
        ' Rows 1 and 2 moved to 1 June, so only key 3 remains in the first two days of May.
        Assert.Equal({3}, Ctl.NxGetServiceResAvailList(May1, 2).Select(Function(a) a.ResAvailKey))
    End Sub

    <Fact>
    Public Sub NxServiceReservationsAreReadAddedAndChanged()
        LogonInitialise()
        Dim reservation As App.DataObjects.ReservationCDO = Ctl.NxGetServiceReservations(May1, 1).Single()
        Assert.Equal(1, reservation.ReservationKey)
        Assert.Equal(1, reservation.TourBookID)
        Assert.Equal(May1.AddHours(10), reservation.EndDateTime)

        ' An empty key list adds reservation 2; the key "1" then moves reservation 1 to 16:00.
        Assert.Equal({2}, Ctl.NxSetServiceReservations(May1.AddHours(14), May1.AddHours(15), 2, 2, ""))
        Assert.Equal({1}, Ctl.NxSetServiceReservations(May1.AddHours(16), May1.AddHours(17), 2, 2, "1"))
        Dim reservations As List(Of App.DataObjects.ReservationCDO) = Ctl.NxGetServiceReservations(May1, 1)
        ' Ordered by start, so the moved reservation 1 now comes after 2.
        Assert.Equal({2, 1}, reservations.Select(Function(r) r.ReservationKey))
        Assert.Equal(2, reservations(1).ResourceID)
        Assert.Equal(May1.AddHours(16), reservations(1).StartDateTime)
    End Sub

    <Fact>
    Public Sub NxGetOptionAnalysisDataSumsEachOptionAndDayBetweenTheDates()
        LogonInitialise()
        ' Equal start and end dates give the rows of that single day.
        Dim rows As List(Of View_OptionAnalysisRow) = Ctl.NxGetOptionAnalysisData(New Date(2010, 1, 5), New Date(2010, 1, 5))
        Assert.Equal({"Adult", "Child"}, rows.Select(Function(r) r.OptionName))
        Assert.Equal("P1", rows(0).ProdCode)
        Assert.Equal(New Date(2010, 1, 5), rows(0).BookDay)
        Assert.Equal(3, rows(0).Units)
        Assert.Equal(150.5D, rows(0).AmountInc)
        ' All of January holds three option rows.
        Assert.Equal(3, Ctl.NxGetOptionAnalysisData(New Date(2010, 1, 1), New Date(2010, 2, 1)).Count)
    End Sub

    <Fact>
    Public Sub NxGetSettingsReportListsTheSettingsStartingWithTheKey()
        LogonInitialise()
        Dim settings As List(Of SettingsReport) = Ctl.NxGetSettingsReport("Company")
        ' The trailing % of the LIKE makes "Company" a prefix; the rows come ordered by name.
        Assert.Equal({"CompanyLogo", "CompanyName"}, settings.Select(Function(s) s.SettingName))
        Assert.Equal("logo.png", settings(0).SettingValue)
        Assert.Equal(New Date(2024, 1, 2), settings(0).WriteTime)
    End Sub

End Class
