' Stand-in for the connection to the Nx server, which can't be had here: it is made over a database
' connection on this machine and exposes it for the DeltaEngine to query.
Namespace WelraRix.VB.Comms

    Public Class NxEngine
        Private ReadOnly mConnection As DbConnection

        Public Sub New(ByVal connection As DbConnection)
            mConnection = connection
        End Sub

        Public ReadOnly Property Connection As DbConnection
            Get
                Return mConnection
            End Get
        End Property
    End Class

End Namespace
