''' <summary>
''' A line display through its OPOS control (ProgID OPOS.LineDisplay), late bound, so neither an
''' interop assembly nor a registered control is needed to build. Connecting opens, claims and
''' enables the device; each frame clears it and writes its first two lines from row 0, column 0,
''' as a pole display does. Any result code but success throws with the step and the code.
''' </summary>
Public Class OposLineDisplay
    Inherits CustomerDisplayBase

    Private Const OposSuccess As Integer = 0
    Private Const ClaimTimeoutMs As Integer = 1000
    Private Const NormalAttribute As Integer = 0

    Private _device As Object

    Public Sub New(settings As CustomerDisplaySettings)
        MyBase.New(settings)
    End Sub

    Protected Overrides Sub OpenDevice()
        _device = CreateObject("OPOS.LineDisplay")
        Check("Open", _device.Open(Settings.OposDeviceName))
        Check("ClaimDevice", _device.ClaimDevice(ClaimTimeoutMs))
        _device.DeviceEnabled = True
        Check("DeviceEnabled", _device.ResultCode)
    End Sub

    ''' <summary>
    ''' Undoes as much as was done; the result codes of a device half opened are of no use here.
    ''' </summary>
    Protected Overrides Sub CloseDevice()
        If _device Is Nothing Then Return
        Try
            _device.DeviceEnabled = False
            _device.ReleaseDevice()
            _device.Close()
        Finally
            _device = Nothing
        End Try
    End Sub

    Protected Overrides Sub WriteLines(lines As String())
        Check("ClearText", _device.ClearText())
        For row = 0 To Math.Min(lines.Length, 2) - 1
            Check("DisplayTextAt", _device.DisplayTextAt(row, 0, lines(row), NormalAttribute))
        Next
    End Sub

    Private Shared Sub Check(stepName As String, resultCode As Object)
        If CInt(resultCode) <> OposSuccess Then
            Throw New InvalidOperationException("OPOS " & stepName & " failed with result code " & CInt(resultCode) & ".")
        End If
    End Sub
End Class
