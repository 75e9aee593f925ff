' Converts between strings and RangeFrom values: a blank string becomes a new default RangeFrom, a
' RangeFrom becomes its ToString text, and every other case goes to the base converter.
Namespace RangeConverters
    Friend Class RangeFromConverter
        Inherits RangeFromConverterBase

        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal cultureInfo As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                ' Trim makes whitespace-only input such as "   " count as empty, so it yields a
                ' fresh RangeFrom instead of reaching the base converter.
                If CStr(value).Trim = "" Then
                    Return New TORBELIO.Terminal.WebSite.RangeFrom
                End If
            End If
            Return MyBase.ConvertFrom(context, cultureInfo, value)
        End Function

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal cultureInfo As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
            If destinationType.Equals(GetType(System.String)) Then
                ' The value must be castable to RangeFrom here; the resulting text is whatever
                ' that type's ToString produces.
                Return CType(value, TORBELIO.Terminal.WebSite.RangeFrom).ToString
            End If
            Return MyBase.ConvertTo(context, cultureInfo, value, destinationType)
        End Function

    End Class
End Namespace
