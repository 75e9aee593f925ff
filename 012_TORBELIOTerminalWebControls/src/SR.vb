Public Class SR

    ' -- IMPORTANT! Don't user Application Resources on Windows Compact Framework as
    '    these will have far more overhead
    Public Property Culture() As Globalization.CultureInfo
        Get
            Return My.Resources.Website.Culture
        End Get
        Set(ByVal value As System.Globalization.CultureInfo)
            ' Drops cached resource sets so the next lookup loads them for the new culture.
            My.Resources.Website.ResourceManager.ReleaseAllResources()
            My.Resources.Website.Culture = value
        End Set
    End Property

    ' GetString: will always return a string value (even if it has to
    ' generate one) and will not throw an exception
    Public Function GetString(ByVal Key As String) As String

        Dim Value As String = ""

        Try
            If Not String.IsNullOrEmpty(Key) Then
                Value = My.Resources.Website.ResourceManager.GetString(Key, My.Resources.Website.Culture)
                ' ResourceManager returns Nothing for an unknown key, so substitute a message and
                ' never return Nothing.
                If Value Is Nothing Then
                    Value = "Key: " & Key & " was not found"
                End If
            Else
                Value = "Key is empty"
            End If


        Catch
            ' Any lookup failure yields the same text as a missing key, so callers never see an
            ' exception.
            Value = "Key: " & Key & " was not found"
        End Try

        Return Value
    End Function

    ' GetString: overloads
    Public Function GetString(ByVal Key As String, ByVal arg0 As Object) As String
        ' Only the lookup is guarded; String.Format can still throw when the text has more
        ' placeholders than arguments.
        Return String.Format(GetString(Key), arg0)
    End Function

    Public Function GetString(ByVal Key As String, ByVal arg0 As Object, ByVal arg1 As Object) As String
        Return String.Format(GetString(Key), arg0, arg1)
    End Function

    Public Function GetString(ByVal Key As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object) As String
        Return String.Format(GetString(Key), arg0, arg1, arg2)
    End Function

    Public Function GetString(ByVal Key As String, ByVal ParamArray args() As Object) As String
        Return String.Format(GetString(Key), args)
    End Function

    ' Get a Html Encoded value from a resource key. Use this to safely Html
    ' encode resource values for display on a web page as other script can be added
    Public Function GetStringHtml(ByVal Key As String) As String
        ' Encoding also covers the fallback messages, since they contain the raw key.
        Return System.Web.HttpUtility.HtmlEncode(GetString(Key))
    End Function

    ' Get a Html Encoded value from a resource key, then insert 0 to many values as
    ' specified using String.Format. Use this to safely Html
    ' encode resource values for display on a web page as other script can be added

    Public Function GetStringHtml(ByVal Key As String, ByVal arg0 As Object) As String
        ' Arguments are inserted before encoding, so their values are encoded along with the text.
        Return System.Web.HttpUtility.HtmlEncode(String.Format(GetString(Key), arg0))
    End Function

    ' Get a Html Encoded value from a resource key, then insert 0 to many values as
    ' specified using String.Format. Use this to safely Html
    ' encode resource values for display on a web page as other script can be added

    Public Function GetStringHtml(ByVal Key As String, ByVal arg0 As Object, ByVal arg1 As Object) As String
        Return System.Web.HttpUtility.HtmlEncode(String.Format(GetString(Key), arg0, arg1))
    End Function

    ' Get a Html Encoded value from a resource key, then insert 0 to many values as
    ' specified using String.Format. Use this to safely Html
    ' encode resource values for display on a web page as other script can be added


    Public Function GetStringHtml(ByVal Key As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object) As String
        Return System.Web.HttpUtility.HtmlEncode(String.Format(GetString(Key), arg0, arg1, arg2))
    End Function


    Public Function GetStringHtml(ByVal Key As String, ByVal ParamArray args() As Object) As String
        Return System.Web.HttpUtility.HtmlEncode(String.Format(GetString(Key), args))
    End Function


    Public Function GetStringHtmlUnderline(ByVal Key As String, ByVal Letter As String) As String
        Dim Value As String = GetString(Key)

        ' Only the first match is underlined, ignoring case.
        Dim Pos As Integer = Value.IndexOf(Letter, 0, StringComparison.InvariantCultureIgnoreCase)
        If Pos >= 0 Then
            ' The closing tag goes in first so Pos still marks the match start. For example,
            ' "Save" with "a" becomes "Sa</u>ve", then "S<u>a</u>ve".
            Value = Value.Insert(Pos + Letter.Length, "</u>")
            Value = Value.Insert(Pos, "<u>")
        End If
        Return Value
    End Function

End Class
