Imports TORBELIO.IAM.ServicePlugin.Interfaces

''' <summary>
''' What the portal's plug-in loader finds in this assembly: titles, the admin, web and client
''' classes, and the database objects (table OwaDaten and the procedures OwaItem calls).
''' </summary>
Public Class PlugInInformation
    Implements IPlugInInformation

    Private Shared ReadOnly Procedures As String() = {"uspOWA_OwaDaten_LoadOne", "uspOWA_OwaDaten_LoadOneByAccessID", "uspOWA_OwaDaten_LoadAll",
        "uspOWA_OwaDaten_DeleteOne", "uspOWA_OwaDaten_DeleteOneByAccessId", "uspOWA_OwaDaten_InsertOne", "uspOWA_OwaDaten_UpdateOne"}

    Public ReadOnly Property PlugInAdminClass() As String Implements IPlugInInformation.PlugInAdminClass
        Get
            Return "TORBELIO.IAM.PlugInOwa.PlugInAdmin, TORBELIO.IAM.PlugInOwa"
        End Get
    End Property

    Public ReadOnly Property PlugInRuntimeClientClass() As String Implements IPlugInInformation.PlugInRuntimeClientClass
        Get
            Return "TORBELIO.IAM.PlugInOwa.PlugInClient, TORBELIO.IAM.PlugInOwa"
        End Get
    End Property

    Public ReadOnly Property PlugInRuntimeWebClass() As String Implements IPlugInInformation.PlugInRuntimeWebClass
        Get
            Return "TORBELIO.IAM.PlugInOwa.PlugInWebClient, TORBELIO.IAM.PlugInOwa"
        End Get
    End Property

    Public ReadOnly Property PlugInID() As Guid Implements IPlugInInformation.PlugInID
        Get
            Return New Guid("4B9F9074-0B74-4BD7-A1B5-F07A89394305")
        End Get
    End Property

    Public ReadOnly Property PlugInVersion() As Integer Implements IPlugInInformation.PlugInVersion
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Below version 1, creates the table and each procedure that does not exist yet, running the
    ''' resource script named after it; returns the version the database then has.
    ''' </summary>
    Public Function CheckDataBase(ByVal DB As IDataBaseAccess, ByVal CurrentVersion As Integer) As Integer Implements IPlugInInformation.CheckDataBase
        If CurrentVersion >= PlugInVersion Then Return CurrentVersion
        DB.Prarameter.Clear()
        DB.CommandType = CommandType.Text
        If DB.DBObjectExists("OwaDaten", "Table") = False Then
            DB.CommandText = My.Resources.ResourceManager.GetString("OwaDaten")
            DB.ExecuteNonQuery()
        End If
        For Each name As String In Procedures
            If DB.DBObjectExists(name, "Procedure") = False Then
                DB.CommandText = My.Resources.ResourceManager.GetString(name)
                DB.ExecuteNonQuery()
            End If
        Next
        Return PlugInVersion
    End Function

    Public ReadOnly Property PlugInDescription(ByVal LCID As Integer) As String Implements IPlugInInformation.PlugInDescription
        Get
            Select Case (LCID)
                Case 1031
                    Return "Dieses Plugin meldet Benutzer mit gespeicherten Zugangsdaten an Outlook Web Access an."
                Case Else
                    Return "This plugin logs users on to Outlook Web Access with stored credentials."
            End Select
        End Get
    End Property

    Public ReadOnly Property PlugInTitle(ByVal LCID As Integer) As String Implements IPlugInInformation.PlugInTitle
        Get
            Return "Outlook Web Access"
        End Get
    End Property

    Friend Shared Sub ConsoleOutput(ByVal s As String)
        If String.IsNullOrEmpty(s) = False Then
            Trace.WriteLine("PlugInOwa: " & s)
        End If
    End Sub

    Public Function CreatePlugInAdminControl() As PlugInAdminControl Implements IPlugInInformation.CreatePlugInAdminControl
        Return New PlugInAdmin
    End Function

    Public Function DeletePluginData(ByVal DB As IDataBaseAccess, ByVal AccessID As Integer) As Boolean Implements IPlugInInformation.DeletePluginData
        OwaItem.DeleteByAccessID(DB, AccessID)
        Return True
    End Function

    Public Function CreatePlugInWebControl() As PlugInWebControl Implements IPlugInInformation.CreatePlugInWebControl
        Return New PlugInWebClient
    End Function

    Public Function CreatePlugInClient() As PlugInClientProcessor Implements IPlugInInformation.CreatePlugInClient
        Return New PlugInClient
    End Function
End Class
