''' <summary>
''' The OPOS line display on the stand-in for the OPOS control, whose screen is read from
''' standard output.
''' </summary>
Public Class OposTests
    Private Shared Function ShowHelloWorld(charactersPerLine As Integer, errors As List(Of DisplayErrorEventArgs)) As String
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
                manager.ShowMessage("HELLO", "WORLD")
            End Using
        Finally
            Console.SetOut(original)
        End Try
        Return screen.ToString()
    End Function

    <Fact>
    Public Sub MessageEndsOnTheDeviceScreen()
        Dim errors As New List(Of DisplayErrorEventArgs)
        Dim picture = String.Join(Environment.NewLine, "|HELLO               |", "|WORLD               |", "+--------------------+", "")
        Assert.EndsWith(picture, ShowHelloWorld(20, errors))
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub LinesWiderThanTheDeviceAreRefused()
        Dim errors As New List(Of DisplayErrorEventArgs)
        Dim screen = ShowHelloWorld(24, errors)
        Assert.DoesNotContain("HELLO", screen)
        Assert.Contains(errors, Function(e) e.Message.Contains("DisplayTextAt failed with result code 106"))
    End Sub
End Class
