' Renders the help page: on every load it sets the page title from the application name, picks a
' help text file for the current thread culture, and turns each parsed entry into a header panel
' and a text panel inside Contentpanel. If the parsed file carries script text, that text is
' wrapped in a script tag and registered once as a startup script.
Imports TORBELIO.RDPWeb.RessourceData.SR
Imports System.Web
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Threading
Imports System.IO

Namespace Pages
Public Class Page_Help
    Inherits TORBELIO.RDPWeb.RDPInterface.Pages.IXRORIOPage

    Public Overrides Sub LanguageChanged(LCID As Integer)

        If Me.IsMasterPage Then
            Me.MasterPage.PageTitle = GetString(1) & ": " + Me.TermSettings.AppName
            Me.MasterPage.Title = Me.TermSettings.AppName
        End If

        TxtLogonDesc.AddArgument(Me.TermSettings.AppName)

        ' Laden der Helpdatei.
        Dim DataPath As String = Path.GetFullPath(Page.Request.PhysicalApplicationPath)

        ' Dateiname ohne Endung
        Dim LID As Integer = System.Threading.Thread.CurrentThread.CurrentCulture.LCID

        ' Prefers a culture-specific file, so LCID 1031 looks for App_Data/Help1031.txt and
        ' otherwise falls back to App_Data/Help.txt.
        If System.IO.File.Exists(Path.Combine(DataPath, "App_Data/Help" + LID.ToString + ".txt")) Then
            DataPath = Path.Combine(DataPath, "App_Data/Help" + LID.ToString + ".txt")
        Else
            DataPath = Path.Combine(DataPath, "App_Data/Help.txt")
        End If


        ' If no file exists or loading fails, the panel keeps whatever it already held.
        If File.Exists(DataPath) Then

            If _Helpdata.Load(DataPath) = True Then

                ' Generieren der Controls.
                Dim ip As RDPPanel

                ' Clearing first stops repeated calls from adding duplicate panels.
                Contentpanel.Controls.Clear()
                ' Items are zero-based, hence fcnt - 1; a Count of zero adds nothing.
                For fcnt As Integer = 1 To _Helpdata.Count

                    ip = New RDPPanel
                    ip.CssClass = "ui-widget-header ui-corner-all TextPanel"
                    ip.Controls.Add(New LiteralControl(_Helpdata.ItemHeader(fcnt - 1)))
                    Contentpanel.Controls.Add(ip)

                    ip = New RDPPanel
                    ip.CssClass = "ui-widget-content ui-corner-all TextPanel"
                    ip.Controls.Add(New LiteralControl(_Helpdata.ItemText(fcnt - 1)))
                    Contentpanel.Controls.Add(ip)

                Next

                If String.IsNullOrEmpty(_Helpdata.ScriptText) = False Then

                    Dim _cs As System.Web.UI.ClientScriptManager = Page.ClientScript
                    ' The key carries the LCID, so each culture's script is registered at most
                    ' once per page.
                    If _cs.IsStartupScriptRegistered(GetType(Page), "Informationtab" + LID.ToString) = False Then

                        Dim sb As New System.Text.StringBuilder()
                        sb.AppendLine("<script language=""javascript"">")
                        sb.AppendLine(_Helpdata.ScriptText)
                        sb.AppendLine("</script>")

                        _cs.RegisterStartupScript(GetType(Page), "Informationtab" + LID.ToString, sb.ToString())
                    End If
                End If
            End If
        End If
    End Sub


    Dim _Helpdata As New TextFileParser

    ''' <summary>
    ''' Runs on every load, postbacks included, so the help content is rebuilt on each request.
    ''' </summary>
    Private Sub Page_Load1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LanguageChanged()

    End Sub

    Private Sub Page_LoadNotPostBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LoadNotPostBack


    End Sub


End Class
End Namespace
