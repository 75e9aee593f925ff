Namespace Global.TORBELIO.Compressor
    ''' <summary>
    ''' Minifies a script (GlobalFunc.ToBase64JavaScript); hands on to NUglify.
    ''' </summary>
    Public Class JavaScriptCompressor
        Private ReadOnly _Script As String

        Public Sub New(ByVal Script As String)
            _Script = Script
        End Sub

        Public Function Compress() As String
            Dim Result As NUglify.UglifyResult = NUglify.Uglify.Js(_Script)
            If Result.HasErrors Then Return _Script
            Return Result.Code
        End Function
    End Class
End Namespace
