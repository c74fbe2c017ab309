Imports System.Diagnostics

''' <summary>
''' The printer is a CUPS queue that prints to PDF, which test.sh adds.
''' </summary>
Public Class PrinterTests
    Private Shared Function Settings(printerName As String) As CustomerDisplaySettings
        Dim result = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.GenericPrinter)
        result.PrinterName = printerName
        result.UseAsyncQueue = False
        Return result
    End Function

    <Fact>
    Public Sub TotalPrintsAPageWithItsLines()
        Dim folder = Environment.GetEnvironmentVariable("CUSTOMER_DISPLAY_TEST_PDF")
        Assert.False(String.IsNullOrEmpty(folder), "test.sh adds the PDF printer")
        Directory.CreateDirectory(folder)
        ' cups-pdf names a file after the job's title, so a page may replace an older one.
        Dim before = Directory.GetFiles(folder, "*.pdf").ToDictionary(Function(pdf) pdf, AddressOf File.GetLastWriteTimeUtc)
        Using manager As New CustomerDisplayManager(Settings(Environment.GetEnvironmentVariable("CUSTOMER_DISPLAY_TEST_PRINTER")))
            Assert.True(manager.Start())
            manager.ShowTotal(12.5D)
            ' cups-pdf writes the page a while after the job is queued.
            Assert.True(TestWait.Until(Function() Directory.GetFiles(folder, "*.pdf").Any(
                Function(pdf) (Not before.ContainsKey(pdf) OrElse before(pdf) <> File.GetLastWriteTimeUtc(pdf)) AndAlso
                    PdfText(pdf).Contains("TOTAL" & vbLf & "$ 12.50")), 30000), "No new page with the total in " & folder)
        End Using
    End Sub

    <Fact>
    Public Sub PrinterThatIsNotInstalledFailsStart()
        Using manager As New CustomerDisplayManager(Settings("NoSuchPrinter"))
            Dim errors As New List(Of DisplayErrorEventArgs)
            AddHandler manager.ErrorOccurred, Sub(sender, e) errors.Add(e)
            Assert.False(manager.Start())
            Assert.Contains(errors, Function(e) e.Exception.Message.Contains("'NoSuchPrinter'"))
        End Using
    End Sub

    ''' <summary>
    ''' By pdftotext, which cups brings; a PDF still being written gives no text.
    ''' </summary>
    Private Shared Function PdfText(pdf As String) As String
        Dim info As New ProcessStartInfo("pdftotext", "-q """ & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using tool = Process.Start(info)
            Return tool.StandardOutput.ReadToEnd()
        End Using
    End Function
End Class
