Imports System.IO

''' <summary>
''' Reads the help and support text files (App_Data/Help[LCID].txt): a line "[Header]" starts an
''' item, the lines below it are the item's text; the item "[Script]" holds JavaScript for the page.
''' </summary>
Public Class TextFileParser
    Private ReadOnly _Headers As New List(Of String)
    Private ReadOnly _Texts As New List(Of String)
    Private _ScriptText As String = ""

    Public Function Load(ByVal FileName As String) As Boolean
        _Headers.Clear()
        _Texts.Clear()
        _ScriptText = ""
        If Not File.Exists(FileName) Then Return False
        Dim current As Text.StringBuilder = Nothing
        Dim isScript As Boolean = False
        For Each line As String In File.ReadAllLines(FileName)
            Dim t As String = line.Trim
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                AddItem(current, isScript)
                isScript = t.Equals("[Script]", StringComparison.OrdinalIgnoreCase)
                If Not isScript Then _Headers.Add(t.Substring(1, t.Length - 2))
                current = New Text.StringBuilder
            ElseIf current IsNot Nothing Then
                current.AppendLine(line)
            End If
        Next
        AddItem(current, isScript)
        Return True
    End Function

    Private Sub AddItem(ByVal current As Text.StringBuilder, ByVal isScript As Boolean)
        If current Is Nothing Then Return
        If isScript Then _ScriptText = current.ToString.Trim Else _Texts.Add(current.ToString.Trim)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _Texts.Count
        End Get
    End Property

    Public ReadOnly Property ItemHeader(ByVal Index As Integer) As String
        Get
            Return _Headers(Index)
        End Get
    End Property

    Public ReadOnly Property ItemText(ByVal Index As Integer) As String
        Get
            Return _Texts(Index)
        End Get
    End Property

    Public ReadOnly Property ScriptText() As String
        Get
            Return _ScriptText
        End Get
    End Property
End Class
