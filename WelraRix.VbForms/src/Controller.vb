Imports System.Windows.Forms
Imports WelraRix.Base.Extensions
Imports WelraRix
Imports WelraRix.Data
Imports WelraRix.Data.Extensions
Imports WelraRix.Definitions
Imports WelraRix.Components
Imports System.Collections.Generic
Imports NxForms
Imports DeltaDB8
Imports WelraRix.VB.Comms
Imports WelraRix.Base

Partial Public Class Controller
    Implements IDisposable

    ''' <summary>
    ''' Parent handed to VbControlForm when ShowForm opens a screen as an MDI child; FormController
    ''' exposes the same object, and Dispose clears it.
    ''' </summary>
    Private mMdiParentForm As Form
    ''' <summary>
    ''' Re-entry guard for MessagingUsers: it is true only while a call is running, and the Finally
    ''' block there resets it even when the query throws.
    ''' </summary>
    Private _retrievingMessagingUsers As Boolean

    ''' <summary>
    ''' In this class it is raised only from mClientLogic_SetEnable, which passes on the enable flag
    ''' unchanged.
    ''' </summary>
    Public Event ClientLogicInRequest(ByVal uiEnabled As Boolean)
    Private mClientLogic As NxForms.ClientLogic
    Public LogonResult As String

