Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Windows.Forms

''' <summary>
''' Each flag chooses whether DetectAll probes a device. When TryOpenSerialPorts is False, every
''' serial port is still listed but stays not available, with a note that it wasn't opened.
''' ProbeNetwork adds one candidate for the host and port that the settings already hold.
''' </summary>
Public Class CustomerDisplayDetectionOptions
    Public Property TryOpenSerialPorts As Boolean
    Public Property ProbeNetwork As Boolean
End Class

Public Class CustomerDisplayDetectionResult
    ''' <summary>
    ''' A copy of the given settings made ready for this candidate.
    ''' </summary>
    Public Property Settings As CustomerDisplaySettings
    ''' <summary>
    ''' True when the port opened, when the screen is a non-primary one, or when the TCP connect
    ''' finished within NetworkTimeoutMs.
    ''' </summary>
    Public Property IsAvailable As Boolean
    Public Property Message As String
    Public Property ErrorMessage As String

    Public Overrides Function ToString() As String
        Return If(IsAvailable, "Available: ", "Not available: ") & Message
    End Function
End Class

''' <summary>
''' Lists the customer displays that this machine may have: its serial ports, its screens but the
''' primary one and, where asked, the network display that the settings name.
''' </summary>
Public NotInheritable Class CustomerDisplayAutoDetector
    ''' <summary>
    ''' How long DetectAll waits for the TCP connect before it reports the network display as not
    ''' answering.
    ''' </summary>
    Private Const NetworkTimeoutMs As Integer = 1500

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Results come in a fixed order: serial ports, then non-primary screens, then the optional
    ''' network candidate. Each result carries its own settings copy, so picking one never changes
    ''' the settings passed in.
    ''' </summary>
    Public Shared Function DetectAll(settings As CustomerDisplaySettings, options As CustomerDisplayDetectionOptions) As IList(Of CustomerDisplayDetectionResult)
        Dim results As New List(Of CustomerDisplayDetectionResult)

        For Each portName In SerialPort.GetPortNames()
            Dim result = CreateCandidate(settings, CustomerDisplayType.SerialPole, "Serial pole display on " & portName)
            result.Settings.SerialPortName = portName
            If Not options.TryOpenSerialPorts Then
                result.ErrorMessage = "The port was not opened, so it is not known whether it is free."
            Else
                Try
                    ' The port is opened with the configured baud rate and closed again at once by
                    ' the Using block. Success only shows that it could be opened at that moment.
                    Using port As New SerialPort(portName, result.Settings.BaudRate)
                        port.Open()
                    End Using
                    result.IsAvailable = True
                Catch ex As Exception
                    result.ErrorMessage = ex.Message
                End Try
            End If
            results.Add(result)
        Next

        Dim screens = Screen.AllScreens
        For index = 0 To screens.Length - 1
            ' The index kept is the screen's position in Screen.AllScreens. For example, with the
            ' primary screen at 0 and one other screen, the candidate gets ScreenIndex 1.
            If screens(index).Primary Then Continue For
            Dim bounds = screens(index).Bounds
            Dim result = CreateCandidate(settings, CustomerDisplayType.SecondScreen, "Customer monitor on screen " & index & " (" & bounds.Width & " × " & bounds.Height & ")")
            result.Settings.ScreenIndex = index
            result.IsAvailable = True
            results.Add(result)
        Next

        If options.ProbeNetwork Then
            Dim result = CreateCandidate(settings, CustomerDisplayType.NetworkTcp, "Network pole display at " & settings.TcpHost & ":" & settings.TcpPort)
            Try
                Using client As New TcpClient()
                    ' Wait returns False on timeout. A connect that fails throws an
                    ' AggregateException out of Wait, which is handled below.
                    If client.ConnectAsync(settings.TcpHost, settings.TcpPort).Wait(NetworkTimeoutMs) Then
                        result.IsAvailable = True
                    Else
                        result.ErrorMessage = "No answer within " & NetworkTimeoutMs & " ms."
                    End If
                End Using
            Catch ex As Exception
                ' GetBaseException unwraps the AggregateException from Wait, so the socket error's
                ' own message is shown.
                result.ErrorMessage = ex.GetBaseException().Message
            End Try
            results.Add(result)
        End If

        Return results
    End Function

    Private Shared Function CreateCandidate(settings As CustomerDisplaySettings, displayType As CustomerDisplayType, message As String) As CustomerDisplayDetectionResult
        ' The JSON round trip gives a deep copy, Labels included. That lets each candidate's type,
        ' port or screen be set independently.
        Dim candidate = settings.Clone()
        candidate.DisplayType = displayType.ToString()
        candidate.Enabled = True
        Return New CustomerDisplayDetectionResult() With {.Settings = candidate, .Message = message}
    End Function
End Class
