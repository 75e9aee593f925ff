' Renders a row of tab headers as floated divs and switches the selected tab through a postback.
' The tab list and selected index live in ViewState, so they persist across postbacks, and
' ReloadContent rebuilds the child controls from them at each PreRender. Each enabled tab except
' the selected one is a link whose postback argument is "select=<index>". RaisePostBackEvent
' checks that argument before storing the new index and raising SelectedIndexChanged with the new
' and old positions.
Imports System.Web.UI.WebControls
Imports System.Web.UI

''' <summary>
''' Control use to display tabs. 
''' </summary>
Public Class IXRORIOTabs
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.IPostBackEventHandler

    ''' <summary>
    ''' Serializable because the item list is kept in ViewState.
    ''' </summary>
    <Serializable()> _
    Public Class IXRORIOTabsItem

        Public Sub New()

        End Sub

        Private _Text As String = ""
        Public Property Enabled As Boolean = True
        Public Property Text As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property
    End Class

    Public Class IXRORIOTabEventargs
        Inherits System.EventArgs

        Private _Index As Integer = 0
        Private _BeforeIndex As Integer = 0

        ''' <summary>
        ''' Friend, so only code in this assembly creates these arguments.
        ''' </summary>
        Friend Sub New(ByVal NewIndex As Integer, ByVal OldIndex As Integer)
            MyBase.New()
            _Index = NewIndex
            _BeforeIndex = OldIndex
        End Sub

        Public ReadOnly Property BeforeIndex() As Integer
            Get
                Return _BeforeIndex
            End Get
        End Property


        Public ReadOnly Property Index() As Integer
            Get
                Return _Index
            End Get
        End Property
    End Class

    Public Event SelectedIndexChanged As EventHandler(Of IXRORIOTabEventargs)

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    Public Property CssClassSelectTab As String = ""
    Public Property CssClassTab As String = ""
    Public Property CssClassTabTextLink As String = ""

    ''' <summary>
    ''' Created on first read and stored in ViewState, so items added on one request are still
    ''' present on postback; callers modify this same list instance directly.
    ''' </summary>
    Public ReadOnly Property Items() As List(Of IXRORIOTabsItem)
        Get
            If ViewState("Items") Is Nothing Then
                ViewState("Items") = New List(Of IXRORIOTabsItem)
            End If
            Return CType(ViewState("Items"), List(Of IXRORIOTabsItem))
        End Get
    End Property

    ''' <summary>
    ''' add title to the tabs
    ''' </summary>
    Public Sub AddItem(ByVal Text As String)
        ' Null or empty text is ignored, so no blank tab is added.
        If String.IsNullOrEmpty(Text) = False Then
            Dim item As New IXRORIOTabsItem
            item.Text = Text
            Items.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Index of the current control
    ''' </summary>
    Public Property SelectIndex() As Integer
        Get
            ' Falls back to 0, so the first tab is selected until a value is stored.
            If ViewState("SelectIndex") Is Nothing Then
                Return 0
            End If
            Return CType(ViewState("SelectIndex"), Integer)
        End Get
        Set(ByVal value As Integer)
            ViewState("SelectIndex") = value
        End Set
    End Property

    ''' <summary>
    ''' Property use to control space between each tab
    ''' </summary>
    Public Property SpacePixel As Integer = 10

    Public Sub ReloadContent()
        'Draw control here
        Dim FirstTab As Boolean = False
        ' Clearing first stops repeated calls, from a postback and again from PreRender, from
        ' duplicating the tabs.
        Controls.Clear()

        Dim selected As Boolean = False
        For i As Integer = 0 To Items.Count - 1
            selected = False
            With Items(i)
                Dim div As New WebControl(HtmlTextWriterTag.Div)

                Dim sb As New System.Text.StringBuilder
                sb.Append("<div")

                ' When both classes are empty this block is skipped, so selected stays False and
                ' the current tab is rendered as a link like the others.
                If String.IsNullOrEmpty(CssClassTab) = False OrElse String.IsNullOrEmpty(CssClassSelectTab) = False Then
                    If String.IsNullOrEmpty(CssClassTab) = False Then
                        div.CssClass = CssClassTab
                    End If

                    If i = SelectIndex Then 'Is selected item
                        selected = True
                        If String.IsNullOrEmpty(CssClassSelectTab) = False Then
                            ' With CssClassTab "tab" and CssClassSelectTab "sel" the class becomes
                            ' "tab sel"; with only the selected class set it is " sel".
                            div.CssClass &= " " & CssClassSelectTab
                        End If
                    End If
                End If

                div.Style("float") = "left"
                ' Every tab after the first is offset by SpacePixel, so the default 10 gives
                ' "10px;" as margin-left.
                If FirstTab = False Then
                    FirstTab = True
                Else
                    div.Style("margin-left") = String.Format("{0}px;", SpacePixel)
                End If

                If .Enabled = True Then 'Enable tabs
                    If selected = True Then 'Don't link
                        div.Controls.Add(New LiteralControl(Me.Page.Server.HtmlEncode(.Text)))
                    Else
                        Dim lnk As New HyperLink
                        lnk.NavigateUrl = Page.ClientScript.GetPostBackClientHyperlink(Me, "select=" & i)
                        lnk.Text = Me.Page.Server.HtmlEncode(.Text)
                        If String.IsNullOrEmpty(CssClassTabTextLink) = False Then
                            lnk.CssClass = CssClassTabTextLink
                        End If
                        div.Controls.Add(lnk)
                    End If
                Else 'Disable tabs
                    ' A disabled tab is never a link, even when it holds the selected index.
                    div.Controls.Add(New LiteralControl("<span style=""disabled:true;"">" & Me.Page.Server.HtmlEncode(.Text) & "</span>"))
                End If

                Me.Controls.Add(div)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Rebuilding at PreRender picks up items and selection changed by event handlers earlier in
    ''' the request.
    ''' </summary>
    Private Sub IXRORIOTabs_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ReloadContent()
    End Sub

    ''' <summary>
    ''' Update item when a link is selected
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
        If String.IsNullOrEmpty(eventArgument) = False Then
            Dim args As String() = eventArgument.Split(New Char() {"="c})
            If args.Length = 2 Then
                Select Case args(0).ToUpper
                    Case "SELECT"
                        Dim v As Integer

                        ' With three tabs and SelectIndex 0, "select=2" passes and selects tab 2,
                        ' while "select=3", "select=-1" or "select=0" is ignored.
                        If Integer.TryParse(args(1), v) AndAlso v >= 0 AndAlso v < Items.Count AndAlso v <> SelectIndex Then
                            ' Created before SelectIndex changes, so BeforeIndex holds the old
                            ' value.
                            Dim Args1 As IXRORIOTabEventargs = New IXRORIOTabEventargs(v, SelectIndex)
                            SelectIndex = v
                            ReloadContent()

                            ' The sender passed is the new index v, not this control.
                            RaiseEvent SelectedIndexChanged(v, Args1)
                        End If
                End Select
            End If
        End If
    End Sub

End Class
