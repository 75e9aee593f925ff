Namespace TORBELIO.Terminal.TerminalData

    ''' <summary>
    ''' Texts of the data layer: TD_Caption(26) prefixes traced errors, 27/28 are the log messages
    ''' of unlock and lock, 29..32 map the stored German titles to English ones, 34/35 mark a
    ''' disabled user; TD_Warning3 names a pool without free users; TD_H_1 is the six-character
    ''' prefix of an enciphered password.
    ''' </summary>
    Friend Module Language

        Friend Const TD_Warning3 As String = "No free pool user available"

        Friend Const TD_H_1 As String = "{TDH1}"

        Friend Function TD_Caption(ByVal index As Integer) As String
            Select Case index
                Case 26 : Return "TerminalUser: "
                Case 27 : Return "User unlocked"
                Case 28 : Return "User locked after too many wrong passwords"
                Case 29 : Return "Herr"
                Case 30 : Return "Mr."
                Case 31 : Return "Frau"
                Case 32 : Return "Mrs."
                Case 34 : Return "inactive"
                Case 35 : Return "inaktiv"
            End Select
            Return ""
        End Function

    End Module

    ''' <summary>
    ''' Names the data classes build their SQL from.
    ''' </summary>
    Friend Module DataNames

        ''' <summary>
        ''' The schema of the terminal tables.
        ''' </summary>
        Friend Const Scm As String = "[dbo]"

        ''' <summary>
        ''' Separates the language entries of an application name; AppNameIndex replaces it.
        ''' </summary>
        Friend Const LCID_DataTable_Seperator As String = "|"

        Friend Const LCIDIndex As String = "_"

    End Module

    ''' <summary>
    ''' The columns of d_AppsTerminalServer.
    ''' </summary>
    Friend NotInheritable Class ZB64_AppsTerminalServer
        Public Const ID As String = "ID"
        Public Const ServerID As String = "ServerID"
        Public Const AppName As String = "AppName"
        Public Const AppNameDescription As String = "AppNameDescription"
        Public Const AppIconName As String = "AppIconName"
        Public Const AppIconFile As String = "AppIconFile"
        Public Const AppHelpFile As String = "AppHelpFile"
        Public Const ShowHelpOnStart As String = "ShowHelpOnStart"
        Public Const AppExePath As String = "AppExecutePath"
        Public Const AppWorkingDir As String = "AppWorkingDir"
        Public Const AppCmdArgs As String = "AppCmdArgs"
        Public Const AppFlags As String = "AppFlags"
    End Class

    ''' <summary>
    ''' Bits of the LoginParameter column of a user's server logon data.
    ''' </summary>
    <Flags()> _
    Public Enum LoginParameters As Integer
        None = 0
        OwnUser = 1
    End Enum

End Namespace
