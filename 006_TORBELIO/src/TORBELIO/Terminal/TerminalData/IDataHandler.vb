' Describes a database command: callers set its text, type and named parameters, then run it for a
' row count, a table or one value.
Namespace TORBELIO.Terminal.TerminalData

    Public Interface IDataHandler
        Property CommandText() As String
        Property CommandType() As CommandType
        Function ExecuteNonQuery() As Integer
        Function ExecuteReader() As DataTable
        Function ExecuteScalar() As Object
        ReadOnly Property Prarameter() As Generic.Dictionary(Of String, Object)
    End Interface


End Namespace
