Namespace GUI

    ''' <summary>The base of the forms that Controller opens.</summary>
    Public Class FormEx
        Inherits Form
    End Class

End Namespace
