''' <summary>The service resources, their available times (ResourceAvail) and their reservations.</summary>
Public Module Scheduler

    ''' <summary>
    ''' Ordered by name, not ID, so Bus (2) comes before Kayak (1) in the sample data.
    ''' </summary>
    Public Function GetServiceResourceList(ByVal clientLogic As NxForms.ClientLogic) As List(Of App.DataObjects.ResourceCDO)
        Dim resources As New List(Of App.DataObjects.ResourceCDO)
        Dim data As DeltaDB8.DataSet = General.GetQueryAsDataset(clientLogic, "SELECT ResourceID, ResourceName FROM Resource ORDER BY ResourceName")
        Do Until data.EOF
            resources.Add(New App.DataObjects.ResourceCDO With {.ResourceID = CInt(data.Field("ResourceID")), .ResourceName = CStr(data.Field("ResourceName"))})
            data.MoveNext()
        Loop
        Return resources
    End Function

    ''' <summary>
    ''' The window runs from midnight of forDate for dayCount days, so the time of day is ignored:
    ''' 15:00 on 1 May with one day covers rows starting from 1 May 00:00 up to 2 May 00:00.
    ''' </summary>
    Public Function GetServiceResAvailList(ByVal clientLogic As NxForms.ClientLogic, ByVal forDate As DateTime, ByVal dayCount As Integer) As List(Of App.DataObjects.AvailableResourceCDO)
        Dim available As New List(Of App.DataObjects.AvailableResourceCDO)
        Dim data As DeltaDB8.DataSet = RowsStartingWithin(clientLogic, "ResourceAvail", "ResAvailKey, ResourceID, StartDateTime, EndDateTime, Note", forDate, dayCount)
        Do Until data.EOF
            available.Add(New App.DataObjects.AvailableResourceCDO With {.ResAvailKey = CInt(data.Field("ResAvailKey")), .ResourceID = CInt(data.Field("ResourceID")),
                          .StartDateTime = CDate(data.Field("StartDateTime")), .EndDateTime = CDate(data.Field("EndDateTime")), .Note = data.Field("Note").ToString()})
            data.MoveNext()
        Loop
        Return available
    End Function

    ''' <summary>
    ''' The available times of the day whose resource name or note contains the filter text (all of
    ''' that day when it is empty), one line each; they are deleted unless listOnly.
    ''' </summary>
    Public Function DeleteServiceResAvail(ByVal clientLogic As NxForms.ClientLogic, ByVal forDate As DateTime, ByVal filterTxt As String, ByVal listOnly As Boolean) As List(Of String)
        Dim lines As New List(Of String)
        ' The filter text is wrapped in % on both sides, so it matches anywhere; an empty text
        ' gives "%%", which matches every row of the day with a non-null resource name.
        Dim filter As String = "%" & filterTxt & "%"
        ' The same pattern is bound twice, as @p2 and @p3, because each placeholder takes its own
        ' value; the day is bounded the same way as in RowsStartingWithin.
        Dim data As DeltaDB8.DataSet = General.GetQueryAsDataset(clientLogic,
            "SELECT ResourceAvail.ResAvailKey, Resource.ResourceName, ResourceAvail.StartDateTime, ResourceAvail.EndDateTime, ResourceAvail.Note " &
            "FROM ResourceAvail INNER JOIN Resource ON ResourceAvail.ResourceID = Resource.ResourceID " &
            "WHERE ResourceAvail.StartDateTime >= @p0 AND ResourceAvail.StartDateTime < @p1 AND (Resource.ResourceName LIKE @p2 OR ResourceAvail.Note LIKE @p3) " &
            "ORDER BY ResourceAvail.StartDateTime", forDate.Date, forDate.Date.AddDays(1), filter, filter)
        Do Until data.EOF
            ' Gives e.g. "Kayak 2024-05-01 09:00-12:00 morning"; the end shows only its time, and
            ' Trim drops the trailing space left by an empty or null note.
            lines.Add(String.Format("{0} {1:yyyy-MM-dd HH:mm}-{2:HH:mm} {3}", data.Field("ResourceName"), CDate(data.Field("StartDateTime")), CDate(data.Field("EndDateTime")), data.Field("Note")).Trim())
            ' Each row is deleted by its key right after its line is made; with listOnly nothing
            ' is changed, so the same call previews what a delete would remove.
            If Not listOnly Then General.GetQueryAsDataset(clientLogic, "DELETE FROM ResourceAvail WHERE ResAvailKey = @p0", CInt(data.Field("ResAvailKey")))
            data.MoveNext()
        Loop
        Return lines
    End Function

    ''' <summary>Copies the available times of the source day to the destination day at the same times; answers how many.</summary>
    Public Function CopyServiceResAvail(ByVal clientLogic As NxForms.ClientLogic, ByVal sourceDate As DateTime, ByVal destinationDate As DateTime) As Integer
        ' Whole days between the two midnights, so times of day in either argument are ignored: 1
        ' May 20:00 to 10 June gives 40 days, and a 09:00 start becomes 10 June 09:00.
        Dim shift As TimeSpan = destinationDate.Date - sourceDate.Date
        Dim source As List(Of App.DataObjects.AvailableResourceCDO) = GetServiceResAvailList(clientLogic, sourceDate, 1)
        For Each available As App.DataObjects.AvailableResourceCDO In source
            ' Passing no keys makes each copy a new row under the next free key; the resource and
            ' note are kept.
            SetServiceResAvail(clientLogic, available.StartDateTime + shift, available.EndDateTime + shift, available.ResourceID, available.Note, "")
        Next
        ' Counts the source rows, which is also the number of rows inserted, one insert per row.
        Return source.Count
    End Function

    ''' <summary>With no keys adds one available time; otherwise sets each listed one to these values. Answers the keys.</summary>
    Public Function SetServiceResAvail(ByVal clientLogic As NxForms.ClientLogic, ByVal startDateTime As DateTime, ByVal endDateTime As DateTime, ByVal resourceID As Integer, ByVal noteTxt As String, ByVal resAvailKeysCSV As String) As Integer()
        ' Same as SetServiceReservations, except that the keys are handed back as an array.
        Return SetRows(clientLogic, "ResourceAvail", "ResAvailKey", {"StartDateTime", "EndDateTime", "ResourceID", "Note"}, resAvailKeysCSV, startDateTime, endDateTime, resourceID, noteTxt).ToArray()
    End Function

    Public Function GetServiceReservations(ByVal clientLogic As NxForms.ClientLogic, ByVal forDate As DateTime, ByVal dayCount As Integer) As List(Of App.DataObjects.ReservationCDO)
        Dim reservations As New List(Of App.DataObjects.ReservationCDO)
        Dim data As DeltaDB8.DataSet = RowsStartingWithin(clientLogic, "Reservation", "ReservationKey, ResourceID, TourBookID, StartDateTime, EndDateTime", forDate, dayCount)
        Do Until data.EOF
            reservations.Add(New App.DataObjects.ReservationCDO With {.ReservationKey = CInt(data.Field("ReservationKey")), .ResourceID = CInt(data.Field("ResourceID")),
                             .TourBookID = CInt(data.Field("TourBookID")), .StartDateTime = CDate(data.Field("StartDateTime")), .EndDateTime = CDate(data.Field("EndDateTime"))})
            data.MoveNext()
        Loop
        Return reservations
    End Function

    ''' <summary>With no keys adds one reservation; otherwise sets each listed one to these values. Answers the keys.</summary>
    Public Function SetServiceReservations(ByVal clientLogic As NxForms.ClientLogic, ByVal startDateTime As DateTime, ByVal endDateTime As DateTime, ByVal resourceID As Integer, ByVal TourBookID As Integer, ByVal reservationKeysCSV As String) As List(Of Integer)
        Return SetRows(clientLogic, "Reservation", "ReservationKey", {"StartDateTime", "EndDateTime", "ResourceID", "TourBookID"}, reservationKeysCSV, startDateTime, endDateTime, resourceID, TourBookID)
    End Function

    ''' <summary>
    ''' Table and field names are pasted into the SQL text by String.Format; only the two day bounds
    ''' are bound as values.
    ''' </summary>
    Private Function RowsStartingWithin(ByVal clientLogic As NxForms.ClientLogic, ByVal table As String, ByVal fields As String, ByVal forDate As DateTime, ByVal dayCount As Integer) As DeltaDB8.DataSet
        Return General.GetQueryAsDataset(clientLogic, String.Format("SELECT {0} FROM {1} WHERE StartDateTime >= @p0 AND StartDateTime < @p1 ORDER BY StartDateTime", fields, table),
                                         forDate.Date, forDate.Date.AddDays(dayCount))
    End Function

    ''' <summary>
    ''' With no keys inserts one row under the highest key + 1; otherwise updates each listed row.
    ''' The values go to the fields in order.
    ''' </summary>
    Private Function SetRows(ByVal clientLogic As NxForms.ClientLogic, ByVal table As String, ByVal keyField As String, ByVal fields As String(), ByVal keysCSV As String, ByVal ParamArray values() As Object) As List(Of Integer)
        ' values must match fields in count and order; e.g. four fields bind @p0 to @p3 and the
        ' key as @p4.
        Dim keys As New List(Of Integer)
        Dim keyParameter As String = "@p" & fields.Length
        If String.IsNullOrWhiteSpace(keysCSV) Then
            ' MAX over an empty table is null, so the first key becomes 1; otherwise it is the
            ' highest key + 1, e.g. 3 gives 4.
            Dim maxKey As Object = General.GetQueryAsDataset(clientLogic, String.Format("SELECT MAX({0}) AS MaxKey FROM {1}", keyField, table)).Field("MaxKey")
            keys.Add(If(IsDBNull(maxKey), 0, CInt(maxKey)) + 1)
            ' For ResourceAvail this builds INSERT INTO ResourceAvail (StartDateTime, EndDateTime,
            ' ResourceID, Note, ResAvailKey) VALUES (@p0, @p1, @p2, @p3, @p4), with the new key
            ' appended to the values.
            General.GetQueryAsDataset(clientLogic, String.Format("INSERT INTO {0} ({1}, {2}) VALUES ({3}, {4})", table, String.Join(", ", fields), keyField,
                                                                 String.Join(", ", fields.Select(Function(f, i) "@p" & i)), keyParameter), values.Concat({CObj(keys(0))}).ToArray())
        Else
            ' Built once and reused for every key, only the bound key value changing.
            Dim sql As String = String.Format("UPDATE {0} SET {1} WHERE {2} = {3}", table, String.Join(", ", fields.Select(Function(f, i) f & " = @p" & i)), keyField, keyParameter)
            ' Keys are taken in the given order and each is returned whether or not a row with it
            ' exists; a piece CInt cannot convert throws after the earlier keys have already been
            ' updated.
            For Each key As String In keysCSV.Split(","c)
                keys.Add(CInt(key))
                General.GetQueryAsDataset(clientLogic, sql, values.Concat({CObj(CInt(key))}).ToArray())
            Next
        End If
        Return keys
    End Function

End Module
