' Stand-in for the Windows account directory that the ADSI WinNT provider reaches
' (System.DirectoryServices.DirectoryEntry with a "WinNT://<domain or computer>" path).
' Only the members the server service calls. Each container is a folder under WINNT_DIRECTORY_ROOT
' (default: <CommonApplicationData>/WinNTDirectory); each user, group or computer is a file
' "<name>.<class>" of "property=value" lines. Passwords are kept as SHA-256 hashes.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace System.DirectoryServices
Public Class DirectoryEntry
    Implements IDisposable

    ''' <summary>ADSI: the account does not exist (NERR_UserNotFound).</summary>
    Friend Const NotFound As Integer = -2147022675
    ''' <summary>ADSI: the account already exists (NERR_UserExists).</summary>
    Friend Const Exists As Integer = -2147022672

    Private ReadOnly container As String
    Private ReadOnly name As String
    Private ReadOnly schemaClass As String
    Private isNew As Boolean
    Private ReadOnly values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String)
        container = path.Substring("WinNT://".Length).Trim("/"c)
    End Sub

    Friend Sub New(ByVal container As String, ByVal name As String, ByVal schemaClass As String, ByVal isNew As Boolean)
        Me.container = container
        Me.name = name
        Me.schemaClass = schemaClass
        Me.isNew = isNew
        If Not isNew Then
            For Each line As String In File.ReadAllLines(FilePath)
                Dim pair() As String = line.Split(New Char() {"="c}, 2)
                Properties(pair(0)).Add(pair(1))
            Next
        End If
    End Sub

    Friend Shared ReadOnly Property Root As String
        Get
            Dim folder As String = Environment.GetEnvironmentVariable("WINNT_DIRECTORY_ROOT")
            If String.IsNullOrEmpty(folder) Then folder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WinNTDirectory")
            Return folder
        End Get
    End Property

    Friend ReadOnly Property FilePath As String
        Get
            Return System.IO.Path.Combine(Root, container, name & "." & schemaClass)
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return "WinNT://" & container & If(name Is Nothing, "", "/" & name)
        End Get
    End Property

    Public ReadOnly Property Children As DirectoryEntries
        Get
            Return New DirectoryEntries(container)
        End Get
    End Property

    Public ReadOnly Property Properties(ByVal propertyName As String) As PropertyValueCollection
        Get
            If Not values.ContainsKey(propertyName) Then values.Add(propertyName, New PropertyValueCollection)
            Return values(propertyName)
        End Get
    End Property

    ''' <summary>SetPassword on a user; add, Remove and IsMember (a member's path) on a group.</summary>
    Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
        Select Case methodName.ToLowerInvariant
            Case "setpassword"
                Properties("PasswordHash").Value = Convert.ToBase64String(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(CStr(args(0)))))
            Case "add"
                If Not Properties("member").Contains(args(0)) Then Properties("member").Add(args(0))
            Case "remove"
                Properties("member").Remove(args(0))
            Case "ismember"
                Return Properties("member").Contains(args(0))
            Case Else
                Throw New NotSupportedException(methodName)
        End Select
        Return Nothing
    End Function

    Public Function InvokeGet(ByVal propertyName As String) As Object
        Return Properties(propertyName).Value
    End Function

    Public Sub InvokeSet(ByVal propertyName As String, ByVal ParamArray args() As Object)
        Properties(propertyName).Value = args(0)
    End Sub

    Public Sub CommitChanges()
        If isNew AndAlso File.Exists(FilePath) Then Throw New COMException("The account already exists.", Exists)
        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FilePath))
        Dim lines As New List(Of String)
        For Each pair As KeyValuePair(Of String, PropertyValueCollection) In values
            For Each item As Object In pair.Value
                lines.Add(pair.Key & "=" & Convert.ToString(item))
            Next
        Next
        File.WriteAllLines(FilePath, lines)
        isNew = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class DirectoryEntries
    Private ReadOnly container As String

    Friend Sub New(ByVal container As String)
        Me.container = container
    End Sub

    ''' <summary>A new entry, written by its CommitChanges.</summary>
    Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
        Return New DirectoryEntry(container, name, schemaClassName, True)
    End Function

    Public Function Find(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
        Dim entry As New DirectoryEntry(container, name, schemaClassName, True)
        If Not File.Exists(entry.FilePath) Then Throw New COMException("The account was not found.", DirectoryEntry.NotFound)
        Return New DirectoryEntry(container, name, schemaClassName, False)
    End Function

    Public Sub Remove(ByVal entry As DirectoryEntry)
        If Not File.Exists(entry.FilePath) Then Throw New COMException("The account was not found.", DirectoryEntry.NotFound)
        File.Delete(entry.FilePath)
    End Sub
End Class

Public Class PropertyValueCollection
    Inherits List(Of Object)

    ''' <summary>The single value (Nothing when none); setting it replaces all values.</summary>
    Public Property Value As Object
        Get
            Return If(Count = 0, Nothing, Me(0))
        End Get
        Set(ByVal newValue As Object)
            Clear()
            If newValue IsNot Nothing Then Add(newValue)
        End Set
    End Property
End Class
End Namespace
