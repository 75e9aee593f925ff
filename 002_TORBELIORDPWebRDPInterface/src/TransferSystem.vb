Imports System.Globalization
Imports System.Text

''' <summary>
''' The list kept in the TerminalCom record "ServerSaaSListe" (UserAuth.LogOn): whether the system
''' may run, and its entries. Stream form (UTF-8 lines): "DoRun=True|False", then one
''' "yyyy-MM-dd HH:mm:ss;LicenseCount" line per entry.
''' </summary>
Friend Class TransferSystem
    Public DoRun As Boolean = True
    Public ReadOnly Data As New List(Of TransferDataItem)

    Public Function SetStreamData(ByVal Stream As Byte()) As Boolean
        Data.Clear()
        If Stream Is Nothing OrElse Stream.Length = 0 Then Return False
        Dim Lines As String() = Encoding.UTF8.GetString(Stream).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If Not Lines(0).StartsWith("DoRun=") OrElse Not Boolean.TryParse(Lines(0).Substring(6), DoRun) Then Return False
        For i As Integer = 1 To Lines.Length - 1
            Dim Parts As String() = Lines(i).Split(";"c)
            Dim Item As New TransferDataItem
            If Not Date.TryParseExact(Parts(0), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, Item.Datum) Then Return False
            If Parts.Length > 1 Then Item.LicenseCount = Parts(1)
            Data.Add(Item)
        Next
        Return True
    End Function

    Public Function GetStreamData() As Byte()
        Dim sb As New StringBuilder("DoRun=" & DoRun.ToString & vbLf)
        For Each Item As TransferDataItem In Data
            sb.Append(Item.Datum.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & ";" & CStr(Item.LicenseCount) & vbLf)
        Next
        Return Encoding.UTF8.GetBytes(sb.ToString)
    End Function

    Public Overrides Function ToString() As String
        Return "DoRun=" & DoRun.ToString & ", " & Data.Count & " entries"
    End Function
End Class
