Imports System.Globalization
Imports System.Resources
Imports System.Threading
Imports System.Web

Public Class SR

    ''' <summary>
    ''' One value is shared by all threads and requests. It starts as the culture of the thread that
    ''' first uses this class.
    ''' </summary>
    Private Shared resourceCulture As CultureInfo = CultureInfo.CurrentCulture

    ''' <summary>
    '''   Overrides the current thread's CurrentUICulture property for all
    '''   resource lookups using this strongly typed resource class.
    ''' </summary>
    Public Shared Property Culture() As CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As CultureInfo)
            resourceCulture = value
        End Set
    End Property

    Public Shared Function GetString(ByVal Key As String) As String
        Try
            Return My.Resources.ResData.ResourceManager.GetString(Key, resourceCulture)
        Catch ex As Exception
            Return "Error Key:" & Key
        End Try
    End Function

    Public Shared Function GetString(ByVal Key As String, ByVal ParamArray args() As Object) As String
        Return String.Format(GetString(Key), args)
    End Function

    Public Shared Function GetStringHtml(ByVal Key As String) As String
        Return System.Web.HttpUtility.HtmlEncode(GetString(Key))
    End Function

    Public Shared Function GetStringHtml(ByVal Key As String, ByVal ParamArray args() As Object) As String
        ' Formatting happens before encoding, so argument values are encoded as well.
        Return System.Web.HttpUtility.HtmlEncode(String.Format(GetString(Key), args))
    End Function

    Public Shared Function GetStringJavaScript(ByVal Key As String) As String
        Return JavascriptStringEncode(GetString(Key))
    End Function

    Public Shared Function GetStringJavaScript(ByVal Key As String, ByVal ParamArray args() As Object) As String
        Return JavascriptStringEncode(String.Format(GetString(Key), args))
    End Function

    Public Shared Function JavascriptStringEncode(ByVal s As String) As String
        If Not String.IsNullOrEmpty(s) Then
            ' Single quotes are escaped before double quotes are replaced, so the quotes added
            ' around String.fromCharCode(34) still end the literal. The result only fits inside a
            ' single-quoted script literal.
            Return s.Replace("'", "\'").Replace(vbLf, "\n").Replace("""", "' + String.fromCharCode(34) + '").Replace(vbCr, "")
        End If
        Return ""
    End Function

End Class
