Imports System.IO
Imports TORBELIO.Licensing.Runtime
Imports Xunit

Public Class LicenseTests
    <Fact>
    Public Sub TrialCountsDownFromFirstStartAndRefusesAfterItEnds()
        License.StoreUser = True
        License.LicenseKey = Guid.NewGuid().ToString("N")
        License.TrialTimeOutDays = 14
        Assert.False(License.IsLicense())
        Assert.Equal(14, License.TrialDaysToTimeOut())
        Assert.False(License.IsTimeOut())
        ' Fifteen days later: the store's first start moves back as the clock would move on.
        Dim Store As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TORBELIO", "Licensing", License.LicenseKey & ".lic")
        File.WriteAllText(Store, "FirstStart=" & Date.Today.AddDays(-15).ToString("yyyy-MM-dd"))
        Assert.Equal(0, License.TrialDaysToTimeOut())
        Assert.True(License.IsTimeOut())
        Assert.Equal(0, License.CountLicense())
        File.Delete(Store)
    End Sub
End Class
