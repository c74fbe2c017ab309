' A settings dialog that edits one customer display configuration as an in-form working copy,
' loaded from and saved to a JSON file path. The working copy is shared by the display-type combo,
' the hosted editor control, the presets and auto-detection; each change stops any open test
' session and marks the form dirty. Connection, template and clear tests each validate a defaulted
' clone, then open a new short-lived CustomerDisplayManager on it. Saving writes that same
' validated clone and rebinds the editor to it. The constructor must run InitializeForm before
' Load, because Load passes the loaded settings to the editor it creates.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Public Class FrmCustomerDisplaySettings
    ''' <summary>
    ''' File used for loading, saving and the caption; "Load configuration" and "Save a copy as"
    ''' change it.
    ''' </summary>
    Private _settingsPath As String
    ''' <summary>
    ''' The one live test session, if any; it is assigned only by RestartTestManager and is released
    ''' by StopManager, which unhooks its events before disposing it.
    ''' </summary>
    Private _manager As CustomerDisplayManager
    ''' <summary>
    ''' The form's own copy of the settings; ApplySettingsToUi clones what it receives, and
    ''' CurrentSettings hands out clones, so no outside object is edited in place.
    ''' </summary>
    Private _workingSettings As CustomerDisplaySettings
    Private _editor As DisplaySettingsEditorControl
    Private _moreMenu As ContextMenuStrip

    ''' <summary>
    ''' True while the UI is filled by code, so the combo's SelectedIndexChanged handler returns
    ''' early and does not mark the form dirty or stop the session.
    ''' </summary>
    Private _loading As Boolean
    Private _dirty As Boolean
    ''' <summary>
    ''' Set by Save &amp; Close and Cancel after their own checks, so FormClosing does not ask about
    ''' unsaved changes a second time.
    ''' </summary>
    Private _allowClose As Boolean

    ''' <summary>
    ''' The default file is customer-display.json in the executable's startup folder.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        InitializeForm(Path.Combine(System.Windows.Forms.Application.StartupPath, "customer-display.json"))
    End Sub

    ''' <summary>
    ''' A null, empty or whitespace path falls back to the same default file as the parameterless
    ''' constructor.
    ''' </summary>
    Public Sub New(settingsPath As String)
        InitializeComponent()
        InitializeForm(If(String.IsNullOrWhiteSpace(settingsPath),
            Path.Combine(System.Windows.Forms.Application.StartupPath, "customer-display.json"),
            settingsPath))
    End Sub

    Public ReadOnly Property SettingsPath As String
        Get
            Return _settingsPath
        End Get
    End Property

    ''' <summary>
    ''' Returns the working copy, including any unsaved edits, as a clone; before Load has run it
    ''' returns fresh default settings with no display type.
    ''' </summary>
    Public ReadOnly Property CurrentSettings As CustomerDisplaySettings
        Get
            Return If(_workingSettings Is Nothing,
                CustomerDisplaySettings.CreateDefault(CustomerDisplayType.None),
                _workingSettings.Clone())
        End Get
    End Property

    ''' <summary>
    ''' Runs from the constructor, so the editor exists and its three events are subscribed exactly
    ''' once before Load first calls LoadFrom.
    ''' </summary>
    Private Sub InitializeForm(configPath As String)
        _settingsPath = configPath

        _editor = New DisplaySettingsEditorControl() With {.Dock = DockStyle.Fill}
        AddHandler _editor.SettingsChanged, AddressOf EditorSettingsChanged
        AddHandler _editor.TestTemplateRequested, AddressOf EditorTestTemplateRequested
        AddHandler _editor.ClearDisplayRequested, AddressOf EditorClearDisplayRequested
        pnlEditorHost.Controls.Add(_editor)

        ConfigureMoreMenu()
    End Sub

    Private Sub FrmCustomerDisplaySettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set before the combo is refilled, so any selection event raised while it is filled
        ' returns early.
        _loading = True
        PopulateDisplayTypes()

        Try
            Dim settings = CustomerDisplaySettingsStore.LoadOrCreate(_settingsPath, CustomerDisplayType.None)
            ApplySettingsToUi(settings)
            AppendLog("Loaded configuration: " & _settingsPath)
        Catch ex As Exception
            ' On any load exception the form falls back to default disabled settings and stays
            ' usable; the file on disk is not touched here.
            Dim safeSettings = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.None)
            ApplySettingsToUi(safeSettings)
            AppendLog("Configuration load failed: " & ex.Message)
            MessageBox.Show(Me,
                "The configuration could not be loaded. Safe disabled settings are shown instead." & Environment.NewLine &
                Environment.NewLine & ex.Message,
                "Customer Display Settings",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        Finally
            _loading = False
        End Try

        ' Recomputes the same status ApplySettingsToUi set, so that the Load path ends with a
        ' known status even if the catch branch ran.
        If _workingSettings Is Nothing OrElse Not _workingSettings.Enabled OrElse _workingSettings.GetDisplayType() = CustomerDisplayType.None Then
            SetStatus("Display disabled", StatusKind.Neutral)
        Else
            SetStatus("Not tested", StatusKind.Neutral)
        End If
        ' Freshly loaded values must not count as unsaved changes.
        SetDirty(False)
        UpdateConfigurationCaption()
    End Sub

    Private Sub FrmCustomerDisplaySettings_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a close that did not come from Save & Close or Cancel, with unsaved edits, prompts;
        ' No is the default button, and answering it cancels the close.
        If Not _allowClose AndAlso _dirty Then
            If MessageBox.Show(Me,
                               "Discard the unsaved customer display changes?",
                               "Unsaved changes",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question,
                               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
                Return
            End If
        End If

        ' When the close goes ahead, any test session is always disposed, so the device connection
        ' is released.
        StopManager()
    End Sub

    ''' <summary>
    ''' None is added first; SelectDisplayType falls back to index 0, so an unknown type ends up
    ''' showing "No customer display".
    ''' </summary>
    Private Sub PopulateDisplayTypes()
        cboDisplayType.Items.Clear()
        cboDisplayType.Items.Add(New DisplayTypeChoice(CustomerDisplayType.None, "No customer display"))
        cboDisplayType.Items.Add(New DisplayTypeChoice(CustomerDisplayType.SerialPole, "VFD pole display — USB / Serial"))
        cboDisplayType.Items.Add(New DisplayTypeChoice(CustomerDisplayType.EscPos, "VFD pole display — ESC/POS"))
        cboDisplayType.Items.Add(New DisplayTypeChoice(CustomerDisplayType.NetworkTcp, "VFD pole display — Network TCP/IP"))
        cboDisplayType.Items.Add(New DisplayTypeChoice(CustomerDisplayType.SecondScreen, "Customer monitor — Second screen"))
        cboDisplayType.Items.Add(New DisplayTypeChoice(CustomerDisplayType.OposLineDisplay, "VFD pole display — OPOS"))
        cboDisplayType.Items.Add(New DisplayTypeChoice(CustomerDisplayType.GenericPrinter, "Printer output — diagnostics / legacy"))
    End Sub

    ''' <summary>
    ''' Normalises on entry: a disabled configuration is shown as None, and Enabled is then
    ''' recomputed from the type. Example: Enabled=False with DisplayType "EscPos" becomes
    ''' DisplayType "None", Enabled=False. It also stops the session and clears the dirty flag, so
    ''' callers that want the form dirty must set it afterwards.
    ''' </summary>
    Private Sub ApplySettingsToUi(settings As CustomerDisplaySettings)
        If settings Is Nothing Then settings = CustomerDisplaySettings.CreateDefault(CustomerDisplayType.None)
        _loading = True
        Try
            _workingSettings = settings.Clone()
            Dim selectedType = If(_workingSettings.Enabled, _workingSettings.GetDisplayType(), CustomerDisplayType.None)
            ' Runs while _loading is True, so the combo handler does not re-apply the type or mark
            ' the form dirty.
            SelectDisplayType(selectedType)
            _workingSettings.DisplayType = selectedType.ToString()
            _workingSettings.Enabled = selectedType <> CustomerDisplayType.None
            _editor.LoadFrom(_workingSettings, selectedType)
            UpdateDisplayTypePresentation(selectedType)
            StopManager()
            SetStatus(If(selectedType = CustomerDisplayType.None, "Display disabled", "Not tested"), StatusKind.Neutral)
            SetDirty(False)
        Finally
            _loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Linear search by enum value, not by position; if no item matches, the first item is selected
    ''' when the list is not empty.
    ''' </summary>
    Private Sub SelectDisplayType(displayType As CustomerDisplayType)
        For i = 0 To cboDisplayType.Items.Count - 1
            Dim choice = TryCast(cboDisplayType.Items(i), DisplayTypeChoice)
            If choice IsNot Nothing AndAlso choice.Value = displayType Then
                cboDisplayType.SelectedIndex = i
                Return
            End If
        Next

        If cboDisplayType.Items.Count > 0 Then cboDisplayType.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' A user type change edits the working copy in place and keeps all other fields, then reloads
    ''' the editor for the new type and drops the now-stale test session.
    ''' </summary>
    Private Sub cboDisplayType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDisplayType.SelectedIndexChanged
        If _loading OrElse _workingSettings Is Nothing Then Return
        Dim choice = TryCast(cboDisplayType.SelectedItem, DisplayTypeChoice)
        If choice Is Nothing Then Return

        _workingSettings.DisplayType = choice.Value.ToString()
        _workingSettings.Enabled = choice.Value <> CustomerDisplayType.None
        _editor.LoadFrom(_workingSettings, choice.Value)
        UpdateDisplayTypePresentation(choice.Value)
        StopManager()
        SetStatus(If(choice.Value = CustomerDisplayType.None, "Display disabled — settings changed", "Not tested — settings changed"), StatusKind.Neutral)
        SetDirty(True)
    End Sub

    ''' <summary>
    ''' None disables the test button; SecondScreen and GenericPrinter get their own captions; every
    ''' other type shares "Test connection".
    ''' </summary>
    Private Sub UpdateDisplayTypePresentation(displayType As CustomerDisplayType)
        Select Case displayType
            Case CustomerDisplayType.None
                btnTestConnection.Text = "Display disabled"
                btnTestConnection.Enabled = False
            Case CustomerDisplayType.SecondScreen
                btnTestConnection.Text = "Open test screen"
                btnTestConnection.Enabled = True
            Case CustomerDisplayType.GenericPrinter
                btnTestConnection.Text = "Check printer"
                btnTestConnection.Enabled = True
            Case Else
                btnTestConnection.Text = "Test connection"
                btnTestConnection.Enabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Any editor edit invalidates an earlier test result, so the open session is closed rather
    ''' than left on old settings.
    ''' </summary>
    Private Sub EditorSettingsChanged(sender As Object, e As EventArgs)
        StopManager()
        SetStatus("Not tested — settings changed", StatusKind.Neutral)
        SetDirty(True)
    End Sub

    Private Sub btnTestConnection_Click(sender As Object, e As EventArgs) Handles btnTestConnection.Click
        Dim snapshot As CustomerDisplaySettings = Nothing
        If Not TryCreateValidatedSnapshot(snapshot) Then Return
        ' Second guard for a disabled configuration; when the type is None,
        ' UpdateDisplayTypePresentation has normally disabled the button already.
        If snapshot.GetDisplayType() = CustomerDisplayType.None OrElse Not snapshot.Enabled Then
            SetStatus("Display disabled", StatusKind.Neutral)
            AppendLog("Connection test skipped because the customer display is disabled.")
            Return
        End If

        ' Success means only that the manager's Start returned True for this snapshot.
        If RestartTestManager(snapshot) Then
            SetStatus("Ready — connection opened", StatusKind.Success)
            AppendLog("Connection test succeeded for " & FriendlyDisplayType(snapshot.GetDisplayType()) & ".")
        Else
            SetStatus("Connection failed — see details", StatusKind.ErrorState)
            AppendLog("Connection test failed.")
            ShowTechnicalDetails(True)
        End If
    End Sub

    ''' <summary>
    ''' Always opens a new session from the current working copy, even if one is already open, so
    ''' the template is sent with the settings as they are now.
    ''' </summary>
    Private Sub EditorTestTemplateRequested(sender As Object, e As VfdTemplateTestEventArgs)
        Dim snapshot As CustomerDisplaySettings = Nothing
        If Not TryCreateValidatedSnapshot(snapshot) Then Return
        If Not RestartTestManager(snapshot) Then
            SetStatus("Connection failed — see details", StatusKind.ErrorState)
            ShowTechnicalDetails(True)
            Return
        End If

        _manager.ShowSaleItem(e.ProductName, e.Quantity, e.UnitPrice, e.LineTotal, e.BillTotal)
        ' The write's outcome is judged from the display's ConnectionState right after the call; a
        ' missing Display counts as success here.
        If _manager.Display IsNot Nothing AndAlso _manager.Display.ConnectionState = DisplayConnectionState.ErrorState Then
            SetStatus("Template test failed — see details", StatusKind.ErrorState)
            AppendLog("Template test failed during the physical write.")
            ShowTechnicalDetails(True)
        Else
            SetStatus("Ready — template sent", StatusKind.Success)
            AppendLog("Template test sent as one clear/home/two-line frame.")
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the template test: a new session, then one Clear call whose failure is read
    ''' from ConnectionState.
    ''' </summary>
    Private Sub EditorClearDisplayRequested(sender As Object, e As EventArgs)
        Dim snapshot As CustomerDisplaySettings = Nothing
        If Not TryCreateValidatedSnapshot(snapshot) Then Return
        If Not RestartTestManager(snapshot) Then
            SetStatus("Connection failed — see details", StatusKind.ErrorState)
            ShowTechnicalDetails(True)
            Return
        End If

        _manager.Clear()
        If _manager.Display IsNot Nothing AndAlso _manager.Display.ConnectionState = DisplayConnectionState.ErrorState Then
            SetStatus("Clear failed — see details", StatusKind.ErrorState)
            AppendLog("Clear-and-home command failed during the physical write.")
            ShowTechnicalDetails(True)
        Else
            SetStatus("Ready — display cleared", StatusKind.Success)
            AppendLog("Clear-and-home command sent.")
        End If
    End Sub

    ''' <summary>
    ''' Validates a defaulted clone, so EnsureDefaults never alters the working copy. Warnings are
    ''' only logged; any error blocks the caller. Example: errors "A" and "B" give a box listing "•
    ''' A" and "• B" and the log line "Validation failed: A | B". With no working copy it returns
    ''' False and leaves snapshot as Nothing.
    ''' </summary>
    Private Function TryCreateValidatedSnapshot(ByRef snapshot As CustomerDisplaySettings) As Boolean
        If _workingSettings Is Nothing Then Return False

        snapshot = _workingSettings.Clone()
        snapshot.EnsureDefaults()
        Dim results = CustomerDisplaySettingsValidator.Validate(snapshot)
        Dim errors = results.Where(Function(item) item.Severity = DisplayValidationSeverity.Error).ToList()
        Dim warnings = results.Where(Function(item) item.Severity = DisplayValidationSeverity.Warning).ToList()

        For Each warning In warnings
            AppendLog("WARNING " & warning.FieldName & ": " & warning.Message)
        Next

        If errors.Count = 0 Then Return True

        Dim message = String.Join(Environment.NewLine, errors.Select(Function(item) "• " & item.Message))
        AppendLog("Validation failed: " & String.Join(" | ", errors.Select(Function(item) item.Message)))
        SetStatus("Settings need attention", StatusKind.ErrorState)
        MessageBox.Show(Me,
                        "Please correct these settings:" & Environment.NewLine & Environment.NewLine & message,
                        "Customer Display Settings",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
        Return False
    End Function

    ''' <summary>
    ''' Stops any previous session first, so at most one manager is open. Handlers are attached
    ''' before Start, so events raised while starting are reported. If Start returns False or
    ''' throws, _manager stays assigned until the next StopManager; if the constructor throws, it
    ''' stays Nothing.
    ''' </summary>
    Private Function RestartTestManager(settings As CustomerDisplaySettings) As Boolean
        StopManager()
        Cursor = Cursors.WaitCursor
        Try
            Dim sessionSettings = settings.Clone()
            ' UseAsyncQueue is turned off only on this session's own clone; the caller's snapshot
            ' and the working copy keep their value.
            sessionSettings.UseAsyncQueue = False
            _manager = New CustomerDisplayManager(sessionSettings)
            AddHandler _manager.ErrorOccurred, AddressOf ManagerErrorOccurred
            AddHandler _manager.StateChanged, AddressOf ManagerStateChanged
            Return _manager.Start()
        Catch ex As Exception
            AppendLog("Test failed: " & ex.Message)
            Return False
        Finally
            Cursor = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Safe to call repeatedly; handlers are removed before Dispose, so events raised while
    ''' disposing never reach the form.
    ''' </summary>
    Private Sub StopManager()
        If _manager IsNot Nothing Then
            RemoveHandler _manager.ErrorOccurred, AddressOf ManagerErrorOccurred
            RemoveHandler _manager.StateChanged, AddressOf ManagerStateChanged
            _manager.Dispose()
            _manager = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Manager events may arrive off the UI thread; BeginInvoke re-posts the call asynchronously to
    ''' the UI thread before any control is touched.
    ''' </summary>
    Private Sub ManagerErrorOccurred(sender As Object, e As DisplayErrorEventArgs)
        If InvokeRequired Then
            BeginInvoke(New EventHandler(Of DisplayErrorEventArgs)(AddressOf ManagerErrorOccurred), sender, e)
            Return
        End If
        ' The exception text, when present, is appended after a single space.
        Dim details = If(e.Exception Is Nothing, "", " " & e.Exception.Message)
        AppendLog("ERROR: " & e.Message & details)
        SetStatus("Display error — see details", StatusKind.ErrorState)
    End Sub

    Private Sub ManagerStateChanged(sender As Object, e As DisplayStateChangedEventArgs)
        If InvokeRequired Then
            BeginInvoke(New EventHandler(Of DisplayStateChangedEventArgs)(AddressOf ManagerStateChanged), sender, e)
            Return
        End If
        AppendLog("State: " & e.PreviousState.ToString() & " → " & e.CurrentState.ToString())
        ' States not listed here leave the status label unchanged.
        Select Case e.CurrentState
            Case DisplayConnectionState.Connected
                SetStatus("Ready", StatusKind.Success)
            Case DisplayConnectionState.Connecting, DisplayConnectionState.Retrying
                SetStatus("Connecting…", StatusKind.Working)
            Case DisplayConnectionState.ErrorState
                SetStatus("Display error — retry enabled", StatusKind.ErrorState)
            Case DisplayConnectionState.Disconnected
                SetStatus("Disconnected", StatusKind.Neutral)
        End Select
    End Sub

    ''' <summary>
    ''' Saves but keeps the form open; the test session, if any, stays running.
    ''' </summary>
    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        TrySaveSettings()
    End Sub

    Private Sub btnSaveClose_Click(sender As Object, e As EventArgs) Handles btnSaveClose.Click
        If TrySaveSettings() Then
            ' Set before Close so FormClosing skips the unsaved-changes prompt.
            _allowClose = True
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes the validated, defaulted snapshot, not the raw working copy, to the current
    ''' _settingsPath; an open test session is not stopped.
    ''' </summary>
    Private Function TrySaveSettings() As Boolean
        Dim snapshot As CustomerDisplaySettings = Nothing
        If Not TryCreateValidatedSnapshot(snapshot) Then Return False

        Try
            CustomerDisplaySettingsStore.Save(_settingsPath, snapshot)
            ' The saved, defaulted snapshot becomes the working copy, and the editor is bound to
            ' it, so the editor state matches the file and later edits reach the next save.
            _workingSettings = snapshot.Clone()
            _editor.LoadFrom(_workingSettings, _workingSettings.GetDisplayType())
            SetDirty(False)
            UpdateConfigurationCaption()
            AppendLog("Saved configuration: " & _settingsPath)
            SetStatus("Saved", StatusKind.Success)
            Return True
        Catch ex As Exception
            ' On failure the working copy and the dirty flag keep their previous values.
            AppendLog("Save failed: " & ex.Message)
            SetStatus("Save failed", StatusKind.ErrorState)
            MessageBox.Show(Me, ex.Message, "Customer Display Settings", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Asks only when there are unsaved edits; No keeps the form open without changing
        ' anything.
        If _dirty Then
            If MessageBox.Show(Me,
                               "Discard the unsaved customer display changes?",
                               "Unsaved changes",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question,
                               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return
            End If
        End If

        _allowClose = True
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub lnkTechnicalDetails_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkTechnicalDetails.LinkClicked
        ' Toggles the log on the visibility it has right now.
        ShowTechnicalDetails(Not txtLog.Visible)
    End Sub

    Private Sub ShowTechnicalDetails(showDetails As Boolean)
        txtLog.Visible = showDetails
        ' Row 3 of tableRoot is the one resized: 150 when the log is shown, 0 when it is hidden.
        tableRoot.RowStyles(3).Height = If(showDetails, 150, 0)
        lnkTechnicalDetails.Text = If(showDetails, "Hide details", "Details")
    End Sub

    ''' <summary>
    ''' Built once from InitializeForm; each item wires a click handler by AddressOf.
    ''' </summary>
    Private Sub ConfigureMoreMenu()
        _moreMenu = New ContextMenuStrip()
        _moreMenu.Items.Add("Load configuration…", Nothing, AddressOf LoadConfigurationMenuClick)
        _moreMenu.Items.Add("Save a copy as…", Nothing, AddressOf SaveAsMenuClick)
        _moreMenu.Items.Add(New ToolStripSeparator())
        _moreMenu.Items.Add("Find customer displays…", Nothing, AddressOf AutoDetectMenuClick)
        _moreMenu.Items.Add(New ToolStripSeparator())
        _moreMenu.Items.Add("Apply Bahrain BHD preset", Nothing, AddressOf BahrainPresetMenuClick)
        _moreMenu.Items.Add("Apply Saudi Arabic SAR preset", Nothing, AddressOf SaudiPresetMenuClick)
    End Sub

    Private Sub btnMore_Click(sender As Object, e As EventArgs) Handles btnMore.Click
        ' Opens the menu directly under the button, at its left edge.
        _moreMenu.Show(btnMore, New Point(0, btnMore.Height))
    End Sub

    ''' <summary>
    ''' _settingsPath changes only after the Load call succeeds, so a failed load keeps the old file
    ''' and settings. On success, ApplySettingsToUi replaces any unsaved edits without a prompt and
    ''' clears the dirty flag.
    ''' </summary>
    Private Sub LoadConfigurationMenuClick(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {
            .Filter = "JSON configuration (*.json)|*.json|All files (*.*)|*.*",
            .FileName = Path.GetFileName(_settingsPath)
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim settings = CustomerDisplaySettingsStore.Load(dialog.FileName)
                _settingsPath = dialog.FileName
                ApplySettingsToUi(settings)
                UpdateConfigurationCaption()
                AppendLog("Loaded configuration: " & _settingsPath)
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Customer Display Settings", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub SaveAsMenuClick(sender As Object, e As EventArgs)
        Using dialog As New SaveFileDialog() With {
            .Filter = "JSON configuration (*.json)|*.json|All files (*.*)|*.*",
            .FileName = Path.GetFileName(_settingsPath)
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim oldPath = _settingsPath
            ' TrySaveSettings writes to _settingsPath, so the new path is set first and restored
            ' if the save fails; on success the form keeps targeting the new file.
            _settingsPath = dialog.FileName
            If Not TrySaveSettings() Then _settingsPath = oldPath
        End Using
    End Sub

    ''' <summary>
    ''' Serial ports are always tried; the network probe runs only when the current type is
    ''' NetworkTcp. The detector receives a clone of the working copy.
    ''' </summary>
    Private Sub AutoDetectMenuClick(sender As Object, e As EventArgs)
        If _workingSettings Is Nothing Then Return
        Cursor = Cursors.WaitCursor
        Try
            Dim options As New CustomerDisplayDetectionOptions() With {
                .TryOpenSerialPorts = True,
                .ProbeNetwork = _workingSettings.GetDisplayType() = CustomerDisplayType.NetworkTcp
            }
            Dim results = CustomerDisplayAutoDetector.DetectAll(_workingSettings.Clone(), options)
            Dim selected = ShowDetectionChooser(results)
            If selected Is Nothing OrElse selected.Settings Is Nothing Then Return
            ' ApplySettingsToUi clears the dirty flag, so it is set again afterwards; the detected
            ' settings have not been saved yet.
            ApplySettingsToUi(selected.Settings)
            SetDirty(True)
            AppendLog("Detection candidate selected: " & selected.ToString())
        Catch ex As Exception
            AppendLog("Detection failed: " & ex.Message)
            MessageBox.Show(Me, ex.Message, "Find customer displays", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Builds a modal chooser on the fly and returns the selected candidate on OK, otherwise
    ''' Nothing. Items show their ToString text. "Use selected" is enabled only for a candidate
    ''' whose IsAvailable is True; with no results the list is empty and only Cancel helps.
    ''' </summary>
    Private Function ShowDetectionChooser(results As IList(Of CustomerDisplayDetectionResult)) As CustomerDisplayDetectionResult
        Using chooserForm As New Form()
            chooserForm.Text = "Find customer displays"
            chooserForm.StartPosition = FormStartPosition.CenterParent
            chooserForm.Size = New Size(760, 430)
            chooserForm.MinimumSize = New Size(620, 360)
            chooserForm.Font = New Font("Segoe UI", 9.0F)

            Dim table As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 4,
                .Padding = New Padding(14)
            }
            table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            table.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            table.RowStyles.Add(New RowStyle(SizeType.AutoSize))

            Dim heading As New Label() With {.Text = "Select a candidate. A COM port is only marked available when it can actually be opened; hardware identity may still require a test message.", .AutoSize = True, .MaximumSize = New Size(700, 0), .Margin = New Padding(0, 0, 0, 10)}
            Dim candidateList As New ListBox() With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}
            For Each item In results
                candidateList.Items.Add(item)
            Next
            If candidateList.Items.Count > 0 Then candidateList.SelectedIndex = 0

            Dim useSelectedButton As New Button() With {.Text = "Use selected", .DialogResult = DialogResult.OK, .AutoSize = True, .Enabled = False}
            Dim messageLabel As New Label() With {.AutoSize = True, .MaximumSize = New Size(700, 0), .Margin = New Padding(0, 10, 0, 10)}
            AddHandler candidateList.SelectedIndexChanged, Sub()
                                                               Dim selected = TryCast(candidateList.SelectedItem, CustomerDisplayDetectionResult)
                                                               messageLabel.Text = If(selected Is Nothing, "", selected.Message & If(String.IsNullOrWhiteSpace(selected.ErrorMessage), "", Environment.NewLine & selected.ErrorMessage))
                                                               useSelectedButton.Enabled = selected IsNot Nothing AndAlso selected.IsAvailable
                                                           End Sub
            ' SelectedIndex was set to 0 before the SelectedIndexChanged handler was attached, so
            ' the first item's message and button state are filled in here by hand.
            If candidateList.Items.Count > 0 Then
                Dim firstItem = CType(candidateList.Items(0), CustomerDisplayDetectionResult)
                messageLabel.Text = firstItem.Message & If(String.IsNullOrWhiteSpace(firstItem.ErrorMessage), "", Environment.NewLine & firstItem.ErrorMessage)
                useSelectedButton.Enabled = firstItem.IsAvailable
            End If

            Dim buttonPanel As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill}
            Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
            buttonPanel.Controls.Add(useSelectedButton)
            buttonPanel.Controls.Add(cancel)
            table.Controls.Add(heading, 0, 0)
            table.Controls.Add(candidateList, 0, 1)
            table.Controls.Add(messageLabel, 0, 2)
            table.Controls.Add(buttonPanel, 0, 3)
            chooserForm.Controls.Add(table)
            chooserForm.AcceptButton = useSelectedButton
            chooserForm.CancelButton = cancel

            If chooserForm.ShowDialog(Me) = DialogResult.OK Then Return TryCast(candidateList.SelectedItem, CustomerDisplayDetectionResult)
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Changes only the culture, currency, decimals, direction and idle lines, keeping the device
    ''' settings; Bahrain uses three decimal places, left to right. Unlike editor edits, it does not
    ''' stop an open test session.
    ''' </summary>
    Private Sub BahrainPresetMenuClick(sender As Object, e As EventArgs)
        If _workingSettings Is Nothing Then Return
        _workingSettings.CultureName = "en-BH"
        _workingSettings.CurrencyCode = "BHD"
        _workingSettings.CurrencySymbol = "BD"
        _workingSettings.DecimalPlaces = 3
        _workingSettings.Direction = DisplayTextDirection.LeftToRight.ToString()
        _workingSettings.Labels.IdleLine1 = "WELCOME"
        _workingSettings.Labels.IdleLine2 = "THANK YOU"
        _editor.LoadFrom(_workingSettings, _workingSettings.GetDisplayType())
        SetDirty(True)
        SetStatus("Bahrain preset applied — not saved", StatusKind.Neutral)
    End Sub

    ''' <summary>
    ''' Same fields as the Bahrain preset, but with two decimal places and right-to-left text;
    ''' device settings and any open test session are kept.
    ''' </summary>
    Private Sub SaudiPresetMenuClick(sender As Object, e As EventArgs)
        If _workingSettings Is Nothing Then Return
        _workingSettings.CultureName = "ar-SA"
        _workingSettings.CurrencyCode = "SAR"
        _workingSettings.CurrencySymbol = "ر.س"
        _workingSettings.DecimalPlaces = 2
        _workingSettings.Direction = DisplayTextDirection.RightToLeft.ToString()
        _workingSettings.Labels.IdleLine1 = "أهلا وسهلا"
        _workingSettings.Labels.IdleLine2 = "شكرا لزيارتكم"
        _editor.LoadFrom(_workingSettings, _workingSettings.GetDisplayType())
        SetDirty(True)
        SetStatus("Saudi Arabic preset applied — not saved", StatusKind.Neutral)
    End Sub

    ''' <summary>
    ''' Keeps the flag and the "unsaved" label in step; both close paths read _dirty.
    ''' </summary>
    Private Sub SetDirty(value As Boolean)
        _dirty = value
        lblUnsaved.Visible = value
    End Sub

    ''' <summary>
    ''' Only the file name is shown, not the folder.
    ''' </summary>
    Private Sub UpdateConfigurationCaption()
        Dim fileName = Path.GetFileName(_settingsPath)
        lblSubtitle.Text = "Choose one display type. Only settings relevant to that device are shown.  Configuration: " & fileName
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread, then prefixes a 24-hour invariant-culture time, e.g. "14:05:09
    ''' Saved configuration: …".
    ''' </summary>
    Private Sub AppendLog(message As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf AppendLog), message)
            Return
        End If
        txtLog.AppendText(DateTime.Now.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "  " & message & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Chooses the status label colour in SetStatus; any value not matched there gets the grey
    ''' Neutral colour.
    ''' </summary>
    Private Enum StatusKind
        Neutral
        Working
        Success
        ErrorState
    End Enum

    ''' <summary>
    ''' Callable from any thread; the call is re-posted to the UI thread before the label is
    ''' touched.
    ''' </summary>
    Private Sub SetStatus(message As String, kind As StatusKind)
        If InvokeRequired Then
            BeginInvoke(New Action(Of String, StatusKind)(AddressOf SetStatus), message, kind)
            Return
        End If

        lblStatus.Text = "● " & message
        Select Case kind
            Case StatusKind.Success
                lblStatus.ForeColor = Color.FromArgb(0, 128, 96)
            Case StatusKind.Working
                lblStatus.ForeColor = Color.FromArgb(37, 99, 235)
            Case StatusKind.ErrorState
                lblStatus.ForeColor = Color.FromArgb(185, 28, 28)
            Case Else
                lblStatus.ForeColor = Color.FromArgb(75, 85, 99)
        End Select
    End Sub

    ''' <summary>
    ''' Short name used in the log after a successful connection test; None and any unlisted value
    ''' give "no display".
    ''' </summary>
    Private Shared Function FriendlyDisplayType(displayType As CustomerDisplayType) As String
        Select Case displayType
            Case CustomerDisplayType.SerialPole : Return "USB / Serial VFD"
            Case CustomerDisplayType.EscPos : Return "ESC/POS VFD"
            Case CustomerDisplayType.NetworkTcp : Return "Network VFD"
            Case CustomerDisplayType.SecondScreen : Return "customer monitor"
            Case CustomerDisplayType.OposLineDisplay : Return "OPOS line display"
            Case CustomerDisplayType.GenericPrinter : Return "printer output"
            Case Else : Return "no display"
        End Select
    End Function

    ''' <summary>
    ''' Combo item that pairs an enum value with its caption; ToString returns the caption for
    ''' display, while the code compares Value.
    ''' </summary>
    Private NotInheritable Class DisplayTypeChoice
        Public Sub New(choiceValue As CustomerDisplayType, choiceText As String)
            Me.Value = choiceValue
            Me.Text = choiceText
        End Sub

        Public ReadOnly Property Value As CustomerDisplayType
        Public ReadOnly Property Text As String

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class
End Class
