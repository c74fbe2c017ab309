<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCustomerDisplaySettings
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tableRoot = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblSubtitle = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlDevice = New System.Windows.Forms.Panel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnTestConnection = New System.Windows.Forms.Button()
        Me.cboDisplayType = New System.Windows.Forms.ComboBox()
        Me.lblDisplayType = New System.Windows.Forms.Label()
        Me.pnlEditorHost = New System.Windows.Forms.Panel()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.pnlFooter = New System.Windows.Forms.Panel()
        Me.lblUnsaved = New System.Windows.Forms.Label()
        Me.btnMore = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSaveClose = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.lnkTechnicalDetails = New System.Windows.Forms.LinkLabel()
        Me.tableRoot.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.pnlDevice.SuspendLayout()
        Me.pnlFooter.SuspendLayout()
        Me.SuspendLayout()
        '
        'tableRoot
        '
        Me.tableRoot.BackColor = System.Drawing.Color.FromArgb(CType(CType(246, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.tableRoot.ColumnCount = 1
        Me.tableRoot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tableRoot.Controls.Add(Me.pnlHeader, 0, 0)
        Me.tableRoot.Controls.Add(Me.pnlDevice, 0, 1)
        Me.tableRoot.Controls.Add(Me.pnlEditorHost, 0, 2)
        Me.tableRoot.Controls.Add(Me.txtLog, 0, 3)
        Me.tableRoot.Controls.Add(Me.pnlFooter, 0, 4)
        Me.tableRoot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tableRoot.Location = New System.Drawing.Point(0, 0)
        Me.tableRoot.Name = "tableRoot"
        Me.tableRoot.RowCount = 5
        Me.tableRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 82.0!))
        Me.tableRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 104.0!))
        Me.tableRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tableRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0.0!))
        Me.tableRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 66.0!))
        Me.tableRoot.Size = New System.Drawing.Size(1110, 790)
        Me.tableRoot.TabIndex = 0
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.Color.White
        Me.pnlHeader.Controls.Add(Me.lblSubtitle)
        Me.pnlHeader.Controls.Add(Me.lblTitle)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(1110, 82)
        Me.pnlHeader.TabIndex = 0
        '
        'lblSubtitle
        '
        Me.lblSubtitle.AutoSize = True
        Me.lblSubtitle.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubtitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer))
        Me.lblSubtitle.Location = New System.Drawing.Point(29, 50)
        Me.lblSubtitle.Name = "lblSubtitle"
        Me.lblSubtitle.Size = New System.Drawing.Size(524, 17)
        Me.lblSubtitle.TabIndex = 1
        Me.lblSubtitle.Text = "Choose one display type. Only settings relevant to that device are shown below."
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.lblTitle.Location = New System.Drawing.Point(26, 13)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(316, 32)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Customer display settings"
        '
        'pnlDevice
        '
        Me.pnlDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlDevice.BackColor = System.Drawing.Color.White
        Me.pnlDevice.Controls.Add(Me.lblStatus)
        Me.pnlDevice.Controls.Add(Me.btnTestConnection)
        Me.pnlDevice.Controls.Add(Me.cboDisplayType)
        Me.pnlDevice.Controls.Add(Me.lblDisplayType)
        Me.pnlDevice.Location = New System.Drawing.Point(16, 94)
        Me.pnlDevice.Margin = New System.Windows.Forms.Padding(16, 12, 16, 8)
        Me.pnlDevice.Name = "pnlDevice"
        Me.pnlDevice.Size = New System.Drawing.Size(1078, 84)
        Me.pnlDevice.TabIndex = 1
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer))
        Me.lblStatus.Location = New System.Drawing.Point(774, 52)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(280, 20)
        Me.lblStatus.TabIndex = 3
        Me.lblStatus.Text = "● Not tested"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnTestConnection
        '
        Me.btnTestConnection.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnection.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.btnTestConnection.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTestConnection.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTestConnection.ForeColor = System.Drawing.Color.White
        Me.btnTestConnection.Location = New System.Drawing.Point(893, 15)
        Me.btnTestConnection.Name = "btnTestConnection"
        Me.btnTestConnection.Size = New System.Drawing.Size(161, 33)
        Me.btnTestConnection.TabIndex = 2
        Me.btnTestConnection.Text = "Test connection"
        Me.btnTestConnection.UseVisualStyleBackColor = False
        '
        'cboDisplayType
        '
        Me.cboDisplayType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDisplayType.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDisplayType.FormattingEnabled = True
        Me.cboDisplayType.Location = New System.Drawing.Point(166, 24)
        Me.cboDisplayType.Name = "cboDisplayType"
        Me.cboDisplayType.Size = New System.Drawing.Size(470, 25)
        Me.cboDisplayType.TabIndex = 1
        '
        'lblDisplayType
        '
        Me.lblDisplayType.AutoSize = True
        Me.lblDisplayType.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDisplayType.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(81, Byte), Integer))
        Me.lblDisplayType.Location = New System.Drawing.Point(22, 28)
        Me.lblDisplayType.Name = "lblDisplayType"
        Me.lblDisplayType.Size = New System.Drawing.Size(87, 17)
        Me.lblDisplayType.TabIndex = 0
        Me.lblDisplayType.Text = "Display type"
        '
        'pnlEditorHost
        '
        Me.pnlEditorHost.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlEditorHost.Location = New System.Drawing.Point(12, 190)
        Me.pnlEditorHost.Margin = New System.Windows.Forms.Padding(12, 4, 12, 4)
        Me.pnlEditorHost.Name = "pnlEditorHost"
        Me.pnlEditorHost.Size = New System.Drawing.Size(1086, 530)
        Me.pnlEditorHost.TabIndex = 2
        '
        'txtLog
        '
        Me.txtLog.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(39, Byte), Integer))
        Me.txtLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLog.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLog.ForeColor = System.Drawing.Color.Gainsboro
        Me.txtLog.Location = New System.Drawing.Point(12, 728)
        Me.txtLog.Margin = New System.Windows.Forms.Padding(12, 4, 12, 4)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(1086, 1)
        Me.txtLog.TabIndex = 3
        Me.txtLog.Visible = False
        '
        'pnlFooter
        '
        Me.pnlFooter.BackColor = System.Drawing.Color.White
        Me.pnlFooter.Controls.Add(Me.lblUnsaved)
        Me.pnlFooter.Controls.Add(Me.btnMore)
        Me.pnlFooter.Controls.Add(Me.btnCancel)
        Me.pnlFooter.Controls.Add(Me.btnSaveClose)
        Me.pnlFooter.Controls.Add(Me.btnApply)
        Me.pnlFooter.Controls.Add(Me.lnkTechnicalDetails)
        Me.pnlFooter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlFooter.Location = New System.Drawing.Point(0, 724)
        Me.pnlFooter.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlFooter.Name = "pnlFooter"
        Me.pnlFooter.Size = New System.Drawing.Size(1110, 66)
        Me.pnlFooter.TabIndex = 4
        '
        'lblUnsaved
        '
        Me.lblUnsaved.AutoSize = True
        Me.lblUnsaved.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUnsaved.ForeColor = System.Drawing.Color.DarkOrange
        Me.lblUnsaved.Location = New System.Drawing.Point(176, 26)
        Me.lblUnsaved.Name = "lblUnsaved"
        Me.lblUnsaved.Size = New System.Drawing.Size(93, 15)
        Me.lblUnsaved.TabIndex = 5
        Me.lblUnsaved.Text = "Unsaved changes"
        Me.lblUnsaved.Visible = False
        '
        'btnMore
        '
        Me.btnMore.Location = New System.Drawing.Point(24, 18)
        Me.btnMore.Name = "btnMore"
        Me.btnMore.Size = New System.Drawing.Size(77, 31)
        Me.btnMore.TabIndex = 0
        Me.btnMore.Text = "More ▾"
        Me.btnMore.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(760, 18)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(91, 31)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSaveClose
        '
        Me.btnSaveClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.btnSaveClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSaveClose.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveClose.ForeColor = System.Drawing.Color.White
        Me.btnSaveClose.Location = New System.Drawing.Point(957, 18)
        Me.btnSaveClose.Name = "btnSaveClose"
        Me.btnSaveClose.Size = New System.Drawing.Size(129, 31)
        Me.btnSaveClose.TabIndex = 4
        Me.btnSaveClose.Text = "Save && close"
        Me.btnSaveClose.UseVisualStyleBackColor = False
        '
        'btnApply
        '
        Me.btnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnApply.Location = New System.Drawing.Point(857, 18)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(94, 31)
        Me.btnApply.TabIndex = 3
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'lnkTechnicalDetails
        '
        Me.lnkTechnicalDetails.AutoSize = True
        Me.lnkTechnicalDetails.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkTechnicalDetails.Location = New System.Drawing.Point(110, 26)
        Me.lnkTechnicalDetails.Name = "lnkTechnicalDetails"
        Me.lnkTechnicalDetails.Size = New System.Drawing.Size(50, 15)
        Me.lnkTechnicalDetails.TabIndex = 1
        Me.lnkTechnicalDetails.TabStop = True
        Me.lnkTechnicalDetails.Text = "Details"
        '
        'FrmCustomerDisplaySettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(246, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1110, 790)
        Me.Controls.Add(Me.tableRoot)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(920, 660)
        Me.Name = "FrmCustomerDisplaySettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Customer Display Settings"
        Me.tableRoot.ResumeLayout(False)
        Me.tableRoot.PerformLayout()
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlDevice.ResumeLayout(False)
        Me.pnlDevice.PerformLayout()
        Me.pnlFooter.ResumeLayout(False)
        Me.pnlFooter.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tableRoot As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents lblSubtitle As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents pnlDevice As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnTestConnection As System.Windows.Forms.Button
    Friend WithEvents cboDisplayType As System.Windows.Forms.ComboBox
    Friend WithEvents lblDisplayType As System.Windows.Forms.Label
    Friend WithEvents pnlEditorHost As System.Windows.Forms.Panel
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents pnlFooter As System.Windows.Forms.Panel
    Friend WithEvents lblUnsaved As System.Windows.Forms.Label
    Friend WithEvents btnMore As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSaveClose As System.Windows.Forms.Button
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents lnkTechnicalDetails As System.Windows.Forms.LinkLabel
End Class
