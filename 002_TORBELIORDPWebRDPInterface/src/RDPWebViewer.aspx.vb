' Keeps four display flags for a remote screen viewer panel in ViewState, so they survive
' postbacks, and fills the BaseImg control with the current screen image taken from ServiceObject.
' InitScreen hides BaseImg, sizes it to the panel and sets its ImageUrl from an encoded bitmap.
Imports System.Data.OleDb
Imports TORBELIO.RDPNET
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TORBELIO.Terminal.TerminalData
Imports TORBELIO.RDPWeb.RessourceData
Imports TORBELIO.Terminal.Identy
Imports System.Web.UI.HtmlControls

Partial Public Class RDPWebViewer
    Inherits Panel
    Implements ICallbackEventHandler

    Public Property IsMobile As Boolean
        Get
            ' A flag that was never set has no ViewState entry, so it reads as False.
            If ViewState("IsMobile") Is Nothing Then
                Return False
            End If
            Return CBool(ViewState("IsMobile"))
        End Get
        Set(value As Boolean)
            ViewState("IsMobile") = value
        End Set
    End Property

    Public Property IsFullSize As Boolean
        Get
            If ViewState("IsFullSize") Is Nothing Then
                Return False
            End If
            Return CBool(ViewState("IsFullSize"))
        End Get
        Set(value As Boolean)
            ViewState("IsFullSize") = value
        End Set
    End Property

    Public Property AllowFullScreen As Boolean
        Get
            ' Unlike the other flags, AllowFullScreen reads as True until it is set.
            If ViewState("AllowFullScreen") Is Nothing Then
                Return True
            End If
            Return CBool(ViewState("AllowFullScreen"))
        End Get
        Set(value As Boolean)
            ViewState("AllowFullScreen") = value
        End Set
    End Property

    Public Property IsNewWindow As Boolean
        Get
            If ViewState("IsNewWindow") Is Nothing Then
                Return False
            End If
            Return CBool(ViewState("IsNewWindow"))
        End Get
        Set(value As Boolean)
            ViewState("IsNewWindow") = value
        End Set
    End Property

    Public Function InitScreen() As Boolean
        ' With no ServiceObject, BaseImg is left untouched and False is returned.
        If Not IsNothing(ServiceObject) Then
            ' inactivate or hyde the Base Image in order to avoid black screen
            BaseImg.Visible = False
            BaseImg.BorderStyle = BorderStyle.None
            BaseImg.BorderWidth = New Unit(0)
            ' BaseImg takes the panel's own Width and Height.
            BaseImg.Width = Width
            BaseImg.Height = Height
            ' Using disposes the bitmap once it has been encoded into the URL string.
            Using bm = ServiceObject.GetScreenImage
                BaseImg.ImageUrl = GlobalFunc.ImageToPngBase64(bm)
            End Using
            Return True
        Else
            Return False
        End If
    End Function

End Class
