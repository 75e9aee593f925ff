' Lists the items of any enumerable source after filtering them by the first character of a chosen
' text field (letter and number buttons) and by an optional search text. It then sorts them by a
' named property, optionally splits them into pages, and shows them in a DataList inside one
' absolutely positioned div, with optional label, letter bar, page-size bar, sort buttons, field
' selector, pager and search box above it. The child tree is built once in OnInit. Each binding
' runs PerformSelect, then PerformDataBinding, then LoadData, and finally binds the child
' repeaters; when DataSource is Nothing, DoDataSource asks a RequestDataSource handler for one.
' Page, letter, page size, sort, search text and selected row live in ViewState; every user action
' writes that state and then calls DataBind. The shared _RaiseSelectEvent flag turns off nested
' rebinding and events while property setters run inside a binding pass.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web.UI.HtmlControls

''' <summary>
''' DataBind on this DataBoundControl leads to the PerformSelect override below, and
''' IPostBackEventHandler receives the "Select=n" postbacks that clickable rows send.
''' </summary>
<System.Web.AspNetHostingPermission(System.Security.Permissions.SecurityAction.Demand, Level:=System.Web.AspNetHostingPermissionLevel.Minimal), System.Web.AspNetHostingPermission(System.Security.Permissions.SecurityAction.InheritanceDemand, Level:=System.Web.AspNetHostingPermissionLevel.Minimal)> Public Class IXRORIOListData
    Inherits System.Web.UI.WebControls.DataBoundControl
    Implements IPostBackEventHandler

    ''' <summary>
    ''' Raised once for each item the letter/number button repeater binds, because only that
    ''' repeater's ItemDataBound is forwarded here.
    ''' </summary>
    Public Event LetterlistItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
    ''' <summary>
    ''' Raised by the SelectedLetter setter only while _RaiseSelectEvent is True, after the rebind;
    ''' for ALL the Letter argument is an empty string.
    ''' </summary>
    Public Event SelectLetterChanged(ByVal sender As Object, ByVal e As LetterEventArgs)
    ''' <summary>
    ''' Raised by the CurrentPage setter for any positive value while _RaiseSelectEvent is True,
    ''' after the rebind attempt and even when no data source could be found.
    ''' </summary>
    Public Event PageChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event SortingChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised by DoDataSource when DataSource is Nothing; a handler must set DataSource, or the
    ''' action that needed data skips its rebind.
    ''' </summary>
    Public Event RequestDataSource(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised from the SelectIndex setter, from a row-click postback, and at the end of LoadData
    ''' when AutoSelectFirst picks row 0.
    ''' </summary>
    Public Event SelectItemChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Forwarded from the inner DataList after ListItemDataBound has run for the same item, because
    ''' that handler is attached first in the constructor.
    ''' </summary>
    Public Event ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
    ''' <summary>
    ''' Forwarded unchanged from the inner DataList's ItemCommand, so commands from buttons inside
    ''' row templates reach the page.
    ''' </summary>
    Public Event ItemDataCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs)
    ''' <summary>
    ''' Raised after a PAGESIZE command with a positive number, even when that size equals the
    ''' current one.
    ''' </summary>
    Public Event PageSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised after the field list box picks a different text field and the list has been rebound
    ''' with it.
    ''' </summary>
    Public Event FieldSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

#Region "Control Event"

#End Region
    ''' <summary>
    ''' Outer div that holds every section. The control's own begin and end tags are not rendered,
    ''' so this div takes the control's inline style, width and height.
    ''' </summary>
    Private _basediv As System.Web.UI.WebControls.WebControl
    ''' <summary>
    ''' While False, the SelectIndex, CurrentPage and SelectedLetter setters only store their value,
    ''' with no rebinding and no events. LoadData clears it for its whole pass and sets it back at
    ''' the end.
    ''' </summary>
    Private _RaiseSelectEvent As Boolean
    Private _LetterRepeater As Repeater
    Private _PageSizeRepeater As Repeater
    Private _SearchTextBox As TextBox
    Private _SearchTextDelete As ImageButton
    Private _FieldListBox As ListBox
    Private _DataRepeater As DataList
    Private _DataPanel As Panel
    ''' <summary>
    ''' Hidden form field that the panel's onscroll script fills with scrollTop, so the next
    ''' postback can restore the scroll position.
    ''' </summary>
    Private _DataPanelScrollPos As HtmlInputHidden
    Private _CtlFirstPage As System.Web.UI.WebControls.ImageButton
    Private _CtlSortDown As System.Web.UI.WebControls.ImageButton
    Private _CtlSortUp As System.Web.UI.WebControls.ImageButton
    Private _CtlPreviousPage As System.Web.UI.WebControls.ImageButton
    Private _CtlPageText As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Second pager text line, filled in LoadData with the filtered item count.
    ''' </summary>
    Private _CtlPageText2 As System.Web.UI.WebControls.Label
    Private _LabelText As System.Web.UI.WebControls.Label
    Private _NoDataLabel As System.Web.UI.WebControls.Label
    Private _CtlNextPage As System.Web.UI.WebControls.ImageButton
    Private _SearchTextBoxToolTip As String
    Private _CtlLastPage As System.Web.UI.WebControls.ImageButton

    ''' <summary>
    ''' ViewState key under which SelectIndex is stored.
    ''' </summary>
    Const ATTSELECTINDEX As String = "SelectIndex"

    ''' <summary>
    ''' Letter and number buttons keyed by their character, plus an "All" entry. LoadData replaces
    ''' it on every binding, and its Values become the letter repeater's data.
    ''' </summary>
    Private _LetterData As Dictionary(Of String, LetterItem)
    ''' <summary>
    ''' Page-size buttons built from PageSizeList in LoadData and bound to the page-size repeater.
    ''' </summary>
    Private _PageSizeData As List(Of PageSizeItem)
    ''' <summary>
    ''' Choices offered by the field list box. Each choice can turn the letter and number buttons on
    ''' or off while its field is the DataTextField.
    ''' </summary>
    Private _FieldList As List(Of FieldSelecterItem)

#Region "Fields"

    ''' <summary>
    ''' Items that passed the search and letter filters, in sorted order; paging and the DataList
    ''' read from this list.
    ''' </summary>
    Private _DataList As ArrayList
    ''' <summary>
    ''' Wraps _DataList when paging is on; its PageCount, IsFirstPage and IsLastPage drive the pager
    ''' buttons.
    ''' </summary>
    Private mydataSource As System.Web.UI.WebControls.PagedDataSource
    Private _SelectLetter As String
    Private _AllowInlineScrolling As Boolean

#Region "Style Properties"
    Private _CssClassSelectLetter As String
    Private _CssClassDisableLetter As String
    Private _CssClassSearchBox As String
    Private _CssClassSearchTextDelete As String
    Private _CssClassLetter As String
    Private _CssClassPageText As String
    Private _CssClassPager As String
    Private _CssClassFieldList As String
    Private _CssClassListTop As String
    Private _CssClassDataTable As String
    Private _CssClassSelectPageSize As String
    Private _CssClassPageSize As String
    Private _CssClassPageSizeImage As String
    Private _CssClassLabel As String
    Private _ShowLabelText As Boolean
    Private _FieldSelecterShow As Boolean
    Private _Pagging As Boolean
    Private _CanSelect As Boolean
    Private _Searchbox As Boolean
    Private _ShowSortDirection As Boolean
    ''' <summary>
    ''' Data item of the selected row, captured in ListItemDataBound while the DataList binds, and
    ''' cleared by LoadData just before that binding.
    ''' </summary>
    Private _SelectItem As Object 'New : Apply selected item before posback
    Private _FieldListBoxText As String
    Private _DataTableWidth As System.Web.UI.WebControls.Unit
#End Region


    Private _ImagePath As String
    Private _PageSizeList As Integer()
    Private _ShowPageSizeList As Boolean

    ''' <summary>
    ''' Not kept in ViewState, so it starts at None on each request. The SelectedLetter setter and
    ''' LoadData set it, and LoadData reads it to decide whether every item or only one letter's
    ''' items are listed.
    ''' </summary>
    Private _SelectTypeUsed As Selecttypes
    Private _SR As SR
    ''' <summary>
    ''' Count of items in _DataList after the last LoadData, across all pages.
    ''' </summary>
    Private _ListCount As Integer
    Private _ShowLetterList As Boolean
    Private _ShowNumberList As Boolean
    ''' <summary>
    ''' Pattern in which "%ID%" is replaced by the identity value of a row found by SelectByIdenty,
    ''' giving the client element id to scroll to.
    ''' </summary>
    Private _ItemIDTemplate As String


#End Region

#Region "Enum"

    ''' <summary>
    ''' None means no letter choice has been made yet in this request. All lists every item, and
    ''' Letter lists only items whose key starts with SelectedLetter.
    ''' </summary>
    Enum Selecttypes
        None = 0
        Letter = 1
        All = 2
    End Enum

#End Region

