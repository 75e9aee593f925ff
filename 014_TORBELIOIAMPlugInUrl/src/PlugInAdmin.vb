Imports TORBELIO.IAM.ServicePlugin.Interfaces
Imports System.ComponentModel

''' <summary>
''' Admin control for one access entry: a URL, two positive integers, and toolbar and debug
''' flags. The controls are built in the constructor; LoadData, NewData and SaveData move values
''' between them and the stored UrlItem.
''' </summary>
Public Class PlugInAdmin
    Inherits PlugInAdminControl

#Region "Variable"
    Private m_AccessID As Integer = 0
    Private m_LCID As Integer = 0
    Private m_loaddatacalled As Boolean = True
    Private m_TableWebControl As System.Web.UI.HtmlControls.HtmlTable
    Private w_width As System.Web.UI.WebControls.TextBox
    Private w_height As System.Web.UI.WebControls.TextBox
    Private w_toolbar As System.Web.UI.WebControls.CheckBox
    Private w_debug As System.Web.UI.WebControls.CheckBox
    Private w_Url As System.Web.UI.WebControls.TextBox

    Protected _LabelUsername As System.Web.UI.WebControls.Label
    Protected _LabelPassword As System.Web.UI.WebControls.Label
    Protected _LabelUrl As System.Web.UI.WebControls.Label

    Protected _LabelToolbar As System.Web.UI.WebControls.Label

    Protected _Img As System.Web.UI.HtmlControls.HtmlImage
    Private m_ErrorText As String = ""
    Private m_IAMDB As IDataBaseAccess
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' The controls are created and added here, so they exist before any load or save call.
    ''' m_LCID starts as the current culture and can be replaced through the LCID property
    ''' before the texts are read.
    ''' </summary>
    Public Sub New()
        'This control has one new method (a Constructor).

        m_LCID = System.Globalization.CultureInfo.CurrentCulture.LCID

        m_TableWebControl = New System.Web.UI.HtmlControls.HtmlTable
        m_TableWebControl.Border = 0

        'Create a new table row in the HTMLTable control
        Dim w_TableCellLine As New System.Web.UI.HtmlControls.HtmlTableRow()
        'Create a new Cell in the HTMLTable control
        Dim w_TableCell As New System.Web.UI.HtmlControls.HtmlTableCell()
        'In this cell, specify the Alignment, width, colspan and VAlign
        w_TableCell.Align = "right"
        w_TableCell.Style.Add("padding-top", "5px")
        w_TableCell.Style.Add("WHITE-SPACE", "nowrap")
        ' Determine the Title

        _LabelUrl = New System.Web.UI.WebControls.Label
        _LabelUrl.Style.Add("vertical-align", "middle")
        _LabelUrl.Style.Add("display", "block")
        _LabelUrl.Text = "URL:"
        _LabelUrl.Style.Add("padding-right", "5px")

        'Add the text control
        w_TableCell.Controls.Add(_LabelUrl)
        'Add the cell to this table row
        w_TableCellLine.Cells.Add(w_TableCell)

        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        w_TableCell.VAlign = "top"
        w_Url = New System.Web.UI.WebControls.TextBox
        ' With view state off, text set by LoadData or NewData is not kept by view state; on
        ' postback only the posted form value comes back. The same holds for the other input
        ' controls.
        w_Url.EnableViewState = False
        w_Url.Width = New System.Web.UI.WebControls.Unit(203, Web.UI.WebControls.UnitType.Pixel)
        w_Url.MaxLength = 5000
        w_Url.Rows = 3
        ' Posted values are matched to controls by ID, so these IDs must stay stable across
        ' requests.
        w_Url.ID = "urlstring"
        w_Url.TextMode = Web.UI.WebControls.TextBoxMode.MultiLine
        w_TableCell.Controls.Add(w_Url)
        'add cell to table
        w_TableCellLine.Cells.Add(w_TableCell)
        'add line to table
        m_TableWebControl.Rows.Add(w_TableCellLine)

        'Create a new table row in the HTMLTable control
        w_TableCellLine = New System.Web.UI.HtmlControls.HtmlTableRow()
        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        'In thiss cell, specify the Alignment, width, colspan and VAlign
        w_TableCell.Align = "right"
        w_TableCell.Style.Add("padding-top", "5px")
        w_TableCell.Style.Add("WHITE-SPACE", "nowrap")

        _LabelUsername = New System.Web.UI.WebControls.Label
        _LabelUsername.Style.Add("vertical-align", "middle")
        _LabelUsername.Style.Add("display", "block")
        _LabelUsername.Text = "UID:"
        _LabelUsername.Style.Add("padding-right", "5px")

        'Add the text control
        w_TableCell.Controls.Add(_LabelUsername)
        'Add the cell to this table row
        w_TableCellLine.Cells.Add(w_TableCell)

        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        w_TableCell.VAlign = "top"

        ' The box labelled UID is w_width; its value is stored as UrlDataInt1.
        w_width = New System.Web.UI.WebControls.TextBox
        w_width.ID = "width"
        w_width.Width = New System.Web.UI.WebControls.Unit(50, Web.UI.WebControls.UnitType.Pixel)
        ' Five characters allow at most "99999", so this box always fits in an Integer.
        w_width.MaxLength = 5
        w_width.EnableViewState = False
        w_TableCell.Controls.Add(w_width)
        'add cell to table
        w_TableCellLine.Cells.Add(w_TableCell)
        'add line to table
        m_TableWebControl.Rows.Add(w_TableCellLine)

        'Create a new table row in the HTMLTable control
        w_TableCellLine = New System.Web.UI.HtmlControls.HtmlTableRow()
        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        'In thiss cell, specify the Alignment, width, colspan and VAlign
        w_TableCell.Align = "right"
        w_TableCell.Style.Add("padding-top", "5px")
        w_TableCell.Style.Add("WHITE-SPACE", "nowrap")

        _LabelPassword = New System.Web.UI.WebControls.Label
        _LabelPassword.Style.Add("vertical-align", "middle")
        _LabelPassword.Style.Add("display", "block")
        _LabelPassword.Text = "PWD:"
        _LabelPassword.Style.Add("padding-right", "5px")

        'Add the text control
        w_TableCell.Controls.Add(_LabelPassword)
        'Add the cell to this table row
        w_TableCellLine.Cells.Add(w_TableCell)

        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        w_TableCell.VAlign = "top"

        ' The box labelled PWD is w_height; its value is stored as UrlDataInt2.
        w_height = New System.Web.UI.WebControls.TextBox
        w_height.EnableViewState = False
        w_height.Width = New System.Web.UI.WebControls.Unit(50, Web.UI.WebControls.UnitType.Pixel)
        ' Fifty characters can exceed the Integer range (2147483647 has 10 digits). Such input
        ' passes IsNumeric but fails TryParse in SaveData, which then reports the "non null
        ' integer" error.
        w_height.MaxLength = 50
        w_height.ID = "height"
        w_TableCell.Controls.Add(w_height)
        'add cell to table
        w_TableCellLine.Cells.Add(w_TableCell)
        'add line to table
        m_TableWebControl.Rows.Add(w_TableCellLine)

        'Create a new table row in the HTMLTable control
        w_TableCellLine = New System.Web.UI.HtmlControls.HtmlTableRow()
        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        'In thiss cell, specify the Alignment, width, colspan and VAlign
        w_TableCell.Align = "right"
        w_TableCell.Style.Add("padding-top", "5px")
        w_TableCell.Style.Add("WHITE-SPACE", "nowrap")

        _LabelToolbar = New System.Web.UI.WebControls.Label
        _LabelToolbar.Style.Add("vertical-align", "middle")
        _LabelToolbar.Style.Add("display", "block")
        _LabelToolbar.Text = "IAM Toolbar:"
        _LabelToolbar.Style.Add("padding-right", "5px")

        'Add the text control
        w_TableCell.Controls.Add(_LabelToolbar)
        'Add the cell to this table row
        w_TableCellLine.Cells.Add(w_TableCell)

        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        w_TableCell.VAlign = "top"

        w_toolbar = New System.Web.UI.WebControls.CheckBox
        w_toolbar.EnableViewState = False
        w_toolbar.ID = "showtoolbar"
        w_TableCell.Controls.Add(w_toolbar)
        'add cell to table
        w_TableCellLine.Cells.Add(w_TableCell)
        'add line to table
        m_TableWebControl.Rows.Add(w_TableCellLine)


        'Create a new table row in the HTMLTable control
        w_TableCellLine = New System.Web.UI.HtmlControls.HtmlTableRow()
        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        'In thiss cell, specify the Alignment, width, colspan and VAlign
        w_TableCell.Align = "right"
        w_TableCell.Style.Add("padding-top", "5px")
        w_TableCell.Style.Add("WHITE-SPACE", "nowrap")

        ' Reassigning the field leaves the toolbar label in its cell. From here on the field
        ' refers to the Debug Mode label.
        _LabelToolbar = New System.Web.UI.WebControls.Label
        _LabelToolbar.Style.Add("vertical-align", "middle")
        _LabelToolbar.Style.Add("display", "block")
        _LabelToolbar.Text = "Debug Mode:"
        _LabelToolbar.Style.Add("padding-right", "5px")

        'Add the text control
        w_TableCell.Controls.Add(_LabelToolbar)
        'Add the cell to this table row
        w_TableCellLine.Cells.Add(w_TableCell)

        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        w_TableCell.VAlign = "top"

        w_debug = New System.Web.UI.WebControls.CheckBox
        w_debug.EnableViewState = False
        w_debug.ID = "showtracebutton"
        w_TableCell.Controls.Add(w_debug)
        'add cell to table
        w_TableCellLine.Cells.Add(w_TableCell)
        'add line to table
        m_TableWebControl.Rows.Add(w_TableCellLine)


        'Create a new table row in the HTMLTable control
        w_TableCellLine = New System.Web.UI.HtmlControls.HtmlTableRow()
        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        'In thiss cell, specify the Alignment, width, colspan and VAlign
        w_TableCell.Align = "right"
        w_TableCell.Style.Add("padding-top", "5px")
        w_TableCell.Style.Add("WHITE-SPACE", "nowrap")

        'Add the cell to this table row
        w_TableCellLine.Cells.Add(w_TableCell)

        'Create a new Cell in the HTMLTable control
        w_TableCell = New System.Web.UI.HtmlControls.HtmlTableCell()
        w_TableCell.VAlign = "top"

        ' Add the Image
        _Img = New System.Web.UI.HtmlControls.HtmlImage
        ' The embedded GIF bytes are inlined as a data URI, so the browser makes no separate
        ' image request.
        _Img.Src = "data:image/gif;base64," & Convert.ToBase64String(EmbeddedData.UrlResources.url)
        'add the control to table cell
        w_TableCell.Controls.Add(_Img)
        'add cell to table
        w_TableCellLine.Cells.Add(w_TableCell)
        'add line to table
        m_TableWebControl.Rows.Add(w_TableCellLine)


        Me.Controls.Add(m_TableWebControl)
    End Sub
    ''' <summary>
    ''' Returns or set the DB connexion
    ''' </summary>
    Public Overrides Property DB() As IDataBaseAccess
        Get
            Return m_IAMDB
        End Get
        Set(ByVal Value As IDataBaseAccess)
            m_IAMDB = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns and set the current access ID
    ''' </summary>
    ''' <value>Access ID</value>
    Public Overrides Property AccessID() As Integer
        Get
            Return m_AccessID
        End Get
        Set(ByVal Value As Integer)
            m_AccessID = Value
        End Set
    End Property
    ''' <summary>
    ''' REturns an error string
    ''' </summary>
    Public Overrides ReadOnly Property ErrorText() As String
        Get
            Return m_ErrorText
        End Get
    End Property

