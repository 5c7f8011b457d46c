Namespace App.DataObjects

    ''' <summary>
    ''' Filled by General.GetProductList: ProdCode comes from gkProdCode and ProdGroup from
    ''' GroupType1.
    ''' </summary>
    Public Class ProductCDO
        Public Property ProdCode As String
        Public Property ProdSvrCode As String
        Public Property ProdName As String
        Public Property ProdGroup As String
    End Class

    Public Class ResourceCDO
        Public Property ResourceID As Integer
        Public Property ResourceName As String
    End Class

    ''' <summary>
    ''' One ResourceAvail row from Scheduler.GetServiceResAvailList; Note is read through ToString,
    ''' so a null note arrives as an empty string.
    ''' </summary>
    Public Class AvailableResourceCDO
        Public Property ResAvailKey As Integer
        Public Property ResourceID As Integer
        Public Property StartDateTime As Date
        Public Property EndDateTime As Date
        Public Property Note As String
    End Class

    ''' <summary>
    ''' One Reservation row from Scheduler.GetServiceReservations.
    ''' </summary>
    Public Class ReservationCDO
        Public Property ReservationKey As Integer
        Public Property ResourceID As Integer
        Public Property TourBookID As Integer
        Public Property StartDateTime As Date
        Public Property EndDateTime As Date
    End Class

End Namespace

''' <summary>
''' One View_OptionAnalysis row from Reporting.GetOptionAnalysisData, with ProdCode read from
''' gkProdCode.
''' </summary>
Public Class View_OptionAnalysisRow
    Public Property ProdCode As String
    Public Property OptionName As String
    Public Property BookDay As Date
    Public Property Units As Integer
    Public Property AmountInc As Decimal
End Class

''' <summary>
''' One sysSettings row from General.GetSettingsReport.
''' </summary>
Public Class SettingsReport
    Public Property SettingName As String
    Public Property SettingValue As String
    Public Property WriteTime As Date
End Class