#Region "Sub Class"
    ''' <summary>
    ''' Argument of SelectLetterChanged; Letter is the chosen character, or an empty string when
    ''' SelectType is All.
    ''' </summary>
    Public Class LetterEventArgs
        Inherits EventArgs

        Private _Letter As String = ""
        Private _SelectType As Selecttypes = Selecttypes.None
        Friend Sub New(ByVal NewLetter As String, ByVal NewSelectType As Selecttypes)
            _Letter = NewLetter
            _SelectType = NewSelectType
        End Sub

        Public ReadOnly Property Letter() As String
            Get
                Return _Letter
            End Get
        End Property
        Public ReadOnly Property SelectType() As Selecttypes
            Get
                Return _SelectType
            End Get
        End Property

    End Class
    ''' <summary>
    ''' One choice in the field list box: Key is the property name that becomes DataTextField,
    ''' Description is the visible text, and the two flags decide whether the letter and number
    ''' buttons appear while it is selected.
    ''' </summary>
    Public Class FieldSelecterItem
        Private _Key As String
        Private _Description As String
        Private _ShowLetters As Boolean
        Private _ShowNumbers As Boolean
        ''' <summary>
        ''' Parses the form ToKeyString writes; for example "Name!_!True!_!False" gives Key "Name",
        ''' ShowLetters True and ShowNumbers False. Any other part count leaves all fields unset
        ''' with no error, Description is never set here, and Boolean.Parse throws on parts other
        ''' than True or False.
        ''' </summary>
        Friend Sub New(ByVal Data As String)
            If (String.IsNullOrEmpty(Data)) Then
                Throw New ArgumentException("The Data can not be Empty", "Data")
            Else
                Dim s() = Data.Split(New String() {"!_!"}, StringSplitOptions.None)
                If s.Length = 3 Then
                    _Key = s(0)
                    _ShowLetters = Boolean.Parse(s(1))
                    _ShowNumbers = Boolean.Parse(s(2))
                End If
            End If
        End Sub

        ''' <summary>
        ''' The short form shows letter buttons and hides number buttons for this field.
        ''' </summary>
        Public Sub New(ByVal Key As String, ByVal Description As String)
            Me.New(Key, Description, True, False)
        End Sub

        ''' <summary>
        ''' Empty or Nothing key or description throws ArgumentException, so every item added
        ''' through AddFieldSelector has both.
        ''' </summary>
        Public Sub New(ByVal Key As String, ByVal Description As String, ByVal ShowLetters As Boolean, ByVal ShowNumbers As Boolean)
            If String.IsNullOrEmpty(Key) Then
                Throw New ArgumentException("The Key can not be Empty", "Key")
            End If

            If String.IsNullOrEmpty(Description) Then
                Throw New ArgumentException("The Description can not be Empty", "Description")
            End If
            _Key = Key
            _Description = Description
            _ShowLetters = ShowLetters
            _ShowNumbers = ShowNumbers
        End Sub

        ''' <summary>
        ''' Boolean.ToString writes "True" or "False", which Boolean.Parse in the string constructor
        ''' reads back; the description is not part of the string.
        ''' </summary>
        Friend Function ToKeyString() As String
            Return _Key + "!_!" + _ShowLetters.ToString + "!_!" + _ShowNumbers.ToString
        End Function

        Public ReadOnly Property Key() As String
            Get
                Return _Key
            End Get
        End Property
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property ShowLetters() As Boolean
            Get
                Return _ShowLetters
            End Get
        End Property

        Public ReadOnly Property ShowNumbers() As Boolean
            Get
                Return _ShowNumbers
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Orders items by the value of one named public property, read through reflection and compared
    ''' as text without regard to case.
    ''' </summary>
    Private Class SortListArray
        Implements System.Collections.IComparer

        Private _Ascending As Boolean = True
        Private _FieldName As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal Ascending As Boolean, ByVal FieldName As String)
            _Ascending = Ascending
            _FieldName = FieldName
        End Sub

        ''' <summary>
        ''' A Nothing item, a Nothing property value or an empty field name counts as equal to
        ''' everything. Non-string values are turned into text first, so the numbers 9 and 10 sort
        ''' as "10" before "9". Descending order comes from swapping the operands.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            If x Is Nothing Or y Is Nothing Or String.IsNullOrEmpty(_FieldName) Then Return 0

            Dim sx As String = CType(x.GetType().GetProperty(_FieldName).GetValue(x, Nothing), String)
            Dim sy As String = CType(y.GetType().GetProperty(_FieldName).GetValue(y, Nothing), String)


            If sx Is Nothing Or sy Is Nothing Then Return 0

            If _Ascending Then
                Return New System.Collections.CaseInsensitiveComparer().Compare(sx, sy)
            Else
                Return New System.Collections.CaseInsensitiveComparer().Compare(sy, sx)
            End If

        End Function
    End Class
    ''' <summary>
    ''' One button of the page-size bar; its fields are Friend so LoadData can fill them after
    ''' construction.
    ''' </summary>
    Public NotInheritable Class PageSizeItem
        Friend _Size As Integer
        Friend _CssClass As String
        Friend _IsSelect As Boolean

        Public Sub New()
            _Size = 0
            _CssClass = ""
            _IsSelect = False
        End Sub


        Public ReadOnly Property CssClass() As String
            Get
                Return _CssClass
            End Get
        End Property

        Public ReadOnly Property Size() As Integer
            Get
                Return _Size
            End Get
        End Property

        Public ReadOnly Property IsSelect() As Boolean
            Get
                Return _IsSelect
            End Get
        End Property

    End Class
    ''' <summary>
    ''' One button of the letter bar: Key is the filter value and Letter the shown text. LoadData
    ''' flips _IsEnable, _IsSelect and _CssClass as it finds matching items.
    ''' </summary>
    Public NotInheritable Class LetterItem
        Private _Letter As String = ""
        Private _Key As String = ""
        Friend _CssClass As String = ""
        Friend _IsEnable As Boolean = False
        Friend _IsSelect As Boolean = False
        Friend Sub New(ByVal NewKey As String, ByVal NewLetter As String, ByVal NewCssClass As String)
            _Key = NewKey
            _Letter = NewLetter
            _CssClass = NewCssClass
        End Sub

        Friend Sub New(ByVal NewKey As String, ByVal NewLetter As String, ByVal NewCssClass As String, ByVal NewIsEnable As Boolean)
            _Key = NewKey
            _Letter = NewLetter
            _IsEnable = NewIsEnable
            _CssClass = NewCssClass
        End Sub

        Friend Sub New(ByVal NewKey As String, ByVal NewLetter As String, ByVal NewCssClass As String, ByVal NewIsEnable As Boolean, ByVal NewIsSelect As Boolean)
            _Key = NewKey
            _Letter = NewLetter
            _IsEnable = NewIsEnable
            _IsSelect = NewIsSelect
            _CssClass = NewCssClass
        End Sub


        Public ReadOnly Property Key() As String
            Get
                Return _Key
            End Get
        End Property

        Public ReadOnly Property Letter() As String
            Get
                Return _Letter
            End Get
        End Property

        Public ReadOnly Property CssClass() As String
            Get
                Return _CssClass
            End Get
        End Property


        Public ReadOnly Property IsEnable() As Boolean
            Get
                Return _IsEnable
            End Get
        End Property

        Public ReadOnly Property IsSelect() As Boolean
            Get
                Return _IsSelect
            End Get
        End Property
    End Class
#End Region

#Region "Handle Data Events"
    ''' <summary>
    ''' Empties the cached lists and detaches the DataList and pager sources; ViewState values such
    ''' as page, letter and selection, and the base DataSource, stay as they are.
    ''' </summary>
    Sub Clear()
        _DataList.Clear()
        _LetterData.Clear()
        _PageSizeData.Clear()
        mydataSource.DataSource = Nothing
        _DataRepeater.DataSource = Nothing
    End Sub
#End Region

#Region "Overridden Properties"

    ''' <summary>
    ''' Left empty so the control writes no outer tag of its own; _basediv is the outermost element
    ''' instead.
    ''' </summary>
    Public Overrides Sub RenderBeginTag(ByVal writer As System.Web.UI.HtmlTextWriter)
    End Sub

    Public Overrides Sub RenderEndTag(ByVal writer As System.Web.UI.HtmlTextWriter)
    End Sub
#End Region

