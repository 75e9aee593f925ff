Imports System.Web.UI.WebControls

''' <summary>
''' Required-field validator that also gives the validated control an error class and moves focus to
''' it when the check fails.
''' </summary>
Public Class IXRORIORequiredFieldValidator
    Inherits RequiredFieldValidator

    ''' <summary>
    ''' Set focus on this control if it is invalid.
    ''' </summary>
    Public Property ControlFocusOnInvalid As String = ""

    ''' <summary>
    ''' Css class if data isn't validate
    ''' </summary>
    Public Property CssClassControlError As String = ""

    ''' <summary>
    ''' Css class of control is validated
    ''' </summary>
    Public Property CssClassControlDefault As String = ""


    ''' <summary>
    ''' Remove onChange attribute
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' On every load the field goes back to the default class and loses the onChange handler
        ' written by an earlier failed render, so a field that is now valid does not keep the
        ' error styling. This only runs when CssClassControlDefault is set.
        MyBase.OnLoad(e)
        If Not String.IsNullOrEmpty(CssClassControlDefault) = True Then
            ' A ControlToValidate that is no WebControl, such as a plain HTML input, is passed over.
            Dim Ctrl As WebControl = TryCast(NamingContainer.FindControl(ControlToValidate), WebControl)
            If Ctrl Is Nothing = False Then
                Ctrl.CssClass = CssClassControlDefault
                Ctrl.Attributes.Remove("onChange")
            End If
        End If
    End Sub

    Protected Overrides Function EvaluateIsValid() As Boolean
        Return MyBase.EvaluateIsValid()
    End Function

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        If Not IsValid AndAlso Enabled AndAlso Not String.IsNullOrEmpty(CssClassControlError) Then
            If String.IsNullOrEmpty(ControlToValidate) = False Then
                Dim Ctrl As WebControl = TryCast(NamingContainer.FindControl(ControlToValidate), WebControl)

                If Ctrl Is Nothing = False Then
                    ' The class in place before the error class is kept, so that the onChange
                    ' handler restores it as soon as the user edits the field.
                    Dim OldValue As String = Ctrl.CssClass
                    Ctrl.CssClass = CssClassControlError

                    If OldValue <> CssClassControlError OrElse Ctrl.Attributes("onChange") Is Nothing Then
                        Ctrl.Attributes.Add("onChange", "this.className=""" & OldValue & """;")
                    End If

                    ' When ControlFocusOnInvalid is set but not found, no control gets focus at
                    ' all. It does not fall back to the validated field.
                    If Not String.IsNullOrEmpty(ControlFocusOnInvalid) Then
                        Ctrl = CType(NamingContainer.FindControl(ControlFocusOnInvalid), WebControl)
                    End If

                    If Ctrl Is Nothing = False Then
                        Page.SetFocus(Ctrl)
                    End If
                End If
            End If
        End If
        MyBase.OnPreRender(e)
    End Sub
End Class
