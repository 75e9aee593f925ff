Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace TORBELIO.Terminal.TerminalData

    ''' <summary>
    ''' Handles the Terminal Sql commands against the database that Connection names: SqlClient
    ''' with the alternate connection as fallback, or, when Connection.ConnectStringIsWebService is
    ''' set, the TermSqlService at the connection string's URL.
    ''' </summary>
    Public Class DataHandler
        Implements IDataHandler
        Implements IDisposable

        Private _Prarameter As New Dictionary(Of String, Object)()
        Private _CommandType As CommandType
        Private _CommandTypeSet As Boolean = False
        Private _CommandText As String = ""

        ''' <summary>
        ''' Unless set, a bare name (one word, e.g. spGetUserServerLogon2) is a stored procedure
        ''' and anything else is SQL text.
        ''' </summary>
        Public Property CommandType() As CommandType Implements IDataHandler.CommandType
            Get
                If _CommandTypeSet Then Return _CommandType
                If Not String.IsNullOrEmpty(_CommandText) AndAlso Regex.IsMatch(_CommandText.Trim(), "^[^\s;()']+$") Then
                    Return Data.CommandType.StoredProcedure
                End If
                Return Data.CommandType.Text
            End Get
            Set(ByVal value As CommandType)
                _CommandType = value
                _CommandTypeSet = True
            End Set
        End Property

        Public Property CommandText() As String Implements IDataHandler.CommandText
            Get
                Return _CommandText
            End Get
            Set(ByVal value As String)
                _CommandText = value
            End Set
        End Property

        ''' <summary>
        ''' Keys come as @x, x or :x; all are sent as @x, and :x placeholders in the text are read
        ''' as @x.
        ''' </summary>
        Public ReadOnly Property Prarameter() As Dictionary(Of String, Object) Implements IDataHandler.Prarameter
            Get
                Return _Prarameter
            End Get
        End Property

        Private Function SqlText() As String
            Dim text As String = _CommandText
            For Each key As String In _Prarameter.Keys
                If key.StartsWith(":") Then
                    text = Regex.Replace(text, Regex.Escape(key) & "\b", "@" & key.Substring(1))
                End If
            Next
            Return text
        End Function

        Private Function ParameterNames() As String()
            Return _Prarameter.Keys.Select(Function(k) "@" & k.TrimStart("@"c, ":"c)).ToArray()
        End Function

        Private Function CreateService() As RemoteTermData.TermSqlService
            Dim ws As New RemoteTermData.TermSqlService()
            If Not String.IsNullOrEmpty(Connection.DefaultConnectionString) Then ws.Url = Connection.DefaultConnectionString
            Return ws
        End Function

        ''' <summary>
        ''' Opens the default connection; when that fails, the alternate one. Returns Nothing when
        ''' the default fails and there is no alternate.
        ''' </summary>
        Private Function OpenCommand() As SqlCommand
            Dim pConnection As SqlConnection = Nothing
            Try
                Dim cs As New SqlConnectionStringBuilder(Connection.DefaultConnectionString)
                cs.ConnectTimeout = Connection.DefaultConnectTimeOut
                pConnection = New SqlConnection(cs.ToString())
                pConnection.Open()
            Catch SQLEx As SqlException
                pConnection.Dispose()
                pConnection = Nothing
                If Not String.IsNullOrEmpty(Connection.AlternateConnectionString) Then
                    pConnection = New SqlConnection(Connection.AlternateConnectionString)
                    pConnection.Open()
                End If
            End Try
            If pConnection Is Nothing Then Return Nothing
            Dim pCMD As New SqlCommand(SqlText(), pConnection)
            pCMD.CommandType = Me.CommandType
            Dim names() As String = ParameterNames()
            Dim i As Integer = 0
            For Each value As Object In _Prarameter.Values
                pCMD.Parameters.AddWithValue(names(i), value)
                i += 1
            Next
            Return pCMD
        End Function

        Private Shared Sub CloseCommand(ByVal pCMD As SqlCommand)
            If pCMD Is Nothing Then Return
            pCMD.Connection.Close()
            pCMD.Connection.Dispose()
            pCMD.Dispose()
        End Sub

        ''' <summary>
        ''' Returns the first result set (for INSERT ...; SELECT SCOPE_IDENTITY() the SELECT);
        ''' an empty table when there is no command or no connection.
        ''' </summary>
        Public Function ExecuteReader() As DataTable Implements IDataHandler.ExecuteReader
            Dim myResult As New DataTable("DATA")
            If String.IsNullOrEmpty(Me.CommandText) Then Return myResult
            If Connection.ConnectStringIsWebService Then
                Using ws As RemoteTermData.TermSqlService = CreateService()
                    Return ws.ExecuteReader(Connection.AccessKey, SqlText(), CInt(Me.CommandType), ParameterNames(), _Prarameter.Values.ToArray())
                End Using
            End If
            Dim pCMD As SqlCommand = OpenCommand()
            Try
                If pCMD IsNot Nothing Then
                    Using prdrOn As IDataReader = pCMD.ExecuteReader()
                        myResult.Load(prdrOn)
                    End Using
                End If
            Finally
                CloseCommand(pCMD)
            End Try
            Return myResult
        End Function

        Public Function ExecuteNonQuery() As Integer Implements IDataHandler.ExecuteNonQuery
            If String.IsNullOrEmpty(Me.CommandText) Then Return 0
            If Connection.ConnectStringIsWebService Then
                Using ws As RemoteTermData.TermSqlService = CreateService()
                    Return ws.ExecuteNonQuery(Connection.AccessKey, SqlText(), CInt(Me.CommandType), ParameterNames(), _Prarameter.Values.ToArray())
                End Using
            End If
            Dim pCMD As SqlCommand = OpenCommand()
            Try
                If pCMD IsNot Nothing Then Return pCMD.ExecuteNonQuery()
            Finally
                CloseCommand(pCMD)
            End Try
            Return 0
        End Function

        Public Function ExecuteScalar() As Object Implements IDataHandler.ExecuteScalar
            If String.IsNullOrEmpty(Me.CommandText) Then Return Nothing
            If Connection.ConnectStringIsWebService Then
                Using ws As RemoteTermData.TermSqlService = CreateService()
                    Return ws.ExecuteScalar(Connection.AccessKey, SqlText(), CInt(Me.CommandType), ParameterNames(), _Prarameter.Values.ToArray())
                End Using
            End If
            Dim pCMD As SqlCommand = OpenCommand()
            Try
                If pCMD IsNot Nothing Then Return pCMD.ExecuteScalar()
            Finally
                CloseCommand(pCMD)
            End Try
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Prarameter.Clear()
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
