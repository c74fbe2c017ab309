''' <summary>
''' Covers the settings store, Clone and the validator without any device attached. The two helpers
''' run the validator and keep only the field names at one severity. That lets a test compare the
''' failing fields against an ordered array, which also pins the order in which the validator
''' reports them.
''' </summary>
Public Class SettingsTests
    Private Shared Function Errors(settings As CustomerDisplaySettings) As String()
        Return CustomerDisplaySettingsValidator.Validate(settings).Where(Function(r) r.Severity = DisplayValidationSeverity.Error).Select(Function(r) r.FieldName).ToArray()
    End Function

    Private Shared Function Warnings(settings As CustomerDisplaySettings) As String()
        Return CustomerDisplaySettingsValidator.Validate(settings).Where(Function(r) r.Severity = DisplayValidationSeverity.Warning).Select(Function(r) r.FieldName).ToArray()
    End Function

    <Fact>
    Public Sub StoreSavesLoadsCreatesAndRejectsBadFiles()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' The "sub" level does not exist either, so LoadOrCreate must create missing folders as
        ' well as the file.
        Dim file = Path.Combine(folder, "sub", "display.json")
        Try
            Dim created = CustomerDisplaySettingsStore.LoadOrCreate(file, CustomerDisplayType.EscPos)
            Assert.True(IO.File.Exists(file))
            Assert.Equal(CustomerDisplayType.EscPos, created.GetDisplayType())
            Assert.True(created.Enabled)

            created.SerialPortName = "/dev/ttyUSB3"
            created.DecimalPlaces = 3
            created.Labels.TotalCaption = "SUM"
            CustomerDisplaySettingsStore.Save(file, created)
            ' Once the file exists, the type passed to LoadOrCreate is ignored and the stored
            ' EscPos comes back.
            Dim loaded = CustomerDisplaySettingsStore.LoadOrCreate(file, CustomerDisplayType.None)
            Assert.Equal(CustomerDisplayType.EscPos, loaded.GetDisplayType())
            Assert.Equal("/dev/ttyUSB3", loaded.SerialPortName)
            Assert.Equal(3, loaded.DecimalPlaces)
            Assert.Equal("SUM", loaded.Labels.TotalCaption)

            ' Blank and missing values come back filled, valid ones unchanged.
            IO.File.WriteAllText(file, "{""DisplayType"":""NetworkTcp"",""Labels"":null,""CultureName"":"""",""CharactersPerLine"":0,""DecimalPlaces"":0}")
            ' A DecimalPlaces of 0 is valid and kept. A CharactersPerLine of 0 becomes 20, the
            ' empty culture becomes en-US, and the null Labels get the default captions.
            loaded = CustomerDisplaySettingsStore.Load(file)
            Assert.Equal("TOTAL", loaded.Labels.TotalCaption)
            Assert.Equal("en-US", loaded.CultureName)
            Assert.Equal(20, loaded.CharactersPerLine)
            Assert.Equal(0, loaded.DecimalPlaces)

            IO.File.WriteAllText(file, "{ not json")
            ' A malformed file raises InvalidDataException, while Load on a missing path raises
            ' FileNotFoundException rather than creating the file.
            Assert.Throws(Of InvalidDataException)(Function() CustomerDisplaySettingsStore.Load(file))
            Assert.Throws(Of FileNotFoundException)(Function() CustomerDisplaySettingsStore.Load(Path.Combine(folder, "missing.json")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub CloneIsDeep()
        Dim original = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.SerialPole)
        ' Changing the copy's nested Labels must leave the original untouched, so Clone cannot
        ' share the Labels object.
        Dim copy = original.Clone()
        copy.Labels.IdleLine1 = "CHANGED"
        copy.SerialPortName = "COM9"
        Assert.Equal("WELCOME", original.Labels.IdleLine1)
        Assert.Equal("COM1", original.SerialPortName)
    End Sub

    <Fact>
    Public Sub ValidatorReportsErrorsOfTheChosenTypeOnly()
        ' Nothing settings yields exactly one error result instead of throwing.
        Assert.Single(CustomerDisplaySettingsValidator.Validate(Nothing), Function(r) r.Severity = DisplayValidationSeverity.Error)
        Assert.Empty(Errors(CustomerDisplaySettings.CreateDefault(CustomerDisplayType.SerialPole)))

        Dim serial = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.SerialPole)
        serial.SerialPortName = " "
        serial.BaudRate = 0
        serial.TcpHost = ""
        serial.OposDeviceName = ""
        ' The blank TcpHost and OposDeviceName go unreported for a serial pole, since only the
        ' chosen type's fields are checked; a whitespace port name counts as blank.
        Assert.Equal({"SerialPortName", "BaudRate"}, Errors(serial))

        Dim network = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.NetworkTcp)
        network.TcpPort = 70000
        ' The default host is already reported, and 70000 is past the highest TCP port, 65535.
        Assert.Equal({"TcpHost", "TcpPort"}, Errors(network))

        Dim opos = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.OposLineDisplay)
        Assert.Equal({"OposDeviceName"}, Errors(opos))

        Dim common = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.GenericPrinter)
        common.DisplayType = "Hologram"
        common.Direction = "Upwards"
        common.DecimalPlaces = -1
        common.ReconnectIntervalMs = -5
        Assert.Equal({"DisplayType", "Direction", "DecimalPlaces", "ReconnectIntervalMs"}, Errors(common))
        ' An unknown type name makes GetDisplayType return None instead of throwing.
        Assert.Equal(CustomerDisplayType.None, common.GetDisplayType())
    End Sub

    <Fact>
    Public Sub ValidatorWarnsWithoutBlocking()
        Dim settings = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.EscPos)
        Assert.Empty(Warnings(settings))
        ' Each of these only warns: an unknown culture, an empty currency symbol, and a
        ' 21-character idle line on a 20-character display.
        settings.CultureName = "xx-QQ"
        settings.CurrencySymbol = ""
        settings.Labels.IdleLine1 = New String("W"c, 21)
        Assert.Equal({"CultureName", "CurrencySymbol", "Labels"}, Warnings(settings))
        Assert.Empty(Errors(settings))

        ' The line width belongs to the two-line displays alone.
        settings.DisplayType = CustomerDisplayType.SecondScreen.ToString()
        Assert.DoesNotContain("Labels", Warnings(settings))
    End Sub
End Class
