' Stand-in for the NxForms screens (AxNxForms, VB6 ActiveX controls that can't be had here). Each
' screen is a one-line subclass of ScreenControl, which shows the screen's name and the last call it
' got, and keeps the ClientLogic and screen key that its hosting form hands it.
Namespace AxNxForms

    Public Class ScreenControl
        Inherits UserControl

        Private ReadOnly mLabel As New Label With {.Dock = DockStyle.Fill}
        Private mLastCall As String = ""

        Public Sub New()
            mLabel.Text = Me.GetType().Name
            Controls.Add(mLabel)
        End Sub

        Public Property ClientLogic As NxForms.ClientLogic
        Public Property ScreenKey As String

        Public ReadOnly Property LastCall As String
            Get
                Return mLastCall
            End Get
        End Property

        Public Sub Execute(ByVal pSourceScreen As String, ByVal pParameterType As String, ByRef rParameters As Object)
            ShowCall(String.Format("Execute({0}, {1}, {2})", pSourceScreen, pParameterType, rParameters))
        End Sub

        Public Sub DataSourceChanged(ByVal pKey As String, ByVal pSourceScreen As String, ByRef pData As Object)
            ShowCall(String.Format("DataSourceChanged({0}, {1}, {2})", pKey, pSourceScreen, pData))
        End Sub

        Private Sub ShowCall(ByVal pCall As String)
            mLastCall = pCall
            mLabel.Text = Me.GetType().Name & vbCrLf & pCall
        End Sub
    End Class

    Public Class AxPrintToScreen : Inherits ScreenControl : End Class
    Public Class AxAccInvoice : Inherits ScreenControl : End Class
    Public Class AxAccomAvail : Inherits ScreenControl : End Class
    Public Class AxAccountList : Inherits ScreenControl : End Class
    Public Class AxAccountPeriod : Inherits ScreenControl : End Class
    Public Class AxAdjustment : Inherits ScreenControl : End Class
    Public Class AxAdjustmentSummary : Inherits ScreenControl : End Class
    Public Class AxAgentSettle : Inherits ScreenControl : End Class
    Public Class AxAnalyser : Inherits ScreenControl : End Class
    Public Class AxAvail : Inherits ScreenControl : End Class
    Public Class AxAvailExplorer : Inherits ScreenControl : End Class
    Public Class AxBanking : Inherits ScreenControl : End Class
    Public Class AxBooking : Inherits ScreenControl : End Class
    Public Class AxClipManager : Inherits ScreenControl : End Class
    Public Class AxContactList : Inherits ScreenControl : End Class
    Public Class AxCosts : Inherits ScreenControl : End Class
    Public Class AxCustomerFile : Inherits ScreenControl : End Class
    Public Class AxCustomerList : Inherits ScreenControl : End Class
    Public Class AxCustomerTicket : Inherits ScreenControl : End Class
    Public Class AxCustomerTour_Customer : Inherits ScreenControl : End Class
    Public Class AxCustomerTour_Tour : Inherits ScreenControl : End Class
    Public Class AxDayNotes : Inherits ScreenControl : End Class
    Public Class AxDaySummary : Inherits ScreenControl : End Class
    Public Class AxDiscounts : Inherits ScreenControl : End Class
    Public Class AxExplorer : Inherits ScreenControl : End Class
    Public Class AxExport : Inherits ScreenControl : End Class
    Public Class AxFindCustomer : Inherits ScreenControl : End Class
    Public Class AxFindTicket : Inherits ScreenControl : End Class
    Public Class AxForex : Inherits ScreenControl : End Class
    Public Class AxInvoiceList : Inherits ScreenControl : End Class
    Public Class AxInvoicing : Inherits ScreenControl : End Class
    Public Class AxItemSearch : Inherits ScreenControl : End Class
    Public Class AxJournal : Inherits ScreenControl : End Class
    Public Class AxLabels : Inherits ScreenControl : End Class
    Public Class AxLookup : Inherits ScreenControl : End Class
    Public Class AxMaintenance : Inherits ScreenControl : End Class
    Public Class AxManagePax : Inherits ScreenControl : End Class
    Public Class AxManageTour : Inherits ScreenControl : End Class
    Public Class AxMenu : Inherits ScreenControl : End Class
    Public Class AxMultiBooking : Inherits ScreenControl : End Class
    Public Class AxOnlineServers : Inherits ScreenControl : End Class
    Public Class AxPayment : Inherits ScreenControl : End Class
    Public Class AxPaymentTypes : Inherits ScreenControl : End Class
    Public Class AxPos : Inherits ScreenControl : End Class
    Public Class AxPriceCode : Inherits ScreenControl : End Class
    Public Class AxPriceDiscount : Inherits ScreenControl : End Class
    Public Class AxPriceOption : Inherits ScreenControl : End Class
    Public Class AxPriceSeason : Inherits ScreenControl : End Class
    Public Class AxPriceSeasonOption : Inherits ScreenControl : End Class
    Public Class AxPriceSeasonOptionDtl : Inherits ScreenControl : End Class
    Public Class AxProduct : Inherits ScreenControl : End Class
    Public Class AxProductComponent : Inherits ScreenControl : End Class
    Public Class AxProductSimple : Inherits ScreenControl : End Class
    Public Class AxProfile : Inherits ScreenControl : End Class
    Public Class AxProfileMenu : Inherits ScreenControl : End Class
    Public Class AxPurchase : Inherits ScreenControl : End Class
    Public Class AxPurchaseSummary : Inherits ScreenControl : End Class
    Public Class AxQuickBooking : Inherits ScreenControl : End Class
    Public Class AxResByTime : Inherits ScreenControl : End Class
    Public Class AxResource : Inherits ScreenControl : End Class
    Public Class AxResourcePlanner : Inherits ScreenControl : End Class
    Public Class AxResourceUse : Inherits ScreenControl : End Class
    Public Class AxRetailItems : Inherits ScreenControl : End Class
    Public Class AxRetailLocation : Inherits ScreenControl : End Class
    Public Class AxrptAccounts : Inherits ScreenControl : End Class
    Public Class AxrptAudits : Inherits ScreenControl : End Class
    Public Class AxrptBookingList : Inherits ScreenControl : End Class
    Public Class AxrptBookingList_AJ : Inherits ScreenControl : End Class
    Public Class AxrptBookings : Inherits ScreenControl : End Class
    Public Class AxrptBookings_AJ : Inherits ScreenControl : End Class
    Public Class AxrptBookSettle : Inherits ScreenControl : End Class
    Public Class AxrptCustomer : Inherits ScreenControl : End Class
    Public Class AxrptCustomerSummary : Inherits ScreenControl : End Class
    Public Class AxrptExport : Inherits ScreenControl : End Class
    Public Class AxrptGST : Inherits ScreenControl : End Class
    Public Class AxrptOperations : Inherits ScreenControl : End Class
    Public Class AxrptPaxList : Inherits ScreenControl : End Class
    Public Class AxrptRecon : Inherits ScreenControl : End Class
    Public Class AxrptResources : Inherits ScreenControl : End Class
    Public Class AxrptSalesOther : Inherits ScreenControl : End Class
    Public Class AxrptSalesPOS : Inherits ScreenControl : End Class
    Public Class AxrptSalesSTOCK : Inherits ScreenControl : End Class
    Public Class AxrptSalesSummary : Inherits ScreenControl : End Class
    Public Class AxrptSectorManifests : Inherits ScreenControl : End Class
    Public Class AxrptStock : Inherits ScreenControl : End Class
    Public Class AxrptStockOther : Inherits ScreenControl : End Class
    Public Class AxrptTickets : Inherits ScreenControl : End Class
    Public Class AxRptTicketSales : Inherits ScreenControl : End Class
    Public Class AxRptVouchers : Inherits ScreenControl : End Class
    Public Class AxSearch : Inherits ScreenControl : End Class
    Public Class AxSector : Inherits ScreenControl : End Class
    Public Class AxSectorPrice : Inherits ScreenControl : End Class
    Public Class AxService : Inherits ScreenControl : End Class
    Public Class AxServiceAvail : Inherits ScreenControl : End Class
    Public Class AxServiceCalendar : Inherits ScreenControl : End Class
    Public Class AxServiceDay : Inherits ScreenControl : End Class
    Public Class AxServiceLocation : Inherits ScreenControl : End Class
    Public Class AxServiceStatus : Inherits ScreenControl : End Class
    Public Class AxSettingsAll : Inherits ScreenControl : End Class
    Public Class AxSettingsLocal : Inherits ScreenControl : End Class
    Public Class AxSettingsWeb : Inherits ScreenControl : End Class
    Public Class AxSettleAccount : Inherits ScreenControl : End Class
    Public Class AxSettleCreditors : Inherits ScreenControl : End Class
    Public Class AxStartupMonitor : Inherits ScreenControl : End Class
    Public Class AxStockLedger : Inherits ScreenControl : End Class
    Public Class AxTicket : Inherits ScreenControl : End Class
    Public Class AxTicketPopup : Inherits ScreenControl : End Class
    Public Class AxTourInfo : Inherits ScreenControl : End Class
    Public Class AxTransactionList : Inherits ScreenControl : End Class
    Public Class AxTransfer : Inherits ScreenControl : End Class
    Public Class AxTransferSummary : Inherits ScreenControl : End Class
    Public Class AxUser : Inherits ScreenControl : End Class
    Public Class AxWebRedirects : Inherits ScreenControl : End Class
    Public Class AxEmailer : Inherits ScreenControl : End Class

End Namespace
