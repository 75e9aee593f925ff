Namespace TORBELIO.Terminal.WebSite
    ''' <summary>
    ''' End of a range, as RangeToConverter creates it from a blank attribute. The converters
    ''' use nothing but the constructor and ToString, which gives the blank attribute text back.
    ''' </summary>
    Public Class RangeTo

        Public Overrides Function ToString() As String
            Return String.Empty
        End Function

    End Class
End Namespace
