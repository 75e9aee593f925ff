Imports System.IO

''' <summary>
''' The user's desktop shell that StartScreen ends with LockAtStart: RestoreDesktop starts it again
''' when it is not running.
''' </summary>
Public Class StartUser
    Public Sub RestoreDesktop()
        Try
            If Process.GetProcessesByName(Constants.sExplorer).Length = 0 Then
                Process.Start(Constants.sExplorer & ".exe")
            End If
        Catch ex As Exception
            File.AppendAllText(Constants.sErrorLog, Date.Now.ToString() & vbNewLine & ex.ToString())
        End Try
    End Sub
End Class
