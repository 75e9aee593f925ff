Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace TORBELIO.Terminal.TerminalData.RemoteTermData
    
    ''' <summary>
    ''' Handler signature for the completion event of the asynchronous ExecuteReader call; e carries
    ''' its result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub ExecuteReaderCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteReaderCompletedEventArgs)
    
    ''' <summary>
    ''' Same pattern for the asynchronous ExecuteScalar call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub ExecuteScalarCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteScalarCompletedEventArgs)
    
    ''' <summary>
    ''' Same pattern for the asynchronous ExecuteNonQuery call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub ExecuteNonQueryCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteNonQueryCompletedEventArgs)
    
End Namespace
