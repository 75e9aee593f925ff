Imports TORBELIO.Terminal.Reports
Imports Xunit

Public Class ReportsTests
    <Fact>
    Public Sub IReportsIsAnInterface()
        Assert.True(GetType(IReports).IsInterface)
    End Sub
End Class
