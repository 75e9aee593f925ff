Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Data

''' <summary>
''' TermSqlService 的摘要说明
''' </summary>
<WebService([Namespace]:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<System.ComponentModel.ToolboxItem(False)>
Partial Public Class TermSqlService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Exposes three web methods that run caller-supplied SQL text or stored procedures through a
    ''' SqlHelper and return a DataTable, an affected-row count or a single value. Each call creates
    ''' its own SqlHelper, checks the key with IsTaskDataServiceKey, then sets the command text,
    ''' type and named parameters before executing. A rejected key or empty SqlText yields Nothing
    ''' or 0 rather than an error, while any exception is written to Trace and rethrown to the
    ''' client.
    ''' </summary>
    Shared Private log4netKey As Guid = New Guid("D5DC9FC6-402F-47D6-ABFE-665332680A3C")

    <WebMethod>
    Public Function ExecuteReader(Key As Guid, SqlText As String, SqlType As Integer, PraNames As String(), PraValues As Object()) As DataTable
        Using sql As SqlHelper = New SqlHelper


            Try

                If Not IsTaskDataServiceKey(Key) Then Return Nothing
                If String.IsNullOrEmpty(SqlText) Then Return Nothing

                sql.CommandText = SqlText
                ' SqlType is cast to CommandType without a range check, so the caller sends the
                ' enum's number, for example 1 for Text or 4 for StoredProcedure.
                sql.CommandType = CType(SqlType, CommandType)

                Dim i As Integer

                ' PraValues is read with the same index, so it needs at least as many elements as
                ' PraNames; a Nothing PraNames array throws here and is traced and rethrown. Names
                ' {"@id",""} with values {5,7} add only @id = 5.
                For i = 0 To PraNames.Length - 1
                    If String.IsNullOrEmpty(PraNames(i)) = False AndAlso PraValues(i) IsNot Nothing Then
                        '将不为空的参数添加到参数集合中
                        sql.SqlParameters(PraNames(i)) = PraValues(i)
                    End If
                Next

                Dim ret As DataTable = Nothing

                ret = sql.ExecuteReader

                If ret IsNot Nothing Then

                    ' Copy returns a new DataTable with the same schema and rows.
                    Return ret.Copy
                End If

                Return Nothing

            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(":" & ex.ToString)
                ' Throw without an argument keeps the original stack trace.
                Throw
            Finally

            End Try

            Return Nothing
        End Using
    End Function

    <WebMethod()> _
   Public Function ExecuteNonQuery(Key As Guid, SqlText As String, SqlType As Integer, PraNames As String(), PraValues As Object()) As Integer
        Using sql As SqlHelper = New SqlHelper

            Try
                ' Zero is returned for a rejected key or empty text, the same value as a statement
                ' affecting no rows.
                If Not IsTaskDataServiceKey(Key) Then Return 0
                If String.IsNullOrEmpty(SqlText) Then Return 0

                sql.CommandText = SqlText
                sql.CommandType = CType(SqlType, CommandType)

                Dim i As Integer

                For i = 0 To PraNames.Length - 1
                    If String.IsNullOrEmpty(PraNames(i)) = False AndAlso _
                        PraValues(i) IsNot Nothing Then
                        '将不为空的参数添加到参数集合中
                        sql.SqlParameters(PraNames(i)) = PraValues(i)
                    End If
                Next

                Return sql.ExecuteNonQuery
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(":" & ex.ToString)
                Throw
            Finally

            End Try

            Return 0
        End Using
    End Function


    <WebMethod()> _
    Public Function ExecuteScalar(Key As Guid, SqlText As String, SqlType As Integer, PraNames As String(), PraValues As Object()) As Object
        Using sql As SqlHelper = New SqlHelper

            Try
                ' Unlike the other two methods, the key check wraps the work, so a rejected key
                ' falls through to the Nothing at the end.
                If IsTaskDataServiceKey(Key) Then

                    If String.IsNullOrEmpty(SqlText) Then Return Nothing

                    sql.CommandText = SqlText
                    sql.CommandType = CType(SqlType, CommandType)

                    Dim i As Integer

                    For i = 0 To PraNames.Length - 1
                        If String.IsNullOrEmpty(PraNames(i)) = False AndAlso PraValues(i) IsNot Nothing Then
                            '将不为空的参数添加到参数集合中
                            sql.SqlParameters(PraNames(i)) = PraValues(i)
                        End If
                    Next

                    Return sql.ExecuteScalar

                End If


            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(":" & ex.ToString)
                Throw
            Finally

            End Try

            Return Nothing
        End Using
    End Function

End Class
