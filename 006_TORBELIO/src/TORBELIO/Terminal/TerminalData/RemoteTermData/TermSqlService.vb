' Client proxy for a SOAP web service that runs SQL remotely through three operations:
' ExecuteReader returns a DataTable, ExecuteNonQuery returns an Integer and ExecuteScalar returns
' an untyped Object. Each operation takes the same five arguments (a Guid key, the SQL text, an
' integer type and parallel arrays of parameter names and values). Each can be called as a
' blocking call through Invoke, or through InvokeAsync, whose completion callback raises the
' matching event. The Url and UseDefaultCredentials properties share one flag, which decides
' whether moving away from a local endpoint switches default credentials off.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace TORBELIO.Terminal.TerminalData.RemoteTermData
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="TermSqlServiceSoap", [Namespace]:="http://tempuri.org/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Object()))>  _
    Public Class TermSqlService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegates are created on the first async call of each operation and then
        ''' reused, so each field holds at most one delegate for the proxy's lifetime.
        ''' </summary>
        Private ExecuteReaderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteNonQueryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteScalarOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Stays False only while the constructor, not a caller, chose the credentials for a local
        ''' endpoint; any explicit set or a non-local start URL makes it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings and is assigned through the shadowed
            ' Url setter below, not the base property directly.
            Me.Url = Global.My.MySettings.Default.IXRORIOTerminalData_RemoteTermData_TermSqlService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Marking the flag here means a later change of Url never clears credentials for a
                ' proxy that started on a non-local endpoint.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, counts as explicit, so the Url setter
                ' stops changing credentials from then on.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event ExecuteReaderCompleted As ExecuteReaderCompletedEventHandler
        
        '''<remarks/>
        Public Event ExecuteNonQueryCompleted As ExecuteNonQueryCompletedEventHandler
        
        '''<remarks/>
        Public Event ExecuteScalarCompleted As ExecuteScalarCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ExecuteReader", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteReader(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object) As System.Data.DataTable
            ' Blocks until the response arrives; the argument order must match the service's
            ' parameters, and results(0) holds the returned value.
            Dim results() As Object = Me.Invoke("ExecuteReader", New Object() {Key, SqlText, SqlType, PraNames, PraValues})
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ExecuteReaderAsync(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object)
            ' Passes Nothing as user state, so handlers receive Nothing in UserState and cannot
            ' tell concurrent calls apart by it.
            Me.ExecuteReaderAsync(Key, SqlText, SqlType, PraNames, PraValues, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ExecuteReaderAsync(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object, ByVal userState As Object)
            If (Me.ExecuteReaderOperationCompleted Is Nothing) Then
                Me.ExecuteReaderOperationCompleted = AddressOf Me.OnExecuteReaderOperationCompleted
            End If
            ' Returns at once; the cached delegate is called when the request finishes, and it
            ' forwards the outcome to the ExecuteReaderCompleted event.
            Me.InvokeAsync("ExecuteReader", New Object() {Key, SqlText, SqlType, PraNames, PraValues}, Me.ExecuteReaderOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteReaderOperationCompleted(ByVal arg As Object)
            ' ExecuteReaderCompletedEvent is the event's backing field; with no handler attached,
            ' the finished result is dropped silently.
            If (Not (Me.ExecuteReaderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The error and cancel state are handed to the handler, not thrown here, so
                ' handlers must check Error and Cancelled before reading the result.
                RaiseEvent ExecuteReaderCompleted(Me, New ExecuteReaderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ExecuteNonQuery", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteNonQuery(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object) As Integer
            Dim results() As Object = Me.Invoke("ExecuteNonQuery", New Object() {Key, SqlText, SqlType, PraNames, PraValues})
            ' The single return value is converted to Integer; the service's reply must hold a
            ' value convertible to it.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ExecuteNonQueryAsync(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object)
            Me.ExecuteNonQueryAsync(Key, SqlText, SqlType, PraNames, PraValues, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ExecuteNonQueryAsync(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object, ByVal userState As Object)
            If (Me.ExecuteNonQueryOperationCompleted Is Nothing) Then
                Me.ExecuteNonQueryOperationCompleted = AddressOf Me.OnExecuteNonQueryOperationCompleted
            End If
            ' Same pattern as ExecuteReaderAsync: lazy delegate, then a non-blocking InvokeAsync
            ' whose callback raises ExecuteNonQueryCompleted.
            Me.InvokeAsync("ExecuteNonQuery", New Object() {Key, SqlText, SqlType, PraNames, PraValues}, Me.ExecuteNonQueryOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteNonQueryOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteNonQueryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteNonQueryCompleted(Me, New ExecuteNonQueryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ExecuteScalar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteScalar(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object) As Object
            Dim results() As Object = Me.Invoke("ExecuteScalar", New Object() {Key, SqlText, SqlType, PraNames, PraValues})
            ' The scalar comes back uncast, so callers must convert it themselves and be ready for
            ' Nothing.
            Return results(0)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ExecuteScalarAsync(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object)
            Me.ExecuteScalarAsync(Key, SqlText, SqlType, PraNames, PraValues, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ExecuteScalarAsync(ByVal Key As System.Guid, ByVal SqlText As String, ByVal SqlType As Integer, ByVal PraNames() As String, ByVal PraValues() As Object, ByVal userState As Object)
            If (Me.ExecuteScalarOperationCompleted Is Nothing) Then
                Me.ExecuteScalarOperationCompleted = AddressOf Me.OnExecuteScalarOperationCompleted
            End If
            ' Same pattern as the other async operations, raising ExecuteScalarCompleted when the
            ' call ends.
            Me.InvokeAsync("ExecuteScalar", New Object() {Key, SqlText, SqlType, PraNames, PraValues}, Me.ExecuteScalarOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteScalarOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteScalarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers get the results array, error, cancel flag and user state exactly as
                ' InvokeAsync reported them.
                RaiseEvent ExecuteScalarCompleted(Me, New ExecuteScalarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call started with the same userState object; its
            ' completion event then reports Cancelled.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as local only when its host is localhost, compared case-insensitively, and
        ''' its port is 1024 or above; a null URL is reported as not local.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws for a relative or malformed URL, so the Url setter fails
            ' here, before assigning, whenever it reaches this check.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
