Imports System.Text.RegularExpressions

Namespace TORBELIO.Terminal.TerminalData

    ''' <summary>
    ''' Handles the Terminal Sql commands
    ''' </summary>
    ''' <remarks>When Connection.ConnectStringIsWebService is set, the commands run through the
    ''' TermSqlService at the connection string's URL.</remarks>
    Public Class DataHandler
        Implements IDataHandler
        Implements IDisposable
        ''' <summary>
        ''' holds the prarameter
        ''' </summary>
        ''' <remarks></remarks>
        Private _Prarameter As Dictionary(Of String, Object)

#Region "Constructor"
        ''' <summary>
        ''' Initializes a new instance of the DataHandler class.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            _CommandType = Data.CommandType.StoredProcedure
            _CommandText = ""
            _Prarameter = New Dictionary(Of String, Object)()
        End Sub

#End Region 'Constructor

#Region "Public Properties"
        Private _CommandType As CommandType
        Private _CommandTypeSet As Boolean
        Private _CommandText As String

        ''' <summary>
        '''     Returns or Sets the CommandType
        ''' </summary>
        ''' <remarks>Unless set, a bare name is a stored procedure and anything else is text.</remarks>
        Public Property CommandType() As CommandType Implements IDataHandler.CommandType
            Get
                If Not _CommandTypeSet AndAlso Regex.IsMatch(Trim(_CommandText), "[\s;()']") Then Return Data.CommandType.Text
                Return _CommandType
            End Get
            Set(ByVal value As CommandType)
                _CommandType = value
                _CommandTypeSet = True
            End Set
        End Property
        ''' <summary>
        '''     Returns or Sets the CommandText
        ''' </summary>
        ''' <remarks></remarks>
        Public Property CommandText() As String Implements IDataHandler.CommandText
            Get
                Return _CommandText
            End Get
            Set(ByVal value As String)
                _CommandText = value
            End Set
        End Property
        ''' <summary>
        '''     Gets the Prarameter
        ''' </summary>
        ''' <remarks>Keys come as @x, x or :x; all are sent as @x.</remarks>
        Public ReadOnly Property Prarameter() As Dictionary(Of String, Object) Implements IDataHandler.Prarameter
            Get
                Return _Prarameter
            End Get
        End Property

#End Region 'Public Properties

#Region "Public Methods"
        ''' <summary>
        ''' Executes a Sql Command with Reader
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteReader() As DataTable Implements IDataHandler.ExecuteReader
            Dim myResult As New DataTable("DATA")
            Dim pCMD As System.Data.SqlClient.SqlCommand = Nothing
            Dim pConnection As System.Data.SqlClient.SqlConnection = Nothing
            Dim prdrOn As System.Data.IDataReader = Nothing
            Try
                If Not (String.IsNullOrEmpty(Me.CommandText)) Then
                    If Connection.ConnectStringIsWebService Then
                        Using ws As RemoteTermData.TermSqlService = CreateService()
                            Return ws.ExecuteReader(Connection.AccessKey, SqlText(), CInt(Me.CommandType), ParameterNames(), _Prarameter.Values.ToArray())
                        End Using
                    End If
                    If pConnection Is Nothing Then
                        'Try Standart Connection
                        Try
                            'Set Connecttimeout
                            Dim cs As New SqlClient.SqlConnectionStringBuilder(Connection.DefaultConnectionString)
                            cs.ConnectTimeout = Connection.DefaultConnectTimeOut
                            pConnection = New SqlClient.SqlConnection(cs.ToString())
                            pConnection.Open()
                        Catch SQLEx As SqlClient.SqlException
                            If Not (pConnection Is Nothing) Then
                                pConnection.Dispose()
                                pConnection = Nothing
                            End If
                            If Not String.IsNullOrEmpty(Connection.AlternateConnectionString) Then
                                pConnection = New SqlClient.SqlConnection(Connection.AlternateConnectionString)
                                pConnection.Open()
                            End If
                        End Try
                    End If
                    If Not pConnection Is Nothing Then
                        If pConnection.State = ConnectionState.Open Then
                            pCMD = New SqlClient.SqlCommand(
                                SqlText(), pConnection)
                            pCMD.CommandType = Me.CommandType
                            'Add the Prarameters
                            For Each prm As String In Me._Prarameter.Keys
                                pCMD.Parameters.AddWithValue("@" & prm.TrimStart("@"c, ":"c), Me._Prarameter(prm))
                            Next
                            'Execute the command
                            prdrOn = pCMD.ExecuteReader()
                            If Not (prdrOn Is Nothing) Then
                                myResult.Load(prdrOn)
                            End If
                        End If
                    End If
                End If

            Finally
                'Close all open connections
                If Not prdrOn Is Nothing Then
                    prdrOn.Close()
                    prdrOn.Dispose()
                    prdrOn = Nothing
                End If
                If Not pCMD Is Nothing Then
                    pCMD.Dispose()
                    pCMD = Nothing
                End If
                If Not pConnection Is Nothing Then
                    pConnection.Close()
                    pConnection.Dispose()
                    pConnection = Nothing
                End If
            End Try
            Return myResult
        End Function
        ''' <summary>
        ''' Executes a Sql Command with nquerry
        ''' </summary>
        ''' <remarks></remarks>
        Public Function ExecuteNonQuery() As Integer Implements IDataHandler.ExecuteNonQuery
            Dim myReturnvalue As Integer = 0
            Dim pCMD As System.Data.SqlClient.SqlCommand = Nothing
            Dim pConnection As System.Data.SqlClient.SqlConnection = Nothing
            Try
                If Not (String.IsNullOrEmpty(Me.CommandText)) Then

                    If Connection.ConnectStringIsWebService Then
                        Using ws As RemoteTermData.TermSqlService = CreateService()
                            Return ws.ExecuteNonQuery(Connection.AccessKey, SqlText(), CInt(Me.CommandType), ParameterNames(), _Prarameter.Values.ToArray())
                        End Using
                    End If
                    If pConnection Is Nothing Then
                        'Try Standart Connection
                        Try
                            'Set Connecttimeout
                            Dim cs As New SqlClient.SqlConnectionStringBuilder(Connection.DefaultConnectionString)
                            cs.ConnectTimeout = Connection.DefaultConnectTimeOut
                            pConnection = New SqlClient.SqlConnection(cs.ToString())
                            pConnection.Open()
                        Catch SQLEx As SqlClient.SqlException
                            If Not (pConnection Is Nothing) Then
                                pConnection.Dispose()
                                pConnection = Nothing
                            End If
                            If Not String.IsNullOrEmpty(Connection.AlternateConnectionString) Then
                                pConnection = New SqlClient.SqlConnection(Connection.AlternateConnectionString)
                                pConnection.Open()
                            End If
                        End Try
                    End If
                    If Not pConnection Is Nothing Then
                        If pConnection.State = ConnectionState.Open Then
                            pCMD = New SqlClient.SqlCommand(
                                SqlText(), pConnection)
                            pCMD.CommandType = Me.CommandType
                            'Add the Prarameters
                            For Each prm As String In Me._Prarameter.Keys
                                pCMD.Parameters.AddWithValue("@" & prm.TrimStart("@"c, ":"c), Me._Prarameter(prm))
                            Next

                            'Execute the command
                            myReturnvalue = pCMD.ExecuteNonQuery()
                        End If
                    End If
                End If
            Finally
                'Close all open connections
                If Not pCMD Is Nothing Then
                    pCMD.Dispose()
                    pCMD = Nothing
                End If
                If Not pConnection Is Nothing Then
                    pConnection.Close()
                    pConnection.Dispose()
                    pConnection = Nothing
                End If
            End Try
            Return myReturnvalue
        End Function

        ''' <summary>
        ''' Executes a Sql Command with scalar
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteScalar() As Object Implements IDataHandler.ExecuteScalar
            Dim myReturnValue As Object = Nothing
            Dim pCMD As System.Data.SqlClient.SqlCommand = Nothing
            Dim pConnection As System.Data.SqlClient.SqlConnection = Nothing
            Try
                If Not (String.IsNullOrEmpty(Me.CommandText)) Then

                    If Connection.ConnectStringIsWebService Then
                        Using ws As RemoteTermData.TermSqlService = CreateService()
                            Return ws.ExecuteScalar(Connection.AccessKey, SqlText(), CInt(Me.CommandType), ParameterNames(), _Prarameter.Values.ToArray())
                        End Using
                    End If
                    If pConnection Is Nothing Then
                        'Try Standart Connection
                        Try
                            'Set Connecttimeout
                            Dim cs As New SqlClient.SqlConnectionStringBuilder(Connection.DefaultConnectionString)
                            cs.ConnectTimeout = Connection.DefaultConnectTimeOut
                            pConnection = New SqlClient.SqlConnection(cs.ToString())
                            pConnection.Open()
                        Catch SQLEx As SqlClient.SqlException
                            If Not (pConnection Is Nothing) Then
                                pConnection.Dispose()
                                pConnection = Nothing
                            End If
                            If Not String.IsNullOrEmpty(Connection.AlternateConnectionString) Then
                                pConnection = New SqlClient.SqlConnection(Connection.AlternateConnectionString)
                                pConnection.Open()
                            End If
                        End Try
                    End If
                    If Not pConnection Is Nothing Then
                        If pConnection.State = ConnectionState.Open Then
                            pCMD = New SqlClient.SqlCommand(
                                SqlText(), pConnection)
                            pCMD.CommandType = Me.CommandType
                            'Add the Prarameters
                            For Each prm As String In Me._Prarameter.Keys
                                pCMD.Parameters.AddWithValue("@" & prm.TrimStart("@"c, ":"c), Me._Prarameter(prm))
                            Next

                            'Execute the command
                            myReturnValue = pCMD.ExecuteScalar()
                        End If
                    End If
                End If

            Finally
                'Close all open connections
                If Not pCMD Is Nothing Then
                    pCMD.Dispose()
                    pCMD = Nothing
                End If
                If Not pConnection Is Nothing Then
                    pConnection.Close()
                    pConnection.Dispose()
                    pConnection = Nothing
                End If
            End Try
            Return myReturnValue
        End Function


#End Region 'Public Methods

#Region "Private Methods"
        ''' <summary>
        ''' The CommandText with its :x placeholders read as @x
        ''' </summary>
        ''' <remarks></remarks>
        Private Function SqlText() As String
            Dim myText As String = Me.CommandText
            For Each prm As String In Me._Prarameter.Keys
                If prm.StartsWith(":") Then
                    myText = Regex.Replace(myText, Regex.Escape(prm) & "\b", "@" & prm.Substring(1))
                End If
            Next
            Return myText
        End Function
        ''' <summary>
        ''' The parameter names as they are sent, @x
        ''' </summary>
        ''' <remarks></remarks>
        Private Function ParameterNames() As String()
            Return Me._Prarameter.Keys.Select(Function(prm) "@" & prm.TrimStart("@"c, ":"c)).ToArray()
        End Function
        ''' <summary>
        ''' The TermSqlService at the connection string's URL
        ''' </summary>
        ''' <remarks></remarks>
        Private Function CreateService() As RemoteTermData.TermSqlService
            Dim ws As New RemoteTermData.TermSqlService()
            If Not String.IsNullOrEmpty(Connection.DefaultConnectionString) Then ws.Url = Connection.DefaultConnectionString
            Return ws
        End Function
#End Region 'Private Methods

#Region "IDisposable Support "
        ' IDisposable
        Private disposedValue As Boolean

        ''' <summary>
        ''' Disposes object
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Dispose other managed resources.
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
