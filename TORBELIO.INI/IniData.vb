''' <summary>
''' An INI file: keys before the first [section] form the Global section; section and key names
''' are matched without regard to case. Save writes the file back (comments are not kept).
''' </summary>
Public Class IniData
    Private ReadOnly _FileName As String
    Private ReadOnly _Sections As New IniSectionCollection

    Private Sub New(FileName As String)
        _FileName = FileName
    End Sub

    ''' <summary>Reads the file; Nothing when it does not exist.</summary>
    Public Shared Function Load(FileName As String) As IniData
        If Not File.Exists(FileName) Then Return Nothing
        Dim Data As New IniData(FileName)
        Dim Section As IniSection = Data.Global
        For Each Line As String In File.ReadAllLines(FileName)
            Line = Line.Trim()
            If Line.Length = 0 OrElse Line.StartsWith(";") OrElse Line.StartsWith("#") Then Continue For
            If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                Section = Data(Line.Substring(1, Line.Length - 2).Trim())
            ElseIf Line.IndexOf("="c) > 0 Then
                Section(Line.Substring(0, Line.IndexOf("="c)).Trim()) = Line.Substring(Line.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return Data
    End Function

    ''' <summary>The section of that name; a missing one is empty and is written once it has keys.</summary>
    Default Public ReadOnly Property Item(SectionName As String) As IniSection
        Get
            Return _Sections(SectionName)
        End Get
    End Property

    Public ReadOnly Property [Global] As IniSection
        Get
            Return _Sections("")
        End Get
    End Property

    Public ReadOnly Property Sections As IniSectionCollection
        Get
            Return _Sections
        End Get
    End Property

    Public Sub Save()
        Using Writer As New StreamWriter(_FileName, False)
            For Each Section As IniSection In _Sections
                If Section.Count = 0 Then Continue For
                If Section.SectionName.Length > 0 Then Writer.WriteLine("[" & Section.SectionName & "]")
                For Each Entry As KeyValuePair(Of String, String) In Section.Keys
                    Writer.WriteLine(Entry.Key & "=" & Entry.Value)
                Next
                Writer.WriteLine()
            Next
        End Using
    End Sub
End Class

''' <summary>The sections of an IniData in file order, the Global section (name "") first.</summary>
Public Class IniSectionCollection
    Implements IEnumerable(Of IniSection)
    Private ReadOnly _List As New List(Of IniSection)

    Friend Sub New()
        _List.Add(New IniSection(""))
    End Sub

    Default Public ReadOnly Property Item(SectionName As String) As IniSection
        Get
            Dim Section As IniSection = _List.Find(Function(s) String.Equals(s.SectionName, SectionName, StringComparison.OrdinalIgnoreCase))
            If Section Is Nothing Then
                Section = New IniSection(SectionName)
                _List.Add(Section)
            End If
            Return Section
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of IniSection) Implements IEnumerable(Of IniSection).GetEnumerator
        Return _List.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return _List.GetEnumerator()
    End Function
End Class

Public Class IniSection
    Private ReadOnly _SectionName As String
    Private ReadOnly _Keys As New List(Of KeyValuePair(Of String, String))

    Friend Sub New(SectionName As String)
        _SectionName = SectionName
    End Sub

    Public ReadOnly Property SectionName As String
        Get
            Return _SectionName
        End Get
    End Property

    ''' <summary>The number of keys.</summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _Keys.Count
        End Get
    End Property

    Friend ReadOnly Property Keys As List(Of KeyValuePair(Of String, String))
        Get
            Return _Keys
        End Get
    End Property

    ''' <summary>The key's value, or DefaultValue when the section has no such key.</summary>
    Default Public ReadOnly Property Item(Key As String, DefaultValue As String) As String
        Get
            Dim Index As Integer = IndexOf(Key)
            If Index < 0 Then Return DefaultValue
            Return _Keys(Index).Value
        End Get
    End Property

    ''' <summary>The key's value ("" when missing); setting it adds or replaces the key.</summary>
    Default Public Property Item(Key As String) As String
        Get
            Return Item(Key, "")
        End Get
        Set(value As String)
            Dim Index As Integer = IndexOf(Key)
            If Index < 0 Then
                _Keys.Add(New KeyValuePair(Of String, String)(Key, value))
            Else
                _Keys(Index) = New KeyValuePair(Of String, String)(_Keys(Index).Key, value)
            End If
        End Set
    End Property

    Public Sub RemoveKey(Key As String)
        Dim Index As Integer = IndexOf(Key)
        If Index >= 0 Then _Keys.RemoveAt(Index)
    End Sub

    Private Function IndexOf(Key As String) As Integer
        Return _Keys.FindIndex(Function(k) String.Equals(k.Key, Key, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
