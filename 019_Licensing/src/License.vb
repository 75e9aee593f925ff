Imports System.Globalization
Imports System.IO
Imports Licensing
Imports TORBELIO.INI

Namespace Global.TORBELIO.Licensing.Runtime
    ''' <summary>
    ''' Licence state of the running product. The store is the INI file &lt;LicenseKey&gt;.lic in
    ''' TORBELIO\Licensing under the user's (StoreUser) or the machine's application data: FirstStart
    ''' (set on the first call, the trial runs from it), Licensee and Key (checked by Activation).
    ''' </summary>
    Public NotInheritable Class License
        Public Shared Property LicenseProductName As String = ""
        Public Shared Property LicenseKey As String = ""
        Public Shared Property TrialTimeOutDays As Integer = 0
        Public Shared Property StoreUser As Boolean = False
        Public Shared Property HasLicenseCount As Boolean = False
        Public Shared Property Flags As Integer = 0

        Private Sub New()
        End Sub

        Public Shared Function IsLicense() As Boolean
            Dim Store As IniData = LoadStore()
            Dim Licensee As String = Store.Global("Licensee", "")
            Dim Key As String = Store.Global("Key", "")
            If Licensee.Length = 0 OrElse Key.Length = 0 Then Return False
            Activation.ResolveMachineId(StoreUser)
            Return Activation.ValidateLicense(Licensee, Key)
        End Function

        ''' <summary>The licence count the key carries (HasLicenseCount), else 0.</summary>
        Public Shared Function CountLicense() As Integer
            If HasLicenseCount AndAlso IsLicense() Then Return Activation.ValidationResult
            Return 0
        End Function

        ''' <summary>Days left of the trial that began at the first start; 0 once it has ended.</summary>
        Public Shared Function TrialDaysToTimeOut() As Integer
            Dim FirstStart As Date
            If Not Date.TryParseExact(LoadStore().Global("FirstStart", ""), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, FirstStart) Then Return 0
            Dim DaysUsed As Integer = (Date.Today - FirstStart).Days
            If DaysUsed < 0 Then Return 0
            Return Math.Max(0, TrialTimeOutDays - DaysUsed)
        End Function

        Public Shared Function IsTimeOut() As Boolean
            Return TrialDaysToTimeOut() <= 0
        End Function

        Private Shared Function LoadStore() As IniData
            Dim Folder As String = Path.Combine(Environment.GetFolderPath(If(StoreUser, Environment.SpecialFolder.ApplicationData, Environment.SpecialFolder.CommonApplicationData)), "TORBELIO", "Licensing")
            Dim FileName As String = Path.Combine(Folder, LicenseKey & ".lic")
            If Not File.Exists(FileName) Then
                Directory.CreateDirectory(Folder)
                File.WriteAllText(FileName, "FirstStart=" & Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & Environment.NewLine)
            End If
            Return IniData.Load(FileName)
        End Function
    End Class
End Namespace
