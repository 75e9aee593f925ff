' Renders the support page. On every load it runs LanguageChanged, which sets the master page
' titles and passes the application name to the logon description. It then replaces the content
' panel's controls with the text of a file located under the application's physical path.
Imports System.Threading
Imports System.Web.UI

Namespace Pages
Public Class Page_Support
    Inherits IXRORIOPage

    Protected TxtLogonDesc As TxtCtrl
    Protected WithEvents LogonServer As TxtCtrl
    Protected Contentpanel As RDPPanel
    Private _Helpdata As New TextFileParser

    Public Overrides Sub LanguageChanged(ByVal LCID As Integer)
        If IsMasterPage Then
            MasterPage.PageTitle = TORBELIO.RDPWeb.RessourceData.SR.GetString("") & "" & Me.TermSettings.AppName
            MasterPage.Title = Me.TermSettings.AppName
        End If
        TxtLogonDesc.AddArgument(Me.TermSettings.AppName)
        Dim filePath As String = IO.Path.GetFullPath(Me.Page.Request.PhysicalApplicationPath)
        Dim currentLcid As Integer = Thread.CurrentThread.CurrentCulture.LCID
        Dim hostFolder As String = ""
        ' A host subfolder is used only if a directory named after the host exists under the
        ' application path.
        If Not String.IsNullOrEmpty(CStr(PageHostName)) Then
            If IO.Directory.Exists(IO.Path.Combine(filePath, CStr("" & PageHostName))) Then
                hostFolder = CStr("" & PageHostName)
            End If
        End If
        ' The path that includes the current LCID (for example 1031) is preferred when that file
        ' exists; otherwise the path without it is used.
        If IO.File.Exists(IO.Path.Combine(filePath, "" & hostFolder & "" & CStr(currentLcid) & "")) Then
            filePath = IO.Path.Combine(filePath, "" & hostFolder & "" & CStr(currentLcid) & "")
        Else
            filePath = IO.Path.Combine(filePath, "" & hostFolder & "")
        End If
        ' When no file is found, Contentpanel keeps its existing controls.
        If IO.File.Exists(filePath) Then
            Dim content As String = IO.File.ReadAllText(filePath)
            Dim panel As New RDPPanel
            ' LiteralControl writes the file text out unchanged, so any markup in the file is
            ' rendered as HTML.
            panel.Controls.Add(New LiteralControl(content))
            Contentpanel.Controls.Clear()
            Contentpanel.Controls.Add(panel)
        End If
    End Sub

    ''' <summary>
    ''' Runs on postbacks too, so the content is rebuilt on every request.
    ''' </summary>
    Private Sub Page_Load1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LanguageChanged()
    End Sub

    Private Sub Page_LoadNotPostBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LoadNotPostBack

    End Sub
End Class
End Namespace
