' Stand-in for TORBELIO.IO.CSV.CsvReader, the CSV reader the import tool (010) calls, which no part
' holds: only the members the tool calls, handing the parsing on to the CsvHelper package.
Imports System.Globalization
Imports System.IO
Imports CsvHelper.Configuration

Namespace Global.TORBELIO.IO.CSV
    Public Class CsvReader
        Implements IDisposable

        Private ReadOnly _csv As Global.CsvHelper.CsvReader
        Private _headers As String() = New String() {}
        Private _ended As Boolean = False

        Public Sub New(ByVal reader As TextReader, ByVal hasHeaders As Boolean, ByVal delimiter As Char)
            _csv = New Global.CsvHelper.CsvReader(reader, New CsvConfiguration(CultureInfo.InvariantCulture) With {.Delimiter = delimiter.ToString(), .HasHeaderRecord = hasHeaders})
            If hasHeaders Then
                If Run(Function() _csv.Read()) Then
                    _csv.ReadHeader()
                    _headers = _csv.HeaderRecord
                Else
                    _ended = True
                End If
            End If
        End Sub

        Public Function GetFieldHeaders() As String()
            Return _headers
        End Function

        ''' <summary>True once a read has found no further record.</summary>
        Public ReadOnly Property EndOfStream As Boolean
            Get
                Return _ended
            End Get
        End Property

        Public Function ReadNextRecord() As Boolean
            _ended = Not Run(Function() _csv.Read())
            Return Not _ended
        End Function

        Default Public ReadOnly Property Item(ByVal field As String) As String
            Get
                Return Run(Function() _csv.GetField(field))
            End Get
        End Property

        Private Shared Function Run(Of T)(ByVal read As Func(Of T)) As T
            Try
                Return read()
            Catch ex As Global.CsvHelper.CsvHelperException
                Throw New MalformedCsvException(ex.Message, ex)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _csv.Dispose()
        End Sub
    End Class

    Public Class MalformedCsvException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
