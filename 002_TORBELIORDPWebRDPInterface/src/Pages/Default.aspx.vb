' Builds a signed-in user's list of desktop resources, binds it to a repeater and keeps one entry
' selected across postbacks through view state. On each load the page builds its client script and
' registers it as an include. It then runs LoadData, which queries the logon data table, turns
' each row into an ItemData, marks the selected one and fills the detail controls from it.
' Clicking an entry posts back a 'resID_<n>' argument to RaisePostBackEvent, which stores the new
' ID and reruns LoadData. Users who are not signed in are redirected to default.aspx unless they
' are already on it or on the logon error page.
Imports System.Data
Imports TORBELIO.RDPWeb.RessourceData
Imports TORBELIO.Terminal.TerminalData
Imports System.IO
Imports TORBELIO.RDPWeb.RDPInterface.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace Pages
Partial Public Class Page_Default
    Inherits IXRORIOPage
    Implements IPostBackEventHandler

#Region "Subclasses"


    ''' <summary>
    ''' Row model for one resource in the repeater; ImageData holds the 32x32 PNG produced from
    ''' IconData, and PostbackUrl holds the script link that selects this entry.
    ''' </summary>
    Public Class ItemData
        Public Property ID As Integer = 0
        Public Property RessourceName As String = ""
        Public Property RessourceDesc As String = ""
        Public Property ImageData As String = ""
        Public Property IconData As Byte() = New Byte() {}
        Public Property PostbackUrl As String = ""
        Public Property IsSelected As Boolean = False
        Public Property IsRemoteApp As Boolean = False
        Public Property PlugClass As String = ""
    End Class


