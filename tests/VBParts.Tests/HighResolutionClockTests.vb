Imports Xunit
Imports ZalleRex

Public Class HighResolutionClockTests

    <Fact>
    Public Sub TheDevicePerformanceCounterIsSupported()
        ' Both checks need a working counter on the machine running the tests.
        Assert.True(HighResolutionClock.getFrequency() > 0)
        Assert.True(HighResolutionClock.isSupported())
    End Sub

End Class
