''' <summary>
''' File names, ini sections and ini keys of the start screen (see NorraVia.ini).
''' </summary>
Public NotInheritable Class Constants
    Public Shared ReadOnly sErrorLog As String = IO.Path.Combine(IO.Path.GetTempPath(), "NorraVia.log")
    ''' <summary>Two-character prefix of ini paths that are relative to the program's folder.</summary>
    Public Const sPathVariable As String = ".\"
    Public Const sNameKey As String = "Name"
    Public Const sStartKey As String = "StartPage"
    Public Const sHtmlPrefix As String = "file://"
    Public Const sExplorer As String = "explorer"
    Public Const sConfigStartupSection As String = "Desktop"
    Public Const sStartAppKey As String = "CloseApp"
    Public Const sCloseKey As String = "CloseText"
    Public Const sApplicationKey As String = "Application"
    Public Const sWorkingDirKey As String = "WorkingDir"
    Public Const sCmdArgumentsKey As String = "Arguments"
    Public Const sWindowTypeKey As String = "WindowType"
End Class
