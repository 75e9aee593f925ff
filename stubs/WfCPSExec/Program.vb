''' <summary>
''' Stand-in for WfCPSExec.exe, the outside program that NorraVia's StartRemoteSession runs to show
''' another terminal-server session (shadowing it needs the Windows terminal services, which are
''' not here). It takes the session name as its argument, says which session it would show and
''' exits 0; without a session name it exits 1, which NorraVia reports as a failed start.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 OrElse String.IsNullOrEmpty(args(0)) Then
            Console.Error.WriteLine("WfCPSExec stand-in: no session name given")
            Return 1
        End If
        Console.WriteLine("WfCPSExec stand-in: session " & String.Join(" ", args))
        Return 0
    End Function
End Module