#Region "Interface Exposure"

    Private Property RetrievingMessagingUsers() As Boolean
        Get
            Return _retrievingMessagingUsers
        End Get
        Set(ByVal value As Boolean)
            _retrievingMessagingUsers = value
        End Set
    End Property

    Public Property MdiParentForm() As Form
        Get
            Return mMdiParentForm
        End Get
        Set(value As Form)
            mMdiParentForm = value
        End Set
    End Property

    ''' <summary>
    ''' Gives back the same object stored as MdiParentForm, viewed through IFormController, so
    ''' callers get whatever form was last assigned to MdiParentForm.
    ''' </summary>
    Public ReadOnly Property FormController() As Components.Interfaces.IFormController
        Get
            Return mMdiParentForm
        End Get
    End Property

    ''' <summary>
    ''' Requires one of the LogonInitialise methods to have run first; until then mClientLogic is
    ''' Nothing and this call throws a NullReferenceException.
    ''' </summary>
    Public Sub AbortRequest()
        mClientLogic.WaitOnRequestAbort()
    End Sub

    Public Function DbFilePath() As String
        Return mClientLogic.DbFileNamePath
    End Function

    ''' <summary>
    ''' Every assignment calls UnWireClientLogic while the field still holds the outgoing instance
    ''' and WireClientLogic after the new one is stored. Assigning through this property rather than
    ''' the field keeps that pairing, which Dispose also relies on when it sets Nothing.
    ''' </summary>
    Private Property ClientLogic() As NxForms.ClientLogic
        Set(ByVal value As NxForms.ClientLogic)
            UnWireClientLogic()
            mClientLogic = value
            WireClientLogic()
        End Set
        Get
            Return mClientLogic
        End Get
    End Property

    Public Sub SynchroniseDb()
        ClientLogic.SynchroniseData()
    End Sub

    ''' <summary>
    ''' The SQL text goes to the DeltaEngine of the current ClientLogic exactly as given, so the
    ''' caller supplies the full statement in that engine's dialect.
    ''' </summary>
    Public Function GetDataset(ByVal pSql As String) As DeltaDB8.DataSet
        Return ClientLogic.DeltaEngine.GetDataSet(pSql)
    End Function

    ''' <summary>
    ''' Returns one BookingItem per distinct combination of product server code, product group,
    ''' agent name, agent group, product name and option name. Units and inclusive amounts are
    ''' summed across the matching booking detail rows.
    ''' </summary>
    Public Function GetBookItems(pStartDate As DateTime, pEndDate As DateTime) As List(Of BookingItem)
        Dim bookItemList As New List(Of BookingItem)
        Dim bookings As DeltaDB8.DataSet
        ' Both date bounds are exclusive: a booking whose StartDateTime equals pStartDate or
        ' pEndDate exactly is left out of the totals.
        Dim sql As String = "SELECT Product.ProdSvrCode, Product.GroupType1 AS ProdGroup1, Account.AccountName, Account.AccountGroup, Product.ProdName, TourBookDetail.OptionName, " &
                            "Sum(TourBookDetail.Units) AS SumOfUnits, Sum(TourBookDetail.AmountInc) AS SumOfAmountInc FROM (TourHeader INNER JOIN " &
                            "((TourBooking INNER JOIN Product ON TourBooking.gkProdCode = Product.gkProdCode)  INNER JOIN TourBookDetail ON " &
                            "TourBooking.TourBookID = TourBookDetail.TourBookID) ON TourHeader.TourHeaderID = TourBooking.TourHeaderID)  INNER JOIN Account ON " &
                            "TourHeader.AccountCodeAgent = Account.AccountCode WHERE(((TourBooking.StartDateTime) > @p0 And (TourBooking.StartDateTime) < @p1)) GROUP BY " &
                            "Product.ProdSvrCode, Product.GroupType1, Account.AccountName, Account.AccountGroup, Product.ProdName, " &
                            "TourBookDetail.OptionName;"

        ' pStartDate and pEndDate go to General.GetQueryAsDataset with the query that holds the
        ' @p0 and @p1 placeholders.
        bookings = General.GetQueryAsDataset(ClientLogic, sql, pStartDate, pEndDate)

        ' Forward-only walk over the result; when no booking falls in the range, EOF is true at
        ' once and an empty list comes back.
        Do Until bookings.EOF
            Dim bookingItem As New BookingItem
            bookingItem.SystemName = CStr(bookings.Field("ProdSvrCode"))
            bookingItem.Product = CStr(bookings.Field("ProdName"))
            bookingItem.ProductGroup = CStr(bookings.Field("ProdGroup1"))
            bookingItem.ItemName = CStr(bookings.Field("OptionName"))
            bookingItem.Units = CInt(bookings.Field("SumOfUnits"))
            bookingItem.GrossValue = CDec(bookings.Field("SumOfAmountInc"))
            bookingItem.Agent = CStr(bookings.Field("AccountName"))
            bookingItem.AgentGroup = CStr(bookings.Field("AccountGroup"))
            bookItemList.Add(bookingItem)
            bookings.MoveNext()
        Loop
        Return bookItemList
    End Function

    ''' <summary>
    ''' Builds the NxForms session from the application's user data. Some members get fixed values:
    ''' an empty account code, and security level, database version and server implementation level
    ''' of 1. The public name is copied from FullName.
    ''' </summary>
    Private Function AppUserdataToVb6Data(ByVal appUserData As UserSessionData, ByVal settingsPathMaster As String, ByVal settingsPath As String, ByVal isTerminalServer As Boolean) As NxForms.UserSession
        Dim userSession As New NxForms.UserSession
        userSession.oOrganisationName = appUserData.CompanyName
        userSession.oAccountCode = ""
        userSession.oUserID = appUserData.UserID
        userSession.oFullName = appUserData.FullName
        userSession.oPublicName = appUserData.FullName
        userSession.oUserCode = appUserData.UserCode
        userSession.oProfileID = appUserData.ProfileID
        userSession.oProfileName = appUserData.ProfileName
        ' UserPIN goes through CInt, so it must hold a value that converts to an integer, or this
        ' throws.
        userSession.oUserNumber = CInt(appUserData.UserPIN)
        userSession.oLogonName = appUserData.LogonName
        userSession.oSecurityLevel = 1
        userSession.oDatabaseVersion = 1
        userSession.oLastUsed = Now()
        userSession.oServerImplLevel = 1
        ' CInt of a VB Boolean gives -1 for True and 0 for False, so a terminal-server session
        ' stores -1 here.
        userSession.oClientImplLevel = CInt(isTerminalServer)
        ' Both settings paths travel in session fields meant for other data: the master path goes
        ' into oTempRootPath and the local path into oLogonMessage.
        userSession.oTempRootPath = settingsPathMaster
        userSession.oLogonMessage = settingsPath
        Return userSession
    End Function


    ''' <summary>
    ''' The logon sequence is: build the session, run the startup process, take over its
    ''' ClientLogic, then attach the supplied NxEngine to its DeltaEngine. LogonInitialiseSqlDirect
    ''' follows the same steps with a SqlEngine instead.
    ''' </summary>
    Public Function LogonInitialiseNx(ByVal pParentForm As Form, ByVal pSvrCode As String, nxEngine As NxEngine, appUserData As UserSessionData, ByVal settingsPathMaster As String, ByVal settingsPath As String, ByVal IsTerminalServer As Boolean) As UserSessionData
        Dim startupObj As New NxForms.StartupProcess
        Dim userSession As NxForms.UserSession

        userSession = AppUserdataToVb6Data(appUserData, settingsPathMaster, settingsPath, IsTerminalServer)
        startupObj.StartForNxAndSql2(pSvrCode, userSession)

        ' Assigning through the property runs the wiring. This must happen before the next two
        ' lines, which use mClientLogic.
        ClientLogic = startupObj.ClientLogic
        mClientLogic.ShowDebugMsgBoxes = True
        mClientLogic.DeltaEngine.SetNxEngine(nxEngine)

        ' Unlike LogonInitialiseSqlDirect, which hands back the appUserData it received, this path
        ' returns Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string on success, or a message describing why logon failed. appUserData is
    ''' always replaced with a new instance, but its fields are filled only when the password
    ''' matches.
    ''' </summary>
    Public Function LogonSqlDirect(sqlEngine As SqlEngine, ByVal pLogonName As String, ByVal pPassword As String, ByRef appUserData As UserSessionData) As String
        Dim sql As String
        Dim logon As SqlData
        Dim pPasswordDb As String
        Dim retMsg As String
        retMsg = ""
        ' Each single quote in the logon name is doubled before it goes inside the quoted literal,
        ' so ab'c is sent as ab''c.
        sql = "SELECT * FROM SysUser WHERE LogonName='" & Replace(pLogonName, "'", "''") & "'"
        logon = sqlEngine.NewDataObj(sql, False)
        appUserData = New UserSessionData

        ' The checks run in this order, and the first failure sets the message: no row, more than
        ' one row, an inactive user, no stored password, then a password mismatch.
        If (logon.RowCount = 0) Then
            retMsg = "User could not be found"
        ElseIf logon.RowCount > 1 Then
            retMsg = "User could not be uniquly identified" & vbCrLf & vbCrLf & "More than one user with  a Logon name  or '" & pLogonName & "' was found  " & sql & "  " & CStr(logon.RowCount)
        ElseIf Not logon.Field("Active") Then
            retMsg = "User found but not ACTIVE"
        Else
            pPasswordDb = CStr(logon.Field("Password"))
            ' A stored value starting with "$" is passed through Encryption._Decrypt before
            ' comparison; any other value is compared exactly as stored.
            If Left(pPasswordDb, 1) = "$" Then
                pPasswordDb = Encryption._Decrypt(pPasswordDb)
            End If
            ' This is tested before the comparison, so an empty stored password rejects logon even
            ' when the typed password is blank.
            If pPasswordDb.Length = 0 Then
                retMsg = "Password not set for user"
            ElseIf Trim(pPassword) = Trim(pPasswordDb) Then
                appUserData.LogonName = CStr(logon.Field("LogonName"))
                appUserData.FullName = CStr(logon.Field("FullName"))
                appUserData.ProfileID = CInt(logon.Field("SysProfileID"))
                appUserData.UserID = CInt(logon.Field("SysUserID"))
                appUserData.UserCode = CStr(logon.Field("UserCode"))
                ' AppUserdataToVb6Data later copies CompanyName into oOrganisationName, so
                ' sessions started this way carry this fixed text as the organisation name.
                appUserData.CompanyName = "To be implemented"
            Else
                retMsg = "Password incorrect"
            End If
        End If
        Return retMsg
    End Function

    ''' <summary>
    ''' Follows the same steps as LogonInitialiseNx, but passes False for terminal server, so
    ''' oClientImplLevel becomes 0, and attaches a SqlEngine instead of an NxEngine.
    ''' </summary>
    Public Function LogonInitialiseSqlDirect(ByVal pParentForm As Form, ByVal pSvrCode As String, sqlEngine As SqlEngine, ByVal appUserData As UserSessionData, ByVal settingsPathMaster As String, ByVal settingsPath As String) As UserSessionData
        Dim startupObj As New NxForms.StartupProcess
        Dim userSession As NxForms.UserSession

        userSession = AppUserdataToVb6Data(appUserData, settingsPathMaster, settingsPath, False)
        startupObj.StartForNxAndSql2(pSvrCode, userSession)

        ' This goes through the property so the new ClientLogic is wired before the lines below
        ' use it.
        ClientLogic = startupObj.ClientLogic
        mClientLogic.ShowDebugMsgBoxes = True
        mClientLogic.DeltaEngine.SetSqlEngine(sqlEngine)
        Dim settings As DeltaDB8.DataSet = ClientLogic.DeltaEngine.GetDataSet("SELECT * FROM sysSettings ORDER BY WriteTime")
        Return appUserData
    End Function

    ''' <summary>
    ''' Like the other pass-throughs here, this needs a prior logon initialisation, or mClientLogic
    ''' is Nothing.
    ''' </summary>
    Public Sub Logoff()
        mClientLogic.RequestLogoff()
    End Sub

    ''' <summary>
    ''' Maps a program code to its embedded control, wraps the control in a VbControlForm, shows it,
    ''' and usually runs it for the given menu entry. Unknown codes throw ArgumentException before
    ''' any form is created.
    ''' </summary>
    Public Function ShowForm(ByVal screenKey As String, ByVal ibisProgCode As String, ByVal sysMenuID As Integer, Optional ByVal showAsMDIChild As Boolean = True) As GUI.FormEx
        Dim vbFrm As VbControlForm = Nothing
        Dim newFrm As Control = Nothing

        Dim autoExecute As Boolean = True

        ' The match ignores case because the code is lowered first; for example, "Booking" and
        ' "BOOKING" both open AxBooking.
        Select Case ibisProgCode.ToLower
            ' These two codes share one control and are the only ones that are not executed
            ' automatically. The caller has to call FormExecute itself to start them.
            Case "printtoscreen", "resourcemanifest"
                newFrm = New AxNxForms.AxPrintToScreen
                autoExecute = False
            Case "accinvoice" : newFrm = New AxNxForms.AxAccInvoice
            Case "accomavail" : newFrm = New AxNxForms.AxAccomAvail
            Case "accountlist" : newFrm = New AxNxForms.AxAccountList
            Case "accountperiod" : newFrm = New AxNxForms.AxAccountPeriod
            Case "adjustment" : newFrm = New AxNxForms.AxAdjustment
            Case "adjustmentsummary" : newFrm = New AxNxForms.AxAdjustmentSummary
            Case "agentsettle" : newFrm = New AxNxForms.AxAgentSettle
            Case "analyser" : newFrm = New AxNxForms.AxAnalyser
            Case "avail" : newFrm = New AxNxForms.AxAvail
            Case "availexplorer" : newFrm = New AxNxForms.AxAvailExplorer
            Case "banking" : newFrm = New AxNxForms.AxBanking
            Case "booking" : newFrm = New AxNxForms.AxBooking
            Case "clipmanager" : newFrm = New AxNxForms.AxClipManager
            Case "contactlist" : newFrm = New AxNxForms.AxContactList
            Case "costs" : newFrm = New AxNxForms.AxCosts
            Case "customerfile" : newFrm = New AxNxForms.AxCustomerFile
            Case "customerlist" : newFrm = New AxNxForms.AxCustomerList
            Case "customerticket" : newFrm = New AxNxForms.AxCustomerTicket
            Case "customertour_customer" : newFrm = New AxNxForms.AxCustomerTour_Customer
            Case "customertour_tour" : newFrm = New AxNxForms.AxCustomerTour_Tour
            Case "daynotes" : newFrm = New AxNxForms.AxDayNotes
            Case "daysummary" : newFrm = New AxNxForms.AxDaySummary
            Case "discounts" : newFrm = New AxNxForms.AxDiscounts
            Case "explorer" : newFrm = New AxNxForms.AxExplorer
            Case "export" : newFrm = New AxNxForms.AxExport
            Case "findcustomer" : newFrm = New AxNxForms.AxFindCustomer
            Case "findticket" : newFrm = New AxNxForms.AxFindTicket
            Case "forex" : newFrm = New AxNxForms.AxForex
            Case "invoicelist" : newFrm = New AxNxForms.AxInvoiceList
            Case "invoicing" : newFrm = New AxNxForms.AxInvoicing
            Case "itemsearch" : newFrm = New AxNxForms.AxItemSearch
            Case "journal" : newFrm = New AxNxForms.AxJournal
            Case "labels" : newFrm = New AxNxForms.AxLabels
            Case "lookup" : newFrm = New AxNxForms.AxLookup
            Case "maintenance" : newFrm = New AxNxForms.AxMaintenance
            Case "managepax" : newFrm = New AxNxForms.AxManagePax
            Case "managetour" : newFrm = New AxNxForms.AxManageTour
            Case "menu" : newFrm = New AxNxForms.AxMenu
            Case "multibooking" : newFrm = New AxNxForms.AxMultiBooking
            Case "onlineservers" : newFrm = New AxNxForms.AxOnlineServers
            Case "payment" : newFrm = New AxNxForms.AxPayment
            Case "paymenttypes" : newFrm = New AxNxForms.AxPaymentTypes
            Case "pos" : newFrm = New AxNxForms.AxPos
            Case "pricecode" : newFrm = New AxNxForms.AxPriceCode
            Case "pricediscount" : newFrm = New AxNxForms.AxPriceDiscount
            Case "priceoption" : newFrm = New AxNxForms.AxPriceOption
            Case "priceseason" : newFrm = New AxNxForms.AxPriceSeason
            Case "priceseasonoption" : newFrm = New AxNxForms.AxPriceSeasonOption
            Case "priceseasonoptiondtl" : newFrm = New AxNxForms.AxPriceSeasonOptionDtl
            Case "product" : newFrm = New AxNxForms.AxProduct
            Case "productcomponent" : newFrm = New AxNxForms.AxProductComponent
            Case "productsimple" : newFrm = New AxNxForms.AxProductSimple
            Case "profile" : newFrm = New AxNxForms.AxProfile
            Case "profilemenu" : newFrm = New AxNxForms.AxProfileMenu
            Case "purchase" : newFrm = New AxNxForms.AxPurchase
            Case "purchasesummary" : newFrm = New AxNxForms.AxPurchaseSummary
            Case "quickbooking" : newFrm = New AxNxForms.AxQuickBooking
            Case "resbytime" : newFrm = New AxNxForms.AxResByTime
            Case "resource" : newFrm = New AxNxForms.AxResource
            Case "resourceplanner" : newFrm = New AxNxForms.AxResourcePlanner
            Case "resourceuse" : newFrm = New AxNxForms.AxResourceUse
            Case "retailitems" : newFrm = New AxNxForms.AxRetailItems
            Case "retaillocation" : newFrm = New AxNxForms.AxRetailLocation
            Case "rptaccounts" : newFrm = New AxNxForms.AxrptAccounts
            Case "rptaudits" : newFrm = New AxNxForms.AxrptAudits
            Case "rptbookinglist" : newFrm = New AxNxForms.AxrptBookingList
            Case "rptbookinglist_aj" : newFrm = New AxNxForms.AxrptBookingList_AJ
            Case "rptbookings" : newFrm = New AxNxForms.AxrptBookings
            Case "rptbookings_aj" : newFrm = New AxNxForms.AxrptBookings_AJ
            Case "rptbooksettle" : newFrm = New AxNxForms.AxrptBookSettle
            Case "rptcustomer" : newFrm = New AxNxForms.AxrptCustomer
            Case "rptcustomersummary" : newFrm = New AxNxForms.AxrptCustomerSummary
            Case "rptexport" : newFrm = New AxNxForms.AxrptExport
            Case "rptgst" : newFrm = New AxNxForms.AxrptGST
            Case "rptoperations" : newFrm = New AxNxForms.AxrptOperations
            Case "rptpaxlist" : newFrm = New AxNxForms.AxrptPaxList
            Case "rptrecon" : newFrm = New AxNxForms.AxrptRecon
            Case "rptresources" : newFrm = New AxNxForms.AxrptResources
            Case "rptsalesother" : newFrm = New AxNxForms.AxrptSalesOther
            Case "rptsalespos" : newFrm = New AxNxForms.AxrptSalesPOS
            Case "rptsalesstock" : newFrm = New AxNxForms.AxrptSalesSTOCK
            Case "rptsalessummary" : newFrm = New AxNxForms.AxrptSalesSummary
            Case "rptsectormanifests" : newFrm = New AxNxForms.AxrptSectorManifests
            Case "rptstock" : newFrm = New AxNxForms.AxrptStock
            Case "rptstockother" : newFrm = New AxNxForms.AxrptStockOther
            Case "rpttickets" : newFrm = New AxNxForms.AxrptTickets
            Case "rptticketsales" : newFrm = New AxNxForms.AxRptTicketSales
            Case "rptvouchers" : newFrm = New AxNxForms.AxRptVouchers
            Case "search" : newFrm = New AxNxForms.AxSearch
            Case "sector" : newFrm = New AxNxForms.AxSector
            Case "sectorprice" : newFrm = New AxNxForms.AxSectorPrice
            Case "service" : newFrm = New AxNxForms.AxService
            Case "serviceavail" : newFrm = New AxNxForms.AxServiceAvail
            Case "servicecalendar" : newFrm = New AxNxForms.AxServiceCalendar
            Case "serviceday" : newFrm = New AxNxForms.AxServiceDay
            Case "servicelocation" : newFrm = New AxNxForms.AxServiceLocation
            Case "servicestatus" : newFrm = New AxNxForms.AxServiceStatus
            Case "settingsall" : newFrm = New AxNxForms.AxSettingsAll
            Case "settingslocal" : newFrm = New AxNxForms.AxSettingsLocal
            Case "settingsweb" : newFrm = New AxNxForms.AxSettingsWeb
            Case "settleaccount" : newFrm = New AxNxForms.AxSettleAccount
            Case "settlecreditors" : newFrm = New AxNxForms.AxSettleCreditors
            Case "startupmonitor" : newFrm = New AxNxForms.AxStartupMonitor
            Case "stockledger" : newFrm = New AxNxForms.AxStockLedger
            Case "ticket" : newFrm = New AxNxForms.AxTicket
            Case "ticketpopup" : newFrm = New AxNxForms.AxTicketPopup
            Case "tourinfo" : newFrm = New AxNxForms.AxTourInfo
            Case "transactionlist" : newFrm = New AxNxForms.AxTransactionList
            Case "transfer" : newFrm = New AxNxForms.AxTransfer
            Case "transfersummary" : newFrm = New AxNxForms.AxTransferSummary
            Case "user" : newFrm = New AxNxForms.AxUser
            Case "webredirects" : newFrm = New AxNxForms.AxWebRedirects
            Case "emailer" : newFrm = New AxNxForms.AxEmailer
            ' Every other branch assigns newFrm, so this Else branch is the only way out of the
            ' Select without a control.
            Case Else
                Throw New ArgumentException(String.Format("The screen:'{0}' does not have a switch to display the form", ibisProgCode))
        End Select

        If Not newFrm Is Nothing Then
            ' With showAsMDIChild False the form gets Nothing as its parent and stands on its own
            ' instead of opening inside MdiParentForm.
            If showAsMDIChild Then
                vbFrm = New VbControlForm(newFrm, mClientLogic, screenKey, MdiParentForm)
            Else
                vbFrm = New VbControlForm(newFrm, mClientLogic, screenKey, Nothing)
            End If
            vbFrm.Visible = True

            ' The control is started with a key of the form "SysMenu#" plus the menu ID; for
            ' example, sysMenuID 42 gives "SysMenu#42".
            If autoExecute = True Then
                FormExecute(vbFrm, sysMenuID)
            End If
        End If
        newFrm = Nothing

        Return vbFrm
    End Function

    ''' <summary>
    ''' Only a VbControlForm that holds an embedded control receives the call; any other FormEx, or
    ''' Nothing, is ignored without an error.
    ''' </summary>
    Public Sub FormExecute(vbForm As GUI.FormEx, sysMenuID As Integer)
        Dim vbCtrlForm As VbControlForm

        vbCtrlForm = TryCast(vbForm, VbControlForm)
        If Not IsNothing(vbCtrlForm) AndAlso Not IsNothing(vbCtrlForm.EmbeddedControl) Then
            vbCtrlForm.EmbeddedControl.Execute("SysMenu#" & CStr(sysMenuID), "", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Same filtering as the menu overload, but the caller chooses the source screen and parameter
    ''' type. rParameters is taken ByRef and handed straight to Execute.
    ''' </summary>
    Public Sub FormExecute(ByVal pForm As GUI.FormEx, ByVal pSourceScreen As String, ByVal pParameterType As String, ByRef rParameters As Object)
        Dim vbCtrlForm As VbControlForm

        vbCtrlForm = TryCast(pForm, VbControlForm)
        If Not IsNothing(vbCtrlForm) AndAlso Not IsNothing(vbCtrlForm.EmbeddedControl) Then
            vbCtrlForm.EmbeddedControl.Execute(pSourceScreen, pParameterType, rParameters)
        End If
    End Sub

    ''' <summary>
    ''' Sends a data-change notice to the embedded control through DataSourceChanged, using the same
    ''' filter: anything that is not a VbControlForm with a control is ignored.
    ''' </summary>
    Public Sub NotifyListener(ByVal pForm As GUI.FormEx, ByVal pKey As String, ByVal pSourceScreen As String, ByRef pData As Object)
        Dim vbCtrlForm As VbControlForm

        vbCtrlForm = TryCast(pForm, VbControlForm)
        If Not IsNothing(vbCtrlForm) AndAlso Not IsNothing(vbCtrlForm.EmbeddedControl) Then
            vbCtrlForm.EmbeddedControl.DataSourceChanged(pKey, pSourceScreen, pData)
        End If
    End Sub

    ''' <summary>
    ''' propertyDefault is passed along with the name to ClientLogic.GetSystemSetting.
    ''' </summary>
    Public Function GetSystemSetting(ByVal propertyName As String, ByVal propertyDefault As String) As String
        GetSystemSetting = ClientLogic.GetSystemSetting(propertyName, propertyDefault)
    End Function

    ''' <summary>
    ''' Builds the list of users who have logged on in the last 14 days and works out whether each
    ''' one is online now.
    ''' </summary>
    Public Function MessagingUsers() As List(Of MessagingUser)
        Dim messagingUsersList As New List(Of MessagingUser)()
        Dim usersData As DeltaDB8.DataSet


        ' A call made while another is still running gets Nothing rather than an empty list, so
        ' callers must handle both results.
        If RetrievingMessagingUsers Then
            Return Nothing
        End If

        RetrievingMessagingUsers = True
        Try
            Dim sqlQry As String
            Dim lastLogOffDt As Date
            Dim lastLogOnDt As Date

            Dim svrCode As String = ClientLogic.UserSession.oServerCode

            ' The two branches differ only in how the cutoff date is written: a CONVERT with style
            ' 102 for non-legacy connections, and a #date# literal otherwise.
            If ClientLogic.DeltaEngine.NonLegacyConnection Then
                ' Counts only logon history rows after midnight 14 days ago with ErrorDescription
                ' equal to '.', and skips three fixed logon names. The latest logon and latest
                ' logoff are each taken separately per user code and public name.
                sqlQry = "SELECT sysUser.UserCode, sysUser.PublicName," & _
                        "Max(sysLogonHistory.LogOffTime) as LastLogOffTime, MAX(sysLogonHistory.LogonTime) as LastLoginTime " & _
                        " FROM sysUser INNER JOIN sysLogonHistory ON sysUser.sysUserID = sysLogonHistory.UserID " & _
                        " WHERE  sysLogonHistory.LogonTime > CONVERT(DATETIME,'" & Date.Now.Date.AddDays(-14).ToString("yyyy/M/d") & "', 102) AND ErrorDescription = '.' " & _
                        " AND sysUser.logonName NOT IN('Startup', 'fitweb','ibisweb') " & _
                        " GROUP BY sysUser.UserCode, sysUser.PublicName;"

            Else
                sqlQry = "SELECT sysUser.UserCode, sysUser.PublicName," & _
                        "Max(sysLogonHistory.LogOffTime) as LastLogOffTime, MAX(sysLogonHistory.LogonTime) as LastLoginTime " & _
                        " FROM sysUser INNER JOIN sysLogonHistory ON sysUser.sysUserID = sysLogonHistory.UserID " & _
                        " WHERE  sysLogonHistory.LogonTime > #" & Date.Now.Date.AddDays(-14).ToString("yyyy/M/d") & "# AND ErrorDescription = '.' " & _
                        " AND sysUser.logonName NOT IN('Startup', 'fitweb','ibisweb') " & _
                        " GROUP BY sysUser.UserCode, sysUser.PublicName;"
            End If

            usersData = General.GetQueryAsDataset(ClientLogic, sqlQry)

            Do Until usersData.EOF
                Dim messagingUser As New MessagingUser()
                ' When the latest logoff is missing or cannot be parsed, it is taken as midnight
                ' yesterday. For example, a user who logged on today at 09:00 and has no logoff
                ' then counts as online, because that logoff is earlier than the logon.
                If Not Date.TryParse(usersData.Field("LastLogOffTime").ToString(), lastLogOffDt) Then
                    lastLogOffDt = DateTime.Today.AddDays(-1)
                End If
                ' The WHERE clause keeps only rows whose LogonTime is greater than the cutoff, so
                ' each group has a non-null latest logon for this conversion.
                lastLogOnDt = CType(usersData.Field("LastLoginTime"), DateTime)
                ' The server code is also used as the display name, because no separate server
                ' name is read.
                messagingUser.SvrCode = svrCode
                messagingUser.SvrName = svrCode
                messagingUser.UserCode = CStr(usersData.Field("UserCode"))
                messagingUser.UserName = CStr(usersData.Field("PublicName"))
                ' A user counts as online only when the latest logon was today and the latest
                ' logoff is strictly earlier. Equal times, or a logon on an earlier day, count as
                ' offline.
                If lastLogOnDt.Date = Date.Now.Date Then
                    If lastLogOffDt >= lastLogOnDt Then
                        messagingUser.IsOnline = False
                    Else
                        messagingUser.IsOnline = True
                    End If
                Else
                    messagingUser.IsOnline = False
                End If

                messagingUsersList.Add(messagingUser)
                usersData.MoveNext()
            Loop
        Finally
            RetrievingMessagingUsers = False
        End Try
        Return messagingUsersList
    End Function

    ''' <summary>
    ''' The profile comes from the current session. The inner join returns only menu entries that
    ''' have a sysProfileMenu row for that profile, and the Allow column becomes MenuEnabled through
    ''' StringEx.ToBool.
    ''' </summary>
    Public Function MenuItemsForCurrentUser() As List(Of NxMenuItem)
        Dim menuItemList As New List(Of NxMenuItem)
        Dim menuItems As DeltaDB8.DataSet
        Dim ProfileID As Integer
        Dim sql As String

        ProfileID = ClientLogic.UserSession.oProfileID

        ' ProfileID is an Integer, so it can be formatted into the statement without quotes.
        sql = String.Format("SELECT  sysMenu.SysMenuID, sysMenu.ProgModule, sysMenu.ProgCode, sysMenu.MenuData, sysMenu.SpeedBar, sysMenu.HotKey, sysProfileMenu.Allow FROM sysMenu INNER JOIN sysProfileMenu ON sysMenu.SysMenuID = sysProfileMenu.SysMenuID WHERE sysProfileMenu.sysProfileID={0}", ProfileID)
        menuItems = General.GetQueryAsDataset(ClientLogic, sql)

        Do Until menuItems.EOF
            Dim menuItem As New NxMenuItem
            menuItem.SysMenuID = CInt(menuItems.Field("SysMenuID"))
            menuItem.ProgModule = CStr(menuItems.Field("ProgModule"))
            menuItem.ProgCode = CStr(menuItems.Field("ProgCode"))
            menuItem.MenuData = CStr(menuItems.Field("MenuData"))
            menuItem.HotKey = CStr(menuItems.Field("HotKey"))
            menuItem.MenuEnabled = StringEx.ToBool(menuItems.Field("Allow"))
            menuItemList.Add(menuItem)
            menuItems.MoveNext()
        Loop

        Return menuItemList
    End Function

    ''' <summary>
    ''' Gets the name of the user logged on
    ''' </summary>
    Public Function GetLogoName() As String
        ' oLogonName was filled from UserSessionData.LogonName by AppUserdataToVb6Data when the
        ' session was built.
        GetLogoName = ClientLogic.UserSession.oLogonName
    End Function

#End Region

#Region "Nx Service Specifics"

    ''' <summary>
    ''' The methods in this region add the current ClientLogic and pass their arguments unchanged to
    ''' General, Scheduler or Reporting. Each needs a completed logon initialisation.
    ''' </summary>
    Public Function NxGetProductList() As List(Of App.DataObjects.ProductCDO)
        Return General.GetProductList(ClientLogic)
    End Function

    Public Function NxGetServiceResourceList() As List(Of App.DataObjects.ResourceCDO)
        Return Scheduler.GetServiceResourceList(ClientLogic)
    End Function

    Public Function NxGetServiceResAvailList(forDate As DateTime, dayCount As Integer) As List(Of App.DataObjects.AvailableResourceCDO)
        Return Scheduler.GetServiceResAvailList(ClientLogic, forDate, dayCount)
    End Function

    Public Function NxDeleteServiceResAvail(forDate As DateTime, filterTxt As String, listOnly As Boolean) As List(Of String)
        Return Scheduler.DeleteServiceResAvail(ClientLogic, forDate, filterTxt, listOnly)
    End Function

    Public Function NxCopyServiceResAvail(sourceDate As DateTime, destinationDate As DateTime) As Integer
        Return Scheduler.CopyServiceResAvail(ClientLogic, sourceDate, destinationDate)
    End Function

    Public Function NxSetServiceResAvail(startDateTime As DateTime, endDateTime As DateTime, resourceID As Integer, noteTxt As String, resAvailKeysCSV As String) As Integer()
        Return Scheduler.SetServiceResAvail(ClientLogic, startDateTime, endDateTime, resourceID, noteTxt, resAvailKeysCSV)
    End Function

    Public Function NxGetServiceReservations(forDate As DateTime, dayCount As Integer) As List(Of App.DataObjects.ReservationCDO)
        Return Scheduler.GetServiceReservations(ClientLogic, forDate, dayCount)
    End Function

    Public Function NxSetServiceReservations(startDateTime As DateTime, endDateTime As DateTime, resourceID As Integer, TourBookID As Integer, reservationKeysCSV As String) As List(Of Integer)
        Return Scheduler.SetServiceReservations(ClientLogic, startDateTime, endDateTime, resourceID, TourBookID, reservationKeysCSV)
    End Function

    Public Function NxGetOptionAnalysisData(startDate As DateTime, endDate As DateTime) As List(Of View_OptionAnalysisRow)
        Return Reporting.GetOptionAnalysisData(ClientLogic, startDate, endDate)
    End Function

    Public Function NxGetSettingsReport(key As String) As List(Of SettingsReport)
        Return General.GetSettingsReport(ClientLogic, key)
    End Function

    ''' <summary>
    ''' AddFields builds the field layout from configString. Then, for each object, a new row is
    ''' added, and every field is filled from the object's property of the same name, read
    ''' late-bound with CallByName.
    ''' </summary>
    Public Function BuildDataset(configString As String, data As List(Of Object)) As Object
        Dim resultSet As New DeltaDB8.DataSet
        resultSet.AddFields(configString)

        ' Each object must expose a readable member named after every field, or CallByName throws
        ' MissingMemberException. An empty list gives a dataset with fields but no rows.
        For Each dataRow In data
            resultSet.AddNew()
            For i As Integer = 0 To resultSet.FieldCount - 1
                Dim keyFieldName As String = resultSet.FieldName(i)
                resultSet.Field(keyFieldName) = CallByName(dataRow, keyFieldName, CallType.Get)
            Next
        Next

        Return resultSet
    End Function

    ''' <summary>
    ''' Creates a dataset based on the config string, populates it with the data passed in and returns the rawData object
    ''' </summary>
    Public Function BuildDatasetRawData(configString As String, data As List(Of Object)) As Object
        Dim resultSet As DeltaDB8.DataSet
        ' BuildDataset returns Object, so the assignment converts the value back to
        ' DeltaDB8.DataSet to reach RawData.
        resultSet = BuildDataset(configString, data)
        Return resultSet.RawData
    End Function

#End Region

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Shutdown order: unwire, close the connection, close the DeltaEngine, release resources,
        ' log SHUTDOWN, and finally clear the reference through the property.
        If disposing Then
            ' ClientLogic is still Nothing if no logon initialisation ran, so disposing before
            ' logon skips all of the shutdown steps.
            If Not ClientLogic Is Nothing Then
                UnWireClientLogic()
                ClientLogic.CloseConnection(True)
                ClientLogic.CloseDeltaEngine()
                ClientLogic.ReleaseResources()
                ClientLogic.LogEvent("SHUTDOWN", Nothing, Nothing)
                ClientLogic = Nothing
            End If
        End If
        ' This runs on both paths, so the parent form reference is dropped even when disposing is
        ' False.
        mMdiParentForm = Nothing
    End Sub

#Region " IDisposable Support "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object once it has been disposed
        ' explicitly.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Re-raises the enable flag to this class's subscribers as ClientLogicInRequest, without
    ''' changing it.
    ''' </summary>
    Private Sub mClientLogic_SetEnable(ByVal pEnable As Boolean)
        RaiseEvent ClientLogicInRequest(pEnable)
    End Sub
End Class