#End Region

#Region "Save/Load/New"

    ''' <summary>
    ''' Returns False with m_ErrorText set on the first failed check. m_ErrorText is never
    ''' cleared here, so it is only meaningful after a False result.
    ''' </summary>
    Public Overrides Function SaveData() As Boolean

        ' TryParse below overwrites both values, writing 0 on failure, before they are used.
        Dim w_w As Integer = 1024
        Dim w_h As Integer = 768
        If String.IsNullOrEmpty(Me.w_Url.Text) = True Then
            ' 1031 is the LCID for German (Germany). Every other culture gets the second text.
            Select Case m_LCID
                Case 1031
                    m_ErrorText = ("Please enter an URL.")
                Case Else
                    m_ErrorText = ("Enter URL, please.")
            End Select
            Return False
        End If
        ' IsNumeric also accepts values such as "1.5" or "-3". These pass here and are
        ' rejected by the TryParse and positive checks below.
        If String.IsNullOrEmpty(w_width.Text) = True OrElse IsNumeric(w_width.Text) = False Then
            Select Case m_LCID
                Case 1031
                    m_ErrorText = ("Please enter an numeric UID.")
                Case Else
                    m_ErrorText = ("Enter numeric UID, please.")
            End Select
            Return False
        End If
        ' PWD is parsed and range-checked before UID. When both are invalid integers, the PWD
        ' error is reported.
        If String.IsNullOrEmpty(w_height.Text) = True OrElse IsNumeric(w_height.Text) = False Then
            Select Case m_LCID
                Case 1031
                    m_ErrorText = ("Please enter an numeric PWD.")
                Case Else
                    m_ErrorText = ("Enter numeric PWD, please.")
            End Select
            Return False
        End If

        ' Check the value
        If Integer.TryParse(w_height.Text, w_h) = False OrElse w_h <= 0 Then
            Select Case m_LCID
                Case 1031
                    m_ErrorText = ("The PWD field must be a non null integer value.")
                Case Else
                    m_ErrorText = ("PWD must be a non null integer value.")
            End Select
            Return False
        End If
        If Integer.TryParse(w_width.Text, w_w) = False OrElse w_w <= 0 Then
            Select Case m_LCID
                Case 1031
                    m_ErrorText = ("The UID field must be a non null integer value.")
                Case Else
                    m_ErrorText = ("UID must be a non null integer value.")
            End Select
            Return False
        End If

        Dim w_URL As UrlItem = Nothing
        ' Without an access ID the input is still checked, but nothing is written and True is
        ' returned.
        If m_AccessID > 0 Then
            ' An existing item is updated in place, so properties not set below keep their
            ' stored values. If none is found, a new item is created for this access ID.
            w_URL = UrlItem.CreateByAccessID(m_IAMDB, m_AccessID)
            If w_URL Is Nothing Then
                w_URL = New UrlItem
                w_URL.AccessID = m_AccessID
            End If
            w_URL.UrlDataInt1 = w_w
            w_URL.UrlDataInt2 = w_h
            w_URL.UrlUrl = Me.w_Url.Text
            ' The flags are rebuilt from None, so any stored flag bits other than these two
            ' are cleared on save.
            Dim w_NewFlag As UrlItem.UrlFlags = UrlItem.UrlFlags.None
            If w_toolbar.Checked = True Then w_NewFlag = w_NewFlag Or UrlItem.UrlFlags.ShowToolbar
            If w_debug.Checked = True Then w_NewFlag = w_NewFlag Or UrlItem.UrlFlags.DebugMode
            w_URL.UrlFlag = w_NewFlag
            ' Validation failures return False before this point, so only checked values reach
            ' the database.
            w_URL.Save(m_IAMDB)
        End If

        Return True
    End Function

    Public Overrides Function LoadData() As Boolean
        ' With no access ID or no stored item, the controls keep their current contents and
        ' the result is still True.
        If m_AccessID <= 0 Then Return True
        Dim w_Item As UrlItem = UrlItem.CreateByAccessID(m_IAMDB, m_AccessID)
        If w_Item Is Nothing Then
            Return True
        End If
        w_width.Text = w_Item.UrlDataInt1
        w_height.Text = w_Item.UrlDataInt2
        w_Url.Text = w_Item.UrlUrl
        w_width.Text = w_Item.UrlDataInt1
        w_height.Text = w_Item.UrlDataInt2
        ' Each checkbox tests its own bit. For example, a flag holding both ShowToolbar and
        ' DebugMode checks both boxes.
        w_toolbar.Checked = (w_Item.UrlFlag And UrlItem.UrlFlags.ShowToolbar) = UrlItem.UrlFlags.ShowToolbar
        w_debug.Checked = (w_Item.UrlFlag And UrlItem.UrlFlags.DebugMode) = UrlItem.UrlFlags.DebugMode

        Return True
    End Function

    ''' <summary>
    ''' Prefills 300 and 200, which pass the positive-integer checks. The URL is left empty, so
    ''' saving without entering one fails on the URL check. The checkboxes are not reset.
    ''' </summary>
    Public Overrides Function NewData() As Boolean
        w_width.Text = "300"
        w_height.Text = "200"
        w_Url.Text = ""
        Return True
    End Function

    Public Overrides ReadOnly Property NewDataDescription() As String
        Get
            Select Case m_LCID
                Case 1031
                    Return "Ein neue Data. In dem Control werden die Breit und die Hoch angegeben. In beide Feldern muss einen Ganzzahl eingeben. Zum beispiel: 300200"
                Case Else
                    Return "A new item. This Data-set is controle by URL."
            End Select
        End Get
    End Property
    Public Overrides ReadOnly Property NewDataIcon() As System.Drawing.Icon
        Get
            ' Returns a clone, so the caller owns the icon it receives.
            Return CType(EmbeddedData.UrlResources.url32.Clone, System.Drawing.Icon)
        End Get
    End Property
    Public Overrides ReadOnly Property NewDataTitle() As String
        Get

            Select Case m_LCID
                Case 1031
                    Return "Neue Termine"
                Case Else
                    Return "New item"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Get or set the LCID of the text
    ''' </summary>
    Public Overrides Property LCID() As Integer
        Get
            Return m_LCID
        End Get
        Set(ByVal Value As Integer)
            m_LCID = Value
        End Set
    End Property
#End Region

    Private Sub PlugInAdmin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

End Class
