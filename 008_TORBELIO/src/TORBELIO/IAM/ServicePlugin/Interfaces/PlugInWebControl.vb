Imports System.Web.UI.WebControls

Namespace TORBELIO.IAM.ServicePlugin.Interfaces
    ''' <summary>
    ''' The control that a plugin hands to the portal's plugin page; the page sets AccessID, LCID
    ''' and DB before it adds the control.
    ''' </summary>
    Public MustInherit Class PlugInWebControl
        Inherits WebControl

        Public MustOverride Property DB() As IDataBaseAccess

        Public MustOverride Property LCID() As Integer

        Public MustOverride Property AccessID() As Integer

    End Class
End Namespace
