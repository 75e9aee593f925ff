''' <summary>
''' The program's command line: arguments given as /name or -name, value arguments as /name:value.
''' </summary>
Public Class CommandLineParser
    Implements IEnumerable(Of CmdLineArg)

    Private ReadOnly m_Args As New List(Of CmdLineArg)

    Public Sub AddArg(ByVal Arg As CmdLineArg)
        m_Args.Add(Arg)
    End Sub

    ''' <summary>Marks each given argument present; an unknown one throws CmdLineArgumentException.</summary>
    Public Sub ParseCmdLineToArgs(ByVal Args() As String)
        For Each Text As String In Args
            Dim Name As String = Text.TrimStart("/"c, "-"c)
            Dim Value As String = Nothing
            If Name.IndexOf(":"c) > -1 Then
                Value = Name.Substring(Name.IndexOf(":"c) + 1)
                Name = Name.Substring(0, Name.IndexOf(":"c))
            End If
            Dim Arg As CmdLineArg = m_Args.Find(Function(a) String.Equals(a.Name, Name, StringComparison.OrdinalIgnoreCase))
            If Arg Is Nothing OrElse (Value IsNot Nothing AndAlso Not TypeOf Arg Is CmdLineValueArg) Then
                Throw New CmdLineArgumentException(Text)
            End If
            Arg.IsPresent = True
            If Value IsNot Nothing Then DirectCast(Arg, CmdLineValueArg).Value = Value
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of CmdLineArg) Implements IEnumerable(Of CmdLineArg).GetEnumerator
        Return m_Args.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

''' <summary>A switch; ToString gives its help text.</summary>
Public Class CmdLineArg
    Private ReadOnly m_HelpText As String

    Public Sub New(ByVal Name As String, ByVal HelpText As String)
        Me.Name = Name
        m_HelpText = HelpText
    End Sub

    Public ReadOnly Property Name As String
    Public Property IsPresent As Boolean

    Public Overrides Function ToString() As String
        Return m_HelpText
    End Function
End Class

Public Class CmdLineValueArg
    Inherits CmdLineArg

    Public Sub New(ByVal Name As String, ByVal HelpText As String)
        MyBase.New(Name, HelpText)
    End Sub

    Public Property Value As String

    Public ReadOnly Property HasValue As Boolean
        Get
            Return Not String.IsNullOrEmpty(Value)
        End Get
    End Property
End Class

Public Class CmdLineArgumentException
    Inherits Exception

    Public Sub New(ByVal Argument As String)
        MyBase.New(Argument)
    End Sub
End Class
