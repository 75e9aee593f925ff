' An ASP.NET admin control that edits one OWA login (username, password and OWA URL) stored as an
' OwaItem record keyed by AccessID. The constructor builds the whole form once as an HTML table
' and adds it to the control's children. The host sets DB, AccessID and LCID, then calls LoadData
' to fill the boxes, NewData to clear them, or SaveData to check the input and write it back.
' SaveData reports failures through ErrorText, and LCID chooses German (1031) or English texts for
' errors and prompts.
#Region " Imports "

Imports TORBELIO.IAM.ServicePlugin.Interfaces

Imports System.Drawing
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

#End Region

Public Class PlugInAdmin
    Inherits TORBELIO.IAM.ServicePlugin.Interfaces.PlugInAdminControl

#Region " Declarations "

    ''' <summary>
    ''' Zero or less means no record, so LoadData and SaveData then skip the database entirely.
    ''' </summary>
    Private mintAccessID As Int32 = 0
    ''' <summary>
    ''' Starts at 0, so the texts are English until the host sets LCID to 1031.
    ''' </summary>
    Private mintLCID As Int32 = 0

    Private mbolAccessIDChanged As Boolean = True

    ' Web controls
    Private _TAB As New HtmlTable
    Private _TxtUsername As TextBox
    Private _TxtPassword As TextBox
    Private _TxtOwaUrl As TextBox
    Protected _LabelUsername As Label
    Protected _LabelPassword As Label
    Protected _Img As HtmlImage

    ' Error handling
    Private mstrError As String = ""

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.New()

        _TAB.Border = 0

        Dim l_TR As HtmlTableRow
        Dim l_TD As HtmlTableCell

        l_TR = New HtmlTableRow

        l_TD = New HtmlTableCell
        l_TD.Align = "right"
        l_TD.Style.Add("PADDING-BOTTOM", "2px")
        l_TD.Style.Add("PADDING-TOP", "2px")
        _LabelUsername = New Label
        _LabelUsername.Style.Add("Font-weight", "lighter")
        _LabelUsername.Style.Add("Font-size", "8.5pt")
        _LabelUsername.Text = "Username:"
        _LabelUsername.Style.Add("COLOR", "DarkBlue")
        l_TD.Controls.Add(_LabelUsername)
        l_TR.Cells.Add(l_TD)

        l_TD = New HtmlTableCell
        l_TD.VAlign = "top"
        _TxtUsername = New TextBox
        ' The fixed IDs let the posted form values map back to the same boxes on postback.
        _TxtUsername.ID = "txt_Admin_Username"
        _TxtUsername.Width = New Unit(203, UnitType.Pixel)
        _TxtUsername.MaxLength = 50
        _TxtUsername.EnableViewState = False
        l_TD.Controls.Add(_TxtUsername)
        l_TR.Cells.Add(l_TD)

        _TAB.Rows.Add(l_TR)

        l_TR = New HtmlTableRow

        l_TD = New HtmlTableCell
        l_TD.Align = "right"
        l_TD.Style.Add("PADDING-BOTTOM", "2px")
        l_TD.Style.Add("PADDING-TOP", "2px")
        _LabelPassword = New Label
        _LabelPassword.Style.Add("Font-weight", "lighter")
        _LabelPassword.Style.Add("Font-size", "8.5pt")
        _LabelPassword.Text = "Password:"
        _LabelPassword.Style.Add("COLOR", "DarkBlue")
        l_TD.Controls.Add(_LabelPassword)
        l_TR.Cells.Add(l_TD)

        l_TD = New HtmlTableCell
        l_TD.VAlign = "top"
        _TxtPassword = New TextBox
        _TxtPassword.EnableViewState = False
        _TxtPassword.Width = New Unit(203, UnitType.Pixel)
        _TxtPassword.MaxLength = 50
        _TxtPassword.ID = "txt_Admin_Password"
        _TxtPassword.TextMode = TextBoxMode.Password
        l_TD.Controls.Add(_TxtPassword)
        l_TR.Cells.Add(l_TD)

        _TAB.Rows.Add(l_TR)

        l_TR = New HtmlTableRow

        l_TD = New HtmlTableCell
        l_TD.Align = "right"
        l_TD.Style.Add("PADDING-BOTTOM", "2px")
        l_TD.Style.Add("PADDING-TOP", "2px")
        _LabelPassword = New Label
        _LabelPassword.Style.Add("Font-weight", "lighter")
        _LabelPassword.Style.Add("Font-size", "8.5pt")
        _LabelPassword.Text = "OWA Url:"
        _LabelPassword.Style.Add("COLOR", "DarkBlue")
        l_TD.Controls.Add(_LabelPassword)
        l_TR.Cells.Add(l_TD)

        l_TD = New HtmlTableCell
        l_TD.VAlign = "top"
        _TxtOwaUrl = New TextBox
        _TxtOwaUrl.EnableViewState = False
        _TxtOwaUrl.Width = New Unit(203, UnitType.Pixel)
        _TxtOwaUrl.MaxLength = 5000
        _TxtOwaUrl.Rows = 3
        _TxtOwaUrl.ID = "txt_Admin_OwaUrl"
        _TxtOwaUrl.TextMode = TextBoxMode.MultiLine
        l_TD.Controls.Add(_TxtOwaUrl)
        l_TR.Cells.Add(l_TD)

        _TAB.Rows.Add(l_TR)

        ' The fourth row leaves the label column empty, so the logo lines up under the input
        ' boxes.
        l_TR = New HtmlTableRow

        l_TD = New HtmlTableCell
        l_TD.Align = "right"
        l_TD.Style.Add("PADDING-BOTTOM", "2px")
        l_TD.Style.Add("PADDING-TOP", "2px")
        l_TR.Cells.Add(l_TD)

        l_TD = New HtmlTableCell
        l_TD.VAlign = "top"
        _Img = New HtmlImage
        ' The resource bytes are embedded as a data URI, so the page needs no separate image URL.
        _Img.Src = "data:image/gif;base64," & System.Convert.ToBase64String(My.Resources.owa)
        l_TD.Controls.Add(_Img)
        l_TR.Cells.Add(l_TD)

        _TAB.Rows.Add(l_TR)
        Me.Controls.Add(_TAB)

    End Sub

