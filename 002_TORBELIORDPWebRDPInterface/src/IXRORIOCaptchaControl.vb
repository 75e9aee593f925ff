Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' The captcha field of the password request page: renders the picture (served by
''' IXRORIOCaptchaImageHandler) and a text input under its ClientID; IsValid checks the posted code
''' against the code kept in the session, once.
''' </summary>
Public Class IXRORIOCaptchaControl
    Inherits WebControl

    Public Property ErrorMessage() As String = "The code does not match the picture."

    Public ReadOnly Property IsValid() As Boolean
        Get
            Dim id As String = CStr(ViewState("CaptchaId"))
            If String.IsNullOrEmpty(id) OrElse Context.Session Is Nothing Then Return False
            Dim captcha As IXRORIOCaptchaImage = TryCast(Context.Session(id), IXRORIOCaptchaImage)
            Context.Session.Remove(id)
            Dim posted As String = Context.Request.Form(UniqueID)
            Return captcha IsNot Nothing AndAlso Not String.IsNullOrEmpty(posted) AndAlso
                String.Equals(posted.Trim, captcha.Text, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        Dim captcha As New IXRORIOCaptchaImage()
        Context.Session(captcha.UniqueId) = captcha
        ViewState("CaptchaId") = captcha.UniqueId
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        writer.Write("<img src=""IXRORIOCaptchaImageHandler.ashx?CaptchaId=" & CStr(ViewState("CaptchaId")) & """ alt="""" /><br />")
        writer.Write("<input type=""text"" autocomplete=""off"" id=""" & ClientID & """ name=""" & UniqueID & """ />")
    End Sub
End Class
