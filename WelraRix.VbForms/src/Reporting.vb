''' <summary>
''' Reads View_OptionAnalysis rows for a span of days into View_OptionAnalysisRow objects, ordered
''' by day, product and option. Both bounds are cut to their dates and bound to an inclusive
''' BETWEEN, so equal start and end dates, such as 5 January twice, give the rows of that one day.
''' </summary>
Public Module Reporting

    ''' <summary>The units and amounts booked for each product option and day, for the days between the two dates.</summary>
    Public Function GetOptionAnalysisData(ByVal clientLogic As NxForms.ClientLogic, ByVal startDate As DateTime, ByVal endDate As DateTime) As List(Of View_OptionAnalysisRow)
        Dim rows As New List(Of View_OptionAnalysisRow)
        Dim data As DeltaDB8.DataSet = General.GetQueryAsDataset(clientLogic, "SELECT gkProdCode, OptionName, BookDay, Units, AmountInc FROM View_OptionAnalysis " &
                                                                 "WHERE BookDay BETWEEN @p0 AND @p1 ORDER BY BookDay, gkProdCode, OptionName", startDate.Date, endDate.Date)
        Do Until data.EOF
            rows.Add(New View_OptionAnalysisRow With {.ProdCode = CStr(data.Field("gkProdCode")), .OptionName = CStr(data.Field("OptionName")), .BookDay = CDate(data.Field("BookDay")),
                                                      .Units = CInt(data.Field("Units")), .AmountInc = CDec(data.Field("AmountInc"))})
            data.MoveNext()
        Loop
        Return rows
    End Function

End Module
