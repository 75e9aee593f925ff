' Serves a captcha as a JPEG image over HTTP. The captcha object is found by the CaptchaId query
' value: from session state when Delete is absent, otherwise from the application cache. It is
' then rendered to a bitmap and streamed to the response. A missing id or object yields a 404.
Imports System.Web
Imports System.Web.Caching
Imports System.Web.SessionState
Imports System.Drawing.Imaging

Public Class IXRORIOCaptchaImageHandler
    Implements IHttpHandler, IRequiresSessionState
#Region "IHttpHandler Members"

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' One instance may serve many requests because the handler keeps no per-request
            ' fields.
            Return True
        End Get
    End Property

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements IHttpHandler.ProcessRequest

        Dim app As HttpApplication = context.ApplicationInstance
        Dim CaptchaId As String = app.Request.QueryString("CaptchaId")
        Dim Captcha As IXRORIOCaptchaImage = Nothing
        If (CaptchaId <> "") Then
            ' Without "Delete" the image comes from the session; with it, from the application
            ' cache.
            If (String.IsNullOrEmpty(app.Request.QueryString("Delete"))) Then
                Captcha = HttpContext.Current.Session(CaptchaId)
            Else
                Captcha = HttpRuntime.Cache.Get(CaptchaId)
            End If
        End If

        ' The loop body exits on its first pass, so this acts as a single null check.
        While Captcha Is Nothing
            app.Response.StatusCode = 404
            context.ApplicationInstance.CompleteRequest()
            Exit Sub
        End While

        Dim _BitMap As System.Drawing.Bitmap = Captcha.RenderImage()
        _BitMap.Save(app.Context.Response.OutputStream, ImageFormat.Jpeg)
        ' The bitmap is disposed as soon as it has been written, so each request releases its
        ' drawing resources.
        _BitMap.Dispose()
        app.Response.ContentType = "image/jpeg"
        app.Response.StatusCode = 200
        context.ApplicationInstance.CompleteRequest()

    End Sub
#End Region
End Class
