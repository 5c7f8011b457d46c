''' <summary>
''' Hosts one NxForms screen, filling the form, as an MDI child of the parent when one is given.
''' </summary>
Public Class VbControlForm
    Inherits GUI.FormEx

    Private ReadOnly mEmbeddedControl As Control

    Public Sub New(ByVal pScreenControl As Control, ByVal pClientLogic As NxForms.ClientLogic, ByVal pScreenKey As String, ByVal pMdiParent As Form)
        mEmbeddedControl = pScreenControl
        Text = pScreenKey
        pScreenControl.Dock = DockStyle.Fill
        Controls.Add(pScreenControl)
        EmbeddedControl.ClientLogic = pClientLogic
        EmbeddedControl.ScreenKey = pScreenKey
        If pMdiParent IsNot Nothing Then MdiParent = pMdiParent
    End Sub

    ''' <summary>The hosted screen, late-bound so that the screen's own Execute and DataSourceChanged are reached.</summary>
    Public ReadOnly Property EmbeddedControl As Object
        Get
            Return mEmbeddedControl
        End Get
    End Property

End Class
