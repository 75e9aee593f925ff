' Defines a web server control, derived from Panel, that assembles the on-page pieces of a remote
' desktop viewer and renders them inside a div. The constructor creates every child control up
' front, so they exist before any page lifecycle stage runs and are built in the same order on
' each request. Same-assembly code configures the control through its Friend properties. UserID
' travels with the page in view state, so it survives postbacks. The class also implements
' ICallbackEventHandler, which lets client script call into it without a full postback.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TORBELIO.RDPNET
Imports System.Web.UI.HtmlControls
Imports TORBELIO.IAM.ServicePlugin.Interfaces
<ToolboxData("<{0}:RDPWebViewer runat=server></{0}:RDPWebViewer>")>
Partial Public Class RDPWebViewer
    Inherits Panel
    Implements ICallbackEventHandler
    ''' <summary>
    ''' Declared WithEvents so that Handles clauses in this partial class can bind to their events;
    ''' each field is assigned once, in the constructor.
    ''' </summary>
    Protected WithEvents BaseImg As Image
    Protected WithEvents NotifyBox As RDPWebWaiter
    Protected WithEvents CursorImg As Image
    Protected WithEvents CursorMenu As RDPPanel
    Protected WithEvents CursorGlass As RDPCanvas
    Protected WithEvents CursorGlassDiv As RDPPanel
    Protected WithEvents CursorMenuButton1 As Image
    Protected WithEvents CursorMenuButton2 As Image
    Protected WithEvents CursorMenuButton3 As Image
    Protected WithEvents CursorMenuButton4 As Image
    Protected WithEvents CursorMenuButton5 As Image
    Protected WithEvents CursorMenuButton6 As Image
    Protected WithEvents CursorMenuButton7 As Image
    Protected WithEvents CursorMenuButton8 As Image
    Protected WithEvents TabInput As HtmlTextArea

    ''' <summary>
    ''' These fields are not kept in view state, so they return to their initial values on every
    ''' request.
    ''' </summary>
    Private _Browserdata As GlobalFunc.Browser_Data
    Private _AddTouchEvents As Boolean = False
    Private PageUrl As String = ""
    Private _CallBackRetrun As String = ""
    ''' <summary>
    ''' These defaults apply unless same-assembly code changes them before the control renders.
    ''' </summary>
    Friend Property ScriptUpdateInterval As Integer = 300
    Friend Property ServiceObject As ServiceItem
    Friend Property UseCanvas As Boolean = True
    Friend Property ShowLocalCursor As Boolean = False
    Friend Property ShowCursorMenu As Boolean = True
    ''' <summary>
    ''' BaseImg, CursorImg, CursorGlass and NotifyBox are added to this panel's Controls in that
    ''' order, and child controls render in the order they were added.
    ''' </summary>
    Sub New()
        BaseImg = New Image()
        BaseImg.ID = ""
        ' A control with Visible set to False is not rendered at all, so the base image produces
        ' no markup until code sets it back to True.
        BaseImg.Visible = False
        Me.Controls.Add(BaseImg)
        CursorImg = New Image()
        CursorImg.ID = ""
        CursorImg.Visible = True
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.Style.Add("", "")
        CursorImg.ImageUrl = ""
        Me.Controls.Add(CursorImg)
        CursorGlass = New RDPCanvas()
        CursorGlass.ID = ""
        CursorGlass.Visible = True
        CursorGlass.Style.Add("", "")
        CursorGlass.Style.Add("", "")
        CursorGlass.Style.Add("", "")
        CursorGlass.Style.Add("", "")
        CursorGlass.Attributes.Add("", "")
        CursorGlass.Attributes.Add("", "")
        CursorGlass.Style.Add("", "")
        CursorGlass.Style.Add("", "")
        CursorGlass.Style.Add("", "")
        CursorGlass.Style.Add("", "")
        CursorGlass.Style.Add("", "")
        CursorGlass.Style.Add("", "")
        Me.Controls.Add(CursorGlass)
        NotifyBox = New RDPWebWaiter()
        NotifyBox.ID = ""
        Me.Controls.Add(NotifyBox)
        ' The text area and the cursor menu are configured here, and the eight menu images become
        ' children of CursorMenu, so they render wherever CursorMenu itself is placed.
        TabInput = New HtmlTextArea()
        TabInput.Attributes.Add("", "")
        TabInput.Attributes.Add("", "")
        TabInput.Attributes.Add("", "")
        TabInput.Attributes.Add("", "")
        TabInput.Style.Add("", "")
        TabInput.Style.Add("", "")
        TabInput.Style.Add("", "")
        TabInput.Style.Add("", "")
        CursorMenu = New RDPPanel()
        CursorMenu.ID = ""
        CursorMenu.Visible = True
        CursorMenu.CssClass = ""
        CursorMenu.Style.Add("", "")
        ' Each button follows the same steps: create it, set its id, image, CSS class and one
        ' attribute, then append it to CursorMenu, so the buttons render in order from 1 to 8.
        CursorMenuButton1 = New Image()
        CursorMenuButton1.ID = ""
        CursorMenuButton1.ImageUrl = ""
        CursorMenuButton1.CssClass = ""
        CursorMenuButton1.Visible = True
        CursorMenuButton1.Attributes.Add("", "")
        CursorMenu.Controls.Add(CursorMenuButton1)
        CursorMenuButton2 = New Image()
        CursorMenuButton2.ID = ""
        CursorMenuButton2.ImageUrl = ""
        CursorMenuButton2.CssClass = ""
        CursorMenuButton2.Visible = True
        CursorMenuButton2.Attributes.Add("", "")
        CursorMenu.Controls.Add(CursorMenuButton2)
        CursorMenuButton3 = New Image()
        CursorMenuButton3.ID = ""
        CursorMenuButton3.ImageUrl = ""
        CursorMenuButton3.CssClass = ""
        CursorMenuButton3.Visible = True
        CursorMenuButton3.Attributes.Add("", "")
        CursorMenu.Controls.Add(CursorMenuButton3)
        CursorMenuButton4 = New Image()
        CursorMenuButton4.ID = ""
        CursorMenuButton4.ImageUrl = ""
        CursorMenuButton4.CssClass = ""
        CursorMenuButton4.Visible = True
        CursorMenuButton4.Attributes.Add("", "")
        CursorMenu.Controls.Add(CursorMenuButton4)
        CursorMenuButton5 = New Image()
        CursorMenuButton5.ID = ""
        CursorMenuButton5.ImageUrl = ""
        CursorMenuButton5.CssClass = ""
        CursorMenuButton5.Visible = True
        CursorMenuButton5.Attributes.Add("", "")
        CursorMenu.Controls.Add(CursorMenuButton5)
        CursorMenuButton6 = New Image()
        CursorMenuButton6.ID = ""
        CursorMenuButton6.ImageUrl = ""
        CursorMenuButton6.CssClass = ""
        CursorMenuButton6.Visible = True
        CursorMenuButton6.Attributes.Add("", "")
        CursorMenu.Controls.Add(CursorMenuButton6)
        CursorMenuButton7 = New Image()
        CursorMenuButton7.ID = ""
        CursorMenuButton7.ImageUrl = ""
        CursorMenuButton7.CssClass = ""
        CursorMenuButton7.Visible = True
        CursorMenuButton7.Attributes.Add("", "")
        CursorMenu.Controls.Add(CursorMenuButton7)
        CursorMenuButton8 = New Image()
        CursorMenuButton8.ID = ""
        CursorMenuButton8.ImageUrl = ""
        CursorMenuButton8.CssClass = ""
        CursorMenuButton8.Visible = True
        CursorMenuButton8.Attributes.Add("", "")
        CursorMenu.Controls.Add(CursorMenuButton8)
    End Sub

    ''' <summary>
    ''' Makes the control emit a div as its outer element when it renders.
    ''' </summary>
    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 until a value has been stored, so -1 serves as the not-set marker. For example, a
    ''' page that sets 42 on one request reads back 42 after the postback, because the value comes
    ''' back from view state through CInt.
    ''' </summary>
    Public Property UserID As Integer
        Get
            If ViewState("") Is Nothing Then
                Return -1
            Else
                Return CInt(ViewState(""))
            End If
        End Get
        Set(value As Integer)
            ' The value goes into the control's StateBag, which is saved into the page's view
            ' state and restored on the next postback.
            ViewState("") = value
        End Set
    End Property

End Class
