' Declares the database access contract for plug-ins: command type and text, a named parameter
' dictionary, and execute methods returning a table, row count or single value.
Imports System.Data

Namespace TORBELIO.IAM.ServicePlugin.Interfaces
    Public Interface IDataBaseAccess
        Property CommandType() As CommandType
        Property CommandText() As String
        ''' <summary>
        ''' Read-only, so callers fill the returned dictionary rather than assign a new one.
        ''' </summary>
        ReadOnly Property Prarameter() As Dictionary(Of String, Object)
        Function ExecuteReader() As DataTable
        Function ExecuteNonQuery() As Integer
        Function ExecuteScalar() As Object
        Function DBObjectExists(ByVal ObjectName As String, ByVal ObjectType As String) As Boolean
        Function DBFieldExists(ByVal TableName As String, ByVal FieldName As String) As Boolean
    End Interface
End Namespace
