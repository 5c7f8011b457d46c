Partial Public Class Controller

    ''' <summary>
    ''' Attaches the SetEnable handler only when client logic exists; UnWireClientLogic removes the
    ''' same handler, so the two must stay paired.
    ''' </summary>
    Private Sub WireClientLogic()
        If mClientLogic Is Nothing Then Return
        AddHandler mClientLogic.SetEnable, AddressOf mClientLogic_SetEnable
    End Sub

    Private Sub UnWireClientLogic()
        If mClientLogic Is Nothing Then Return
        RemoveHandler mClientLogic.SetEnable, AddressOf mClientLogic_SetEnable
    End Sub

End Class
