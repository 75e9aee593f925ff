Namespace TORBELIO.IAM.ServicePlugin.Interfaces
    ''' <summary>
    ''' The client part of a plugin: after AccessID, LCID and DB are set, Process builds the code
    ''' and script that the WebMapper hands to the client.
    ''' </summary>
    Public MustInherit Class PlugInClientProcessor
        Implements IDisposable

        <Flags()> _
        Public Enum PlugInClientFlags As Integer
            None = 0
            ExecuteCodeInDebugMode = 1
        End Enum

        Public MustOverride Property DB() As IDataBaseAccess

        Public MustOverride Property LCID() As Integer

        Public MustOverride Property AccessID() As Integer

        Public MustOverride Function Process() As Boolean

        Public MustOverride ReadOnly Property ErrorText() As String

        Public MustOverride ReadOnly Property ExecuteCode() As String

        Public MustOverride ReadOnly Property ExecuteScriptCode() As String

        Public MustOverride Function PlugInClientFlag() As PlugInClientFlags

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class
End Namespace