#Region "Controls"

    ''' <summary>
    ''' Fires on postback because BuildControlLayout turns on AutoPostBack. Picking the field that
    ''' is already the text field (ignoring case) does nothing; otherwise the new field becomes both
    ''' text and sort field, and the list is rebound before the event is raised.
    ''' </summary>
    Private Sub FieldSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        If _FieldListBox.SelectedItem Is Nothing Then Exit Sub
        If Not (_FieldListBox.SelectedItem.Value.Equals(Me.DataTextField, System.StringComparison.InvariantCultureIgnoreCase)) Then
            'New field selected
            DataTextField = _FieldListBox.SelectedItem.Value
            _FieldListBoxText = _FieldListBox.SelectedItem.Text
            Me.DataSortField = DataTextField
            If DoDataSource() Then DataBind()
            RaiseEvent FieldSelectionChanged(Me, System.EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Runs once from OnInit, so the Show..., SearchBox, Pagging and AllowInlineScrolling flags
    ''' must be set before Init to change which sections exist. Sections are stacked with absolute
    ''' positions, and offSet adds up their heights: label 10px, letter bar 20px, action row 30px,
    ''' and the data panel gets the rest. For example, with the label and action row shown, the
    ''' letter bar sits at 10px, the action row at 30px and the data panel at 60px.
    ''' </summary>
    Private Sub BuildControlLayout()
        Dim offSet As Integer = 0

        _basediv.ID = Me.ID + "_BaseDiv"
        ' Copies the control's inline styles onto the base div, since the control's own tag is not
        ' rendered.
        For Each key As String In Me.Style.Keys
            _basediv.Style.Add(key, Me.Style(key))

        Next

        If Not Me.Width.IsEmpty Then
            _basediv.Width = Me.Width
        End If
        If Not Me.Height.IsEmpty Then
            _basediv.Height = Me.Height
        End If

        _DataRepeater.ID = Me.ID + "_Data"

        _DataPanel.ID = Me.ID + "_DataPanel"
        _DataPanelScrollPos.ID = Me.ID + "_ScrollPos"

        _FieldListBox.ID = Me.ID + "_DataFields"
        _SearchTextBox.ID = Me.ID + "_Searchbox"
        _SearchTextDelete.ID = Me.ID + "_SearchTextDelete"
        _CtlFirstPage.ID = Me.ID & "_PageFirst"
        _CtlPreviousPage.ID = Me.ID & "_PagePrevious"
        _CtlPageText.ID = Me.ID & "_PageText"
        _CtlPageText2.ID = Me.ID & "_PageText2"
        _CtlNextPage.ID = Me.ID & "_PageNext"
        _CtlLastPage.ID = Me.ID & "_PageLast"
        _CtlSortDown.ID = Me.ID + "_SortDown"
        _CtlSortUp.ID = Me.ID + "_SortUp"
        ' Stays disabled until LoadData adds at least one valid field choice.
        _FieldListBox.Enabled = False

        _CtlPageText.CssClass = _CssClassPageText
        _CtlPageText2.CssClass = _CssClassPageText


        'setup a composite control
        Controls.Clear()

            _basediv.CssClass = _CssClassDataTable

            'add the label and pageSizeChanged
            Dim LabelConDiv As New System.Web.UI.WebControls.WebControl(HtmlTextWriterTag.Div)
            LabelConDiv.Style("white-space") = "nowrap"

            LabelConDiv.Style("display") = "block"
            LabelConDiv.Style("position") = "absolute"
            Dim labelTable As New Table()
            labelTable.BorderStyle = BorderStyle.None
            labelTable.BorderWidth = New Unit(0)
            labelTable.CellPadding = 0
            labelTable.CellSpacing = 2
            labelTable.Width = New Unit(100, UnitType.Percentage)
            labelTable.Height = New Unit(25, UnitType.Pixel)

            Dim labelRow As New TableRow()

            Dim labelCell As New TableCell()
            labelCell.HorizontalAlign = HorizontalAlign.Center
            labelCell.VerticalAlign = VerticalAlign.Top
        labelCell.Wrap = False
        ' The label sits above the letter bar, so the 10px it adds moves every later section down.
        If _ShowLabelText Then
            Dim labelbasdiv As New System.Web.UI.WebControls.WebControl(HtmlTextWriterTag.Div)
            labelbasdiv.CssClass = _CssClassLabel
            labelbasdiv.Controls.Add(_LabelText)
            _basediv.Controls.Add(labelbasdiv)
            offSet += 10
        End If

        ' The letter repeater is always placed; when no letter or number buttons are built,
        ' LoadData still binds it with just the "All" entry or with nothing.
        labelCell.Controls.Add(_LetterRepeater)

        If _ShowPageSizeList Then
            ' This image URL is fixed and relative, unlike the pager images, which are prefixed
            ' with ImagePath.
            Dim img As New Image()
            img.ImageUrl = "images/tablerows_16.png"
            img.CssClass = _CssClassPageSizeImage

            img.ToolTip = _SR.GetString("Web_List_Tooltip_PageSize")
            labelCell.Controls.Add(img)

            labelCell.Controls.Add(_PageSizeRepeater)
        End If

            labelRow.Cells.Add(labelCell)
            labelTable.Rows.Add(labelRow)
            LabelConDiv.Controls.Add(labelTable)

            LabelConDiv.Style("padding") = "0px"
            LabelConDiv.Style("left") = "0px"
            LabelConDiv.Style("right") = "0px"
            LabelConDiv.Style("top") = offSet & "px"
            LabelConDiv.Style("height") = "20px"
            offSet += 20
            _basediv.Controls.Add(LabelConDiv)


        ' The action row exists only if at least one of pager, search box, field selector or sort
        ' buttons is turned on; otherwise the data panel moves up by 30px.
        If _Pagging Or _Searchbox Or _FieldSelecterShow Or _ShowSortDirection Then
            Dim PageConDiv As New System.Web.UI.WebControls.WebControl(HtmlTextWriterTag.Div)
            PageConDiv.Style("display") = "block"
            PageConDiv.Style("position") = "absolute"

            Dim actionTable As New Table()
            actionTable.BorderStyle = BorderStyle.None
            actionTable.BorderWidth = New Unit(0)

            actionTable.CssClass = _CssClassPager


            actionTable.CellPadding = 0
            actionTable.CellSpacing = 2
            actionTable.Width = New Unit(100, UnitType.Percentage)


            Dim actionRow As New TableRow()
            If _ShowSortDirection Or _FieldSelecterShow Then
                Dim actionCell As New TableCell()
                If _ShowSortDirection Then
                    _CtlSortDown.ToolTip = _SR.GetString("IXRORIOListData_Pager_SortDown")
                    ' DataSortDirection defaults to Descending, so on first display the down arrow
                    ' shows as active and the up arrow as disabled.
                    If Me.DataSortDirection = ComponentModel.ListSortDirection.Descending Then
                        _CtlSortDown.ImageUrl = "images/SortDown.png"
                    Else
                        _CtlSortDown.ImageUrl = "images/SortDown_dis.png"
                    End If
                    _CtlSortDown.Visible = True
                    actionCell.Controls.Add(_CtlSortDown)
                    _CtlSortUp.ToolTip = _SR.GetString("IXRORIOListData_Pager_SortUp")
                    If Me.DataSortDirection = ComponentModel.ListSortDirection.Descending Then
                        _CtlSortUp.ImageUrl = "images/SortUp_dis.png"
                    Else
                        _CtlSortUp.ImageUrl = "images/SortUp.png"
                    End If
                    _CtlSortUp.Visible = True
                    actionCell.Wrap = False

                    actionCell.Controls.Add(_CtlSortUp)

                    actionRow.Cells.Add(actionCell)
                End If



                If _FieldSelecterShow Then
                    actionCell = New TableCell()
                    actionCell.Wrap = False
                    _FieldListBox.CssClass = _CssClassFieldList
                    ' AutoPostBack makes a new choice post back at once, and
                    ' FieldSelectedIndexChanged handles it.
                    _FieldListBox.AutoPostBack = True
                    _FieldListBox.ToolTip = _SR.GetString("IXRORIOListData_Pager_FieldListBoxTooltip")
                    actionCell.HorizontalAlign = HorizontalAlign.Left
                    actionCell.VerticalAlign = VerticalAlign.Middle
                    actionCell.Controls.Add(_FieldListBox)
                    actionRow.Cells.Add(actionCell)
                End If
            End If

            ' Nested table with four 24px button cells (first, previous, next, last) around a cell
            ' holding the two page-text labels one above the other.
            If _Pagging Then
                Dim pagecountCell As New TableCell()
                pagecountCell.Width = New Unit(100, UnitType.Percentage)
                pagecountCell.HorizontalAlign = HorizontalAlign.Center
                pagecountCell.Wrap = False

                'Create a pagging Table 
                Dim ConTable As New Table()
                ConTable.BorderStyle = BorderStyle.None
                ConTable.BorderWidth = New Unit(0)
                ConTable.CssClass = _CssClassPager

                ConTable.CellPadding = 0
                ConTable.CellSpacing = 0
                Dim ConRow As New TableRow

                Dim CTLCell As New TableCell
                CTLCell.Controls.Add(_CtlFirstPage)
                CTLCell.HorizontalAlign = HorizontalAlign.Center
                CTLCell.Width = New Unit(24, Web.UI.WebControls.UnitType.Pixel)
                ConRow.Cells.Add(CTLCell)

                CTLCell = New TableCell
                CTLCell.HorizontalAlign = HorizontalAlign.Center
                CTLCell.Width = New Unit(24, Web.UI.WebControls.UnitType.Pixel)

                CTLCell.Controls.Add(_CtlPreviousPage)
                ConRow.Cells.Add(CTLCell)


                CTLCell = New TableCell
                CTLCell.Wrap = False
                CTLCell.HorizontalAlign = HorizontalAlign.Center

                Dim CoutTXTTable As New Table
                CoutTXTTable.CellPadding = 0
                CoutTXTTable.CellSpacing = 0
                CoutTXTTable.BorderWidth = New Unit(0)
                CoutTXTTable.BorderStyle = BorderStyle.None

                Dim CoutTXTRow As New TableRow
                Dim CoutTXTCell As New TableCell
                CoutTXTCell.Wrap = False
                CoutTXTCell.HorizontalAlign = HorizontalAlign.Center

                CoutTXTCell.Controls.Add(_CtlPageText)
                CoutTXTRow.Cells.Add(CoutTXTCell)
                CoutTXTTable.Rows.Add(CoutTXTRow)

                CoutTXTRow = New TableRow
                CoutTXTCell = New TableCell
                CoutTXTCell.Wrap = False
                CoutTXTCell.HorizontalAlign = HorizontalAlign.Center

                CoutTXTCell.Controls.Add(_CtlPageText2)
                CoutTXTRow.Cells.Add(CoutTXTCell)
                CoutTXTTable.Rows.Add(CoutTXTRow)

                CTLCell.Controls.Add(CoutTXTTable)

                ConRow.Cells.Add(CTLCell)

                CTLCell = New TableCell
                CTLCell.HorizontalAlign = HorizontalAlign.Center
                CTLCell.Width = New Unit(24, Web.UI.WebControls.UnitType.Pixel)

                CTLCell.Controls.Add(_CtlNextPage)
                ConRow.Cells.Add(CTLCell)

                CTLCell = New TableCell
                CTLCell.HorizontalAlign = HorizontalAlign.Center
                CTLCell.Width = New Unit(24, Web.UI.WebControls.UnitType.Pixel)
                CTLCell.Controls.Add(_CtlLastPage)
                ConRow.Cells.Add(CTLCell)



                ConTable.Rows.Add(ConRow)
                pagecountCell.Controls.Add(ConTable)
                actionRow.Cells.Add(pagecountCell)
            End If


            If Me.SearchBox Then
                _SearchTextBox.CssClass = _CssClassSearchBox
                _SearchTextBox.Columns = 15
                ' AutoPostBack posts on change; attaching TextChanged during Init lets the handler
                ' run in the same request's postback event phase.
                _SearchTextBox.AutoPostBack = True
                _SearchTextBox.ToolTip = Me.SearchTextBoxToolTip
                AddHandler _SearchTextBox.TextChanged, AddressOf TextChanged

                Dim actionCell = New TableCell()
                actionCell.Style.Add("position", "relative")
                actionCell.HorizontalAlign = HorizontalAlign.Right

                actionCell.Controls.Add(_SearchTextBox)
                actionRow.Cells.Add(actionCell)

                actionCell = New TableCell()

                _SearchTextDelete.ToolTip = _SR.GetString("IXRORIOListData_Pager_SearchboxDelete")
                _SearchTextDelete.ImageUrl = "images/SearchClearX.png"
                _SearchTextDelete.CssClass = _CssClassSearchTextDelete

                ' Starts hidden; TextChanged shows it once a non-empty search is recorded, and
                ' SearchTextDeleteClick hides it again.
                _SearchTextDelete.Visible = False
                AddHandler _SearchTextDelete.Click, AddressOf SearchTextDeleteClick

                actionCell.Controls.Add(_SearchTextDelete)
                actionRow.Cells.Add(actionCell)
            End If

            actionTable.Rows.Add(actionRow)
            PageConDiv.Controls.Add(actionTable)

            PageConDiv.Style("top") = offSet.ToString + "px"
            PageConDiv.Style("left") = "0px"
            PageConDiv.Style("right") = "0px"
            PageConDiv.Style("height") = "30px"
            offSet += 30

            _basediv.Controls.Add(PageConDiv)
        End If

        'Add the DataListPanel
        _DataPanel.Controls.Add(_DataRepeater)
        ' The DataList and the no-data label share the panel; PerformDataBinding shows exactly one
        ' of them after each binding.
        _DataPanel.Controls.Add(_NoDataLabel)


        _DataRepeater.Width = New Unit(100, UnitType.Percentage)

        'Add DataPanel
        _DataPanel.Style("display") = "block"
        _DataPanel.Style("position") = "absolute"
        ' The data panel starts below the sections above and stretches to the bottom of the base
        ' div.
        _DataPanel.Style("top") = offSet.ToString + "px"
        _DataPanel.Style("bottom") = "0px"
        _DataPanel.Style("right") = "0px"
        _DataPanel.Style("left") = "0px"
        _DataPanel.Width = New Unit(100, UnitType.Percentage)

        ' The hidden scroll field goes onto the control itself, not into the panel; the panel
        ' scrolls only vertically.
        If _AllowInlineScrolling Then
            Me.Controls.Add(_DataPanelScrollPos)
            _DataPanel.Style.Add("overflow-y", "auto")
            _DataPanel.Style.Add("overflow-x", "hidden")
        End If

        _basediv.Controls.Add(_DataPanel)

        Me.Controls.Add(_basediv)

        If _AllowInlineScrolling Then
            ' The posted form value is read during Init, before view state is applied; a numeric
            ' value above 0 is turned into a startup script that scrolls the panel back.
            Dim objScrollpos = Page.Request.Form(_DataPanelScrollPos.Name)
            If Not String.IsNullOrEmpty(objScrollpos) AndAlso IsNumeric(objScrollpos) Then PosAddPossion(objScrollpos)
            ' Each scroll writes the panel's scrollTop into the hidden field, so the next postback
            ' carries it.
            _DataPanel.Attributes.Add("onscroll", "JavaScript:document.getElementById('" + _DataPanelScrollPos.ClientID + "')" + ".value=this.scrollTop;")
        End If
    End Sub

    ''' <summary>
    ''' A position of 0 or less registers nothing, because the panel already starts at the top. The
    ''' script key includes the panel's client id, so it is registered at most once per request.
    ''' </summary>
    Private Sub PosAddPossion(ByVal Pos As Integer)
        If Pos > 0 Then
            Dim cstype As Type = Me.GetType()
            ' Get a ClientScriptManager reference from the Page class.
            Dim cs As ClientScriptManager = Page.ClientScript

            ' Check to see if the startup script is already registered.
            If Not cs.IsStartupScriptRegistered(cstype, _DataPanel.ClientID + "_setvalue") Then
                Dim cstext As String = "if(document.getElementById('" + _DataPanel.ClientID + "')" + "!=null) {document.getElementById('" + _DataPanel.ClientID + "').scrollTop=" + Pos.ToString + ";}"
                cs.RegisterStartupScript(cstype, _DataPanel.ClientID + "_setvalue", cstext, True)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls the panel so the element's parent starts at its top edge; the script checks that the
    ''' element exists before using it. Its key differs from the scroll-restore key, so both scripts
    ''' can be registered in one request.
    ''' </summary>
    Private Sub PosItemPossion(ByVal ItemName As String)
        If Not (String.IsNullOrEmpty(ItemName)) Then
            Dim cstype As Type = Me.GetType()
            ' Get a ClientScriptManager reference from the Page class.
            Dim cs As ClientScriptManager = Page.ClientScript

            ' Check to see if the startup script is already registered.
            If Not cs.IsStartupScriptRegistered(cstype, _DataPanel.ClientID + "_setvalueItem") Then

                Dim cstext As String = "if(document.getElementById('" + ItemName + "')" + ".parentElement!=null) { " + "document.getElementById('" + _DataPanel.ClientID + "')" + ".scrollTop=document.getElementById('" + ItemName + "')" + ".parentElement.offsetTop; }"
                cs.RegisterStartupScript(cstype, _DataPanel.ClientID + "_setvalueItem", cstext, True)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Any sender other than the down button means ascending. The arrow images are set again here
    ''' because the layout drew them in Init with the old direction.
    ''' </summary>
    Private Sub Sort_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender Is _CtlSortDown Then
            DataSortDirection = ComponentModel.ListSortDirection.Descending
        Else
            DataSortDirection = ComponentModel.ListSortDirection.Ascending
        End If

        If DataSortDirection = ComponentModel.ListSortDirection.Descending Then
            _CtlSortDown.ImageUrl = "images/SortDown.png"
            _CtlSortUp.ImageUrl = "images/SortUp_dis.png"
        Else
            _CtlSortDown.ImageUrl = "images/SortDown_dis.png"
            _CtlSortUp.ImageUrl = "images/SortUp.png"
        End If
        If DoDataSource() Then DataBind()

    End Sub

    ''' <summary>
    ''' Does nothing when the box is already empty; otherwise clears both the stored search and the
    ''' box, hides the clear button and rebinds without a filter.
    ''' </summary>
    Private Sub SearchTextDeleteClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not String.IsNullOrEmpty(_SearchTextBox.Text) Then
            Me.DataSearchText = ""
            _SearchTextBox.Text = ""
            _SearchTextDelete.Visible = False
            If DoDataSource() Then

                DataBind()
            End If
        End If
    End Sub
    ''' <summary>
    ''' A text that differs only in case from the stored search keeps the old search but still
    ''' rebinds. The search only filters items when SearchBox is True, because LoadData reads it
    ''' only then.
    ''' </summary>
    Private Sub TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        If String.IsNullOrEmpty(_SearchTextBox.Text) Then
            Me.DataSearchText = ""
            _SearchTextDelete.Visible = False
        Else
            If Not (DataSearchText.Equals(_SearchTextBox.Text, StringComparison.InvariantCultureIgnoreCase)) Then
                Me.DataSearchText = _SearchTextBox.Text
                _SearchTextDelete.Visible = True
            End If
        End If

        If DoDataSource() Then
            DataBind()
        End If

    End Sub
