' Stand-in for the DeltaDB8 data set of the NxForms host program (VB6, can't be had here): rows held
' in memory, read and written field by field at a current position.
Namespace DeltaDB8

    Public Class DataSet
        Private ReadOnly mTable As New DataTable()
        Private mPosition As Integer

        Public Sub New()
        End Sub

        Friend Sub New(ByVal reader As IDataReader)
            For i As Integer = 0 To reader.FieldCount - 1
                mTable.Columns.Add(reader.GetName(i), GetType(Object))
            Next
            Dim values(reader.FieldCount - 1) As Object
            Do While reader.Read()
                reader.GetValues(values)
                mTable.Rows.Add(values)
            Loop
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return mPosition >= mTable.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            mPosition += 1
        End Sub

        Public Property Field(ByVal pName As String) As Object
            Get
                Return mTable.Rows(mPosition)(pName)
            End Get
            Set(ByVal value As Object)
                mTable.Rows(mPosition)(pName) = If(value, DBNull.Value)
            End Set
        End Property

        Public Sub AddFields(ByVal pFieldNames As String)
            For Each fieldName As String In pFieldNames.Split(","c)
                mTable.Columns.Add(fieldName.Trim(), GetType(Object))
            Next
        End Sub

        Public Sub AddNew()
            mTable.Rows.Add(mTable.NewRow())
            mPosition = mTable.Rows.Count - 1
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return mTable.Columns.Count
            End Get
        End Property

        Public ReadOnly Property FieldName(ByVal pIndex As Integer) As String
            Get
                Return mTable.Columns(pIndex).ColumnName
            End Get
        End Property

        ''' <summary>The rows' values, one array of field values a row.</summary>
        Public ReadOnly Property RawData As Object
            Get
                Return mTable.Rows.Cast(Of DataRow)().Select(Function(row) row.ItemArray).ToArray()
            End Get
        End Property
    End Class

End Namespace
