Imports Pribero.Simple

''' <summary>
''' Checks that Simple discovery, pointed at loopback, returns an empty array, not Nothing, when
''' nothing answers.
''' </summary>
Public Class SimpleTests

    <Fact>
    Public Sub DiscoverAllDevicesGivesAnEmptyArrayWhenNothingAnswers()
        Pribero.My.MySettings.Default("DiscoveryBroadcastAddress") = "127.0.0.1"
        Dim devices() As PriberoDevice = Pribero.Simple.Discovery.DiscoverAllDevices()
        Assert.NotNull(devices)
        Assert.Empty(devices)
    End Sub

End Class
