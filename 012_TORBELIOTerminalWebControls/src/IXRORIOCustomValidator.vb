' A custom validator that also restyles the control it validates. On load it resets that control
' to a default CSS class. Before rendering an invalid result it swaps in an error class, adds a
' client onChange script that restores the previous class, and sets focus. The load reset runs on
' each request, so error styling from a prior postback is cleared before validation runs again.
Imports System.Web.UI.WebControls

Public Class IXRORIOCustomValidator
    Inherits CustomValidator

    Private _CssClassError As String = ""
    Private _CssClassDefault As String = ""
    Private _ControlFocusOnInvalid As String = ""

    Sub New()
    End Sub

    Public Property ControlFocusOnInvalid() As String
        Get
            Return _ControlFocusOnInvalid
        End Get
        Set(ByVal value As String)
            _ControlFocusOnInvalid = value
        End Set
    End Property

    Public Property CssClassControlError() As String
        Get
            Return _CssClassError
        End Get
        Set(ByVal value As String)
            _CssClassError = value
        End Set
    End Property

    Public Property CssClassControlDefault() As String
        Get
            Return _CssClassDefault
        End Get
        Set(ByVal value As String)
            _CssClassDefault = value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' This acts only when a default class is set. Removing onChange drops the restoring script
        ' that OnPreRender may have added on an earlier request.
        If Not String.IsNullOrEmpty(_CssClassDefault) Then
            Dim _Control As WebControl
            _Control = TryCast(Me.NamingContainer.FindControl(Me.ControlToValidate), WebControl)
            If Not _Control Is Nothing Then
                _Control.CssClass = _CssClassDefault
                _Control.Attributes.Remove("onChange")
            End If
        End If
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean
        Return MyBase.EvaluateIsValid()
    End Function

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        If Not Me.IsValid AndAlso Me.Enabled AndAlso Not String.IsNullOrEmpty(_CssClassError) Then
            If Not String.IsNullOrEmpty(Me.ControlToValidate) Then
                Dim _Control As WebControl
                _Control = TryCast(Me.NamingContainer.FindControl(Me.ControlToValidate), WebControl)
                If Not _Control Is Nothing Then
                    Dim oldclass As String = _Control.CssClass
                    _Control.CssClass = _CssClassError
                    ' The script is written when the class actually changed or when no script
                    ' exists yet. For example, old class "input" with error class "err" gives
                    ' this.className="input". If the control already had "err" and a script, the
                    ' existing script is kept, so the original class is not replaced by "err".
                    If oldclass <> _CssClassError OrElse _Control.Attributes("onChange") Is Nothing Then
                        _Control.Attributes.Add("onChange", "this.className=""" & oldclass & """;")
                    End If
                    ' Focus goes to the control named by ControlFocusOnInvalid when that is set,
                    ' otherwise to the validated control. If the named control is not found, focus
                    ' is left unset.
                    If Not String.IsNullOrEmpty(_ControlFocusOnInvalid) Then _Control = Me.NamingContainer.FindControl(_ControlFocusOnInvalid)
                    If Not _Control Is Nothing Then Page.SetFocus(_Control)
                End If
            End If
        End If
        MyBase.OnPreRender(e)
    End Sub
End Class
