' Declares what a host exposes to hosted browser pages: read-only details of the current user, and
' commands to show, place, resize or close the hosting form. It also covers opening a further page
' with FromOpenNew and launching applications, remote sessions or help files. Window geometry and
' border and scroll-bar flags are settable, and an indexed application list is offered. All
' behaviour is left to implementing classes.
Imports TORBELIO.Terminal.TerminalData

Public Interface IBrowserhelper
    ReadOnly Property UserFullName() As String
    ReadOnly Property UserTitle() As String
    ReadOnly Property UserFirstName() As String
    ReadOnly Property UserLastName() As String
    ReadOnly Property UserCompany() As String
    ReadOnly Property UserID() As String

    Sub FormShow()
    Sub FormClose()
    Sub FormCenter()
    Sub FormMinimize()
    Sub FormNormal()
    Sub FromOpenNew(ByVal Url As String)

    Sub StartApp(ByVal Name As String)
    Sub StartAppWithHelp(ByVal Name As String, ByVal File As String, ByVal AppName As String)
    Sub StartRemoteSession(ByVal SessionName As String)
    Sub ShowHelp(ByVal File As String, ByVal AppName As String)

    Property IsDebug() As Boolean
    Property WindowWidth() As Integer
    Property WindowHeight() As Integer
    Property WindowTop() As Integer
    Property WindowLeft() As Integer
    Property NoBorder() As Boolean
    Property NoScrollBars() As Boolean

    ReadOnly Property AppCount() As Integer
    ReadOnly Property AppName(ByVal Index As Integer) As String
    ReadOnly Property AppDesc(ByVal Index As Integer) As String
    ReadOnly Property AppIcon(ByVal Index As Integer) As String
    ReadOnly Property AppListHtml() As String

    ReadOnly Property NoClose() As Boolean
    ReadOnly Property NoMini() As Boolean
End Interface
