Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A two-line VFD pole display: SerialPole and EscPos on a serial port, NetworkTcp over a TCP
''' connection. Each frame goes out as one write: clear, cursor home, line 1, line 2, in the
''' code page of the settings' culture.
''' </summary>
Public Class PoleDisplay
    Inherits CustomerDisplayBase

    Private Const ClearScreen As Byte = &HC
    Private Const CursorHome As Byte = &HB

    Private ReadOnly _encoding As Encoding
    Private _port As SerialPort
    Private _client As TcpClient
    Private _stream As Stream

    Public Sub New(settings As CustomerDisplaySettings)
        MyBase.New(settings)
        _encoding = Encoding.GetEncoding(Culture.TextInfo.ANSICodePage)
    End Sub

    Protected Overrides Sub OpenDevice()
        If Settings.GetDisplayType() = CustomerDisplayType.NetworkTcp Then
            _client = New TcpClient()
            _client.Connect(Settings.TcpHost, Settings.TcpPort)
            _stream = _client.GetStream()
        Else
            _port = New SerialPort(Settings.SerialPortName, Settings.BaudRate)
            _port.Open()
            _stream = _port.BaseStream
        End If

        If Settings.GetDisplayType() = CustomerDisplayType.EscPos Then
            ' ESC @ initialises an ESC/POS display.
            _stream.Write({&H1B, &H40}, 0, 2)
        End If
    End Sub

    Protected Overrides Sub CloseDevice()
        _stream = Nothing
        If _client IsNot Nothing Then _client.Close()
        If _port IsNot Nothing Then _port.Close()
        _client = Nothing
        _port = Nothing
    End Sub

    Protected Overrides Sub WriteLines(lines As String())
        ' A display never sends, so a socket that reads as ready with nothing to read has been
        ' closed by the display; the write would otherwise vanish into the send buffer.
        If _client IsNot Nothing AndAlso _client.Client.Poll(0, SelectMode.SelectRead) AndAlso _client.Client.Available = 0 Then
            Throw New IOException("The network display closed the connection.")
        End If

        Dim frame As New List(Of Byte) From {ClearScreen, CursorHome}
        For Each line In lines.Take(2)
            frame.AddRange(_encoding.GetBytes(line))
        Next
        _stream.Write(frame.ToArray(), 0, frame.Count)
        _stream.Flush()
    End Sub
End Class
