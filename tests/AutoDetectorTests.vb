''' <summary>
''' Runs the auto-detector against a live PoleListener and against a port with nobody listening,
''' then picks out the candidate of each display type to check whether it is marked available, which
''' port or screen it names, and that a failed probe carries a reason. Options turns network probing
''' on for both tests.
''' </summary>
Public Class AutoDetectorTests
    Private Shared ReadOnly Options As New CustomerDisplayDetectionOptions() With {.ProbeNetwork = True}

    Private Shared Function Candidate(results As IList(Of CustomerDisplayDetectionResult), displayType As CustomerDisplayType) As CustomerDisplayDetectionResult
        ' Single throws unless exactly one result has the type, so a missing or duplicated
        ' candidate fails the test.
        Return results.Single(Function(result) result.Settings.GetDisplayType() = displayType)
    End Function

    <Fact>
    Public Sub FindsTheNetworkDisplayAndTheSecondScreen()
        Using listener As New PoleListener()
            Dim results = CustomerDisplayAutoDetector.DetectAll(listener.Settings(), Options)
            Dim network = Candidate(results, CustomerDisplayType.NetworkTcp)
            Assert.True(network.IsAvailable)
            Assert.Equal(listener.Port, network.Settings.TcpPort)
            Assert.Equal(1, Candidate(results, CustomerDisplayType.SecondScreen).Settings.ScreenIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ClosedPortIsNotAvailableAndSaysWhy()
        Dim settings = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.NetworkTcp)
        settings.TcpHost = "127.0.0.1"
        settings.TcpPort = PoleListener.FreePort()
        Dim network = Candidate(CustomerDisplayAutoDetector.DetectAll(settings, Options), CustomerDisplayType.NetworkTcp)
        Assert.False(network.IsAvailable)
        Assert.False(String.IsNullOrWhiteSpace(network.ErrorMessage))
    End Sub
End Class