#End Region

#Region "Style Perpertys"

    ''' <summary>
    ''' When True, ListItemDataBound wraps each unselected row in a span whose click posts
    ''' "Select=index" back to this control.
    ''' </summary>
    Property CanSelect() As Boolean
        Get
            Return _CanSelect
        End Get
        Set(ByVal Value As Boolean)
            _CanSelect = Value
        End Set
    End Property

    Public Property CssClassLabel() As String
        Get
            Return _CssClassLabel
        End Get
        Set(ByVal Value As String)
            _CssClassLabel = Value
        End Set
    End Property

    Public Property CssClassPageSize() As String
        Get
            Return _CssClassPageSize
        End Get
        Set(ByVal Value As String)
            _CssClassPageSize = Value
        End Set
    End Property

    Public Property CssClassPageSizeImage() As String
        Get
            Return _CssClassPageSizeImage
        End Get
        Set(ByVal Value As String)
            _CssClassPageSizeImage = Value
        End Set
    End Property


    Public Property CssClassSelectPageSize() As String
        Get
            Return _CssClassSelectPageSize
        End Get
        Set(ByVal Value As String)
            _CssClassSelectPageSize = Value
        End Set
    End Property

    Public Property DataTableWidth() As System.Web.UI.WebControls.Unit
        Get
            Return _DataTableWidth
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            _DataTableWidth = Value
        End Set
    End Property

    Public Property CssClassDataTable() As String
        Get
            Return _CssClassDataTable
        End Get
        Set(ByVal Value As String)
            _CssClassDataTable = Value
        End Set
    End Property

    Public Property CssClassListTop() As String
        Get
            Return _CssClassListTop
        End Get
        Set(ByVal Value As String)
            _CssClassListTop = Value
        End Set
    End Property



    Public Property CssClassSearchTextDelete() As String
        Get
            Return _CssClassSearchTextDelete
        End Get
        Set(ByVal Value As String)
            _CssClassSearchTextDelete = Value
        End Set
    End Property

    ''' <summary>
    ''' Text of the field list entry that matched DataTextField in the last LoadData, or of the last
    ''' entry picked by the user.
    ''' </summary>
    Public ReadOnly Property FieldListBoxText() As String
        Get
            Return _FieldListBoxText
        End Get
    End Property

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' The setter toggles the list box's visibility right away, but the list box is only placed in
    ''' the layout when this is True at Init.
    ''' </summary>
    Property ShowFieldSelector() As Boolean
        Get
            Return _FieldSelecterShow
        End Get
        Set(ByVal Value As Boolean)
            _FieldSelecterShow = Value
            If Not _FieldListBox Is Nothing Then _FieldListBox.Visible = _FieldSelecterShow
        End Set
    End Property

    ''' <summary>
    ''' Throws ArgumentException for an empty key or description; the list box is refilled from
    ''' these entries on each binding.
    ''' </summary>
    Public Sub AddFieldSelector(ByVal Key As String, ByVal Description As String)
        _FieldList.Add(New FieldSelecterItem(Key, Description))
    End Sub

    Public Sub AddFieldSelector(ByVal Key As String, ByVal Description As String, ByVal ShowLetter As Boolean, ByVal ShowNumbers As Boolean)
        _FieldList.Add(New FieldSelecterItem(Key, Description, ShowLetter, ShowNumbers))
    End Sub

    ''' <summary>
    ''' Returns the live list, so changes made through it show in the field list box at the next
    ''' binding.
    ''' </summary>
    Public ReadOnly Property FieldSelecter() As List(Of FieldSelecterItem)
        Get
            Return _FieldList
        End Get
    End Property

    ''' <summary>
    ''' Forwards the letter repeater's item binding so pages can adjust letter buttons.
    ''' </summary>
    Sub LetterItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        RaiseEvent LetterlistItemDataBound(sender, e)
    End Sub

    ''' <summary>
    ''' Kept in the inner label's Text, so the value lives in that label's state, not in a field of
    ''' this control.
    ''' </summary>
    Public Property LabelText() As String
        Get
            Return _LabelText.Text
        End Get
        Set(ByVal Value As String)
            _LabelText.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Template for each page-size button; its data item is a PageSizeItem with Size, CssClass and
    ''' IsSelect.
    ''' </summary>
    <TemplateContainer(GetType(RepeaterItem)), Description("PageSize_ItemTemplate"), PersistenceMode(PersistenceMode.InnerProperty), DefaultValue(CType(Nothing, String)), Browsable(False)> _
    Public Overridable Property PageSizeItemTemplate() As ITemplate
        Get
            Return _PageSizeRepeater.ItemTemplate
        End Get
        Set(ByVal value As ITemplate)
            _PageSizeRepeater.ItemTemplate = value

        End Set
    End Property

    ''' <summary>
    ''' Template for each letter button; its data item is a LetterItem. A "FILTER" command with the
    ''' item's key as argument triggers filtering in LetterItemCommand.
    ''' </summary>
    <TemplateContainer(GetType(RepeaterItem)), Description("Letter_ItemTemplate"), PersistenceMode(PersistenceMode.InnerProperty), DefaultValue(CType(Nothing, String)), Browsable(False)> _
    Public Overridable Property LetterItemTemplate() As ITemplate
        Get
            Return _LetterRepeater.ItemTemplate
        End Get
        Set(ByVal value As ITemplate)
            _LetterRepeater.ItemTemplate = value

        End Set
    End Property

    ''' <summary>
    ''' Template for normal rows of the inner DataList; rows get the clickable wrapper when
    ''' CanSelect is True.
    ''' </summary>
    <TemplateContainer(GetType(DataListItem)), Description("DataItemTemplate"), PersistenceMode(PersistenceMode.InnerProperty), DefaultValue(CType(Nothing, String)), Browsable(False)> _
   Public Overridable Property DataItemTemplate() As ITemplate
        Get
            Return _DataRepeater.ItemTemplate
        End Get
        Set(ByVal value As ITemplate)
            _DataRepeater.ItemTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Template for the row at SelectIndex; this row never gets the clickable wrapper.
    ''' </summary>
    <TemplateContainer(GetType(DataListItem)), Description("DataSelectedItemTemplate"), Browsable(False), PersistenceMode(PersistenceMode.InnerProperty), DefaultValue(CType(Nothing, String))> _
    Public Overridable Property DataSelectedItemTemplate() As ITemplate
        Get
            Return _DataRepeater.SelectedItemTemplate
        End Get
        Set(ByVal value As ITemplate)
            _DataRepeater.SelectedItemTemplate = value
        End Set
    End Property

    <TemplateContainer(GetType(DataListItem)), Description("AlternatingItemTemplate"), Browsable(False), PersistenceMode(PersistenceMode.InnerProperty), DefaultValue(CType(Nothing, String))> _
    Public Overridable Property DataAlternatingItemTemplate() As ITemplate
        Get
            Return _DataRepeater.AlternatingItemTemplate
        End Get
        Set(ByVal value As ITemplate)
            _DataRepeater.AlternatingItemTemplate = value
        End Set
    End Property


    <TemplateContainer(GetType(DataListItem)), Description("DataHeaderTemplate"), PersistenceMode(PersistenceMode.InnerProperty), DefaultValue(CType(Nothing, String)), Browsable(False)> _
    Public Overridable Property DataHeaderTemplate() As ITemplate
        Get
            Return _DataRepeater.HeaderTemplate
        End Get
        Set(ByVal value As ITemplate)
            _DataRepeater.HeaderTemplate = value
        End Set
    End Property

    <TemplateContainer(GetType(DataListItem)), Description("DataFooterTemplate"), Browsable(False), PersistenceMode(PersistenceMode.InnerProperty), DefaultValue(CType(Nothing, String))> _
    Public Overridable Property DataFooterTemplate() As ITemplate
        Get
            Return _DataRepeater.FooterTemplate
        End Get
        Set(ByVal value As ITemplate)
            _DataRepeater.FooterTemplate = value

        End Set
    End Property


    ''' <summary>
    ''' Nothing is ignored and the previous class stays; the same guard holds for the CSS class
    ''' properties below.
    ''' </summary>
    Public Property CssClassSearchBox() As String
        Get
            Return _CssClassSearchBox
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Exit Property
            _CssClassSearchBox = Value
        End Set
    End Property

    Public Property CssClassFieldList() As String
        Get
            Return _CssClassFieldList
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Exit Property
            _CssClassFieldList = Value
        End Set
    End Property

    Public Property CssClassLetter() As String
        Get
            Return _CssClassLetter
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Exit Property
            _CssClassLetter = Value
        End Set
    End Property

    Public Property CssClassPager() As String
        Get
            Return _CssClassPager
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Exit Property
            _CssClassPager = Value
        End Set
    End Property

    Public Property CssClassPageText() As String
        Get
            Return _CssClassPageText
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Exit Property
            _CssClassPageText = Value
        End Set
    End Property

    ''' <summary>
    ''' Updated only by LoadData, so it shows the count from the most recent binding.
    ''' </summary>
    Public ReadOnly Property ListCount() As Integer
        Get
            Return _ListCount
        End Get
    End Property

  Public Property CssClassDisableLetter() As String
        Get
            Return _CssClassDisableLetter
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Exit Property
            _CssClassDisableLetter = Value
        End Set
    End Property

    Public Property CssClassSelectLetter() As String
        Get
            Return _CssClassSelectLetter
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Exit Property
            _CssClassSelectLetter = Value
        End Set

    End Property


    ''' <summary>
    ''' Prefixed as-is to the pager image names, so it needs its own trailing separator; for example
    ''' "img/" gives "img/pagging_pfirst.png".
    ''' </summary>
    Public Property ImagePath() As String
        Get
            Return _ImagePath
        End Get
        Set(ByVal Value As String)
            _ImagePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears the selection through the SelectIndex setter. When events are on, that rebinds and
    ''' raises SelectItemChanged, and during that rebind AutoSelectFirst can select row 0 again.
    ''' </summary>
    Public Sub DeSelect()
        Dim AutoSel As Boolean = AutoSelectFirst
        SelectIndex = -1
        AutoSelectFirst = AutoSel
    End Sub

    ''' <summary>
    ''' Stored in ViewState, default False. When True, LoadData selects row 0 whenever items exist
    ''' and nothing is selected.
    ''' </summary>
    Public Property AutoSelectFirst() As Boolean
        Get
            Dim o As Object = ViewState("AutoSelectFirst")
            If o Is Nothing Then Return False
            Return CType(o, Boolean)
        End Get
        Set(ByVal Value As Boolean)
            ViewState("AutoSelectFirst") = Value
        End Set
    End Property

    ''' <summary>
    ''' Only positive entries become buttons, and the entry equal to PageSize is marked as selected.
    ''' </summary>
    Public Property PageSizeList() As Integer()
        Get
            Return _PageSizeList
        End Get
        Set(ByVal Value As Integer())
            _PageSizeList = Value
        End Set
    End Property


    ''' <summary>
    ''' Nothing is ignored, and so is any value set while the text box does not exist; the value is
    ''' also applied to the box when the layout is built.
    ''' </summary>
    Public Property SearchTextBoxToolTip() As String
        Get
            Return _SearchTextBoxToolTip
        End Get
        Set(ByVal Value As String)
            If (Not Value Is Nothing) AndAlso Not (_SearchTextBox Is Nothing) Then
                _SearchTextBoxToolTip = Value
                _SearchTextBox.ToolTip = _SearchTextBoxToolTip
            End If
        End Set
    End Property


       Public Property ShowLabelText() As Boolean
        Get
            Return _ShowLabelText
        End Get
        Set(ByVal Value As Boolean)
            _ShowLabelText = Value
        End Set
    End Property

    Public Property ShowPageSizeList() As Boolean
        Get
            Return _ShowPageSizeList
        End Get
        Set(ByVal Value As Boolean)
            _ShowPageSizeList = Value
        End Set
    End Property

    Public Property ShowSortDirection() As Boolean
        Get
            Return _ShowSortDirection
        End Get
        Set(ByVal Value As Boolean)
            _ShowSortDirection = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by LoadData on each binding, so a change shows at the next DataBind.
    ''' </summary>
    Public Property ShowLetterList() As Boolean
        Get
            Return _ShowLetterList
        End Get
        Set(ByVal Value As Boolean)
            _ShowLetterList = Value
        End Set
    End Property

       Public Property ShowNumberList() As Boolean
        Get
            Return _ShowNumberList
        End Get
        Set(ByVal Value As Boolean)
            _ShowNumberList = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in ViewState, default empty string. Setting it also copies the text into the search
    ''' box, unless the value is Nothing.
    ''' </summary>
    Public Property DataSearchText() As String
        Get
            Dim o As Object = ViewState("DataSearchText")
            If o Is Nothing Then Return ""
            Return CType(o, String)
        End Get
        Set(ByVal Value As String)
            ViewState("DataSearchText") = Value
            If Not (Value Is Nothing) AndAlso Not (_SearchTextBox Is Nothing) Then _SearchTextBox.Text = Value

        End Set
    End Property

    ''' <summary>
    ''' Property whose text gives each item's first character and is matched against the search;
    ''' when empty, LoadData uses the first property of each item. After Init, a change marks the
    ''' control for rebinding.
    ''' </summary>
    Public Property DataTextField() As String
        Get
            Dim o As Object = ViewState("DataTextField")
            If o Is Nothing Then Return String.Empty
            Return CType(o, String)
        End Get
        Set(ByVal Value As String)
            ViewState("DataTextField") = Value
            If Me.Initialized Then OnDataPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Only used when AllowInlineScrolling is True and SelectByIdenty finds a row.
    ''' </summary>
    Public Property ItemIDTemplate() As String
        Get
            Return _ItemIDTemplate
        End Get
        Set(ByVal Value As String)
            _ItemIDTemplate = Value
        End Set
    End Property

   ''' <summary>
   ''' Decides at Init whether the panel scrolls and keeps its scroll position, and decides in
   ''' LoadData whether a found identity row is scrolled into view.
   ''' </summary>
   Public Property AllowInlineScrolling() As Boolean
        Get
            Return _AllowInlineScrolling
        End Get
        Set(ByVal Value As Boolean)
            _AllowInlineScrolling = Value
        End Set
    End Property

    ''' <summary>
    ''' When no item was captured yet but the DataList has a selected row, rebinds with events
    ''' suppressed so ListItemDataBound can capture it. This returns Nothing when no data source is
    ''' available.
    ''' </summary>
    Public ReadOnly Property SelectItem() As Object
        Get
            If _SelectItem Is Nothing AndAlso _DataRepeater.SelectedIndex > -1 Then
                If DoDataSource() Then
                    Dim RaiseE As Boolean = _RaiseSelectEvent
                    _RaiseSelectEvent = False
                    DataBind()
                    _RaiseSelectEvent = RaiseE
                End If
            End If
            Return _SelectItem
        End Get
    End Property

    ''' <summary>
    ''' Object whose DataIdentyField value LoadData looks for; it is cleared once a matching item is
    ''' found.
    ''' </summary>
    Dim SelectIdent As Object
    ''' <summary>
    ''' Identy must itself have a DataIdentyField property, because LoadData reads that property
    ''' from it. The letter is forced to ALL so the item cannot be filtered out by a letter; with
    ''' events on, that setter rebinds at once and the match is made in that LoadData.
    ''' </summary>
    Public Function SelectByIdenty(ByVal Identy As Object) As Integer
        If Not (Identy Is Nothing) AndAlso Not (String.IsNullOrEmpty(Me.DataIdentyField)) Then
            SelectIdent = Identy
            SelectedLetter = "ALL"
        End If
    End Function

    ''' <summary>
    ''' Stored in ViewState, with -1 for no selection. With paging on, a row click stores the row's
    ''' index on the current page. The setter rebinds and raises SelectItemChanged only for a new
    ''' value, only while _RaiseSelectEvent is True, and only if a data source is found.
    ''' </summary>
    Public Property SelectIndex() As Integer
        Get
            Dim o As Object = ViewState(ATTSELECTINDEX)
            If (o Is Nothing) Then
                Return -1
            End If
            Return CType(o, Integer)
        End Get
        Set(ByVal Value As Integer)
            Dim doSelect As Boolean = True

            If Not (ViewState(ATTSELECTINDEX) Is Nothing) Then
                If (ViewState(ATTSELECTINDEX) = Value) Then
                    doSelect = False
                Else
                    ViewState(ATTSELECTINDEX) = Value
                End If
            Else
                ViewState(ATTSELECTINDEX) = Value
            End If

            If doSelect Then
                If _RaiseSelectEvent Then
                    If DoDataSource() Then
                        DataBind()
                        If _RaiseSelectEvent Then RaiseEvent SelectItemChanged(Me, System.EventArgs.Empty)
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored in ViewState, default Descending; after Init a change marks the control for
    ''' rebinding.
    ''' </summary>
    Public Property DataSortDirection() As ComponentModel.ListSortDirection
        Get
            Dim o As Object = ViewState("DataSortDirection")
            If o Is Nothing Then Return ComponentModel.ListSortDirection.Descending
            Return CType(o, ComponentModel.ListSortDirection)
        End Get
        Set(ByVal Value As ComponentModel.ListSortDirection)
            ViewState("DataSortDirection") = Value
            If Me.Initialized Then OnDataPropertyChanged()
        End Set
    End Property

  ''' <summary>
  ''' Name of the property that SelectByIdenty compares between its argument and each item.
  ''' </summary>
  Public Property DataIdentyField() As String
        Get
            Dim o As Object = ViewState("DataIdentyField")
            If o Is Nothing Then Return String.Empty
            Return CType(o, String)
        End Get
        Set(ByVal Value As String)
            ViewState("DataIdentyField") = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty means no sorting, so items keep their source order; FieldSelectedIndexChanged sets it
    ''' to the new text field.
    ''' </summary>
    Public Property DataSortField() As String
        Get
            Dim o As Object = ViewState("DataSortField")
            If o Is Nothing Then Return String.Empty
            Return CType(o, String)
        End Get
        Set(ByVal Value As String)
            ViewState("DataSortField") = Value
            If Me.Initialized Then OnDataPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' One-based page number in ViewState, default 1. Values below 1 are ignored; values above the
    ''' page count are accepted here and lowered to the last page by LoadData.
    ''' </summary>
    Public Property CurrentPage() As Integer
        Get
            Dim o As Object = ViewState("CurrentPage")
            If o Is Nothing Then Return 1
            Return CType(o, Integer)
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 Then
                ViewState("CurrentPage") = Value
                If _RaiseSelectEvent Then
                    If DoDataSource() Then DataBind()
                    RaiseEvent PageChanged(Me, System.EventArgs.Empty)
                End If

            End If
        End Set
    End Property

    Public Property NoDataText() As String
        Get
            Return _NoDataLabel.Text
        End Get
        Set(ByVal Value As String)
            _NoDataLabel.Text = Value
        End Set
    End Property

    Public Property CssClassNoDataText() As String
        Get
            Return _NoDataLabel.CssClass
        End Get
        Set(ByVal Value As String)
            _NoDataLabel.CssClass = Value
        End Set
    End Property

    Public Property SearchBox() As Boolean
        Get
            Return _Searchbox
        End Get
        Set(ByVal Value As Boolean)
            _Searchbox = Value
        End Set
    End Property

    Public Property Pagging() As Boolean
        Get
            Return _Pagging
        End Get
        Set(ByVal Value As Boolean)
            _Pagging = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in ViewState, default 10; values below 1 become 1, so 0 gives 1. After Init, a new
    ''' value rebinds at once, but the current page is not reset and LoadData lowers it if it is now
    ''' past the end.
    ''' </summary>
    Public Property PageSize() As Integer
        Get
            Dim o As Object = ViewState("PageSize")
            If o Is Nothing Then Return 10    ' Default value of 10
            Return CType(o, Integer)
        End Get
        Set(ByVal Value As Integer)
            If (Value < 1) Then Value = 1

            If (Not (ViewState("PageSize") Is Nothing)) AndAlso (ViewState("PageSize") = Value) Then
                ' Do nothing
            Else
                ViewState("PageSize") = Value

                If Me.Initialized Then
                    If DoDataSource() Then DataBind()
                End If

            End If

            If Me.Initialized Then OnDataPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Written only by LoadData from the paged source; negative values are ignored and the default
    ''' is 1.
    ''' </summary>
    Public Property PageCount() As Integer
        Get
            Dim o As Object = ViewState("PageCount")
            If o Is Nothing Then Return 1    ' Default value of 1
            Return CType(o, Integer)
        End Get
        Friend Set(ByVal Value As Integer)
            If (Value > -1) Then ViewState("PageCount") = Value
        End Set
    End Property

    Function CreateClickEvent(ByVal Con As Control) As String
        Dim s As String = ""
        If TypeOf Con Is DataListItem Then
            Dim li As DataListItem = CType(Con, DataListItem)
        End If
        Return s
    End Function

