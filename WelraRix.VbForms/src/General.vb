''' <summary>
''' Reads product and settings rows into typed lists, and gives every query in the Reporting and
''' Scheduler modules its way to the database. GetQueryAsDataset passes the SQL and its values to
''' the client logic's DeltaEngine. Each reader then walks the returned DataSet with EOF and
''' MoveNext, turning each row into one object, so the list keeps the query's ORDER BY.
''' </summary>
Public Module General

    ''' <summary>Runs the SQL through the ClientLogic's DeltaEngine, values bound as @p0, @p1, ...</summary>
    Public Function GetQueryAsDataset(ByVal clientLogic As NxForms.ClientLogic, ByVal pSql As String, ByVal ParamArray pValues() As Object) As DeltaDB8.DataSet
        Return clientLogic.DeltaEngine.GetDataSet(pSql, pValues)
    End Function

    Public Function GetProductList(ByVal clientLogic As NxForms.ClientLogic) As List(Of App.DataObjects.ProductCDO)
        Dim products As New List(Of App.DataObjects.ProductCDO)
        Dim data As DeltaDB8.DataSet = GetQueryAsDataset(clientLogic, "SELECT gkProdCode, ProdSvrCode, ProdName, GroupType1 FROM Product ORDER BY ProdName")
        Do Until data.EOF
            products.Add(New App.DataObjects.ProductCDO With {.ProdCode = CStr(data.Field("gkProdCode")), .ProdSvrCode = CStr(data.Field("ProdSvrCode")),
                                                            .ProdName = CStr(data.Field("ProdName")), .ProdGroup = CStr(data.Field("GroupType1"))})
            data.MoveNext()
        Loop
        Return products
    End Function

    ''' <summary>The system settings whose name starts with the key.</summary>
    Public Function GetSettingsReport(ByVal clientLogic As NxForms.ClientLogic, ByVal key As String) As List(Of SettingsReport)
        Dim settings As New List(Of SettingsReport)
        ' The key gets a trailing % for a prefix match, e.g. "Company" finds CompanyLogo and
        ' CompanyName; any % or _ inside the key also act as wildcards.
        Dim data As DeltaDB8.DataSet = GetQueryAsDataset(clientLogic, "SELECT SettingName, SettingValue, WriteTime FROM sysSettings WHERE SettingName LIKE @p0 ORDER BY SettingName", key & "%")
        Do Until data.EOF
            settings.Add(New SettingsReport With {.SettingName = CStr(data.Field("SettingName")), .SettingValue = CStr(data.Field("SettingValue")), .WriteTime = CDate(data.Field("WriteTime"))})
            data.MoveNext()
        Loop
        Return settings
    End Function

End Module
