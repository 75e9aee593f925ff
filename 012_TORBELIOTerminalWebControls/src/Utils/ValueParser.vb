Namespace Utils
''' <summary>
''' This function use to check values of the QueryString and get them out 
''' Example Username=My_UserName;Password=My_Password => My_UserName,My_Password
''' </summary>
Public Class ValueParser

    ''' <summary>
    ''' Check for data and return Dictionary of value
    ''' </summary>
    Public Shared Function Parse(ByVal Data As String) As Dictionary(Of String, String)
        Dim response As New Dictionary(Of String, String)

        Try
            ' The separators are shared by every caller. An empty separator or empty data returns
            ' an empty dictionary.
            If String.IsNullOrEmpty(Data) = False AndAlso String.IsNullOrEmpty(ItemSeperator) = False AndAlso String.IsNullOrEmpty(ValueSeperator) = False Then
                Dim ItemList As String() = Data.Split(New String() {ItemSeperator}, StringSplitOptions.RemoveEmptyEntries)

                For Each itemKey As String In ItemList
                    ' Empty parts are dropped. "User=bob;Flag" gives User=bob and Flag="". "k=a=b"
                    ' gives k="a=b". "=v" gives v="".
                    Dim ItemValue As String() = itemKey.Split(New String() {ValueSeperator}, 2, StringSplitOptions.RemoveEmptyEntries)
                    If ItemValue.Length > 0 Then
                        If ItemValue.Length = 2 Then
                            ' A repeated key keeps its last value.
                            response(ItemValue(0)) = ItemValue(1)
                        Else
                            response(ItemValue(0)) = ""
                        End If
                    End If
                Next
            End If
        Catch ex As Exception

        End Try


        Return response
    End Function

    ''' <summary>
    ''' ItemSeperator separates the items
    ''' </summary>
    Public Shared Property ItemSeperator As String = ";"

    ''' <summary>
    ''' ValueSeperator separates the key from the value
    ''' </summary>
    Public Shared Property ValueSeperator As String = "="
End Class
End Namespace
