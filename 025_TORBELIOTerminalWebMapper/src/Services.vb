Imports System.Web.Configuration
Imports TORBELIO.Terminal.TerminalData

''' <summary>
''' Settings of the web services: the TermSettings file that web.config's SettingsFile names
''' (a ~/ path is taken from the site's folder).
''' </summary>
Friend Module ServiceSettings
    Private _TerminalApp As TermSettings

    Friend ReadOnly Property TerminalApp As TermSettings
        Get
            If _TerminalApp Is Nothing Then
                _TerminalApp = New TermSettings(System.Web.Hosting.HostingEnvironment.MapPath(WebConfigurationManager.AppSettings("SettingsFile")), TermSettings.ProgramProductPath)
            End If
            Return _TerminalApp
        End Get
    End Property
End Module

''' <summary>
''' Runs a SQL command on the database of the settings (006 DataHandler).
''' </summary>
Friend Class SqlHelper
    Inherits DataHandler

    Public Sub New()
        If String.IsNullOrEmpty(Connection.DefaultConnectionString) Then
            Connection.DefaultConnectionString = TerminalApp.DBConnectstring
            Connection.AlternateConnectionString = TerminalApp.DBConnectstringAlternate
            Connection.DefaultConnectTimeOut = TerminalApp.DBConnectTimeOut
        End If
    End Sub

    Public ReadOnly Property SqlParameters As Dictionary(Of String, Object)
        Get
            Return Prarameter
        End Get
    End Property
End Class

Partial Public Class TermSqlService
    ''' <summary>
    ''' The key that a TermSqlService client sends (its Connection.AccessKey).
    ''' </summary>
    Private Shared Function IsTaskDataServiceKey(ByVal Key As Guid) As Boolean
        Return Key = log4netKey
    End Function
End Class
