''' <summary>
''' The OPOS line display on the stand-in for the OPOS control, whose screen is read from
''' standard output.
''' </summary>
Public Class OposTests
    Private Shared Function ShowOnDevice(charactersPerLine As Integer, errors As List(Of DisplayErrorEventArgs), show As Action(Of CustomerDisplayManager)) As String
        Dim settings = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.OposLineDisplay)
        settings.OposDeviceName = "LineDisplay"
        settings.CharactersPerLine = charactersPerLine
        settings.UseAsyncQueue = False
        Dim original = Console.Out
        Dim screen As New StringWriter()
        Console.SetOut(screen)
        Try
            Using manager As New CustomerDisplayManager(settings)
                AddHandler manager.ErrorOccurred, Sub(sender, e) errors.Add(e)
                Assert.True(manager.Start())
                show(manager)
            End Using
        Finally
            ' Standard output comes back even when Start or the show call fails, so later tests
            ' print normally.
            Console.SetOut(original)
        End Try
        Return screen.ToString()
    End Function

    <Fact>
    Public Sub MessageEndsOnTheDeviceScreen()
        Dim errors As New List(Of DisplayErrorEventArgs)
        Dim picture = String.Join(Environment.NewLine, "|HELLO               |", "|WORLD               |", "+--------------------+", "")
        ' EndsWith checks only the last picture: both rows padded to 20 columns, then the bottom
        ' border.
        Assert.EndsWith(picture, ShowOnDevice(20, errors, Sub(manager) manager.ShowMessage("HELLO", "WORLD")))
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub LinesWiderThanTheDeviceAreRefused()
        Dim errors As New List(Of DisplayErrorEventArgs)
        Dim screen = ShowOnDevice(24, errors, Sub(manager) manager.ShowMessage("HELLO", "WORLD"))
        Assert.DoesNotContain("HELLO", screen)
        Assert.Contains(errors, Function(e) e.Exception.Message.Contains("DisplayTextAt failed with result code 106"))
    End Sub

    <Fact>
    Public Sub LinesPastTheSecondAreDroppedAsOnAPole()
        Dim errors As New List(Of DisplayErrorEventArgs)
        Dim picture = String.Join(Environment.NewLine, "|A                   |", "|B                   |", "+--------------------+", "")
        ' OposLineDisplay writes only rows 0 and 1, so C never reaches the screen.
        Assert.EndsWith(picture, ShowOnDevice(20, errors, Sub(manager) manager.ShowLines({"A", "B", "C"})))
        Assert.Empty(errors)
    End Sub
End Class