#End Region

#Region " Overridden Properties "

    ''' <summary>
    ''' Must be set before LoadData or SaveData runs with a positive AccessID, because both pass it
    ''' to OwaItem.
    ''' </summary>
    Public Overrides Property DB() As TORBELIO.IAM.ServicePlugin.Interfaces.IDataBaseAccess

    Public Overrides Property AccessID() As Int32
        Get
            Return mintAccessID
        End Get
        Set(ByVal Value As Int32)
            mintAccessID = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the message from the last SaveData that failed; a later successful save does not reset
    ''' it.
    ''' </summary>
    Public Overrides ReadOnly Property ErrorText() As String
        Get
            Return mstrError
        End Get
    End Property

    ''' <summary>
    ''' Username is checked first, then the URL; the password may be left blank. A False return
    ''' leaves the reason in ErrorText.
    ''' </summary>
    Public Overrides Function SaveData() As Boolean

        If String.IsNullOrEmpty(_TxtUsername.Text) Then
            ' LCID 1031 (German) takes the German Case Else text, every other LCID the English one.
            Select Case LCID
                Case Is <> 1031
                    mstrError = "No username entered."
                Case Else
                    mstrError = "Kein Name eingegeben."
            End Select
            Return False
        ElseIf String.IsNullOrEmpty(_TxtOwaUrl.Text) Then
            Select Case LCID
                Case Is <> 1031
                    mstrError = "No owa url entered."
                Case Else
                    mstrError = "Keine owa url eingegeben."
            End Select
            Return False
        Else
            Dim Owa As OwaItem = Nothing
            ' With AccessID 0 or less nothing is written, yet the method still reaches the final
            ' Return True.
            If mintAccessID > 0 Then
                ' A Nothing result means no record exists yet, so a new item is created and tagged
                ' with this AccessID.
                Owa = OwaItem.CreateByAccessID(DB, mintAccessID)
                If Owa Is Nothing Then
                    Owa = New OwaItem
                    Owa.AccessID = mintAccessID
                End If
                Owa.UserName = _TxtUsername.Text
                ' A blank password box keeps the stored password, except on an item whose Password
                ' is still Nothing. For example, a new item with a blank box gets "" stored, while
                ' an existing item with "abc" and a blank box keeps "abc".
                If Not String.IsNullOrEmpty(_TxtPassword.Text) OrElse Owa.Password Is Nothing Then
                    Owa.Password = _TxtPassword.Text
                End If
                Owa.OwaUrl = _TxtOwaUrl.Text
                Owa.Save(DB)
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' If no record exists, the boxes keep whatever they already contain; the method always returns
    ''' True.
    ''' </summary>
    Public Overrides Function LoadData() As Boolean
        If mintAccessID > 0 Then
            Dim Owa As OwaItem = OwaItem.CreateByAccessID(DB, mintAccessID)
            If Owa IsNot Nothing Then
                _TxtUsername.Text = Owa.UserName
                ' A TextBox in Password mode does not render its Text, so the browser gets an
                ' empty box. Posting it back blank then keeps the stored password through the rule
                ' in SaveData.
                _TxtPassword.Text = Owa.Password
                _TxtOwaUrl.Text = Owa.OwaUrl
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Clears all three boxes so that a new entry starts empty.
    ''' </summary>
    Public Overrides Function NewData() As Boolean
        _TxtUsername.Text = ""
        _TxtPassword.Text = ""
        _TxtOwaUrl.Text = ""
        Return True
    End Function

    ''' <summary>
    ''' LCID 1031 gets the German prompt; every other value, including the default 0, gets the
    ''' English one.
    ''' </summary>
    Public Overrides ReadOnly Property NewDataDescription() As String
        Get
            Select Case LCID
                Case Is <> 1031
                    Return "Please insert your owa username."
                Case Else
                    Return "Bitte Ihren owa Namen eingeben."
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property NewDataIcon() As System.Drawing.Icon
        Get
            Return CType(My.Resources.owa32.Clone, System.Drawing.Icon)
        End Get
    End Property

    Public Overrides ReadOnly Property NewDataTitle() As String
        Get
            Select Case LCID
                Case Is <> 1031
                    Return "Enter server name"
                Case Else
                    Return "Bitte Servernamen eingeben."
            End Select
        End Get
    End Property

    Public Overrides Property LCID() As Integer
        Get
            Return mintLCID
        End Get
        Set(ByVal Value As Integer)
            mintLCID = Value
        End Set
    End Property

#End Region

#Region "Implemented Events"
    Private Sub PlugInAdmin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
#End Region

End Class
