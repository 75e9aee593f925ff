#Region " Imports "
Imports System.Security.Permissions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

''' <summary>
''' This is a data-bound control that lists images in one row, where each image posts back to this
''' control when picked.
''' </summary>
<AspNetHostingPermission(SecurityAction.Demand, Level:=AspNetHostingPermissionLevel.Minimal), AspNetHostingPermission(SecurityAction.InheritanceDemand, Level:=AspNetHostingPermissionLevel.Minimal)> _
Public Class IXRORIOPicturePanel
    Inherits DataBoundControl
    Implements IPostBackEventHandler

    ''' <summary>
    ''' Simple class to contain a given image data
    ''' </summary>
    Public NotInheritable Class ImageItem
        ''' <summary>
        ''' These fields are Friend so that only code in this assembly, such as PerformDataBinding,
        ''' fills them. Callers see read-only properties.
        ''' </summary>
        Friend _ID As Guid = Guid.Empty
        Friend _Name As String = ""
        Friend _Description As String = ""

        Friend Sub New()
        End Sub

        Public ReadOnly Property ID() As Guid
            Get
                Return _ID
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
    End Class
    ''' <summary>
    ''' This is raised on postback when no DataSource is set, so the page can supply one before the
    ''' control rebinds.
    ''' </summary>
    Public Event RequestDataSource(ByVal sender As Object, ByVal e As System.EventArgs)
#Region " Private Members "
    ''' <summary>
    ''' Current set image Guid
    ''' </summary>
    Private _ImageID As Guid
    ''' <summary>
    ''' Indicates if _ImageID is set or not
    ''' </summary>
    Private _isImageID As Boolean
    ''' <summary>
    ''' Indicates if the control allow to upload a new image
    ''' </summary>
    Private _AllowUpload As Boolean
    ''' <summary>
    ''' Maximum image size (Width and Heigth in pixel) 
    ''' </summary>
    Private _MaxImageSize As System.Drawing.Size
    ''' <summary>
    ''' Width and Height (in pixel) for the preview image
    ''' </summary>
    Private _MaxPreviewSize As System.Drawing.Size
    ''' <summary>
    ''' Physical path for the directory where uploaded images should be
    ''' stored.
    ''' </summary>
    Private _UploadPath As String
    ''' <summary>
    ''' Controls height, including Tabs,  
    ''' </summary>
    Private _PanelHeight As System.Web.UI.WebControls.Unit
    ''' <summary>
    ''' Selection Tab height
    ''' </summary>
    Private _TabHeight As System.Web.UI.WebControls.Unit
    ''' <summary>
    ''' Style sheet class for tabs
    ''' </summary>
    Private _CssClassTabPanelNormal As String
    ''' <summary>
    ''' Style sheet class for tabs
    ''' </summary>
    Private _CssClassTabPanelSelect As String
    ''' <summary>
    ''' Style sheet class for tabs space
    ''' </summary>
    Private _CssClassTabPanelSpace As String
    ''' <summary>
    ''' Style sheet class for tabs body
    ''' </summary>
    Private _CssClassTabPanelBody As String
    ''' <summary>
    ''' Style sheet class for selecter image
    ''' </summary>
    Private _CssClassSelecterImageNormal As String
    Private _CssClassSelecterImageSelect As String
    ''' <summary>
    ''' Style sheet class for selecter window
    ''' </summary>
    Private _CssClassSelecter As String
    ''' <summary>
    ''' Style sheet class for selecter Label
    ''' </summary>
    Private _CssClassLabel As String

    Private _TabImageSelcetName As String

    Private hyperTab1 As HyperLink
    Private hyperTab2 As HyperLink
    Private _baseTab As Table
    ''' <summary>
    ''' WithEvents is required for the Handles clauses on the list's ItemCreated and ItemDataBound
    ''' handlers.
    ''' </summary>
    Private WithEvents _PictureList As DataList
    Private _PanelSelect As Panel
    Private _PanelUpload As Panel
#End Region


    Public Property CssClassTabPanelNormal() As String
        Get
            Return _CssClassTabPanelNormal
        End Get
        Set(ByVal Value As String)
            _CssClassTabPanelNormal = Value
        End Set
    End Property


    Public Property CssClassSelecterImageSelect() As String
        Get
            Return _CssClassSelecterImageSelect
        End Get
        Set(ByVal Value As String)
            _CssClassSelecterImageSelect = Value
        End Set
    End Property

    Public Property PanelHeight() As System.Web.UI.WebControls.Unit
        Get
            Return _PanelHeight
        End Get
        Set(ByVal Value As Unit)
            ' Values of -1 or below are ignored and the previous height is kept.
            If Value.Value > -1 Then
                _PanelHeight = Value
            End If
        End Set
    End Property

    Public Property TabHeight() As System.Web.UI.WebControls.Unit
        Get
            Return _TabHeight
        End Get
        Set(ByVal Value As Unit)
            If Value.Value > -1 Then
                _TabHeight = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' get or set the image size used for preview
    ''' </summary>
    Public Property PreviewImageSize() As System.Drawing.Size
        Get
            Return _MaxPreviewSize
        End Get
        Set(ByVal Value As System.Drawing.Size)
            _MaxPreviewSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Get or set the maximum image size 
    ''' </summary>
    Public Property MaxImageSize() As System.Drawing.Size
        Get
            Return _MaxImageSize
        End Get
        Set(ByVal Value As System.Drawing.Size)
            _MaxImageSize = Value
        End Set
    End Property

    Public Property AllowUpload() As Boolean
        Get
            Return _AllowUpload
        End Get
        Set(ByVal Value As Boolean)
            _AllowUpload = Value
        End Set
    End Property

    Public Property UploadPath() As String
        Get
            Return _UploadPath
        End Get
        Set(ByVal Value As String)
            _UploadPath = Value
        End Set
    End Property

    Public Property TabImageSelcetName() As String
        Get
            Return _TabImageSelcetName
        End Get
        Set(ByVal Value As String)
            ' A null or empty name is ignored and the previous name is kept.
            If Not String.IsNullOrEmpty(Value) Then
                _TabImageSelcetName = Value
            End If
        End Set
    End Property

    ''' <returns>ArrayList containing all ImageItem object</returns>
    Public ReadOnly Property ImageSet() As System.Collections.IList
        Get
            ' The list is created on first use. Each PerformDataBinding call with data fills it
            ' anew.
            If alImageSet Is Nothing Then
                alImageSet = New System.Collections.ArrayList
            End If
            Return alImageSet
        End Get
    End Property


    Public Property DataIdField() As String
        Get
            Dim value As Object = ViewState("DataIdField")
            If value Is Nothing Then
                Return String.Empty
            Else
                Return CStr(value)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("DataIdField") = Value
            ' After initialisation, a changed field name marks the control for rebinding.
            If Me.Initialized Then OnDataPropertyChanged()
        End Set
    End Property

    Public Property DataNameField() As String
        Get
            Dim value As Object = ViewState("DataNameField")
            If value Is Nothing Then
                Return String.Empty
            Else
                Return CStr(value)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("DataNameField") = Value
            If Me.Initialized Then OnDataPropertyChanged()
        End Set
    End Property

    Public Property DataTooltipField() As String
        Get
            Dim value As Object = ViewState("DataTooltipField")
            If value Is Nothing Then
                Return String.Empty
            Else
                Return CStr(value)
            End If
        End Get
        Set(ByVal Value As String)
            ' Unlike the ID and name fields, changing this field does not trigger
            ' OnDataPropertyChanged.
            ViewState("DataTooltipField") = Value
        End Set
    End Property

    Private Sub BuildControls()

        ' The control tree is cleared first so that a repeated build does not add the tabs and
        ' list twice.
        Me.Controls.Clear()
        _baseTab.Height = Me.Height

        _baseTab.CellPadding = 0
        _baseTab.CellSpacing = 0
        _baseTab.BorderWidth = 0

        'Tabstrip stuff
        Dim lotab As TableCell
        Dim hrtable As TableRow = New TableRow
        hrtable.Width = New Unit(100, UnitType.Percentage)
        lotab = New TableCell
        Dim rtab As Table = New Table
        rtab.CellPadding = 0
        rtab.CellSpacing = 0
        rtab.BorderWidth = 0
        rtab.Width = New Unit(100, UnitType.Percentage)

        Dim htmr As TableRow = New TableRow
        htmr.Width = New Unit(100, UnitType.Percentage)

        Dim htmc As TableCell = New TableCell
        htmc.Wrap = False
        ' With upload allowed there are two clickable tabs; otherwise a single plain cell labels
        ' the selection tab.
        If _AllowUpload Then
            hyperTab1.Text = "Bildauswahl"
            hyperTab1.Height = _TabHeight

            hyperTab2.Text = "Upload"
            hyperTab1.CssClass = "PicList_TabSelect"
            hyperTab2.CssClass = "PicList_TabNormal"
            hyperTab2.Height = _TabHeight
            htmc.Controls.Add(hyperTab1)
            htmr.Cells.Add(htmc)

            htmc = New TableCell
            htmc.Wrap = False
            htmc.Controls.Add(hyperTab2)
            htmr.Cells.Add(htmc)


        Else
            htmc.Height = _TabHeight
            htmc.CssClass = "PicList_TabSelect"
            htmc.Text = "Bildauswahl"
            htmr.Cells.Add(htmc)
        End If

        htmc = New TableCell
        htmc.Wrap = False
        htmc.CssClass = "PicList_TabSpace"
        htmc.Text = "&nbsp;"
        ' This spacer cell takes the remaining width, which keeps the tabs packed to the left.
        htmc.Width = New Unit(100, UnitType.Percentage)
        htmr.Cells.Add(htmc)

        rtab.Rows.Add(htmr)

        lotab.Controls.Add(rtab)
        hrtable.Cells.Add(lotab)
        _baseTab.Rows.Add(hrtable)

        'Panel stuff
        hrtable = New TableRow
        hrtable.Width = New Unit(100, UnitType.Percentage)
        lotab = New TableCell
        lotab.CssClass = _CssClassTabPanelBody
        lotab.Style.Add("vertical-align", "middle")
        lotab.Style.Add("text-align", "left")

        If _PanelHeight.Value > 0 Then
            lotab.Style.Add("height", _PanelHeight.ToString)
        End If


        _PanelSelect.CssClass = _CssClassSelecter
        _PanelSelect.Style.Add("width", Me.Width.ToString)
        ' Only horizontal scrolling is allowed, because the picture list repeats in a single row.
        _PanelSelect.Style.Add("overflow-y", "hidden")
        _PanelSelect.Style.Add("overflow-x", "auto")

        _PanelSelect.Controls.Add(_PictureList)
        lotab.Controls.Add(_PanelSelect)
        hrtable.Cells.Add(lotab)

        _baseTab.Rows.Add(hrtable)
        Me.Controls.Add(_baseTab)

        If _AllowUpload Then

            ' The tab links call a function named after this control's ClientID, so several panels
            ' on one page do not collide.
            hyperTab1.NavigateUrl = "JavaScript:" & Me.ClientID & "_switch(1);"
            hyperTab2.NavigateUrl = "JavaScript:" & Me.ClientID & "_switch(2);"

            If Not Page.ClientScript.IsClientScriptBlockRegistered(Me.ClientID & "_switch") Then
                Dim bu As System.Text.StringBuilder = New System.Text.StringBuilder
                bu.AppendLine("<script type=text/javascript>")
                bu.AppendLine("<!--")
                bu.AppendLine("function " & Me.ClientID & "_switch(data) {")
                bu.AppendLine("var element1;")
                bu.AppendLine("var element2;")
                bu.AppendLine("if (data==1) {")
                bu.AppendLine("element1=document.getElementById('" & hyperTab1.ClientID & "');")
                bu.AppendLine("element2=document.getElementById('" & hyperTab2.ClientID & "');")

                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")

                bu.AppendLine("} else {")

                bu.AppendLine("element1=document.getElementById('" & hyperTab2.ClientID & "');")
                bu.AppendLine("element2=document.getElementById('" & hyperTab1.ClientID & "');")

                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")
                bu.AppendLine("")


                bu.AppendLine("}")

                ' After the branch, element1 is the clicked tab, which gets the select class, and
                ' element2 gets the normal class.
                bu.AppendLine("element1.className='" & _CssClassTabPanelSelect & "';")
                bu.AppendLine("element2.className='" & _CssClassTabPanelNormal & "';")

                bu.AppendLine("}")
                bu.AppendLine("-->")

                bu.AppendLine("</script>")


                Page.ClientScript.RegisterClientScriptBlock(Me.GetType, Me.ClientID & "_switch", bu.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the tab table, the two tab links, the selection panel and the picture list that
    ''' BuildControls lays out.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _baseTab = New Table
        hyperTab1 = New HyperLink
        hyperTab2 = New HyperLink
        _PanelSelect = New Panel
        _PictureList = New DataList
    End Sub

    Private Sub IXRORIOPicturePanel_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        BuildControls()
    End Sub

    Private Sub IXRORIOPicturePanel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The picture links are created only while the list is bound, so a postback binds it again.
        If Page.IsPostBack AndAlso DoDataSource() Then Me.DataBind()
    End Sub

    Protected Overrides Sub PerformSelect()
        ' Call OnDataBinding here if bound to a data source using the
        ' DataSource property (instead of a DataSourceID), because the
        ' databinding statement is evaluated against the data source.
        If Not Me.IsBoundUsingDataSourceID Then
            Me.OnDataBinding(EventArgs.Empty)
        End If

        ' The GetData method retrieves the DataSourceView object from  
        ' the IDataSource associated with the data-bound control.
        GetData().Select(CreateDataSourceSelectArguments(), _
            AddressOf Me.OnDataSourceViewSelectCallback)

        ' The PerformDataBinding method has completed.
        Me.RequiresDataBinding = False
        Me.MarkAsDataBound()

        ' Raise the DataBound event.
        Me.OnDataBound(EventArgs.Empty)
    End Sub
    ' The callback that is invoked when data is successfully  
    ' retrieved from the data source.  
    Private Sub OnDataSourceViewSelectCallback(ByVal retrievedData As IEnumerable)
        ' Call OnDataBinding here if bound to a data source using the
        ' DataSourceID property (instead of a DataSource), because the
        ' databinding expressions are evaluated against the data source.
        If Me.IsBoundUsingDataSourceID Then
            Me.OnDataBinding(EventArgs.Empty)
        End If
        ' The PerformDataBinding method binds the data to the control.
        PerformDataBinding(retrievedData)
    End Sub


    ''' <summary>
    ''' ArrayList containing all ImageItem object
    ''' </summary>
    Private alImageSet As Collections.IList

    Protected Overrides Sub PerformDataBinding(ByVal retrievedData As System.Collections.IEnumerable)

        MyBase.PerformDataBinding(retrievedData)
        If Not retrievedData Is Nothing Then
            Me.ImageSet.Clear()


            Dim obj As Object
            Dim lii As ImageItem

            For Each obj In retrievedData
                lii = New ImageItem

                If Me.DataIdField.Length > 0 Then
                    ' The ID field value must convert to a Guid, otherwise the assignment throws.
                    lii._ID = System.Web.UI.DataBinder.GetPropertyValue(obj, DataIdField)
                End If
                If Me.DataNameField.Length > 0 Then
                    lii._Name = System.Web.UI.DataBinder.GetPropertyValue(obj, DataNameField, Nothing)
                End If
                If Me.DataTooltipField.Length > 0 Then
                    lii._Description = System.Web.UI.DataBinder.GetPropertyValue(obj, DataTooltipField, Nothing)
                End If
                ' An item is kept only when it has a non-empty Guid and a non-empty name. With
                ' DataIdField or DataNameField unset, nothing is listed.
                If Not lii._ID.Equals(Guid.Empty) AndAlso Not String.IsNullOrEmpty(lii._Name) Then
                    Me.ImageSet.Add(lii)
                End If
            Next
        End If

        ' RepeatColumns equals the item count, so all images sit in one horizontal row; 7 items
        ' give 7 columns and 1 row. The list is bound only when there is at least one item.
        If Me.ImageSet.Count > 0 Then
            _PictureList.RepeatDirection = RepeatDirection.Horizontal
            _PictureList.RepeatColumns = ImageSet.Count
            _PictureList.DataSource = ImageSet

            _PictureList.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' This returns True when DataSource was already set, or when a RequestDataSource handler set
    ''' it. Otherwise it returns False.
    ''' </summary>
    Private Function DoDataSource() As Boolean
        If Me.DataSource Is Nothing Then
            RaiseEvent RequestDataSource(Me, EventArgs.Empty)
            If Not Me.DataSource Is Nothing Then
                Return True
            End If
        Else
            Return True
        End If
        Return False
    End Function

    Private Sub _PictureList_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles _PictureList.ItemCreated

        ' Header, footer and separator items get no picture link.
        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.SelectedItem) Then
            ' DataItem is set only while the list is being data-bound, so the links are created
            ' only on a binding pass.
            If Not e.Item.DataItem Is Nothing Then
                Dim lii As ImageItem = CType(e.Item.DataItem, ImageItem)

                Dim hyp As HyperLink = New HyperLink
                ' The Guid "N" format gives 32 hex digits with no hyphens. The same format is used
                ' in the postback argument.
                hyp.ID = "PICItem_" & lii.ID.ToString("N")
                hyp.CssClass = Me._CssClassSelecterImageNormal
                If _isImageID AndAlso lii.ID.Equals(_ImageID) Then hyp.CssClass = Me._CssClassSelecterImageSelect
                ' Clicking the link posts back to this control with the argument "SelectItem="
                ' followed by the Guid in "N" format.
                hyp.NavigateUrl = "Javascript:" & Page.ClientScript.GetPostBackEventReference(Me, "SelectItem=" & lii.ID.ToString("N"))

                Dim [lib] As System.Web.UI.WebControls.Label = New Label
                [lib].Text = lii.Name

                hyp.Controls.Add([lib])

                e.Item.Controls.Add(hyp)
                lii = Nothing
            End If

        End If
    End Sub

    Private Sub _PictureList_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles _PictureList.ItemDataBound

    End Sub

    ''' <summary>
    ''' A "SelectItem=" argument marks that picture as the chosen one. The postback rebinds only
    ''' when a data source is available.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        If eventArgument.StartsWith("SelectItem=") Then _isImageID = Guid.TryParse(eventArgument.Substring(11), _ImageID)
        If DoDataSource() Then
            Me.DataBind()
        End If
    End Sub
End Class
