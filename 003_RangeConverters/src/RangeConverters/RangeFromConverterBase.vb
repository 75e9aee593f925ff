Namespace RangeConverters
    ''' <summary>
    ''' Base of the range type converters: they convert from and to the text of a markup attribute.
    ''' ConvertFrom and ConvertTo are the TypeConverter ones that the two converters override.
    ''' </summary>
    Friend MustInherit Class RangeFromConverterBase
        Inherits System.ComponentModel.TypeConverter

        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            Return sourceType.Equals(GetType(System.String)) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
            Return destinationType.Equals(GetType(System.String)) OrElse MyBase.CanConvertTo(context, destinationType)
        End Function

    End Class
End Namespace
