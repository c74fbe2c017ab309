Imports System.Drawing.Printing
Imports System.IO.Ports
Imports System.Windows.Forms

''' <summary>
''' Carries the template-test values as entered. LineTotal and BillTotal are not computed from
''' quantity and price.
''' </summary>
Public Class VfdTemplateTestEventArgs
    Inherits EventArgs

    Public Sub New(productName As String, quantity As Decimal, unitPrice As Decimal, lineTotal As Decimal, billTotal As Decimal)
        _ProductName = productName
        _Quantity = quantity
        _UnitPrice = unitPrice
        _LineTotal = lineTotal
        _BillTotal = billTotal
    End Sub

    Public ReadOnly Property ProductName As String
    Public ReadOnly Property Quantity As Decimal
    Public ReadOnly Property UnitPrice As Decimal
    Public ReadOnly Property LineTotal As Decimal
    Public ReadOnly Property BillTotal As Decimal
End Class

''' <summary>
''' Shows the fields of one display type, bound to the settings object that LoadFrom was given:
''' each edit writes into that object and raises SettingsChanged. The pole displays also get a
''' template test.
''' </summary>
Public Class DisplaySettingsEditorControl
    Inherits UserControl

    ''' <summary>
    ''' Column 0 holds captions and column 1 the fields. AutoScroll lets long type layouts scroll.
    ''' </summary>
    Private ReadOnly _fields As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True, .Padding = New Padding(12)}
    ''' <summary>
    ''' Suppresses SettingsChanged while LoadFrom fills the fields.
    ''' </summary>
    Private _loading As Boolean

    Public Event SettingsChanged As EventHandler
    Public Event TestTemplateRequested As EventHandler(Of VfdTemplateTestEventArgs)
    Public Event ClearDisplayRequested As EventHandler

    Public Sub New()
        ' Captions get a fixed 220 pixels and fields take the rest of the width.
        _fields.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 220))
        _fields.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Controls.Add(_fields)
    End Sub

    Public Sub LoadFrom(settings As CustomerDisplaySettings, displayType As CustomerDisplayType)
        _loading = True
        _fields.SuspendLayout()
        Try
            ' ToList takes a snapshot, because disposing a child removes it from the Controls
            ' collection being looped over.
            For Each field In _fields.Controls.Cast(Of Control)().ToList()
                field.Dispose()
            Next
            _fields.RowStyles.Clear()
            ' AddRow places each control at RowCount, so the rebuild starts again from row 0.
            _fields.RowCount = 0

            If displayType = CustomerDisplayType.None Then
                AddRow("", New Label() With {.Text = "No customer display is used. Choose a display type above to set one up.", .AutoSize = True})
                ' Returning here still runs Finally, which resets _loading and resumes layout.
                Return
            End If

            Select Case displayType
                Case CustomerDisplayType.SerialPole, CustomerDisplayType.EscPos
                    ' An editable list of the machine's ports, so a saved port that is absent now
                    ' still shows.
                    AddText("SerialPortName", "Serial port", settings.SerialPortName, Sub(value) settings.SerialPortName = value, SerialPort.GetPortNames())
                    AddNumber("BaudRate", "Baud rate", settings.BaudRate, 1, 921600, Sub(value) settings.BaudRate = value)
                Case CustomerDisplayType.NetworkTcp
                    AddText("TcpHost", "Host", settings.TcpHost, Sub(value) settings.TcpHost = value)
                    AddNumber("TcpPort", "Port", settings.TcpPort, 1, 65535, Sub(value) settings.TcpPort = value)
                Case CustomerDisplayType.SecondScreen
                    AddNumber("ScreenIndex", "Screen number", settings.ScreenIndex, 0, 15, Sub(value) settings.ScreenIndex = value)
                Case CustomerDisplayType.OposLineDisplay
                    AddText("OposDeviceName", "OPOS logical device name", settings.OposDeviceName, Sub(value) settings.OposDeviceName = value)
                Case CustomerDisplayType.GenericPrinter
                    AddText("PrinterName", "Printer (blank: the default)", settings.PrinterName, Sub(value) settings.PrinterName = value, PrinterSettings.InstalledPrinters.Cast(Of String)())
            End Select

            AddText("CultureName", "Culture", settings.CultureName, Sub(value) settings.CultureName = value)
            AddText("CurrencyCode", "Currency code", settings.CurrencyCode, Sub(value) settings.CurrencyCode = value)
            AddText("CurrencySymbol", "Currency symbol", settings.CurrencySymbol, Sub(value) settings.CurrencySymbol = value)
            AddNumber("DecimalPlaces", "Decimal places", settings.DecimalPlaces, 0, 6, Sub(value) settings.DecimalPlaces = value)
            AddText("Direction", "Text direction", settings.Direction, Sub(value) settings.Direction = value, [Enum].GetNames(GetType(DisplayTextDirection)))
            ' Assumes Labels is not Nothing, as Load's EnsureDefaults guarantees.
            AddText("IdleLine1", "Idle line 1", settings.Labels.IdleLine1, Sub(value) settings.Labels.IdleLine1 = value)
            AddText("IdleLine2", "Idle line 2", settings.Labels.IdleLine2, Sub(value) settings.Labels.IdleLine2 = value)
            If CustomerDisplaySettings.IsLineDisplay(displayType) Then
                AddNumber("CharactersPerLine", "Characters per line", settings.CharactersPerLine, 1, 80, Sub(value) settings.CharactersPerLine = value)
            End If
            AddNumber("ReconnectIntervalMs", "Reconnect interval (ms)", settings.ReconnectIntervalMs, 0, 600000, Sub(value) settings.ReconnectIntervalMs = value)
            Dim asyncQueue As New CheckBox() With {.Name = "UseAsyncQueue", .Text = "Send commands in the background", .AutoSize = True, .Checked = settings.UseAsyncQueue}
            ' Like the other fields, it writes into the settings object given to this LoadFrom
            ' call.
            AddHandler asyncQueue.CheckedChanged, Sub() Edited(Sub() settings.UseAsyncQueue = asyncQueue.Checked)
            AddRow("", asyncQueue)

            If CustomerDisplaySettings.IsLineDisplay(displayType) Then AddTemplateTest()
        Finally
            _fields.ResumeLayout()
            _loading = False
        End Try
    End Sub

    Private Sub AddTemplateTest()
        AddRow("Template test", New Label() With {.Text = "Sends one sale frame with the settings above.", .AutoSize = True})
        Dim productName As New TextBox() With {.Name = "TemplateProductName", .Text = "TEST ITEM", .Width = 260}
        AddRow("Product name", productName)
        ' AddRow returns the control typed, so the click handler can read its Value. The defaults
        ' 2 × 1.25 match the 2.50 totals.
        Dim quantity = AddRow("Quantity", New NumericUpDown() With {.DecimalPlaces = 3, .Maximum = 100000, .Value = 2D})
        Dim unitPrice = AddRow("Unit price", New NumericUpDown() With {.DecimalPlaces = 3, .Maximum = 100000, .Value = 1.25D})
        Dim lineTotal = AddRow("Line total", New NumericUpDown() With {.DecimalPlaces = 3, .Maximum = 100000, .Value = 2.5D})
        Dim billTotal = AddRow("Bill total", New NumericUpDown() With {.DecimalPlaces = 3, .Maximum = 100000, .Value = 2.5D})

        Dim send As New Button() With {.Name = "btnSendTemplate", .Text = "Send test template", .AutoSize = True}
        Dim clear As New Button() With {.Name = "btnClearDisplay", .Text = "Clear display", .AutoSize = True}
        ' Values are read when the button is clicked, not when the row is built.
        AddHandler send.Click, Sub() RaiseEvent TestTemplateRequested(Me, New VfdTemplateTestEventArgs(productName.Text, quantity.Value, unitPrice.Value, lineTotal.Value, billTotal.Value))
        AddHandler clear.Click, Sub() RaiseEvent ClearDisplayRequested(Me, EventArgs.Empty)
        Dim buttons As New FlowLayoutPanel() With {.AutoSize = True}
        buttons.Controls.AddRange({send, clear})
        AddRow("", buttons)
    End Sub

    Private Function AddRow(Of T As Control)(caption As String, field As T) As T
        _fields.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Each row's caption label and field share the current RowCount before it is incremented.
        _fields.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, _fields.RowCount)
        _fields.Controls.Add(field, 1, _fields.RowCount)
        _fields.RowCount += 1
        Return field
    End Function

    ''' <summary>
    ''' A text box, or an editable list where choices are given.
    ''' </summary>
    Private Sub AddText(fieldName As String, caption As String, value As String, apply As Action(Of String), Optional choices As IEnumerable(Of String) = Nothing)
        Dim box As Control = New TextBox()
        ' A ComboBox in its default style stays editable, so values outside the choices can still
        ' be typed.
        If choices IsNot Nothing Then
            Dim list As New ComboBox()
            list.Items.AddRange(choices.Cast(Of Object)().ToArray())
            box = list
        End If
        box.Name = fieldName
        box.Width = 260
        ' Nothing shows as empty, but the settings keep Nothing until the box is edited.
        box.Text = If(value, "")
        AddHandler box.TextChanged, Sub() Edited(Sub() apply(box.Text))
        AddRow(caption, box)
    End Sub

    Private Sub AddNumber(fieldName As String, caption As String, value As Integer, minimum As Integer, maximum As Integer, apply As Action(Of Integer))
        ' A stored value outside the range shows clamped; the validator reports it.
        Dim box As New NumericUpDown() With {.Name = fieldName, .Minimum = minimum, .Maximum = maximum, .Width = 120, .Value = Math.Min(maximum, Math.Max(minimum, value))}
        ' DecimalPlaces is 0, so the value is whole and CInt loses nothing.
        AddHandler box.ValueChanged, Sub() Edited(Sub() apply(CInt(box.Value)))
        AddRow(caption, box)
    End Sub

    Private Sub Edited(apply As Action)
        If _loading Then Return
        ' The settings are updated before the event, so SettingsChanged listeners read the new
        ' value.
        apply()
        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
    End Sub
End Class
