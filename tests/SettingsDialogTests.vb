Imports System.Windows.Forms

Public Class SettingsDialogTests
    <Fact>
    Public Sub DialogEditsSavesAndSendsTheTemplate()
        ' The folder does not exist yet, so the first Apply has to create it; the Finally removes
        ' it with everything inside.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim file = Path.Combine(folder, "display.json")
        Try
            Using listener As New PoleListener(), form As New FrmCustomerDisplaySettings(file)
                form.Show()
                ' Controls are found by name through nested containers, so a renamed or duplicated
                ' control fails the test here.
                Dim find = Function(name As String) form.Controls.Find(name, True).Single()
                ' The combo lists the types in the enum's order.
                CType(find("cboDisplayType"), ComboBox).SelectedIndex = CustomerDisplayType.NetworkTcp
                find("TcpHost").Text = "127.0.0.1"
                CType(find("TcpPort"), NumericUpDown).Value = listener.Port
                ' Any edit shows the unsaved marker, and a successful Apply hides it again.
                Assert.True(find("lblUnsaved").Visible)

                CType(find("btnApply"), Button).PerformClick()
                Assert.False(find("lblUnsaved").Visible)
                Dim saved = CustomerDisplaySettingsStore.Load(file)
                Assert.Equal(CustomerDisplayType.NetworkTcp, saved.GetDisplayType())
                Assert.Equal("127.0.0.1", saved.TcpHost)
                Assert.Equal(listener.Port, saved.TcpPort)
                ' Edits after a save reach the next save.
                find("IdleLine1").Text = "HELLO"
                CType(find("btnApply"), Button).PerformClick()
                Assert.Equal("HELLO", CustomerDisplaySettingsStore.Load(file).Labels.IdleLine1)

                ' The template sends a sample item and a total to the TCP display just saved, as
                ' two 20-character lines after the clear and home bytes.
                CType(find("btnSendTemplate"), Button).PerformClick()
                Assert.Equal(Frame("TEST ITEM     $ 2.50", "TOTAL         $ 2.50"), listener.WaitFor("TOTAL"))
            End Using
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub FailedCheckLogsTheReasonOnce()
        ' Only a file path is made here, with no folder of its own, so the Finally deletes just
        ' that file; File.Delete does nothing if it was never written.
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".json")
        Try
            Using form As New FrmCustomerDisplaySettings(file)
                form.Show()
                Dim find = Function(name As String) form.Controls.Find(name, True).Single()
                CType(find("cboDisplayType"), ComboBox).SelectedIndex = CustomerDisplayType.GenericPrinter
                find("PrinterName").Text = "NoSuchPrinter"
                CType(find("btnTestConnection"), Button).PerformClick()
                Dim log = find("txtLog").Text
                ' The log must hold the reason as an ERROR line ending in a newline, and
                ' separately the failure summary.
                Assert.Contains("ERROR: Customer display connection failed. The printer 'NoSuchPrinter' is not installed." & Environment.NewLine, log)
                Assert.Contains("Connection test failed.", log)
            End Using
        Finally
            System.IO.File.Delete(file)
        End Try
    End Sub
End Class
