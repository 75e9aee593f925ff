''' <summary>A printer profile of the account, or an installed queue with its port.</summary>
Public Class PrinterInfo
    Public AppId As Integer
    Public TsProfile As Boolean
    Public PrinterName As String = ""
    Public MappedToIni As String = ""
    Public PrinterServer As String = ""
    Public PrinterPort As String = ""
    Public NotFound As Boolean
End Class
