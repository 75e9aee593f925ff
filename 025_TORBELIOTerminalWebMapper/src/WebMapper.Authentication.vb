' Checks a user's credentials against the identity connection whose name matches the requested
' provider, and writes login-outcome log entries. ValidateUser walks _IdentyConnectivity and
' passes the credentials to the matching worker. On success it keeps that worker in
' __UserPublicData and returns its domain through the ByRef argument. SimpleLog turns a numeric
' result code into a saved TerminalLog message tagged with the Shared __SaaSServer value.
Imports TORBELIO.Terminal.TerminalData


Partial Public Class WebMapper
    Implements System.Web.IHttpHandler

    Private Shared __SaaSServer As String
    Dim __UserPublicData As IdentyInterface.ITerminalIdenty
    Dim __TokenAuth As List(Of TokenAuthList)


#Region "Authentication"

    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String, ByVal AuthProvider As String, ByVal UserData As String, ByRef Domain As String) As IdentyInterface.ITerminalIdenty.IdentyRetrunvals
        Try
            ' Starting as failure means an unknown provider name or an empty list returns
            ' ResultFail and leaves Domain unchanged.
            Dim Ret As IdentyInterface.ITerminalIdenty.IdentyRetrunvals = IdentyInterface.ITerminalIdenty.IdentyRetrunvals.ResultFail
            For Each aut In _IdentyConnectivity
                If aut.Worker Is Nothing Then Continue For
                If aut.Name <> AuthProvider Then Continue For
                Dim UserProperty As New UserProperty
                ' If several entries share the name, they are tried in order until one succeeds,
                ' so the last failure's code is what gets returned.
                Ret = aut.Worker.ValidateUser(UserProperty, UserName, Password, UserData)
                UserProperty = Nothing
                If Ret = IdentyInterface.ITerminalIdenty.IdentyRetrunvals.ResultSuccessful Then
                    Domain = aut.Worker.UsedDomainName

                    ' This is set only on success, so a failed call leaves any earlier stored
                    ' worker in place.
                    __UserPublicData = aut.Worker
                    Exit For
                End If
            Next
            Return Ret
        Catch ex As Exception
            ' Any exception, including one thrown by a worker, is traced and reported as
            ' ResultFail.
            Trace.WriteLine(ex.ToString)
            Return IdentyInterface.ITerminalIdenty.IdentyRetrunvals.ResultFail
        End Try
    End Function

#End Region


    Private Sub SimpleLog(ByVal Message As String, ByVal UserID As Integer, ByVal Result As Integer)
        Dim tlog As New TerminalLog
        tlog.EventID = TerminalLog.EventIDs.SoapRequestFrom
        tlog.EventType = TerminalLog.EventTypes.Information
        tlog.SaaSServer = __SaaSServer
        tlog.UserID = UserID
        tlog.Message = "User:" & UserID & " request from IP:xxx.xxx.xxx.xxx result:" & Result
        ' For example, Result 20 gives "...result:20 Login Failure." Unlisted codes such as 14 get
        ' no suffix.
        Select Case Result
            Case 1
                tlog.Message &= " Login Success."
            Case 2, 20
                tlog.Message &= " Login Failure."
            Case 3
                tlog.Message &= " User LoggetOFF."
            Case 4
                tlog.Message &= " Access Denined."
            Case 5, 7
                tlog.Message &= " Database Error."
            Case 6, 8
                tlog.Message &= " Chiper initiolisation error."

            Case 9
                tlog.Message &= " Invalid Computer MAC."
            Case 10
                tlog.Message &= " Missing Computer MAC."
            Case 11
                tlog.Message &= " Invalid Terminal Computer Authentication."
            Case 12
                tlog.Message &= " User already logged in."

            Case 13
                tlog.Message &= " Company Profile Not Found."
            Case 50, 51, 53
                tlog.Message &= " Company licence expred."
            Case 52
                tlog.Message &= " No more free demo password in this time."
            Case 60
                tlog.Message &= " Demo password out of date."
            Case 1091 To 1095
                tlog.Message &= " Fatal Error, the terminal can not searcht in ActiveDirectory tree version 2000+"
            Case Else

        End Select
        tlog.Save()
    End Sub

End Class
