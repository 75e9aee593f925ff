Public Class PlugInClient
    Inherits ServicePlugin.Interfaces.PlugInClientProcessor

    Private _accessid As Integer = 0
    Private _LCID As Integer = 0
    Private _DB As ServicePlugin.Interfaces.IDataBaseAccess
    Private _Error As String = ""
    Private _Code As String = ""
    Private _Script As String = ""
    Private _Flags As ServicePlugin.Interfaces.PlugInClientProcessor.PlugInClientFlags = 0

    Public Overrides Function PlugInClientFlag() As ServicePlugin.Interfaces.PlugInClientProcessor.PlugInClientFlags
        Return _Flags
    End Function


    Public Overrides Function Process() As Boolean
        Try
            Dim sb As New System.Text.StringBuilder
            If _accessid > 0 Then
                Dim item As UrlItem = UrlItem.CreateByAccessID(_DB, _accessid)
                If Not item Is Nothing Then
                    If (item.UrlFlag And UrlItem.UrlFlags.DebugMode) = UrlItem.UrlFlags.DebugMode Then
                        _Flags = _Flags Or ServicePlugin.Interfaces.PlugInClientProcessor.PlugInClientFlags.ExecuteCodeInDebugMode
                    End If
                    sb.AppendLine("        Dim url As New urlitem")
                    If (CInt(item.UrlFlag) And 1) = 1 Then
                        sb.AppendLine("        Dim res As System.IO.Stream = Cynevex.IO.WebReader.GetStream(" & ToVbStringLiteral(item.UrlUrl) & ")")
                        sb.AppendLine("")
                    End If

                    sb.AppendLine("        url.UrlDataInt1 = " & item.UrlDataInt1.ToString)
                    sb.AppendLine("        url.UrlDataInt2 = " & item.UrlDataInt2.ToString)
                    sb.AppendLine("")
                    sb.AppendLine("        Return " & ToVbStringLiteral(item.UrlUrl))
                    sb.AppendLine("")

                End If
                _Code = sb.ToString
                _Script = ""
                Return True
            End If
        Catch ex As Exception
            _Error = ex.ToString
        End Try
        Return False
    End Function

    Private Shared Function ToVbStringLiteral(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder("""")
        For Each c As Char In If(value, String.Empty)
            If c = """"c OrElse c = ChrW(&H201C) OrElse c = ChrW(&H201D) Then
                sb.Append(c).Append(c)
            ElseIf Char.IsControl(c) OrElse c = ChrW(&H2028) OrElse c = ChrW(&H2029) Then
                sb.Append(""" & ChrW(").Append(AscW(c)).Append(") & """)
            Else
                sb.Append(c)
            End If
        Next
        sb.Append("""")
        Return sb.ToString()
    End Function

    Public Overrides ReadOnly Property ErrorText() As String
        Get
            Return _Error
        End Get
    End Property

    Public Overrides ReadOnly Property ExecuteCode() As String
        Get
            Return _Code
        End Get
    End Property

    Public Overrides ReadOnly Property ExecuteScriptCode() As String
        Get
            Return _Script
        End Get
    End Property

    Public Overrides Property AccessID() As Integer
        Get
            Return _accessid
        End Get
        Set(ByVal value As Integer)
            _accessid = value
        End Set
    End Property

    Public Overrides Property DB() As ServicePlugin.Interfaces.IDataBaseAccess
        Get
            Return _DB
        End Get
        Set(ByVal value As ServicePlugin.Interfaces.IDataBaseAccess)
            _DB = value
        End Set
    End Property

    Public Overrides Property LCID() As Integer
        Get
            Return _LCID
        End Get
        Set(ByVal value As Integer)
            _LCID = value
        End Set
    End Property
End Class
