' Abstract admin web control for plug-ins, given DB, LCID and AccessID through properties and
' exposing LoadData, SaveData and NewData as Boolean operations.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace TORBELIO.IAM.ServicePlugin.Interfaces
    ''' <summary>
    ''' Inherits WebControl, so implementations are ASP.NET server controls.
    ''' </summary>
    Public MustInherit Class PlugInAdminControl
        Inherits WebControl

        Public MustOverride Property DB() As IDataBaseAccess

        Public MustOverride Property LCID() As Integer

        Public MustOverride Property AccessID() As Integer

        Public MustOverride ReadOnly Property ErrorText() As String

        Public MustOverride Function SaveData() As Boolean

        Public MustOverride Function LoadData() As Boolean

        Public MustOverride Function NewData() As Boolean

        Public MustOverride ReadOnly Property NewDataTitle() As String

        Public MustOverride ReadOnly Property NewDataDescription() As String

        ''' <summary>
        ''' Typed as System.Drawing.Icon.
        ''' </summary>
        Public MustOverride ReadOnly Property NewDataIcon() As Drawing.Icon

    End Class
End Namespace
