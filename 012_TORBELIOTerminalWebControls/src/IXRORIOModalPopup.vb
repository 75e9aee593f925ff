' Shows a modal box in the browser: the panel is a backdrop that starts hidden, and a fixed,
' centered inner div holds its children. The client functions show_pop_script and hide_pop_script
' are registered once per page during Load. ShowPopup registers a startup call to the show
' function for this instance, and the GetClientScriptCode methods return the same calls as text
' for client-side handlers. When AutoClose is False, ShowPopup stores OpenModeMode in ViewState,
' so PreRender shows the box again on each postback and RenderChildren renders the content until
' HidePopup removes the flag.
#Region " Imports "

Imports System.Web.UI
Imports System.Web.UI.WebControls


#End Region

<ParseChildren(False), PersistChildren(True)> Public Class IXRORIOModalPopup
    Inherits Panel

#Region " Public Events "

    Public Event ShowingPopup As EventHandler
    Public Event HideingPopup As EventHandler


#End Region

    ''' <summary>
    ''' The inner div is written just after the panel's opening tag, so it nests inside the
    ''' backdrop. Negative margins of half the size center it on the 50% point. For example, a width
    ''' of 500 gives margin-left -250px, and an odd width of 301 gives -150.5px because / divides as
    ''' Double. InvariantCulture makes sure the decimal separator is always a dot.
    ''' </summary>
    Public Overrides Sub RenderBeginTag(ByVal writer As HtmlTextWriter)
        MyBase.RenderBeginTag(writer)
        writer.Write("<div " & IIf(String.IsNullOrEmpty(Me.BoxCssClass), "", "class=""" & Me.BoxCssClass & """ ") & "style=""width:" & Me.BoxWidthPixel & "px;height:" & Me.BoxHeightPixel & "px;top:50%;left:50%;margin-left: " & (Me.BoxWidthPixel / 2 * -1).ToString(Globalization.CultureInfo.InvariantCulture) & "px;margin-top: " & (Me.BoxHeightPixel / 2 * -1).ToString(Globalization.CultureInfo.InvariantCulture) & "px;position:fixed;"">")

    End Sub

    ''' <summary>
    ''' The inner div is closed before the panel's end tag, which mirrors the nesting opened in
    ''' RenderBeginTag.
    ''' </summary>
    Public Overrides Sub RenderEndTag(ByVal writer As HtmlTextWriter)
        writer.Write("</div>")
        MyBase.RenderEndTag(writer)
    End Sub

    ''' <summary>
    ''' This must be the ID of a WebControl in the same naming container; if no such control is
    ''' found, the show script sets no focus.
    ''' </summary>
    Property BoxFocusControl() As String
        Get
            If ViewState("BoxFocusControl") Is Nothing Then
                Return String.Empty
            Else
                Return CStr(ViewState("BoxFocusControl"))
            End If
        End Get
        Set(ByVal value As String)
            ViewState("BoxFocusControl") = value
        End Set
    End Property

    Property BoxCssClass() As String
        Get
            If ViewState("BoxCssClass") Is Nothing Then
                Return String.Empty
            Else
                Return CStr(ViewState("BoxCssClass"))
            End If
        End Get
        Set(ByVal value As String)
            ViewState("BoxCssClass") = value
        End Set
    End Property

    Property AutoClose() As Boolean
        Get
            If ViewState("AutoClose") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState("AutoClose"))
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("AutoClose") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored under the key "BoxWidth", and 500 is used when nothing is set.
    ''' </summary>
    Public Property BoxWidthPixel() As Integer
        Get
            If ViewState("BoxWidth") Is Nothing Then
                Return 500
            Else
                Return CInt(ViewState("BoxWidth"))
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("BoxWidth") = value
        End Set
    End Property

    Public Property BoxHeightPixel() As Integer
        Get
            If ViewState("BoxHeight") Is Nothing Then
                Return 500
            Else
                Return CInt(ViewState("BoxHeight"))
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("BoxHeight") = value
        End Set
    End Property

    ''' <summary>
    ''' Removing the flag stops PreRender from reopening the box, and with AutoClose False it stops
    ''' the children from rendering. The backdrop then renders with the display:none set in the
    ''' constructor.
    ''' </summary>
    Public Sub HidePopup()
        ViewState.Remove("OpenModeMode")
        RaiseEvent HideingPopup(Me, EventArgs.Empty)
    End Sub

    Public Sub ShowPopup()
        ' The per-instance key makes a second call in the same request do nothing. This covers an
        ' explicit call followed by the one from PreRender, so ShowingPopup is raised once per
        ' request.
        If Not Page.ClientScript.IsStartupScriptRegistered(Me.GetType, "IXRORIOModalPopup_" & Me.ClientID) Then

            Dim bu As System.Text.StringBuilder = New System.Text.StringBuilder
            bu.AppendLine("<script language=""javascript"">")

            Dim sfocus As String = ""
            If Not String.IsNullOrEmpty(Me.BoxFocusControl) Then
                Dim ctrl As WebControl = CType(Me.NamingContainer.FindControl(Me.BoxFocusControl), WebControl)
                If Not ctrl Is Nothing Then
                    sfocus = ctrl.ClientID
                End If
            End If

            bu.Append(" show_pop_script('" & Me.ClientID & "','" & sfocus & "');")

            bu.AppendLine("</script>")

            Page.ClientScript.RegisterStartupScript(Me.GetType, "IXRORIOModalPopup_" & Me.ClientID, bu.ToString)

            ' Only without AutoClose does the open state survive postbacks; with AutoClose the box
            ' is shown for the current response only.
            If Not Me.AutoClose Then
                ViewState("OpenModeMode") = 1
            End If

            RaiseEvent ShowingPopup(Me, EventArgs.Empty)

        End If
    End Sub

    Public Function GetClientScriptCodeToShow() As String
        Dim bu As System.Text.StringBuilder = New System.Text.StringBuilder

        Dim sfocus As String = ""
        If Not String.IsNullOrEmpty(Me.BoxFocusControl) Then
            Dim ctrl As WebControl = CType(Me.NamingContainer.FindControl(Me.BoxFocusControl), WebControl)
            If Not ctrl Is Nothing Then
                sfocus = ctrl.ClientID
            End If
        End If

        bu.Append("javascript:return show_pop_script('" & Me.ClientID & "','" & sfocus & "');")

        Return bu.ToString
    End Function

    Public Function GetClientScriptCodeToHide() As String
        Dim bu As System.Text.StringBuilder = New System.Text.StringBuilder

        ' With AutoClose False an empty string is returned, so no client-side close is offered.
        If Me.AutoClose Then
            bu.Append("javascript:return hide_pop_script('" & Me.ClientID & "');")
        End If

        Return bu.ToString
    End Function

    ''' <summary>
    ''' When the flag is absent or not 1, the getter reaches its end without a Return and yields
    ''' False, the Boolean default.
    ''' </summary>
    ReadOnly Property IsVisible() As Boolean
        Get
            If ViewState("OpenModeMode") IsNot Nothing Then
                If ViewState("OpenModeMode") = 1 Then
                    Return True
                Else

                End If
            Else

            End If
        End Get
    End Property

    Private Sub IXRORIOModalPopup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A single shared key means that several popups on one page share one copy of the
        ' functions. Both functions return false, so when used in an onclick they cancel the
        ' click's default action.
        If Not Page.ClientScript.IsStartupScriptRegistered(Me.GetType, "IXRORIOModalPopup_script") Then

            Dim bu As System.Text.StringBuilder = New System.Text.StringBuilder
            bu.AppendLine("<script language=""javascript"">")

            bu.AppendLine("function show_pop_script(name,fcontrol) {")
            bu.AppendLine("document.body.style.overflow = ""hidden"";")
            bu.AppendLine("document.getElementById(name).style.display = '';")
            bu.AppendLine("if(fcontrol!='')")
            bu.AppendLine("   document.getElementById(fcontrol).focus();")
            bu.AppendLine("return false;")
            bu.AppendLine("}")

            bu.AppendLine("function hide_pop_script(name) {")
            bu.AppendLine("document.body.style.overflow = ""Auto"";")
            bu.AppendLine("document.getElementById(name).style.display = 'none';")
            bu.AppendLine("return false;")
            bu.AppendLine("}")

            bu.AppendLine("</script>")

            Page.ClientScript.RegisterStartupScript(Me.GetType, "IXRORIOModalPopup_script", bu.ToString)

            Exit Sub
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' The backdrop starts with display:none; show_pop_script clears that inline style to reveal
    ''' it.
    ''' </summary>
    Public Sub New()
        Me.CssClass = "msgboxbackground"
        Me.Style.Add("display", "none")
    End Sub

    ''' <summary>
    ''' This re-registers the show script on every postback while the box is kept open.
    ''' </summary>
    Private Sub IXRORIOModalPopup_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If Not Me.AutoClose AndAlso ViewState("OpenModeMode") IsNot Nothing Then
            If ViewState("OpenModeMode") = 1 Then
                ShowPopup()
            End If
        End If
    End Sub

    Protected Overrides Sub RenderChildren(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' With AutoClose the box is opened and closed on the client, so its children always render.
        ' Otherwise they render only while OpenModeMode is 1: ShowPopup sets it, HidePopup clears it.
        If Me.AutoClose OrElse ViewState("OpenModeMode") = 1 Then
            MyBase.RenderChildren(writer)
        End If
    End Sub


End Class
