''' <summary>The 60-day trial's count and expiry, moved only through TrialManager's testing methods.</summary>
Public Class TrialTests
    Public Sub New()
        ResetState()
    End Sub

    <Fact>
    Public Sub TheTrialCountsDownAndExpiresAfterSixtyDays()
        Assert.Equal(59, TrialManager.GetDaysRemaining())
        Assert.False(TrialManager.IsTrialExpired())

        TrialManager.SetTrialToExpireInDays(2)
        Assert.Equal("Trial - 1 days remaining", TrialManager.GetTrialStatusText())
        Assert.False(TrialManager.IsTrialExpired())

        TrialManager.SetTrialToExpired()
        Assert.Equal(0, TrialManager.GetDaysRemaining())
        Assert.True(TrialManager.IsTrialExpired())
        Assert.Equal("Trial Expired", TrialManager.GetTrialStatusText())

        ' A later start keeps the stored, expired trial rather than beginning a new one.
        Assert.False(TrialManager.InitializeTrial())
        Assert.True(TrialManager.IsTrialExpired())
    End Sub
End Class
