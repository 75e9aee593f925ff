' Shows a localized not-supported page. On load, the content panel is replaced with the text of an
' HTML file from the application root, chosen by the current thread culture. A separate lookup of
' a data file is exposed as a property, which returns an empty string when the file is missing or
' reading fails.
Imports System.Web.UI.WebControls
Imports TORBELIO.RDPWeb.RDPInterface.Pages
Imports System.Threading
Imports System.Web.UI
Imports System.IO
Imports TORBELIO.RDPWeb.RessourceData
Imports System.Web.Routing
Imports TORBELIO.RDPWeb.RDPInterface.Session

Namespace Pages
Public Class Page_NotSupported
    Inherits IXRORIOPage

    ''' <summary>
    ''' The file is chosen by the thread culture, not by the LCID argument. With LCID 1031, the root
    ''' is searched for NotSupported_1031.html, then NotSupported.html. If neither file exists, the
    ''' panel keeps its existing content.
    ''' </summary>
    Public Overrides Sub LanguageChanged(ByVal LCID As Integer)
        If IsMasterPage = True Then
            MasterPage.PageTitle = SR.GetString("NotSupported") & " - " & TermSettings.AppName
            MasterPage.Title = SR.GetString("NotSupported")
        End If

        Dim filePath As String = Path.GetFullPath(Page.Request.PhysicalApplicationPath)

        Dim lcid1 As Integer = Thread.CurrentThread.CurrentCulture.LCID


        If IO.File.Exists(Path.Combine(filePath, "NotSupported_" & lcid1 & ".html")) = True Then
            filePath = Path.Combine(filePath, "NotSupported_" & lcid1 & ".html")
        Else
            filePath = Path.Combine(filePath, "NotSupported.html")
        End If

        If IO.File.Exists(filePath) = True Then
            Dim InnerData As String = IO.File.ReadAllText(filePath)
            Dim lit As New RDPPanel
            lit.Controls.Add(New LiteralControl(InnerData))
            Contentpanel.Controls.Clear()
            Contentpanel.Controls.Add(lit)
        End If

    End Sub


    ''' <summary>
    ''' Uses the same culture fallback as LanguageChanged, but for the NotSupportedData files. Any
    ''' exception is passed to GlobalFunc.CentralError and an empty string is returned.
    ''' </summary>
    Public ReadOnly Property SupportDataHtml As String
        Get
            Try
                Dim filePath As String = Path.GetFullPath(Page.Request.PhysicalApplicationPath)

                Dim lcid1 As Integer = Thread.CurrentThread.CurrentCulture.LCID


                If IO.File.Exists(Path.Combine(filePath, "NotSupportedData_" & lcid1 & ".html")) = True Then
                    filePath = Path.Combine(filePath, "NotSupportedData_" & lcid1 & ".html")
                Else
                    filePath = Path.Combine(filePath, "NotSupportedData.html")
                End If

                If IO.File.Exists(filePath) = False Then Return ""
                Return IO.File.ReadAllText(filePath)
            Catch ex As Exception
                GlobalFunc.CentralError(ex)
            End Try

            Return ""
        End Get
    End Property

    Private Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        LanguageChanged()

    End Sub

    Protected Contentpanel As RDPPanel


End Class
End Namespace
