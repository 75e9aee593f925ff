Public Class PlugInInformation
    Implements ServicePlugin.Interfaces.IPlugInInformation

    Public ReadOnly Property PlugInAdminClass() As String Implements ServicePlugin.Interfaces.IPlugInInformation.PlugInAdminClass
        Get
            Return "TORBELIO.IAM.PlugInUrl.PlugInAdmin, TORBELIO.IAM.PlugInUrl"
        End Get
    End Property

    Public ReadOnly Property PlugInRuntimeClientClass() As String Implements ServicePlugin.Interfaces.IPlugInInformation.PlugInRuntimeClientClass
        Get
            Return "TORBELIO.IAM.PlugInUrl.PlugInClient, TORBELIO.IAM.PlugInUrl"
        End Get
    End Property

    Public ReadOnly Property PlugInRuntimeWebClass() As String Implements ServicePlugin.Interfaces.IPlugInInformation.PlugInRuntimeWebClass
        Get
            Return "TORBELIO.IAM.PlugInUrl.PlugInWebClient, TORBELIO.IAM.PlugInUrl"
        End Get
    End Property

    Public ReadOnly Property PlugInID() As System.Guid Implements ServicePlugin.Interfaces.IPlugInInformation.PlugInID
        Get
            Return New Guid("9A5904D0-A8F1-11dd-AD8B-0800200C9A66")
        End Get
    End Property

    Public ReadOnly Property PlugInVersion() As Integer Implements ServicePlugin.Interfaces.IPlugInInformation.PlugInVersion
        Get
            Return 1
        End Get
    End Property

    Public Function CheckDataBase(ByVal DB As ServicePlugin.Interfaces.IDataBaseAccess, ByVal CurrentVersion As Integer) As Integer Implements ServicePlugin.Interfaces.IPlugInInformation.CheckDataBase
        DB.Prarameter.Clear()
        Dim retval As Integer = 0
        Select Case (CurrentVersion)
            Case Is <> 1
                If (DB.DBObjectExists(DBTABLENAME, DBOBJECT_TABLE) = False) Then
                    DB.CommandType = CommandType.Text
                    DB.CommandText = EmbeddedData.UrlResources.DBTableCreate
                    Dim rows As Integer = DB.ExecuteNonQuery()
                End If

                If (DB.DBObjectExists(DBSPNAME_LOAD, DBOBJECT_STOREDPROCEDURE) = False) Then
                    DB.CommandType = CommandType.Text
                    DB.CommandText = EmbeddedData.UrlResources.DB_UrlData_Load
                    Dim rows As Integer = DB.ExecuteNonQuery()
                End If

                If (DB.DBObjectExists(DBSPNAME_LOADBYACCESSID, DBOBJECT_STOREDPROCEDURE) = False) Then
                    DB.CommandType = CommandType.Text
                    DB.CommandText = EmbeddedData.UrlResources.DB_UrlData_LoadByAccessID
                    Dim rows As Integer = DB.ExecuteNonQuery()
                End If

                If (DB.DBObjectExists(DBSPNAME_DELETE, DBOBJECT_STOREDPROCEDURE) = False) Then
                    DB.CommandType = CommandType.Text
                    DB.CommandText = EmbeddedData.UrlResources.DB_UrlData_Delete
                    Dim rows As Integer = DB.ExecuteNonQuery()
                End If

                If (DB.DBObjectExists(DBSPNAME_DELETEBYACCESSID, DBOBJECT_STOREDPROCEDURE) = False) Then
                    DB.CommandType = CommandType.Text
                    DB.CommandText = EmbeddedData.UrlResources.DB_UrlData_DeleteByAccessID
                    Dim rows As Integer = DB.ExecuteNonQuery()
                End If

                If (DB.DBObjectExists(DBSPNAME_UPDATE, DBOBJECT_STOREDPROCEDURE) = False) Then
                    DB.CommandType = CommandType.Text
                    DB.CommandText = EmbeddedData.UrlResources.DB_UrlItem_Update
                    Dim rows As Integer = DB.ExecuteNonQuery()
                End If

                If (DB.DBObjectExists(DBSPNAME_INSERT, DBOBJECT_STOREDPROCEDURE) = False) Then
                    DB.CommandType = CommandType.Text
                    DB.CommandText = EmbeddedData.UrlResources.DB_UrlItem_Insert
                    Dim rows As Integer = DB.ExecuteNonQuery()
                End If
                retval = 1
        End Select
        Return retval
    End Function

    Public ReadOnly Property PlugInDescription(ByVal LCID As Integer) As String Implements ServicePlugin.Interfaces.IPlugInInformation.PlugInDescription
        Get
            Select Case (LCID)
                Case 1031
                    Return "Dieses Plugin ermöglicht es, Benutzer sicher an eine Webapplikations zu übermitteln."
                Case Else
                    Return "This plugin implements a secure login procedure for 3rd party applications."
            End Select
        End Get
    End Property


    Public ReadOnly Property PlugInTitle(ByVal LCID As Integer) As String Implements ServicePlugin.Interfaces.IPlugInInformation.PlugInTitle
        Get
            Select Case (LCID)
                Case 1031
                    Return "3rd Party Login"
                Case Else
                    Return "3rd Party Login"
            End Select
        End Get
    End Property

    Friend Shared Sub WriteTraceLine(ByVal s As String)
        If String.IsNullOrEmpty(s) = False Then
            Trace.WriteLine("PlugInUrl: " & s)
        End If
    End Sub
    Public Function CreatePlugInAdminControl() As ServicePlugin.Interfaces.PlugInAdminControl Implements ServicePlugin.Interfaces.IPlugInInformation.CreatePlugInAdminControl
        Return New PlugInAdmin
    End Function

    Public Function DeletePluginData(ByVal DB As ServicePlugin.Interfaces.IDataBaseAccess, ByVal AccessID As Integer) As Boolean Implements ServicePlugin.Interfaces.IPlugInInformation.DeletePluginData
        UrlItem.DeleteByAccessID(DB, AccessID)
        Return True
    End Function

    Public Function CreatePlugInWebControl() As ServicePlugin.Interfaces.PlugInWebControl Implements ServicePlugin.Interfaces.IPlugInInformation.CreatePlugInWebControl
        Return New PlugInWebClient
    End Function

    Public Function CreatePlugInClient() As ServicePlugin.Interfaces.PlugInClientProcessor Implements ServicePlugin.Interfaces.IPlugInInformation.CreatePlugInClient
        Return New PlugInClient()
    End Function
End Class
