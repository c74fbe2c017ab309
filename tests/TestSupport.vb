' The tests share a pty pair, a printer queue and the screens, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A network pole display for the tests: a listener on 127.0.0.1 that keeps what arrives.
''' </summary>
Public NotInheritable Class PoleListener
    Implements IDisposable

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _received As New MemoryStream()
    Private _client As TcpClient

    Public Sub New(Optional port As Integer = 0)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Me.Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        _listener.BeginAcceptTcpClient(AddressOf Accepted, Nothing)
    End Sub

    Public ReadOnly Property Port As Integer

    Public Shared Function FreePort() As Integer
        Using listener As New PoleListener()
            Return listener.Port
        End Using
    End Function

    Public Function Settings() As CustomerDisplaySettings
        Dim result = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.NetworkTcp)
        result.TcpHost = "127.0.0.1"
        result.TcpPort = Port
        result.UseAsyncQueue = False
        Return result
    End Function

    Private Sub Accepted(result As IAsyncResult)
        Try
            _client = _listener.EndAcceptTcpClient(result)
            Dim buffer(1023) As Byte
            Dim count = _client.GetStream().Read(buffer, 0, buffer.Length)
            Do While count > 0
                SyncLock _received
                    _received.Write(buffer, 0, count)
                End SyncLock
                count = _client.GetStream().Read(buffer, 0, buffer.Length)
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            ' The test closed the connection or the listener.
        End Try
    End Sub

    ''' <summary>
    ''' Waits up to five seconds for text to arrive, then returns all bytes received.
    ''' </summary>
    Public Function WaitFor(text As String) As Byte()
        Return TestWait.ForBytes(Function()
                                     SyncLock _received
                                         Return _received.ToArray()
                                     End SyncLock
                                 End Function, text)
    End Function

    Public Sub DropClient()
        TestWait.Until(Function() _client IsNot Nothing)
        _client.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
        If _client IsNot Nothing Then _client.Close()
    End Sub
End Class

Public Module TestWait
    Public Function [Until](condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim deadline = DateTime.UtcNow.AddMilliseconds(timeoutMs)
        Do Until condition()
            If DateTime.UtcNow > deadline Then Return False
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    Public Function ForBytes(read As Func(Of Byte()), text As String) As Byte()
        [Until](Function() Encoding.GetEncoding(1252).GetString(read()).Contains(text))
        Return read()
    End Function

    ''' <summary>
    ''' A pole display frame: clear, cursor home, then each line as given.
    ''' </summary>
    Public Function Frame(ParamArray lines As String()) As Byte()
        Return New Byte() {&HC, &HB}.Concat(Encoding.ASCII.GetBytes(String.Concat(lines))).ToArray()
    End Function
End Module
