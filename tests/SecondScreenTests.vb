Imports System.Drawing
Imports System.Windows.Forms

Public Class SecondScreenTests
    ''' <summary>
    ''' With the async queue off, the test reads the window straight after ShowTotal without
    ''' waiting.
    ''' </summary>
    Private Shared Function Settings(screenIndex As Integer) As CustomerDisplaySettings
        Dim result = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.SecondScreen)
        result.ScreenIndex = screenIndex
        result.UseAsyncQueue = False
        Return result
    End Function

    <Fact>
    Public Sub TotalFillsTheChosenScreenUntilDisposed()
        Dim window As Form
        Using manager As New CustomerDisplayManager(Settings(1))
            Assert.True(manager.Start())
            manager.ShowTotal(12.5D)
            ' The display window is taken as the one borderless open form, and Single fails if
            ' there is none or more than one.
            window = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.FormBorderStyle = FormBorderStyle.None)
            Dim onScreen As Rectangle, text As String = Nothing
            ' Bounds and control text are read on the form's own thread through Invoke.
            window.Invoke(New MethodInvoker(Sub()
                                                onScreen = window.RectangleToScreen(window.ClientRectangle)
                                                text = String.Join(" ", window.Controls.Cast(Of Control)().Select(Function(c) c.Text))
                                            End Sub))
            ' Xvfb puts both screens at 0,0, so screen 0 (1024 × 768) differs from screen 1 by size.
            Assert.Equal(Screen.AllScreens(1).Bounds, onScreen)
            Assert.Contains("TOTAL", text)
            Assert.Contains("$ 12.50", text)
        End Using
        ' Disposing the manager is expected to dispose the window and leave no form open.
        Assert.True(window.IsDisposed)
        Assert.Empty(Application.OpenForms)
    End Sub

    <Fact>
    Public Sub MissingScreenFailsStart()
        Dim errors As New List(Of DisplayErrorEventArgs)
        ' The test setup gives two screens, so index 5 must make Start fail without opening a
        ' window.
        Using manager As New CustomerDisplayManager(Settings(5))
            AddHandler manager.ErrorOccurred, Sub(sender, e) errors.Add(e)
            Assert.False(manager.Start())
            Assert.Equal(DisplayConnectionState.ErrorState, manager.Display.ConnectionState)
        End Using
        ' The error event must fire exactly once, with a message naming the missing index.
        Assert.Contains("Screen 5 does not exist", errors.Single().Exception.Message)
        Assert.Empty(Application.OpenForms)
    End Sub
End Class
