Imports System.CodeDom.Compiler
Imports System.Reflection

Namespace TORBELIO.ScriptingHost
''' <summary>
''' Compiles a stored script and runs it. The script holds a public class with a public Shared
''' (static) Main without parameters; each added object is handed to the public Shared field or
''' property of the class that bears its name. Execute returns Main's Integer (0 = ok; 0 too when
''' Main returns none) and -1 when the script does not compile or holds no Main.
''' VBScript (Visual Basic .NET through CodeDom) needs the vbnc compiler, which Debian does not
''' package; CSharp runs through Mono's mcs.
''' </summary>
Public Class ScriptHost
    Public Enum CodeTypes
        VBScript
        CSharp
        JScript
    End Enum

    Private ReadOnly codeType As CodeTypes
    Private ReadOnly objects As New Dictionary(Of String, KeyValuePair(Of Object, Type))

    ''' <summary>Folder searched for the assemblies that the script references.</summary>
    Public Property DLLBasePath As String = ""
    Public Property SourceCode As String = ""
    ''' <summary>The errors (not the warnings) of the last compile.</summary>
    Public ReadOnly Property CompilerErrors As New CompilerErrorCollection

    Public Sub New(ByVal codeType As CodeTypes)
        Me.codeType = codeType
    End Sub

    Public Function AddObject(ByVal name As String, ByVal value As Object, ByVal type As Type) As Boolean
        If String.IsNullOrEmpty(name) OrElse objects.ContainsKey(name) Then Return False
        objects.Add(name, New KeyValuePair(Of Object, Type)(value, type))
        Return True
    End Function

    Public Function Execute() As Integer
        Dim language As String = New String() {"VisualBasic", "CSharp", "JScript"}(codeType)
        Using provider As CodeDomProvider = CodeDomProvider.CreateProvider(language)
            Dim parameters As New CompilerParameters With {.GenerateInMemory = True}
            parameters.ReferencedAssemblies.Add("System.dll")
            For Each item As KeyValuePair(Of Object, Type) In objects.Values
                If Not parameters.ReferencedAssemblies.Contains(item.Value.Assembly.Location) Then _
                    parameters.ReferencedAssemblies.Add(item.Value.Assembly.Location)
            Next
            If Not String.IsNullOrEmpty(DLLBasePath) Then parameters.CompilerOptions = "/lib:""" & DLLBasePath & """"
            Dim results As CompilerResults = provider.CompileAssemblyFromSource(parameters, SourceCode)
            CompilerErrors.Clear()
            For Each compileError As CompilerError In results.Errors
                If Not compileError.IsWarning Then CompilerErrors.Add(compileError)
            Next
            If CompilerErrors.Count > 0 Then Return -1
            For Each scriptType As Type In results.CompiledAssembly.GetExportedTypes()
                Dim main As MethodInfo = scriptType.GetMethod("Main", BindingFlags.Public Or BindingFlags.Static, Nothing, Type.EmptyTypes, Nothing)
                If main Is Nothing Then Continue For
                For Each item As KeyValuePair(Of String, KeyValuePair(Of Object, Type)) In objects
                    Dim field As FieldInfo = scriptType.GetField(item.Key, BindingFlags.Public Or BindingFlags.Static)
                    If field IsNot Nothing Then field.SetValue(Nothing, item.Value.Key)
                    Dim prop As PropertyInfo = scriptType.GetProperty(item.Key, BindingFlags.Public Or BindingFlags.Static)
                    If prop IsNot Nothing Then prop.SetValue(Nothing, item.Value.Key, Nothing)
                Next
                Dim result As Object = main.Invoke(Nothing, Nothing)
                If TypeOf result Is Integer Then Return CInt(result)
                Return 0
            Next
        End Using
        Return -1
    End Function
End Class
End Namespace
