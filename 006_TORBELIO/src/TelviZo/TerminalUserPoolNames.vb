' The procedure and column names of the TerminalUserPool table (procedures as SQLUpdater names
' them, columns as the parameters name them), read by TerminalUserPool.
Namespace TelviZo.DataAccess.DatabaseAccess
    Friend NotInheritable Class TERMINALUSERPOOL_SPName
        Public Const GetByID As String = "TerminalUserPool_GetByID"
        Public Const Delete As String = "TerminalUserPool_Delete"
        Public Const GetList As String = "TerminalUserPool_GetList"
        Public Const GetListByServer As String = "TerminalUserPool_GetListByServer"
        Public Const UnlockBySessionID As String = "TerminalUserPool_UsedUnlockedBySessionID"
        Public Const UpdateLockBySessionID As String = "TerminalUserPool_UpdateUseBySessionID"
        Public Const UnlockByID As String = "TerminalUserPool_UsedUnlockedByUser"
        Public Const Checklock As String = "TerminalUserPool_CheckServerLocked"
        Public Const Unlock As String = "TerminalUserPool_UsedUnlockedServer"
        Public Const GetUnUsedListByServerLocked As String = "TerminalUserPool_GetUnUsedListByServerLocked"
        Public Const GetUsedListByServerUserIDSessionID As String = "TerminalUserPool_GetListUsedByServerUserIDSessionID"
        Public Const GetUnUsedListByServer As String = "TerminalUserPool_GetUnUsedListByServer"
        Public Const Add As String = "TerminalUserPool_Insert"
        Public Const Update As String = "TerminalUserPool_Update"
    End Class
End Namespace

Namespace TelviZo.Common
    Friend NotInheritable Class TERMINALUSERPOOL_Fields
        Public Const INTERMINALUSERPOOLID_FLD As String = "inTerminalUserPoolID"
        Public Const INTERMINALSERVERID_FLD As String = "inTerminalServerID"
        Public Const STRLOGONUSER_FLD As String = "strLogonUser"
        Public Const STRLOGONDOMAIN_FLD As String = "strLogonDomain"
        Public Const STRLOGONPWD_FLD As String = "strLogonPWD"
        Public Const INTERMINALUSERPOOLCOUNTER_FLD As String = "inTerminalUserPoolCounter"
        Public Const DTMLASTUSE_FLD As String = "dtmLastUse"
        Public Const INFLAGS_FLD As String = "inFlags"
        Public Const INUSEDBYUSER_FLD As String = "inUsedByUser"
        Public Const STRSESSIONID_FLD As String = "strSessionID"
    End Class
End Namespace
