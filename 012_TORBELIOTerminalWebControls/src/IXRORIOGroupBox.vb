' Renders a titled div box around its child controls and, optionally, a row of language tabs after
' them. On each Load, and again when a tab posts back, the box searches its descendants for flag
' text boxes and flag drop-downs. It reads each one's CurrentEditLCID, shows only those that match
' the selected LCID, and builds one tab item per distinct LCID. The selected LCID survives
' postbacks in ViewState. RenderEndTag turns the collected items into a table whose enabled links
' post the LCID back to RaisePostBackEvent.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
<System.Web.UI.ParseChildren(False)> _
<System.Web.UI.PersistChildren(True)> _
Public Class IXRORIOGroupBox
    Inherits WebControl
    Implements IPostBackEventHandler

    ''' <summary>
    ''' One tab of the language menu. Name is the upper-cased two-letter ISO code, ToolTip is the
    ''' culture's display name, and Enabled is copied from the first flag control found with that
    ''' LCID.
    ''' </summary>
    Friend Class LanguageItem
        Public Name As String
        Public LCID As Integer
        Public IsSelect As Boolean
        Public ToolTip As String
        Public Enabled As Boolean
    End Class

    Private _CssClassTitle As String = "groupboxcaption"

    Private _Title As String = ""
    Private _StyleTitle As String = ""

    Private _ShowLanguageMenu As Boolean = True
    ''' <summary>
    ''' Rebuilt from scratch on each Load and postback event. Its order follows the depth-first
    ''' order in which flag controls are found.
    ''' </summary>
    Private _MenuItems As New List(Of LanguageItem)

    ''' <summary>
    ''' The title div is written right after the opening tag of the outer div, so it sits above the
    ''' child controls. Nothing is written when Title is null or empty.
    ''' </summary>
    Public Overrides Sub RenderBeginTag(writer As System.Web.UI.HtmlTextWriter)
        MyBase.RenderBeginTag(writer)
        If Not String.IsNullOrEmpty(_Title) Then
            writer.Write("<div class=""" & _CssClassTitle & """")
            If Not String.IsNullOrEmpty(_StyleTitle) Then
                writer.Write(" style=""" & _StyleTitle & """")
            End If
            writer.Write(">" & _Title & "</div>")
        End If

    End Sub

    ''' <summary>
    ''' Builds a one-row table with one cell per menu item, in list order. An empty list yields a
    ''' table with an empty row.
    ''' </summary>
    Private Sub RenderLangMenu(writer As System.Web.UI.HtmlTextWriter)

        Dim t = New Table
        t.CellSpacing = 0
        t.CellPadding = 0
        t.BorderWidth = 0
        t.CssClass = "tabslanguage"
        Dim tr = New TableRow
        For Each li In _MenuItems
            Dim td = New TableCell
            If li.IsSelect Then
                td.CssClass = "tablanguage selectedTablanguage"
            Else
                td.CssClass = "tablanguage"
            End If

            Dim a = New System.Web.UI.HtmlControls.HtmlAnchor

            a.InnerText = li.Name
            ' Disabled tabs get an empty link and an onclick that cancels navigation, so clicking
            ' them never posts back.
            If Not li.Enabled Then
                a.HRef = ""
                a.Attributes.Add("onclick", " return false;")
                td.Enabled = False

            Else
                a.Title = li.ToolTip
                ' The postback argument is the LCID as text, which RaisePostBackEvent parses back
                ' into the selected LCID. The onclick runs the same postback and then returns
                ' false, so the browser does not also follow the href.
                a.HRef = "JavaScript:" + Page.ClientScript.GetPostBackEventReference(Me, li.LCID.ToString()) + ";"
                a.Attributes.Add("onclick", a.HRef + " return false;")
            End If

            td.Controls.Add(a)
            tr.Cells.Add(td)

        Next
        t.Rows.Add(tr)
        t.RenderControl(writer)
    End Sub

    Public Property CssClassTitle() As String
        Get
            Return _CssClassTitle
        End Get
        Set(value As String)
            _CssClassTitle = value
        End Set
    End Property


    ''' <summary>
    ''' The tabs are rendered after the child content but before the closing tag, so they appear
    ''' inside the box at its bottom.
    ''' </summary>
    Public Overrides Sub RenderEndTag(writer As HtmlTextWriter)

        If _ShowLanguageMenu Then
            RenderLangMenu(writer)
        End If
        MyBase.RenderEndTag(writer)

    End Sub

    Public Property ShowLanguageMenu As Boolean
        Get
            Return _ShowLanguageMenu
        End Get
        Set(value As Boolean)
            _ShowLanguageMenu = value
        End Set
    End Property

    Public Property StyleTitle As String
        Get
            Return _StyleTitle
        End Get
        Set(value As String)
            _StyleTitle = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return _Title

        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property

    Public Sub New()
        MyBase.New("div")
        _StyleTitle = ""
        CssClass = "groupbox"

    End Sub

    ''' <summary>
    ''' One tab per language of the flag text boxes and drop-downs inside the box, in their order.
    ''' The selected language (the first one until a tab is clicked) gets the selected tab, and only
    ''' its flag controls are shown.
    ''' </summary>
    Private Sub FillLanguageMenu()
        Dim flagControls As New List(Of WebControl)
        FindFlagControls(Me, flagControls)
        Dim selected As Integer = 0
        If ViewState("SelectedLCID") IsNot Nothing Then selected = CInt(ViewState("SelectedLCID"))
        ' CurrentEditLCID is read late-bound through CObj. Example: controls with LCIDs 1031,
        ' 1033, 1031 and nothing stored give a selection of 1031. The first and third controls are
        ' then visible, and there are two tabs.
        If selected = 0 AndAlso flagControls.Count > 0 Then selected = CObj(flagControls(0)).CurrentEditLCID
        For Each flagControl As WebControl In flagControls
            Dim lcid As Integer = CObj(flagControl).CurrentEditLCID
            flagControl.Visible = (lcid = selected)
            ' Only the first control for each LCID creates a tab. Later controls with the same
            ' LCID just get their visibility set.
            If Not _MenuItems.Exists(Function(item) item.LCID = lcid) Then
                Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(lcid)
                _MenuItems.Add(New LanguageItem With {.Name = culture.TwoLetterISOLanguageName.ToUpper, .LCID = lcid, .IsSelect = (lcid = selected), .ToolTip = culture.DisplayName, .Enabled = flagControl.Enabled})
            End If
        Next
    End Sub

    Private Shared Sub FindFlagControls(parent As Control, found As List(Of WebControl))
        For Each child As Control In parent.Controls
            ' Recursion continues into every child, including flag controls themselves, so nested
            ' ones are found too.
            If TypeOf child Is IXRORIOFlagTextBox OrElse TypeOf child Is IXRORIOFlagDropDown Then found.Add(CType(child, WebControl))
            FindFlagControls(child, found)
        Next
    End Sub

    Private Sub PageEditModeChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub IXRORIOGroupBox_Load(sender As Object, e As EventArgs) Handles Me.Load
        If _ShowLanguageMenu Then
            ' The items are built again on every Load from the flag controls the box holds.
            _MenuItems.Clear()
            FillLanguageMenu()


        End If

    End Sub


    'Event handler - Post back variable
    Public Sub RaisePostBackEvent(eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
        If Not String.IsNullOrEmpty(eventArgument) Then

            Dim value As Integer = 0
            ' Arguments that are not integers are ignored, which keeps the previous selection.
            ' Postback events run after Load, so the menu and control visibility are rebuilt here
            ' to reflect the new LCID before rendering.
            If Int32.TryParse(eventArgument, value) Then
                ViewState("SelectedLCID") = value
                _MenuItems.Clear()
                FillLanguageMenu()
            End If
        End If
    End Sub
End Class
