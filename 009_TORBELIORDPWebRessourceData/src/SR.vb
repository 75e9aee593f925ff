' Looks up localized strings from the ResData resources and returns them raw, formatted,
' HTML-encoded or escaped for a single-quoted JavaScript literal. Every lookup uses the Culture
' property, which keeps its override in HttpContext.Items during a request and in a thread-static
' field otherwise. The other overloads all call the single-key GetString first, then format, then
' encode.
Imports System.Globalization
Imports System.Resources
Imports System.Threading
Imports System.Web

Public Class SR

    ''' <summary>
    ''' One value per web request, or per thread outside a request. When unset, the current
    ''' thread's CurrentUICulture is used.
    ''' </summary>
    <ThreadStatic()> Private Shared resourceCulture As CultureInfo

    Private Const CultureItemKey As String = "SR.resourceCulture"

    ''' <summary>
    '''   Overrides the current thread's CurrentUICulture property for all
    '''   resource lookups using this strongly typed resource class.
    ''' </summary>
    Public Shared Property Culture() As CultureInfo
        Get
            Dim ctx As HttpContext = HttpContext.Current
            ' Inside a request only the Items entry counts, so a value in the thread-static field
            ' is ignored there; TryCast turns a non-culture entry into Nothing.
            Dim c As CultureInfo = If(ctx IsNot Nothing, TryCast(ctx.Items(CultureItemKey), CultureInfo), resourceCulture)
            Return If(c, CultureInfo.CurrentUICulture)
        End Get
        Set(ByVal value As CultureInfo)
            Dim ctx As HttpContext = HttpContext.Current
            If ctx IsNot Nothing Then
                ' Items lives for one request only, so the override does not carry over to later
                ' requests on the same thread.
                ctx.Items(CultureItemKey) = value
            Else
                resourceCulture = value
            End If
        End Set
    End Property

    Public Shared Function GetString(ByVal Key As String) As String
        Try
            Return My.Resources.ResData.ResourceManager.GetString(Key, Culture)
        Catch ex As Exception
            ' Any lookup failure yields a visible placeholder instead of an exception.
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
        ' Arguments are formatted in before encoding, so they are HTML-encoded too.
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
            ' Backslashes are doubled first so the ones added by later replacements aren't doubled
            ' again; e.g. a'b becomes a\'b. Double quotes become a concatenation that leaves the
            ' single-quoted literal, and carriage returns are dropped.
            Return s.Replace("\", "\\").Replace("'", "\'").Replace(vbLf, "\n").Replace("""", "' + String.fromCharCode(34) + '").Replace(vbCr, "")
        End If
        Return ""
    End Function

End Class
