Option Explicit On
Option Strict On

Imports TORBELIO.Terminal.WebSite

Namespace RangeConverters
    ''' <summary>
    ''' tyep convertor for this object
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class RangeToConverter
        Inherits RangeFromConverterBase

#Region "Funcs"

        ''' <summary>
        ''' allow to convert from an empty string to new
        ''' </summary>
        ''' <param name="context"></param>
        ''' <param name="cultureInfo"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, cultureInfo As System.Globalization.CultureInfo, value As Object) As Object

            ' Whitespace-only text counts as blank because of the Trim, so "  " also gives a new
            ' empty RangeTo. Non-string values and non-blank text go to the base converter.
            If TypeOf value Is String AndAlso CType(value, String).Trim = "" Then
                Return New RangeTo
            End If

            'if default
            Return MyBase.ConvertFrom(context, cultureInfo, value)

        End Function

        ''' <summary>
        ''' how to convert to the attribute
        ''' </summary>
        ''' <param name="context"></param>
        ''' <param name="cultureInfo"></param>
        ''' <param name="value"></param>
        ''' <param name="destinationType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, cultureInfo As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object

            ' Only an exact String target is handled here; any other type goes to the base
            ' converter.
            If destinationType.Equals(GetType(System.String)) Then
                ' A value that is not a RangeTo throws InvalidCastException here, and Nothing
                ' throws NullReferenceException on ToString.
                Return CType(value, RangeTo).ToString

            End If

            'do default action
            Return MyBase.ConvertTo(context, cultureInfo, value, destinationType)

        End Function

#End Region

    End Class

End Namespace
