''' <summary>
''' Drives CustomerDisplayManager against the pole display and compares the exact bytes that arrive:
''' over TCP through a PoleListener, and over a serial port through a pty pair whose other end a
''' background thread reads. The cases cover a sale frame, the ESC/POS start-up bytes, culture and
''' right-to-left layout, a lost TCP peer, and the async queue reaching a display that appears after
''' a failed start.
''' </summary>
Public Class PoleDisplayTests
    <Fact>
    Public Sub SaleItemArrivesAsOneFrameOverTcp()
        Using listener As New PoleListener(), manager As New CustomerDisplayManager(listener.Settings())
            Assert.True(manager.Start())
            manager.ShowSaleItem("TEST ITEM", 2D, 1.25D, 2.5D, 2.5D)
            ' Each line fills 20 columns, name at the left and amount at the right: 'TEST ITEM'
            ' (9) plus 5 spaces plus '$ 2.50' (6) make 20.
            Assert.Equal(Frame("TEST ITEM     $ 2.50", "TOTAL         $ 2.50"), listener.WaitFor("TOTAL         $ 2.50"))
        End Using
    End Sub

    <Fact>
    Public Sub EscPosFrameArrivesThroughTheSerialPort()
        Dim folder = Environment.GetEnvironmentVariable("CUSTOMER_DISPLAY_TEST_PTY")
        ' The folder holds both ends of the pty pair: the display's SerialPort opens pole-display,
        ' and the test reads what it sends from pole-peer.
        Assert.False(String.IsNullOrEmpty(folder), "test.sh starts the pty pair")
        Dim received As New MemoryStream()
        Using peer As New FileStream(Path.Combine(folder, "pole-peer"), FileMode.Open, FileAccess.Read)
            ' Reads until the peer reaches end of data or throws when the Using closes it; the
            ' lock guards the stream against the snapshots taken below.
            Dim reader As New Thread(Sub()
                                         Dim buffer(255) As Byte
                                         Try
                                             Dim count = peer.Read(buffer, 0, buffer.Length)
                                             Do While count > 0
                                                 SyncLock received
                                                     received.Write(buffer, 0, count)
                                                 End SyncLock
                                                 count = peer.Read(buffer, 0, buffer.Length)
                                             Loop
                                         Catch ex As Exception
                                             ' The test closed the peer.
                                         End Try
                                     End Sub) With {.IsBackground = True}
            reader.Start()

            Dim settings = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.EscPos)
            settings.SerialPortName = Path.Combine(folder, "pole-display")
            settings.UseAsyncQueue = False
            Using manager As New CustomerDisplayManager(settings)
                Assert.True(manager.Start())
                manager.ShowMessage("HELLO", "WORLD")
                Dim bytes = TestWait.ForBytes(Function()
                                                  SyncLock received
                                                      Return received.ToArray()
                                                  End SyncLock
                                              End Function, "WORLD" & New String(" "c, 15))
                ' ESC @ comes before the frame because OpenDevice sends it once for EscPos.
                Assert.Equal(New Byte() {&H1B, &H40}.Concat(Frame("HELLO".PadRight(20), "WORLD".PadRight(20))), bytes)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AmountsFollowTheSettingsAndRightToLeft()
        Using listener As New PoleListener()
            Dim settings = listener.Settings()
            ' Mono doesn't know en-BH, so the invariant culture formats the amounts.
            settings.CultureName = "en-BH"
            settings.CurrencySymbol = "BD"
            settings.DecimalPlaces = 3
            ' Right to left puts the label at the right end: 'BD 2,000.000' (12) plus 4 spaces
            ' plus 'PAID' (4) is 20 columns, and three decimal places give 1,234.500.
            settings.Direction = DisplayTextDirection.RightToLeft.ToString()
            Using manager As New CustomerDisplayManager(settings)
                Assert.True(manager.Start())
                manager.ShowTotal(1234.5D)
                manager.ShowPayment(2000D, 765.5D)
                Assert.Equal(Frame("TOTAL".PadLeft(20), "BD 1,234.500".PadRight(20)) _
                    .Concat(Frame("BD 2,000.000    PAID", "BD 765.500    CHANGE")), listener.WaitFor("CHANGE"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LostPeerEndsInErrorState()
        Using listener As New PoleListener(), manager As New CustomerDisplayManager(listener.Settings())
            Dim errors As New List(Of DisplayErrorEventArgs)
            AddHandler manager.ErrorOccurred, Sub(sender, e) errors.Add(e)
            Assert.True(manager.Start())
            listener.DropClient()
            ' The pause lets the close reach the socket, so the write's poll finds it readable
            ' with nothing available and throws before sending.
            Thread.Sleep(200)
            manager.ShowTotal(5D)
            Assert.Equal(DisplayConnectionState.ErrorState, manager.Display.ConnectionState)
            Assert.NotEmpty(errors)
        End Using
    End Sub

    <Fact>
    Public Sub QueueSendsOnlyTheNewestCommandOnceTheDisplayIsBack()
        Dim port = PoleListener.FreePort()
        Dim settings = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.NetworkTcp)
        settings.TcpHost = "127.0.0.1"
        settings.TcpPort = port
        settings.UseAsyncQueue = True
        settings.ReconnectIntervalMs = 300
        Using manager As New CustomerDisplayManager(settings)
            ' Start fails while nothing listens on the port; the queue keeps the commands and
            ' retries every 300 ms.
            Assert.False(manager.Start())
            manager.ShowMessage("ONE")
            manager.ShowMessage("TWO")
            manager.ShowMessage("THREE")
            Using listener As New PoleListener(port)
                ' Only THREE arrives, and the one-line message leaves the second row as 20 blanks.
                Assert.Equal(Frame("THREE".PadRight(20), New String(" "c, 20)), listener.WaitFor("THREE"))
            End Using
        End Using
    End Sub
End Class