#End Region


    ''' <summary>
    ''' View-state key for SelectItem; the postback arguments built in LoadData and parsed in
    ''' RaisePostBackEvent spell the same text as a literal rather than using this constant.
    ''' </summary>
    Private Const _IDAdd As String = "resID_"

    ''' <summary>
    ''' ID of the selected resource, held in view state so it survives postbacks; -1 means nothing
    ''' has been chosen yet, which lets LoadData pick the first listed row.
    ''' </summary>
    Public Property SelectItem As Integer
        Get
            Dim var As Object = ViewState(_IDAdd)

            ' On the first request the key is absent, so -1 is returned instead of converting
            ' Nothing.
            If var Is Nothing Then Return -1
            Return CType(CInt(ViewState(_IDAdd)), Integer)
        End Get
        Set(ByVal value As Integer)
            ViewState(_IDAdd) = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the logon button text on every call, but sets the page title, '&lt;localized title&gt;
    ''' - &lt;app name&gt;', only when a master page is present.
    ''' </summary>
    Public Overrides Sub LanguageChanged(ByVal LCID As Integer)

        If IsMasterPage Then
            Me.MasterPage.PageTitle = SR.GetString("DefaultPageTitle") & " - " & Me.TermSettings.AppName
            Me.MasterPage.Title = Me.TermSettings.AppName
        End If
        logonremoteButton.Text = SR.GetString("LoginRemoteButtonText")

    End Sub


    ''' <summary>
    ''' Rebuilt by every LoadData call and keyed by resource ID; a repeated ID in the table would
    ''' make Add throw.
    ''' </summary>
    Private _ServerData As New Dictionary(Of Integer, ItemData)

    ''' <summary>
    ''' Returns the page's client script as one string: a dictionary of list and text controls, a
    ''' token queue of capacity 15 set up at document ready, a checkbox handler, and helpers for a
    ''' hint script and resize handling. OpenNewWin.ClientID is written into the text, so the
    ''' control must exist before this runs.
    ''' </summary>
    Private Function GenerateScript() As String
        Dim sb As New Text.StringBuilder


        sb.AppendLine("")

        sb.AppendLine("var $defaultconndic = {")
        sb.AppendLine("'reclist': $('#reclist'),")
        sb.AppendLine("'svrname' : $('#txtctrl_0'),")
        sb.AppendLine("'svrdesc' : $('#txtctrl_1'),")
        sb.AppendLine("'UITokenSearch': null};")

        sb.AppendLine("$(function() {")
        sb.AppendLine("var inUse = false;")

        ' $SrvGetSelectedServer reads this queue's entries and strips the 'qck_' prefix from each
        ' key to return the bare IDs.
        sb.AppendLine("var $$ = new LCTL.Objects.Queue(15);")
        sb.AppendLine("$$.DefaultKey = 'qck_0';")
        sb.AppendLine("$defaultconndic.UITokenSearch = $$;")

        sb.AppendLine("/*$defaultconndic.reclist.bind('recsel', function (event, id) {")
        sb.AppendLine("inUse = true;")
        sb.AppendLine("$defaultconndic.svrname.Text(TxtCtrlRD_GetVal('#hid_resName_' + id));")
        sb.AppendLine("$defaultconndic.svrdesc.Text(TxtCtrlRD_GetVal('#hid_resDescription_' + id));")
        sb.AppendLine("postLogonCtrl.GetObject('tctd_open').Chk(($('#hid_PlugIn_' + id).val().length > 0));")
        sb.AppendLine("postLogonCtrl.GetObject('tctd_openimg').Img($defaultconndic.reclist.find('#resImg_' + id).attr('src'))")
        sb.AppendLine("inUse = false;});*/")

        'Zurücksetzen für an der server seite
        sb.AppendLine("$('#reclist').find(':input').removeAttr('checked');")
        sb.AppendLine("})") 'ENDE DOCUMENT READY

        ' Called from the checkbox; removes aspNetDisabled from .trreddialog elements when
        ' OpenNewWin is checked and adds it otherwise.
        sb.AppendLine("function checkBoxStateChanged(src) {")
        sb.AppendLine("if ($('#" + OpenNewWin.ClientID + "').is(':checked')) {")
        sb.AppendLine("$('.trreddialog').removeClass('aspNetDisabled')")
        sb.AppendLine("} else {")
        sb.AppendLine("$('.trreddialog').addClass('aspNetDisabled')")
        sb.AppendLine("}")
        sb.AppendLine("}") 'ENDE checkBoxStateChanged

        sb.AppendLine("function $SrvGetSelectedServer() {")
        sb.AppendLine("var $idx = -1;")
        sb.AppendLine("var $tmpArr = new Array();")
        sb.AppendLine("var $tmp = $$.GetAll();")
        sb.AppendLine("$.each($tmp, function ($idx2, $i) {")
        sb.AppendLine("$tmpArr.push($i.nkey.replace('qck_', ''));});")
        sb.AppendLine("return $tmpArr;")
        sb.AppendLine("}")

        sb.AppendLine("$('#btTestTest').bind('click', function() {")
        sb.AppendLine("var tmpArr = $SrvGetSelectedServer();")
        sb.AppendLine("alert('a');")
        sb.AppendLine("});")

        sb.AppendLine("})")

        sb.AppendLine("if ($('#" + OpenNewWin.ClientID + "').is(':checked')) {")
        sb.AppendLine("$('.trreddialog').removeClass('aspNetDisabled')")

        sb.AppendLine("} else {")

        sb.AppendLine("if (!$('#" + OpenNewWin.ClientID + "').is(':checked')) {")
        sb.AppendLine("$('.trreddialog').addClass('aspNetDisabled')")

        sb.AppendLine("}") 'ENDE IF
        sb.AppendLine("}")

        sb.AppendLine("function $DemandHint51()")

        sb.AppendLine("{")
        sb.AppendLine("  $start_img();")
        sb.AppendLine("  $.getScript(""Plugins/Hint/Hint_51/Hint51r/Hint51_initial.js"");")
        sb.AppendLine("}")

        sb.AppendLine("function $RegisterOnResize()")
        sb.AppendLine("{")
        sb.AppendLine("  $(window).resize( function()")
        sb.AppendLine("      { ")
        ' When either text control holds more than 40 characters, the details button grows from
        ' 7em to 10em square; for example, a 45-character name gives 10em.
        sb.AppendLine("  var txtctrllen = $('#txtctrl_0').text().length;")
        sb.AppendLine("  var txtctrl12len = $('#txtctrl_12').text().length;")

        sb.AppendLine("  if (txtctrllen > 40 || txtctrl12len > 40)")
        sb.AppendLine("    {")
        sb.AppendLine("       $('#btn_s_details').css('width', '10em');")
        sb.AppendLine("       $('#btn_s_details').css('height', '10em');")

        sb.AppendLine("      }")
        sb.AppendLine("     else")
        sb.AppendLine("         {")
        sb.AppendLine("         $('#btn_s_details').css('width', '7em');")
        sb.AppendLine("         $('#btn_s_details').css('height', '7em');")
        sb.AppendLine("         }")
        sb.AppendLine("   });")

        sb.AppendLine("};")


        Return sb.ToString
    End Function


    ''' <summary>
    ''' Combines the worker script for the session's LCID with this page's script. It registers the
    ''' result once per page type under 'rdp_worker_script' as an include encoded by
    ''' GlobalFunc.ToBase64JavaScript; a repeat registration in the same request is skipped.
    ''' </summary>
    Private Sub Page_Load1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sb As New Text.StringBuilder()


        sb.AppendLine(Page_RDPWorkerScript.GenerateScript(Context, CurrentSession.LCID))
        sb.AppendLine(GenerateScript())

        With Page.ClientScript
            If Not .IsClientScriptIncludeRegistered(Me.GetType(), "rdp_worker_script") Then
                .RegisterClientScriptInclude(Me.GetType(), "rdp_worker_script", GlobalFunc.ToBase64JavaScript(sb.ToString()))
            End If
        End With


        LanguageChanged()

        ' Runs on postbacks too, so the list and detail controls are rebuilt on every request, and
        ' RaisePostBackEvent may run it a second time afterwards.
        LoadData()
    End Sub

    ''' <summary>
    ''' Builds the resource list for a signed-in user; otherwise it decides whether the current page
    ''' may be shown without logging in.
    ''' </summary>
    Private Sub LoadData()
        If MasterPage.UserAuth.IsLogOn() AndAlso MasterPage.UserAuth.LogonUserData IsNot Nothing Then

            ' When web login is not allowed, users who may change their password go to the account
            ' page and the rest go to the error page; Redirect with True ends the response, so
            ' nothing below runs.
            If MasterPage.UserAuth.IsWebLoginAllowed() = False Then
                If MasterPage.UserAuth.IsPasswordChangeAllowed() = True Then
                    Response.Redirect("page_account.aspx", True)
                Else
                    Response.Redirect("LogonError.aspx", True)
                End If
            End If

            ' Needed because RaisePostBackEvent can call LoadData after the Load pass in the same
            ' request; without clearing, Add would throw on the IDs already stored.
            _ServerData.Clear()

            ' Cleared for the same reason, so that each pass adds the selected name and
            ' description only once.
            TxtCtrlTitle.ClearArgument()
            TxtCtrlDesc.ClearArgument()

            ' Requests web-logon data for this session's ID, passing a fixed version of 2.8.
            Dim tbl As DataTable = MasterPage.UserAuth.LogonUserData.GetServerLogonData(New Guid(MasterPage.UserAuth.CurrentSession.InternalSessionID), MasterPage.UserAuth._UserData, New Version(2, 8), TerminalUser.LogonDataModes.WebLogon)

            If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then

                For Each row As DataRow In tbl.Rows

                    ' Only rows with resType 0 are listed; rows of any other type are skipped.
                    If row("resType") <> 0 Then
                        Continue For
                    End If

                    Dim d As New ItemData()
                    d.RessourceName = row("resName").ToString().Trim()
                    d.RessourceDesc = row("resDescription").ToString().Trim()
                    d.ID = CInt(row("resID"))

                    ' Falls back to a copy of the default icon resource when the cell is null or
                    ' not a byte array, so IconToPngBase64 always receives bytes.
                    If Not row.IsNull("resIcon") Then
                        If TypeOf (row("resIcon")) Is Byte() Then
                            d.IconData = CType(row("resIcon"), Byte())
                        Else
                            d.IconData = CType(My.Resources._default.Clone(), Byte())
                        End If
                    Else
                        d.IconData = CType(My.Resources._default.Clone(), Byte())
                    End If

                    d.ImageData = GlobalFunc.IconToPngBase64(d.IconData, New System.Drawing.Size(32, 32))

                    ' Tables without a PlugInClass column, and rows with a null there, leave
                    ' PlugClass empty.
                    If tbl.Columns.Contains("PlugInClass") AndAlso Not row.IsNull("PlugInClass") Then
                        d.PlugClass = CStr(row("PlugInClass"))
                    End If

                    If row("resType") <> 0 Then
                        d.IsRemoteApp = True
                    End If

                    ' Each entry posts back to this page with 'resID_' plus its ID; for example,
                    ' ID 7 yields 'resID_7', which RaisePostBackEvent parses back to 7.
                    d.PostbackUrl = "javascript:" + Page.ClientScript.GetPostBackEventReference(Me, "resID_" + d.ID.ToString())

                    ' With no selection yet, the first listed row becomes the selection in view
                    ' state and fills the title, description, icon, logon button and OpenNewWin.
                    ' Later rows can then match only through the ElseIf branch.
                    If SelectItem < 0 Then
                        SelectItem = d.ID
                        d.IsSelected = True
                        TxtCtrlTitle.AddArgument(d.RessourceName)
                        TxtCtrlDesc.AddArgument(d.RessourceDesc)

                        If d.IsRemoteApp Then
                            logonremoteButton.Visible = False
                            logonremoteButton.OnClientClick = ""
                        Else
                            logonremoteButton.Visible = True
                            ' The client click submits the logon control with source 'msrc' and
                            ' this ID, for example postLogonCtrl.Submit('msrc', 7);.
                            logonremoteButton.OnClientClick = "javascript:postLogonCtrl.Submit('msrc', " & d.ID & ");"
                        End If

                        ' OpenNewWin is checked exactly when the resource has a plug-in class.
                        If String.IsNullOrEmpty(d.PlugClass) Then
                            OpenNewWin.Checked = False
                        Else
                            OpenNewWin.Checked = True
                        End If

                        imgsrv.ImageUrl = d.ImageData

                    ElseIf SelectItem = d.ID Then
                        d.IsSelected = True
                        imgsrv.ImageUrl = d.ImageData

                        If d.IsRemoteApp Then
                            logonremoteButton.Visible = False
                            logonremoteButton.OnClientClick = ""
                        Else
                            logonremoteButton.Visible = True
                            logonremoteButton.OnClientClick = "javascript:postLogonCtrl.Submit('msrc', " & d.ID & ");"
                        End If

                        TxtCtrlTitle.AddArgument(d.RessourceName)
                        TxtCtrlDesc.AddArgument(d.RessourceDesc)

                        If String.IsNullOrEmpty(d.PlugClass) Then
                            OpenNewWin.Checked = False
                        Else
                            OpenNewWin.Checked = True
                        End If

                    End If


                    If String.IsNullOrEmpty(d.RessourceDesc) Then
                        d.RessourceDesc = ""
                    End If


                    _ServerData.Add(d.ID, d)

                Next


                ' Binds the dictionary values, giving one repeater item per listed resource.
                ServerListRepeater.DataSource = _ServerData.Values
                ServerListRepeater.DataBind()

                ' A value below 1 counts as no selection, so an ID of 0 does too; the detail
                ' controls are then hidden and TxtCtrl1 is shown. Otherwise the detail view is
                ' shown using the 'tctd_h' keys.
                If SelectItem < 1 Then
                    TxtCtrlTitle.Key = "tctd_name"
                    TxtCtrlDesc.Key = "tctd_desc"

                    imgsrv.Visible = False
                    OpenNewWin.Visible = False
                    logonremoteButton.Visible = False
                    TxtCtrl12.Visible = False

                    TxtCtrl1.Visible = True
                Else
                    TxtCtrl1.Visible = False
                    imgsrv.Visible = True
                    OpenNewWin.Visible = True
                    logonremoteButton.Visible = True
                    TxtCtrl12.Visible = True
                    TxtCtrlTitle.Key = "tctd_hname"
                    TxtCtrlDesc.Key = "tctd_hdesc"
                End If

            Else

                ' When no rows are returned, the same empty-state layout is applied and the
                ' repeater is not bound.
                TxtCtrlTitle.Key = "tctd_name"
                TxtCtrlDesc.Key = "tctd_desc"
                imgsrv.Visible = False
                OpenNewWin.Visible = False
                logonremoteButton.Visible = False
                TxtCtrl12.Visible = False
                TxtCtrl1.Visible = True
                Return
            End If

        Else
            ' For users who are not signed in, the file name comes from the physical path,
            ' lower-cased, and an empty name counts as default.aspx. Only default.aspx and
            ' logonerror.aspx are served; any other page redirects to default.aspx.
            Dim fn As String = Path.GetFileName(Me.Page.Request.PhysicalPath).ToLower()

            If String.IsNullOrEmpty(fn) Then
                fn = "default.aspx"

            End If

            Select Case fn
                Case "default.aspx", "logonerror.aspx"
                    'login page

                Case Else
                    Response.Redirect("default.aspx")


            End Select

        End If

    End Sub

    Private Sub SelectItemChanged()
        If SelectItem <= 0 Then
            Return
        End If
        Dim d As ItemData
        If Not _ServerData(SelectItem) Is Nothing Then
            d = _ServerData(SelectItem)
        End If

    End Sub

    ''' <summary>
    ''' Handles the 'resID_&lt;n&gt;' arguments built in LoadData. A parsable number that differs
    ''' from the current selection is stored and the list is rebuilt; empty, unprefixed, non-numeric
    ''' or unchanged arguments are ignored. For example, 'resID_12' with selection 7 sets 12 and
    ''' reloads.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        If String.IsNullOrEmpty(eventArgument) Then Return
        If eventArgument.StartsWith("resID_") Then
            Dim nid As Integer = -1
            If Integer.TryParse(eventArgument.Substring("resID_".Length), nid) Then
                If SelectItem <> nid Then
                    SelectItem = nid
                    LoadData()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' On a server-side click, registers a startup script that submits the logon control for the
    ''' stored selection when the returned page loads.
    ''' </summary>
    Private Sub logonremoteButton_Click(sender As Object, e As EventArgs) Handles logonremoteButton.Click
        ClientScript.RegisterStartupScript(Me.GetType(), "logonremote", "postLogonCtrl.Submit('msrc', " & SelectItem & ");", True)
    End Sub

    Private Sub ServerListRepeater_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles ServerListRepeater.ItemDataBound

    End Sub

End Class
End Namespace
