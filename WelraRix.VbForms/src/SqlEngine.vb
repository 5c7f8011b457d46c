''' <summary>Runs SQL on the database connection it is made over.</summary>
Public Class SqlEngine
    Private ReadOnly mConnection As DbConnection

    ''' <summary>
    ''' Keeps the caller's connection; the class has no Dispose, so closing it stays with the
    ''' caller, as Main does with its Using.
    ''' </summary>
    Public Sub New(ByVal pConnection As DbConnection)
        mConnection = pConnection
    End Sub

    Public ReadOnly Property Connection As DbConnection
        Get
            Return mConnection
        End Get
    End Property

    Public Function NewDataObj(ByVal pSql As String, ByVal pUpdatable As Boolean) As SqlData
        If mConnection.State <> ConnectionState.Open Then mConnection.Open()
        Using command As DbCommand = mConnection.CreateCommand()
            command.CommandText = pSql
            ' All rows are copied into SqlData before the reader and command are disposed, so the
            ' result can be read after they are gone.
            Using reader As DbDataReader = command.ExecuteReader()
                Return New SqlData(reader)
            End Using
        End Using
    End Function
End Class

''' <summary>The rows that a query returned.</summary>
Public Class SqlData
    Private ReadOnly mRows As New List(Of Dictionary(Of String, Object))

    Friend Sub New(ByVal reader As IDataReader)
        Do While reader.Read()
            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To reader.FieldCount - 1
                ' Names are compared without case, and a later column with the same name
                ' overwrites an earlier one in the row.
                row(reader.GetName(i)) = reader.GetValue(i)
            Next
            mRows.Add(row)
        Loop
    End Sub

    Public ReadOnly Property RowCount As Integer
        Get
            Return mRows.Count
        End Get
    End Property

    ''' <summary>The value of the field in the first row.</summary>
    Public ReadOnly Property Field(ByVal pName As String) As Object
        Get
            ' Only the first row is read; an empty result makes the list index throw, and an
            ' unknown name throws from the dictionary.
            Return mRows(0)(pName)
        End Get
    End Property
End Class
