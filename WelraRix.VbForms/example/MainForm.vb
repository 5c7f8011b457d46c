''' <summary>
''' Plays the main application's part: opens the database (made from schema.sql and sample.sql when
''' the file is new), logs on and shows the user's NxForms menu in its MDI window.
''' Arguments: database file, logon name, password.
''' </summary>
Public Class MainForm
    Inherits Form
    Implements Components.Interfaces.IFormController

    Private ReadOnly mController As New Controller()
    Private ReadOnly mMenu As New MenuStrip()
    Private ReadOnly mStatus As New StatusStrip()

    ''' <summary>
    ''' Needs the database path, logon name and password in that order; with fewer than three
    ''' arguments it prints the usage and exits with code 2.
    ''' </summary>
    Public Shared Sub Main(ByVal args As String())
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: WelraRixVbFormsExample.exe databaseFile logonName password")
            Environment.Exit(2)
        End If
        ' Checked before Open, because opening a SQLite connection to a missing file creates that
        ' file, after which File.Exists would report it as existing.
        Dim isNew As Boolean = Not File.Exists(args(0))
        Using connection As New SqliteConnection("Data Source=" & args(0))
            connection.Open()
            If isNew Then
                Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
                ' Both scripts are read from the program's own folder, not the working directory,
                ' and run together as one batch only for a newly created file.
                Using command As New SqliteCommand(File.ReadAllText(Path.Combine(folder, "schema.sql")) & File.ReadAllText(Path.Combine(folder, "sample.sql")), connection)
                    command.ExecuteNonQuery()
                End Using
            End If
            Dim form As New MainForm()
            ' Settings are looked for in the folder of the database file; the form runs only after
            ' a successful logon, inside the Using, so the connection stays open until the form
            ' closes.
            If form.Logon(New SqlEngine(connection), args(1), args(2), Path.GetDirectoryName(Path.GetFullPath(args(0)))) Then Application.Run(form)
        End Using
    End Sub

    Public Sub New()
        IsMdiContainer = True
        Text = "WelraRix"
        Size = New Drawing.Size(800, 600)
        MainMenuStrip = mMenu
        Controls.Add(mMenu)
        Controls.Add(mStatus)
        mController.MdiParentForm = Me
    End Sub

    Private Function Logon(ByVal engine As SqlEngine, ByVal logonName As String, ByVal password As String, ByVal settingsPath As String) As Boolean
        Dim user As UserSessionData = Nothing
        ' An empty message means success and fills user; any other text is the reason the logon
        ' failed, shown on the console and in a message box.
        Dim logonMessage As String = mController.LogonSqlDirect(engine, logonName, password, user)
        If logonMessage <> "" Then
            Console.WriteLine("Logon: " & logonMessage)
            MessageBox.Show(logonMessage, "Logon")
            Return False
        End If
        mController.LogonInitialiseSqlDirect(Me, "WELRA", engine, user, settingsPath, settingsPath)
        Text = "WelraRix - " & mController.GetLogoName()

        For Each item As NxMenuItem In mController.MenuItemsForCurrentUser()
            Dim menuItem As NxMenuItem = item
            ' The lambda captures menuItem, a local declared on each pass, so each menu entry
            ' opens its own screen.
            mMenu.Items.Add(New ToolStripMenuItem(item.MenuData, Nothing, Sub() mController.ShowForm(menuItem.MenuData, menuItem.ProgCode, menuItem.SysMenuID)) With {.Enabled = item.MenuEnabled})
        Next
        Dim online As IEnumerable(Of String) = From messagingUser In mController.MessagingUsers() Where messagingUser.IsOnline Select messagingUser.UserName
        mStatus.Items.Add("Online: " & String.Join(", ", online))
        Return True
    End Function

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        mController.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

End Class