#End Region

#Region "Handle Data"

#Region "override"
    ''' <summary>
    ''' Assigning a different object clears the cached item and letter lists; assigning the same
    ''' reference again does nothing.
    ''' </summary>
    Public Overrides Property DataSource() As Object
        Get
            Return MyBase.DataSource
        End Get
        Set(ByVal Value As Object)
            If Value IsNot MyBase.DataSource Then
                _DataList.Clear()
                _LetterData.Clear()
                MyBase.DataSource = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' For a direct DataSource, OnDataBinding runs before the select; for a DataSourceID it runs
    ''' inside the callback. The callback leads to PerformDataBinding and LoadData.
    ''' </summary>
    Protected Overrides Sub PerformSelect()
        If Not IsBoundUsingDataSourceID Then OnDataBinding(EventArgs.Empty)
        GetData().Select(CreateDataSourceSelectArguments(), AddressOf OnDataSourceViewSelectCallback)
        RequiresDataBinding = False
        MarkAsDataBound()
        OnDataBound(EventArgs.Empty)
    End Sub

    Private Sub OnDataSourceViewSelectCallback(ByVal retrievedData As IEnumerable)
        If IsBoundUsingDataSourceID Then OnDataBinding(EventArgs.Empty)
        PerformDataBinding(retrievedData)
    End Sub

