Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' A captcha: a random code and its picture. IXRORIOCaptchaControl keeps it in the session under
''' UniqueId, where IXRORIOCaptchaImageHandler reads it to serve RenderImage().
''' </summary>
<Serializable()>
Public Class IXRORIOCaptchaImage
    Private Const CodeChars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
    Private Shared ReadOnly _Random As New Random()

    Public ReadOnly UniqueId As String = Guid.NewGuid.ToString("N")
    Public ReadOnly Text As String
    Public Width As Integer = 180
    Public Height As Integer = 50

    Public Sub New(Optional ByVal Length As Integer = 5)
        Dim chars(Length - 1) As Char
        SyncLock _Random
            For i As Integer = 0 To Length - 1
                chars(i) = CodeChars(_Random.Next(CodeChars.Length))
            Next
        End SyncLock
        Text = New String(chars)
    End Sub

    Public Function RenderImage() As Bitmap
        Dim bmp As New Bitmap(Width, Height)
        Dim rnd As New Random()
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.White)
            Using f As New Font(FontFamily.GenericSansSerif, Height * 0.5F, FontStyle.Bold, GraphicsUnit.Pixel)
                Dim x As Single = 8
                For Each c As Char In Text
                    g.DrawString(c, f, Brushes.DarkSlateGray, x, rnd.Next(2, Math.Max(3, Height \ 3)))
                    x += (Width - 16) / CSng(Text.Length)
                Next
            End Using
            Using p As New Pen(Color.SlateGray, 1)
                For i As Integer = 1 To 8
                    g.DrawLine(p, rnd.Next(Width), rnd.Next(Height), rnd.Next(Width), rnd.Next(Height))
                Next
            End Using
        End Using
        Return bmp
    End Function
End Class
