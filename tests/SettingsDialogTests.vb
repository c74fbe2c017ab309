Imports System.Windows.Forms

Public Class SettingsDialogTests
    <Fact>
    Public Sub DialogEditsSavesAndSendsTheTemplate()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim file = Path.Combine(folder, "display.json")
        Try
            Using listener As New PoleListener(), form As New FrmCustomerDisplaySettings(file)
                form.Show()
                Dim find = Function(name As String) form.Controls.Find(name, True).Single()
                ' The combo lists the types in the enum's order.
                CType(find("cboDisplayType"), ComboBox).SelectedIndex = CustomerDisplayType.NetworkTcp
                find("TcpHost").Text = "127.0.0.1"
                CType(find("TcpPort"), NumericUpDown).Value = listener.Port
                Assert.True(find("lblUnsaved").Visible)

                CType(find("btnApply"), Button).PerformClick()
                Assert.False(find("lblUnsaved").Visible)
                Dim saved = CustomerDisplaySettingsStore.Load(file)
                Assert.Equal(CustomerDisplayType.NetworkTcp, saved.GetDisplayType())
                Assert.Equal("127.0.0.1", saved.TcpHost)
                Assert.Equal(listener.Port, saved.TcpPort)

                CType(find("btnSendTemplate"), Button).PerformClick()
                Assert.Equal(Frame("TEST ITEM     $ 2.50", "TOTAL         $ 2.50"), listener.WaitFor("TOTAL"))
            End Using
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