#End Region

    ''' <summary>
    ''' Defaults to "ALL" when nothing is stored. Any spelling of "all" is stored as "ALL"; other
    ''' letters are stored as given. Empty or Nothing is ignored.
    ''' </summary>
    Public Property SelectedLetter() As String
        Get
            If Me.ViewState("selletter") Is Nothing Then
                Return "ALL" 'we are waiting for new Letter to select first Index
            Else
                Return CStr(Me.ViewState("selletter"))
            End If
        End Get
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then

                ' Returns to page 1 with events suppressed, so the letter change leads to only one
                ' rebind and one event.
                If CurrentPage <> 1 Then
                    If _RaiseSelectEvent Then
                        _RaiseSelectEvent = False
                        CurrentPage = 1
                        _RaiseSelectEvent = True
                    Else
                        CurrentPage = 1
                    End If
                End If

                If Value.Equals("ALL", StringComparison.InvariantCultureIgnoreCase) Then
                    _SelectTypeUsed = Selecttypes.All
                    Me.ViewState("selletter") = "ALL"
                    ' With events on, the stored selection is cleared silently, the list is
                    ' rebound once and SelectLetterChanged follows. With events off (inside
                    ' LoadData) only the state is written.
                    If _RaiseSelectEvent Then
                        _RaiseSelectEvent = False
                        SelectIndex = -1
                        _RaiseSelectEvent = True
                        If DoDataSource() Then DataBind()
                        RaiseEvent SelectLetterChanged(Me, New LetterEventArgs("", Selecttypes.All))
                    End If
                Else
                    _SelectTypeUsed = Selecttypes.Letter
                    Me.ViewState("selletter") = Value
                    If _RaiseSelectEvent Then
                        _RaiseSelectEvent = False
                        SelectIndex = -1
                        _RaiseSelectEvent = True
                        If DoDataSource() Then DataBind()
                        RaiseEvent SelectLetterChanged(Me, New LetterEventArgs(Value, Selecttypes.Letter))
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when DataSource is already set, or when a RequestDataSource handler supplied one;
    ''' otherwise False, and callers skip DataBind.
    ''' </summary>
    Private Function DoDataSource() As Boolean
        If DataSource Is Nothing Then
            RaiseEvent RequestDataSource(Me, EventArgs.Empty)
            If Not DataSource Is Nothing Then Return True
        Else
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' LoadData prepares _DataList, the letter dictionary and the DataList source. Binding the
    ''' DataList afterwards captures the selected item, and an empty page swaps the DataList for the
    ''' no-data label.
    ''' </summary>
    Protected Overrides Sub PerformDataBinding(ByVal retrievedData As IEnumerable)
        Me._DataList.Clear()
        Me._LetterData.Clear()

        MyBase.PerformDataBinding(retrievedData)
        LoadData(retrievedData)
        If Not _DataRepeater Is Nothing AndAlso Not _DataRepeater.DataSource Is Nothing Then
            _DataRepeater.Visible = True
            _NoDataLabel.Visible = False
            _DataRepeater.DataBind()
            If _DataRepeater.Items.Count <= 0 Then
                _DataRepeater.Visible = False
                _NoDataLabel.Visible = True
            End If
        End If

        If Not _LetterRepeater Is Nothing AndAlso Not _LetterRepeater.DataSource Is Nothing Then _LetterRepeater.DataBind()
        If Not _PageSizeRepeater Is Nothing AndAlso Not _PageSizeRepeater.DataSource Is Nothing Then _PageSizeRepeater.DataBind()

    End Sub

    ''' <summary>
    ''' Pager buttons send "PAGER" with 1 first, 2 previous, 3 next and 4 last. For example, on page
    ''' 3 of 5: "2" gives 2, "3" gives 4 and "4" gives 5. On page 5, "3" stays 5, so CurrentPage is
    ''' not set and no event follows.
    ''' </summary>
    Private Sub ItemCommand(ByVal source As Object, ByVal e As CommandEventArgs)
        If String.IsNullOrEmpty(e.CommandName) Then Exit Sub
        If String.IsNullOrEmpty(e.CommandArgument) Then Exit Sub
        Dim Pos As Integer
        Dim cmdName As String = e.CommandName.ToUpper()
        If cmdName = "PAGER" Then
            Pos = CurrentPage
            Select Case e.CommandArgument
                Case "1"
                    Pos = 1
                Case "2"
                    Pos = Pos - 1
                    If Pos < 1 Then Pos = 1
                Case "3"
                    Pos = Pos + 1
                    If Pos > PageCount Then Pos = PageCount
                Case "4"
                    Pos = PageCount
            End Select
            If Pos <> CurrentPage Then CurrentPage = Pos

        End If
    End Sub

    ''' <summary>
    ''' Shared by the letter and page-size repeaters, and chooses the action by command name,
    ''' ignoring case. Clicking the letter that is already selected does nothing.
    ''' </summary>
    Private Sub LetterItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs)
        If String.IsNullOrEmpty(e.CommandName) Then Exit Sub
        If String.IsNullOrEmpty(e.CommandArgument) Then Exit Sub

        Dim cmdName As String = e.CommandName.ToUpper()
        
        If cmdName = "FILTER" Then
            Dim clickedLetter As String = CStr(e.CommandArgument)
            If clickedLetter.ToUpper() = "ALL" Then
                If Me.SelectedLetter <> "ALL" Then Me.SelectedLetter = "ALL"
                'Letter changed, cause a data refresh

            Else
                If Not (SelectedLetter.Equals(clickedLetter, StringComparison.InvariantCultureIgnoreCase)) Then
                    SelectedLetter = clickedLetter
                End If

            End If
        ElseIf cmdName = "PAGESIZE" Then
            Dim NewPageSize As Integer = 0
            ' A non-numeric or non-positive argument is ignored with no event.
            If Integer.TryParse(CStr(e.CommandArgument), NewPageSize) AndAlso NewPageSize > 0 Then
                Me.PageSize = NewPageSize
                RaiseEvent PageSizeChanged(Me, System.EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs inside each binding with events off the whole time, so the setters it calls only store
    ''' state. Its steps are: fill the field list, build the number and letter buttons, filter
    ''' items, sort, page and select, add the "All" button, and build the page-size buttons.
    ''' </summary>
    Private Sub LoadData(ByVal retrievedData As IEnumerable)
        Dim NeedSelectFirst As Boolean = False
        _RaiseSelectEvent = False
        _ListCount = 0

        _LetterData = New Dictionary(Of String, LetterItem)
        _PageSizeData = New List(Of PageSizeItem)

        Dim AddSelectLetter As Boolean = True
        Dim SelSelector As FieldSelecterItem = Nothing
        ' The selector entry whose key equals DataTextField exactly (case-sensitive) becomes
        ' SelSelector; when none matches, numbers are never shown and letters are.
        If _FieldList.Count > 0 AndAlso _FieldSelecterShow Then
            ' Ajoute les items dans le selecteur 
            _FieldListBox.Items.Clear()

            For Each itSel As FieldSelecterItem In _FieldList
                If Not String.IsNullOrEmpty(itSel.Key) Then
                    If Not String.IsNullOrEmpty(itSel.Description) Then
                        Dim tmpick As ListItem = New ListItem(itSel.Description, itSel.Key)
                        If Me.DataTextField.Equals(itSel.Key) Then
                            tmpick.Selected = True
                            SelSelector = itSel
                            _FieldListBoxText = tmpick.Text
                        End If

                        _FieldListBox.Items.Add(tmpick)
                        _FieldListBox.Enabled = True
                    End If
                End If
            Next

        End If

        'Load Numérique
        If ShowNumberList Then
            ' Number buttons need ShowNumberList and also a matching selector entry with
            ' ShowNumbers set.
            Dim addNumerics As Boolean = False

            If SelSelector IsNot Nothing Then
                addNumerics = SelSelector.ShowNumbers
            End If

            If addNumerics Then
                Dim clet() = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0"}

                For Each clt As String In clet
                    ' All buttons start with the disabled style; the item loop enables those that
                    ' some item starts with.
                    _LetterData.Add(clt, New LetterItem(clt, clt, _CssClassDisableLetter))
                Next

            End If

        End If

        If ShowLetterList Then
            Dim addLetters As Boolean = True

            If SelSelector IsNot Nothing Then
                addLetters = SelSelector.ShowLetters
            End If

            If addLetters Then
                Dim clet() = {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}
                For Each clt As String In clet
                    _LetterData.Add(clt, New LetterItem(clt, clt, _CssClassDisableLetter))
                Next
            End If
        End If


        If Not retrievedData Is Nothing Then
            Dim FilterItem As String = ""
            ' The search filter applies only when the search box is turned on.
            If _Searchbox Then FilterItem = DataSearchText
            Dim sdatakey As String = String.Empty
            Dim tmpSelectItem As Object = Nothing
            For Each itm In retrievedData
                ' Only the first matching item is kept, because SelectIdent is cleared right after
                ' a match.
                If Not SelectIdent Is Nothing AndAlso Not String.IsNullOrEmpty(Me.DataIdentyField) Then
                    Dim actvalue As Object = DataBinder.GetPropertyValue(itm, DataIdentyField)
                    Dim selvalue As Object = DataBinder.GetPropertyValue(SelectIdent, DataIdentyField)
                    ' Both values must have exactly the same runtime type, so an Integer identity
                    ' does not match a Long with the same number. A null identity matches nothing.
                    If actvalue IsNot Nothing AndAlso selvalue IsNot Nothing AndAlso actvalue.GetType.Equals(selvalue.GetType) AndAlso selvalue.Equals(actvalue) Then
                        tmpSelectItem = itm
                        If _AllowInlineScrolling AndAlso Not String.IsNullOrEmpty(ItemIDTemplate) Then
                            ' For example, the template "row_%ID%" with identity 42 gives
                            ' "row_42", and the panel is scrolled to that element's parent.
                            Dim strId As String = ItemIDTemplate.Replace("%ID%", CStr(actvalue))
                            If Not String.IsNullOrEmpty(strId) Then PosItemPossion(strId)
                        End If
                        SelectIdent = Nothing
                    End If
                End If

                ' Any failure to read the named property, such as a missing property, becomes an
                ' ArgumentException naming DataTextField.
                If Me.DataTextField.Length > 0 Then
                    Try
                        sdatakey = DataBinder.GetPropertyValue(itm, Me.DataTextField, Nothing)
                    Catch
                        Throw New ArgumentException("Field was not found", "DataTextField")
                    End Try
                Else
                    ' Without a DataTextField, the text of the first property exposed by
                    ' TypeDescriptor serves as the key text.
                    Dim itprops As PropertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(itm)
                    If itprops.Count >= 1 Then
                        If Nothing <> itprops.Item(0).GetValue(itm) Then
                            sdatakey = itprops.Item(0).GetValue(itm).ToString
                        End If
                    End If
                End If
                ' When the key text is empty the item is dropped before any filter.
                If Not sdatakey Is Nothing AndAlso sdatakey.Length > 0 Then
                    If Not (String.IsNullOrEmpty(FilterItem)) Then
                        ' An active search switches the stored letter to ALL, so the search spans
                        ' all letters. For example, with "B" selected and the search "an", every
                        ' item containing "an" is listed, and the letter stays ALL afterwards.
                        If Not (Me.SelectedLetter = "ALL") Then Me.SelectedLetter = "ALL"
                        If sdatakey.IndexOf(FilterItem, StringComparison.InvariantCultureIgnoreCase) < 0 Then Continue For

                    End If

                    ' The letter key is the first character of the trimmed text in upper case,
                    ' e.g. "  apple" gives "A". A key that is not in _LetterData (punctuation,
                    ' accented letters, or digits when the number list is off) enables no button.
                    ' Its item is listed only in ALL mode or when SelectedLetter equals that
                    ' character. Text of only spaces gives an empty key.
                    Dim myKey As String = Microsoft.VisualBasic.Left(sdatakey.Trim, 1).ToUpper


                    ' Buttons are enabled before the letter filter, so they show every letter
                    ' present among the search matches, not just the listed ones.
                    If Not (String.IsNullOrEmpty(myKey)) AndAlso (Me._LetterData.ContainsKey(myKey)) Then
                        Me._LetterData(myKey)._IsEnable = True
                        _LetterData(myKey)._CssClass = _CssClassLetter
                    End If

                    ' The All branch comes first, so once ALL mode is set every later item is
                    ' listed; otherwise only items whose key equals SelectedLetter (ignoring case)
                    ' are added.
                    If _SelectTypeUsed = Selecttypes.All Then
                        _DataList.Add(itm)
                    ElseIf Me.SelectedLetter = "" Then
                        AddSelectLetter = False
                        _SelectTypeUsed = Selecttypes.Letter
                        Me.SelectedLetter = myKey
                        If _LetterData.ContainsKey(myKey) Then
                        _LetterData(myKey)._IsSelect = True
                        _LetterData(myKey)._CssClass = _CssClassSelectLetter
                        End If
                        _DataList.Add(itm)
                    ElseIf Me.SelectedLetter.Equals(myKey, StringComparison.InvariantCultureIgnoreCase) Then
                        AddSelectLetter = False
                        If _LetterData.ContainsKey(myKey) Then
                        _LetterData(myKey)._IsSelect = True
                        _LetterData(myKey)._CssClass = _CssClassSelectLetter
                        End If
                        _SelectTypeUsed = Selecttypes.Letter
                        If Me.SelectedLetter = "" Then Me.SelectedLetter = myKey
                        _DataList.Add(itm)
                    ElseIf Me.SelectedLetter = "ALL" Then
                        _SelectTypeUsed = Selecttypes.All
                        _DataList.Add(itm)
                    End If

                End If
            Next

            'Sort
            If Not String.IsNullOrEmpty(DataSortField) Then
                Dim Sortt As New SortListArray(Me.DataSortDirection = ComponentModel.ListSortDirection.Ascending, Me.DataSortField)
                _DataList.Sort(Sortt)
            End If

            _ListCount = _DataList.Count

            If _Pagging Then
                Dim pageS As Integer = PageSize
                mydataSource.DataSource = _DataList
                mydataSource.PageSize = pageS
                mydataSource.CurrentPageIndex = Me.CurrentPage - 1
                mydataSource.AllowPaging = True

                _DataRepeater.DataSource = mydataSource

                PageCount = mydataSource.PageCount
                ' A stored page past the end is lowered to the last page; for example, page 7 with
                ' 3 pages becomes page 3, and the paged source follows.
                If Me.CurrentPage > PageCount Then Me.CurrentPage = PageCount : mydataSource.CurrentPageIndex = Me.CurrentPage - 1
                ' Applies the identity match found above if it survived filtering. SelectIndex
                ' first holds its position in the whole filtered, sorted list, and then its row on
                ' the page, as a clicked row sets it.
                If Not (tmpSelectItem Is Nothing) AndAlso _DataList.Contains(tmpSelectItem) Then
                    Me.SelectIndex = _DataList.IndexOf(tmpSelectItem)
                    tmpSelectItem = Nothing

                    ' Integer division finds the page of the match; for example, with page size 10
                    ' the match at index 23 is on page 3 and becomes row 3 on that page.
                    If Not ((Me.SelectIndex \ pageS) + 1 = CurrentPage) Then

                        Me.CurrentPage = (Me.SelectIndex \ pageS) + 1
                        mydataSource.CurrentPageIndex = Me.CurrentPage - 1
                    End If
                    Me.SelectIndex -= pageS * mydataSource.CurrentPageIndex
                    _DataRepeater.SelectedIndex = Me.SelectIndex
                ElseIf _DataList.Count > 0 AndAlso Me.SelectIndex = -1 AndAlso AutoSelectFirst Then
                    NeedSelectFirst = True
                    Me.SelectIndex = 0
                    _DataRepeater.SelectedIndex = Me.SelectIndex
                Else
                    ' Otherwise the stored page-relative index is passed on unchanged, including
                    ' -1 for no selection.
                    _DataRepeater.SelectedIndex = Me.SelectIndex
                End If

                If Not (mydataSource.CurrentPageIndex + 1 = Me.CurrentPage) Then
                    Me.CurrentPage = mydataSource.CurrentPageIndex + 1
                End If

                ' With more than one page, first and previous are off only on the first page, and
                ' next and last only on the last; with one page, all four are off and show their
                ' disabled images.
                If mydataSource.PageCount > 1 Then

                    If Not (mydataSource.IsFirstPage) Then
                        Me._CtlFirstPage.Enabled = True
                        Me._CtlPreviousPage.Enabled = True
                        Me._CtlFirstPage.ImageUrl = _ImagePath + "pagging_pfirst.png"
                        Me._CtlFirstPage.ToolTip = _SR.GetString("IXRORIOListData_Pager_GotoFirst")
                        Me._CtlPreviousPage.ImageUrl = _ImagePath + "pagging_ppre.png"
                        Me._CtlPreviousPage.ToolTip = _SR.GetString("IXRORIOListData_Pager_GotoPrevious")
                    Else
                        Me._CtlFirstPage.Enabled = False
                        Me._CtlPreviousPage.Enabled = False
                        Me._CtlFirstPage.ImageUrl = _ImagePath + "pagging_pfirst_dis.png"
                        Me._CtlPreviousPage.ImageUrl = _ImagePath + "pagging_ppre_dis.png"
                    End If

                    If Not (mydataSource.IsLastPage) Then
                        Me._CtlLastPage.Enabled = True
                        Me._CtlNextPage.Enabled = True
                        Me._CtlLastPage.ImageUrl = _ImagePath + "pagging_nlast.png"
                        Me._CtlLastPage.ToolTip = _SR.GetString("IXRORIOListData_Pager_GotoLast")
                        Me._CtlNextPage.ImageUrl = _ImagePath + "pagging_nnext.png"
                        Me._CtlNextPage.ToolTip = _SR.GetString("IXRORIOListData_Pager_GotoNext")
                    Else
                        Me._CtlLastPage.Enabled = False
                        Me._CtlNextPage.Enabled = False
                        Me._CtlLastPage.ImageUrl = _ImagePath + "pagging_nlast_dis.png"
                        Me._CtlNextPage.ImageUrl = _ImagePath + "pagging_nnext_dis.png"
                    End If
                Else
                    Me._CtlLastPage.Enabled = False
                    Me._CtlNextPage.Enabled = False
                    Me._CtlLastPage.ImageUrl = _ImagePath + "pagging_nlast_dis.png"
                    Me._CtlNextPage.ImageUrl = _ImagePath + "pagging_nnext_dis.png"

                    Me._CtlFirstPage.Enabled = False
                    Me._CtlPreviousPage.Enabled = False
                    Me._CtlFirstPage.ImageUrl = _ImagePath + "pagging_pfirst_dis.png"
                    Me._CtlPreviousPage.ImageUrl = _ImagePath + "pagging_ppre_dis.png"
                End If

                _CtlPageText.Text = _SR.GetString("IXRORIOListData_PagerFrom", mydataSource.CurrentPageIndex + 1, mydataSource.PageCount)
                ' Shows the total of filtered items over all pages, not the rows on this page.
                _CtlPageText2.Text = _SR.GetString("IXRORIOListData_PagerCount", _ListCount)

            Else
                ' Without paging, the index is the match's position in the whole filtered list.
                If Not (tmpSelectItem Is Nothing) AndAlso _DataList.Contains(tmpSelectItem) Then
                    Me.SelectIndex = _DataList.IndexOf(tmpSelectItem)
                    tmpSelectItem = Nothing
                ElseIf _DataList.Count > 0 AndAlso Me.SelectIndex = -1 AndAlso AutoSelectFirst Then
                    NeedSelectFirst = True
                    Me.SelectIndex = 0
                End If

                _DataRepeater.DataSource = _DataList
                _DataRepeater.SelectedIndex = Me.SelectIndex
            End If

            ' Cleared here so the DataList binding that follows in PerformDataBinding captures the
            ' current selected item again.
            _SelectItem = Nothing



        End If 'retrieve data is not nothing

        ' The "All" button is added after the letters and shows as selected when no listed item
        ' matched a selected letter. That covers ALL mode and also a letter with no matching
        ' items.
        If ShowLetterList Then
            If AddSelectLetter Then
                _LetterData.Add("All", New LetterItem("ALL", _SR.GetString("IXRORIOListData_All"), _CssClassSelectLetter, True, True))
            Else
                _LetterData.Add("All", New LetterItem("ALL", _SR.GetString("IXRORIOListData_All"), _CssClassLetter, True))
            End If
        End If

        ' Bound even when empty, so the letter repeater always reflects the latest binding.
        _LetterRepeater.DataSource = _LetterData.Values

        If _ShowPageSizeList Then
            If Not (_PageSizeList Is Nothing) AndAlso _PageSizeList.Length > 0 Then
                For Each i As Integer In _PageSizeList
                    If i > 0 Then
                        Dim tmpi As New PageSizeItem
                        tmpi._Size = i
                        If i = PageSize Then
                            tmpi._IsSelect = True
                            tmpi._CssClass = _CssClassSelectPageSize
                        Else
                            tmpi._CssClass = _CssClassPageSize
                        End If
                        _PageSizeData.Add(tmpi)
                    End If
                Next
            End If
            _PageSizeRepeater.DataSource = _PageSizeData
        End If

        ' Raised before PerformDataBinding binds the DataList, so the rows of this binding do not
        ' exist yet when handlers run.
        If NeedSelectFirst Then RaiseEvent SelectItemChanged(Me, System.EventArgs.Empty)


        ' Events go back on only after all state above is written, so later user actions rebind
        ' and raise events again.
        _RaiseSelectEvent = True
    End Sub
#End Region

#Region "DataControl"

    ''' <summary>
    ''' Rows of the current page as created by the inner DataList, or Nothing before the DataList
    ''' exists.
    ''' </summary>
    Public ReadOnly Property Items() As DataListItemCollection
        Get
            If Not (_DataRepeater Is Nothing) Then Return _DataRepeater.Items
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Creates the child controls, lists and resource reader that the layout and the binding use,
    ''' and attaches their handlers. The pager buttons send the "PAGER" command with the arguments
    ''' "1" (first) to "4" (last).
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _basediv = New System.Web.UI.WebControls.WebControl(HtmlTextWriterTag.Div)
        _LetterRepeater = New Repeater
        _PageSizeRepeater = New Repeater
        _SearchTextBox = New TextBox
        _SearchTextDelete = New ImageButton
        _FieldListBox = New ListBox
        _DataRepeater = New DataList
        _DataPanel = New Panel
        _DataPanelScrollPos = New HtmlInputHidden
        _CtlFirstPage = New ImageButton
        _CtlPreviousPage = New ImageButton
        _CtlNextPage = New ImageButton
        _CtlLastPage = New ImageButton
        _CtlSortDown = New ImageButton
        _CtlSortUp = New ImageButton
        _CtlPageText = New Label
        _CtlPageText2 = New Label
        _LabelText = New Label
        _NoDataLabel = New Label
        _LetterData = New Dictionary(Of String, LetterItem)
        _PageSizeData = New List(Of PageSizeItem)
        _FieldList = New List(Of FieldSelecterItem)
        _DataList = New ArrayList
        mydataSource = New PagedDataSource
        _SR = New SR
        _RaiseSelectEvent = True

        Dim pagerArgument As Integer = 1
        ' Arguments 1 to 4 follow the array order, matching the cases in ItemCommand.
        For Each pagerButton As ImageButton In New ImageButton() {_CtlFirstPage, _CtlPreviousPage, _CtlNextPage, _CtlLastPage}
            pagerButton.CommandName = "PAGER"
            pagerButton.CommandArgument = pagerArgument.ToString
            AddHandler pagerButton.Command, AddressOf ItemCommand
            pagerArgument += 1
        Next
        AddHandler _CtlSortDown.Click, AddressOf Sort_Click
        AddHandler _CtlSortUp.Click, AddressOf Sort_Click
        AddHandler _FieldListBox.SelectedIndexChanged, AddressOf FieldSelectedIndexChanged
        AddHandler _LetterRepeater.ItemCommand, AddressOf LetterItemCommand
        AddHandler _LetterRepeater.ItemDataBound, AddressOf LetterItemDataBound
        ' The page-size repeater shares the letter command handler, which tells the two apart by
        ' command name.
        AddHandler _PageSizeRepeater.ItemCommand, AddressOf LetterItemCommand
        AddHandler _DataRepeater.ItemCommand, AddressOf RepeaterItemCommand
        ' ListItemDataBound is attached before the forwarding handler, so the clickable wrapper
        ' and the captured selected item exist before page handlers see the row.
        AddHandler _DataRepeater.ItemDataBound, AddressOf ListItemDataBound
        AddHandler _DataRepeater.ItemDataBound, AddressOf RepeaterItemDataBound
    End Sub

    ''' <summary>
    ''' Building the layout in Init means the child controls and their handlers exist before view
    ''' state and postback events are processed.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)

        BuildControlLayout()
    End Sub

    Sub RepeaterItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs)
        RaiseEvent ItemDataCommand(source, e)
    End Sub

    Sub RepeaterItemDataBound(ByVal sender As Object, ByVal e As DataListItemEventArgs)
        RaiseEvent ItemDataBound(sender, e)
    End Sub

    ''' <summary>
    ''' Header, footer and separator items are skipped. Selected rows get no clickable wrapper, so
    ''' clicking the selected row posts nothing.
    ''' </summary>
    Sub ListItemDataBound(ByVal sender As Object, ByVal e As DataListItemEventArgs)
        If Not (e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.SelectedItem) Then
            Exit Sub
        End If

        If (e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem) Then
            If _CanSelect Then
                'All items are clickable
                Dim listJavascriptPostback As String = Me.Page.ClientScript.GetPostBackClientHyperlink(Me, "Select=" + e.Item.ItemIndex.ToString)
                e.Item.Controls.AddAt(0, New LiteralControl("<span style=""display:block;"" onmousedown=""JavaScript:document.body.style.cursor='wait';this.style.cursor='wait';"" onclick=""" + listJavascriptPostback + """>"))
                e.Item.Controls.Add(New LiteralControl("</span>"))
            End If
        End If

        ' Keeps the data item of the selected row for the SelectItem property; this works only
        ' while the DataList is binding with real data items.
        If _DataRepeater.SelectedIndex = e.Item.ItemIndex Then
            If _SelectItem IsNot e.Item.DataItem Then _SelectItem = e.Item.DataItem
        End If

    End Sub

#End Region

#Region "IPostBackEventHandler"

    ''' <summary>
    ''' Expects "name=value" with only "select" understood, in any case; split into at most two
    ''' parts, so "Select=4" gives "select" and "4". A missing value gives one part and is ignored.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        If Not (String.IsNullOrEmpty(eventArgument)) Then

            Dim arg = eventArgument.Split("=", 2, System.StringSplitOptions.RemoveEmptyEntries)
            If arg.Length = 2 Then
                Select Case arg(0).ToLower
                    Case "select"
                        If Microsoft.VisualBasic.IsNumeric(arg(1)) Then
                            Dim selIndex As Integer = CInt(arg(1))
                            ' Clicking the row that is already selected changes nothing.
                            If Not (SelectIndex = selIndex) Then
                                SelectIndex = selIndex
                                _DataRepeater.SelectedIndex = selIndex

                                If DoDataSource() Then DataBind()
                                RaiseEvent SelectItemChanged(Me, EventArgs.Empty)
                            End If

                        End If
                End Select
            End If

        End If
    End Sub

#End Region

End Class
