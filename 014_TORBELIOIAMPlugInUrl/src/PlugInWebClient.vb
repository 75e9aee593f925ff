Imports System.Web

Public Class PlugInWebClient
    Inherits ServicePlugin.Interfaces.PlugInWebControl
    Private _accessid As Integer = 0
    Private _LCID As Integer = 0
    Private _DB As ServicePlugin.Interfaces.IDataBaseAccess

    Public Overrides Property AccessID() As Integer
        Get
            Return _accessid
        End Get
        Set(ByVal value As Integer)
            _accessid = value
        End Set
    End Property

    Public Overrides Property DB() As ServicePlugin.Interfaces.IDataBaseAccess
        Get
            Return _DB
        End Get
        Set(ByVal value As ServicePlugin.Interfaces.IDataBaseAccess)
            _DB = value
        End Set
    End Property

    Public Overrides Property LCID() As Integer
        Get
            Return _LCID
        End Get
        Set(ByVal value As Integer)
            _LCID = value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If _accessid > 0 Then
            Dim item As UrlItem = UrlItem.CreateByAccessID(_DB, _accessid)
            If Not item Is Nothing Then
                writer.WriteLine("        Dim url As New urlitem")
                writer.WriteLine("        Dim res As System.IO.Stream = Cynevex.IO.WebReader.GetStream(""" & item.UrlUrl & """)")
                writer.WriteLine("")
            End If
        End If
    End Sub
End Class
