Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' CustomerDisplayType.SecondScreen: a borderless window that fills the customer monitor that
''' Settings.ScreenIndex names and shows each frame's lines in large type, centred. The base has
''' put the lines in right-to-left order already, so the window sets no RightToLeft of its own.
''' The window runs its own UI thread, so frames from any thread, such as the manager's worker,
''' are marshalled onto it.
''' </summary>
Public Class SecondScreenDisplay
    Inherits CustomerDisplayBase

    Private _form As Form
    Private _label As Label

    Public Sub New(settings As CustomerDisplaySettings)
        MyBase.New(settings)
    End Sub

    ''' <summary>
    ''' Lines are not fitted to a width; ShowFrame fits the type size to the lines instead.
    ''' </summary>
    Protected Overrides ReadOnly Property LineWidth As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Starts the window's UI thread and waits until the window is shown on the screen.
    ''' </summary>
    Protected Overrides Sub OpenDevice()
        Dim screens = Screen.AllScreens
        If Settings.ScreenIndex < 0 OrElse Settings.ScreenIndex >= screens.Length Then
            Throw New InvalidOperationException("Screen " & Settings.ScreenIndex & " does not exist; this computer has " & screens.Length & " screens, numbered from 0.")
        End If
        Dim bounds = screens(Settings.ScreenIndex).Bounds

        Dim form As Form = Nothing
        Dim failure As Exception = Nothing
        ' Not disposed: after a timeout the window's thread may still set it.
        Dim shown As New ManualResetEventSlim()
        Dim uiThread As New Thread(Sub()
                                       Try
                                           form = CreateWindow(bounds)
                                           AddHandler form.Shown, Sub(sender, e) shown.Set()
                                           Application.Run(form)
                                       Catch ex As Exception
                                           failure = ex
                                           shown.Set()
                                       End Try
                                   End Sub) With {.IsBackground = True, .Name = "Customer screen"}
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        If Not shown.Wait(10000) Then Throw New TimeoutException("The customer screen window did not open within 10 seconds.")
        If failure IsNot Nothing Then Throw New InvalidOperationException("The customer screen window could not open: " & failure.Message, failure)
        _form = form
    End Sub

    Private Function CreateWindow(bounds As Rectangle) As Form
        ' Without a window manager (Xvfb) Maximized does nothing, so the bounds place the window.
        Dim form As New Form() With {
            .Text = "Customer display",
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.Manual,
            .Bounds = bounds,
            .WindowState = FormWindowState.Maximized,
            .ShowInTaskbar = False,
            .BackColor = Color.Black
        }
        _label = New Label() With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font(FontFamily.GenericSansSerif, 12.0F, FontStyle.Bold)
        }
        form.Controls.Add(_label)
        Return form
    End Function

    Protected Overrides Sub CloseDevice()
        Dim form = _form
        _form = Nothing
        If form IsNot Nothing AndAlso Not form.IsDisposed Then form.Invoke(New MethodInvoker(AddressOf form.Close))
    End Sub

    Protected Overrides Sub WriteLines(lines As String())
        If _form Is Nothing OrElse _form.IsDisposed Then Throw New InvalidOperationException("The customer screen window is closed.")
        _form.Invoke(New MethodInvoker(Sub() ShowFrame(lines)))
    End Sub

    ''' <summary>
    ''' Shows the lines centred, in the largest type up to a sixth of the window's height in which
    ''' all of them fit.
    ''' </summary>
    Private Sub ShowFrame(lines As String())
        Dim text = String.Join(Environment.NewLine, lines)
        Dim area = _label.ClientSize
        Dim pixels = Math.Min(area.Height / 6.0F, area.Height * 0.7F / Math.Max(1, lines.Length))
        Dim font As New Font(FontFamily.GenericSansSerif, Math.Max(1.0F, pixels), FontStyle.Bold, GraphicsUnit.Pixel)
        Dim needed = TextRenderer.MeasureText(text, font)
        If needed.Width > area.Width * 0.95F Then
            Dim fitted As New Font(font.FontFamily, Math.Max(1.0F, pixels * area.Width * 0.95F / needed.Width), FontStyle.Bold, GraphicsUnit.Pixel)
            font.Dispose()
            font = fitted
        End If

        Dim previous = _label.Font
        _label.Font = font
        _label.Text = text
        previous.Dispose()
    End Sub
End Class
