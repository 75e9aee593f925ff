' Renders one piece of text, got from SR.GetString by Key with optional format arguments, as an
' ASP.NET server control, optionally wrapped in a div or span carrying a class and id. Key,
' DirectText, HtmlId and CssClass live in ViewState and survive postbacks. The wrapper flags, the
' encoding flag and the argument list are plain fields, so they return to constructor defaults
' each request and must be set before Render. A non-empty DirectText replaces the looked-up text.
Imports System.ComponentModel
Imports System.Text
Imports System.Web.UI
Imports TORBELIO.RDPWeb.RessourceData


<ToolboxData("<{0}:TxtCtrl runat=server></{0}:TxtCtrl>"), DefaultProperty("Text")> _
Public Class TxtCtrl
    Inherits Control
    ''' <summary>
    ''' Defaults: output is HTML-encoded and no wrapper element is written.
    ''' </summary>
    Public Sub New()
        _AsHtmlText = True
        _AsDiv = False
        _AsSpan = False
    End Sub
    <Bindable(True), Category("Appearance"), DefaultValue(""), Localizable(False)> _
    Public Property Key() As String
        Get
            ' CStr of a missing ViewState entry gives Nothing, which is mapped to "" so callers
            ' never get null.
            Dim s As String = CStr(ViewState("__txtControlKey"))

            If s Is Nothing Then
                Return ""
            Else
                Return s
            End If
        End Get

        Set(ByVal Value As String)
            ' Null or empty removes the entry instead of storing "", which keeps ViewState
            ' smaller; the getter still returns "".
            If String.IsNullOrEmpty(Value) Then
                ViewState.Remove("__txtControlKey")
            Else
                ViewState("__txtControlKey") = Value
            End If
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(""), Localizable(False)> _
    Public Property DirectText() As String
        Get
            Dim s As String = CStr(ViewState("__txtControlDirectText"))

            If s Is Nothing Then
                Return ""
            Else
                Return s
            End If
        End Get

        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                ViewState.Remove("__txtControlDirectText")
            Else
                ViewState("__txtControlDirectText") = Value
            End If
        End Set
    End Property
    <Bindable(True), Category("Appearance"), DefaultValue(""), Localizable(False)> _
    Public Property HtmlId() As String
        Get
            Dim s As String = CStr(ViewState("__txtControlHtmlId"))
            If s Is Nothing Then
                Return ""
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                ViewState.Remove("__txtControlHtmlId")
            Else
                ViewState("__txtControlHtmlId") = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not kept in ViewState, so the arguments are lost between requests and must be added again
    ''' before each Render; list order gives each argument its position.
    ''' </summary>
    Private _Args As New List(Of String)

    Public Sub ClearArgument()
        _Args.Clear()
    End Sub

    Public Sub AddArgument(Text As String)
        _Args.Add(Text)
    End Sub

    <Bindable(False), Category("Appearance"), DefaultValue("True"), Localizable(False)> _
    Public Property AsHtmlText() As Boolean
        Get
            Return _AsHtmlText
        End Get
        Set(value As Boolean)
            _AsHtmlText = value
        End Set
    End Property
    Private _AsHtmlText As Boolean

    <Bindable(False), Category("Appearance"), DefaultValue("False"), Localizable(False)> _
    Public Property AsDiv() As Boolean
        Get
            Return _AsDiv
        End Get
        Set(value As Boolean)
            _AsDiv = value
        End Set
    End Property
    Private _AsDiv As Boolean

    <Bindable(False), Category("Appearance"), DefaultValue("False"), Localizable(False)> _
    Public Property AsSpan() As Boolean
        Get
            Return _AsSpan
        End Get
        Set(value As Boolean)
            _AsSpan = value
        End Set
    End Property
    Private _AsSpan As Boolean

    <Bindable(False), Category("Appearance"), DefaultValue(""), Localizable(False)> _
    Public Property CssClass() As String
        Get
            Dim s As String = CStr(ViewState("__textControlDIVCssClass"))
            If s IsNot Nothing Then
                Return s
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                ViewState.Remove("__textControlDIVCssClass")
            Else
                ViewState("__textControlDIVCssClass") = value
            End If
        End Set
    End Property

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        Dim Text As String = ""

        ' The argument array is passed only when arguments exist; otherwise the key-only overload
        ' is called.
        If _Args.Count > 0 Then
            Text = SR.GetString(Key, _Args.ToArray)
        Else
            Text = SR.GetString(Key)
        End If

        ' AsDiv is checked first, so a div is written when both AsDiv and AsSpan are True.
        If AsDiv Then
            writer.WriteBeginTag("div")
            If Not String.IsNullOrEmpty(CssClass) Then
                writer.WriteAttribute("class", CssClass)
            End If
            If Not String.IsNullOrEmpty(HtmlId) Then
                writer.WriteAttribute("id", HtmlId)
            End If

            ' WriteBeginTag leaves the tag open so attributes can follow; this character closes
            ' the start tag.
            writer.Write(">"c)
        ElseIf AsSpan Then
            writer.WriteBeginTag("span")
            If Not String.IsNullOrEmpty(CssClass) Then
                writer.WriteAttribute("class", CssClass)
            End If
            If Not String.IsNullOrEmpty(HtmlId) Then
                writer.WriteAttribute("id", HtmlId)
            End If

            writer.Write(">"c)
        End If

        ' The key lookup above has already run, but a non-empty DirectText wins: with Key "x" and
        ' DirectText "Hi", "Hi" is rendered.
        If Not String.IsNullOrEmpty(DirectText) Then
            Text = DirectText
        End If

        ' Encoding turns "a<b" into "a&lt;b"; with AsHtmlText False the text is written raw, so
        ' markup in it reaches the page as markup.
        If AsHtmlText Then
            writer.Write(Web.HttpUtility.HtmlEncode(Text))
        Else
            writer.Write(Text)
        End If

        ' Uses the same precedence as the opening branch, so the end tag always matches the start
        ' tag.
        If AsDiv Then
            writer.WriteEndTag("div")
        ElseIf AsSpan Then
            writer.WriteEndTag("span")
        End If
    End Sub
End Class
