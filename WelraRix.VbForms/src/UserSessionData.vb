''' <summary>The logged-on user, as the main application knows them.</summary>
Public Class UserSessionData
    ''' <summary>
    ''' Filled by Controller.LogonSqlDirect; the tests read LogonName, FullName, UserID, ProfileID
    ''' and UserCode after a successful logon.
    ''' </summary>
    Public Property LogonName As String
    Public Property FullName As String
    Public Property ProfileID As Integer
    Public Property ProfileName As String
    Public Property UserID As Integer
    Public Property UserCode As String
    Public Property UserPIN As String
    Public Property CompanyName As String
End Class

''' <summary>
''' One summed line of Controller.GetBookItems: Units and GrossValue are totals per product option
''' and agent.
''' </summary>
Public Class BookingItem
    Public Property SystemName As String
    Public Property Product As String
    Public Property ProductGroup As String
    Public Property ItemName As String
    Public Property Units As Integer
    Public Property GrossValue As Decimal
    Public Property Agent As String
    Public Property AgentGroup As String
End Class

''' <summary>
''' Returned by Controller.MessagingUsers; MainForm lists the UserName of those with IsOnline in its
''' status bar.
''' </summary>
Public Class MessagingUser
    Public Property SvrCode As String
    Public Property SvrName As String
    Public Property UserCode As String
    Public Property UserName As String
    Public Property IsOnline As Boolean
End Class

''' <summary>
''' MainForm shows MenuData as the caption, uses MenuEnabled for the entry's state and passes
''' MenuData, ProgCode and SysMenuID to ShowForm.
''' </summary>
Public Class NxMenuItem
    Public Property SysMenuID As Integer
    Public Property ProgModule As String
    Public Property ProgCode As String
    Public Property MenuData As String
    Public Property HotKey As String
    Public Property MenuEnabled As Boolean
End Class
