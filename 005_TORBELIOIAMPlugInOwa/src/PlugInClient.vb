Imports TORBELIO.IAM.ServicePlugin.Interfaces

''' <summary>
''' The client part that the WebMapper runs for an OWA access entry: its code returns the stored
''' OWA address for the client to open.
''' </summary>
Public Class PlugInClient
    Inherits PlugInClientProcessor

    Private _Error As String = ""
    Private _Code As String = ""

    Public Overrides Property DB() As IDataBaseAccess
    Public Overrides Property LCID() As Integer
    Public Overrides Property AccessID() As Integer

    ''' <summary>
    ''' False when there is no access ID or no stored item for it.
    ''' </summary>
    Public Overrides Function Process() As Boolean
        Try
            If AccessID > 0 Then
                Dim item As OwaItem = OwaItem.CreateByAccessID(DB, AccessID)
                If item IsNot Nothing Then
                    ' A VB string literal: quotes doubled, line breaks (none belong in an address) left out.
                    _Code = "        Return """ & item.OwaUrl.Replace("""", """""").Replace(vbCr, "").Replace(vbLf, "") & """" & vbCrLf
                    Return True
                End If
            End If
        Catch ex As Exception
            _Error = ex.ToString
        End Try
        Return False
    End Function

    Public Overrides Function PlugInClientFlag() As PlugInClientFlags
        Return PlugInClientFlags.None
    End Function

    Public Overrides ReadOnly Property ErrorText() As String
        Get
            Return _Error
        End Get
    End Property

    Public Overrides ReadOnly Property ExecuteCode() As String
        Get
            Return _Code
        End Get
    End Property

    Public Overrides ReadOnly Property ExecuteScriptCode() As String
        Get
            Return ""
        End Get
    End Property
End Class
