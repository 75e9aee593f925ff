' Renders a Button wrapped in a div that carries the button's CSS class, with an optional span
' after the input that acts as an image and forwards clicks to it. RenderBeginTag opens the div,
' sets the optional wait-cursor click script and applies inline styles parsed from ButtonCSSStyle
' before the input is written. RenderEndTag writes the span and closes the div.
Imports System.Web.UI.WebControls

Public Class RoundButton
    Inherits Button

    ''' <summary>
    ''' Held in ViewState so it survives postbacks; an unset value reads as an empty string.
    ''' </summary>
    Public Property ButtonImageCss As String
        Get
            If Me.ViewState("ButtonImageCss") IsNot Nothing Then
                Return Me.ViewState("ButtonImageCss")
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            Me.ViewState("ButtonImageCss") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored under the ViewState key ButtonImageCssDisable.
    ''' </summary>
    Public Property ButtonImageCssDisabled As String
        Get
            If Me.ViewState("ButtonImageCssDisable") IsNot Nothing Then
                Return Me.ViewState("ButtonImageCssDisable")
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            Me.ViewState("ButtonImageCssDisable") = value
        End Set
    End Property

    ''' <summary>
    ''' Kept in a plain field rather than in ViewState, so a value set in code returns to "pcsbutton
    ''' blue" on the next request.
    ''' </summary>
    Private _CssClassInt As String = "pcsbutton blue"

    Public Overrides Property CssClass As String
        Get
            Return _CssClassInt
        End Get
        Set(ByVal value As String)
            _CssClassInt = value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.Render(writer)
    End Sub

    Public Overrides Sub RenderBeginTag(ByVal writer As System.Web.UI.HtmlTextWriter)

        ' The wrapping div gets CssClass when enabled and CssClassDisabled otherwise.
        writer.Write("<div class=""" & _
                     IIf(Me.Enabled, _CssClassInt, _CssClassDisabled) & _
                                     """>")
        If _OnClickShowWait Then
            ' Replaces any OnClientClick already set; returning true lets the postback go ahead.
            Me.OnClientClick = "document.body.style.cursor=""wait"";" & _
                            "this.style.cursor=""wait"";" & _
                            " return true;"
        End If

        If Not String.IsNullOrEmpty(_ButtonCSSStyle) Then
            Try
                ' "color:red;width:80px" becomes color=red and width=80px; an entry with no colon
                ' or with more than one colon does not split into two parts and is skipped.
                Dim StyleList As String() = _ButtonCSSStyle.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each cssform As String In StyleList
                    Dim cssItem As String() = cssform.Split(New Char() {":"c}, StringSplitOptions.RemoveEmptyEntries)
                    If cssItem.Length = 2 Then
                        If Not String.IsNullOrEmpty(cssItem(0)) AndAlso _
                            Not String.IsNullOrEmpty(cssItem(1)) Then
                            Me.Attributes.CssStyle.Add(cssItem(0), cssItem(1))
                        End If
                    End If
                Next
            Catch
            End Try
        End If

        MyBase.RenderBeginTag(writer)
    End Sub

    Public Overrides Sub RenderEndTag(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.RenderEndTag(writer)

        If Not String.IsNullOrEmpty(ButtonImageCss) Then
            ' When enabled, the span clicks the input by its ClientID; when disabled, it shows
            ' ButtonImageCssDisabled and has no click handler.
            writer.Write("<span class=""" & IIf(Me.Enabled, ButtonImageCss, ButtonImageCssDisabled) & """" & _
                        IIf(Me.Enabled, " onclick=""document.getElementById('" & Me.ClientID & "').click();""", "") & "></span>")
        End If
        ' Closes the div opened in RenderBeginTag.
        writer.Write("</div>")
    End Sub

    Public Sub New()
        MyBase.New()

    End Sub

    Public Property ButtonCSSStyle As String = ""

    Public Property CssClassDisabled As String = "pcsbutton disable"

    Public Property OnClickShowWait As Boolean = False
End Class
