Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.progressBar = New System.Windows.Forms.ProgressBar()
        Me.UserSettingsBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblStats = New System.Windows.Forms.Label()
        Me.btnView = New System.Windows.Forms.Button()
        Me.lstLogFiles = New System.Windows.Forms.ListView()
        Me.colDate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colStartTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colFileName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colFirmwareVersion = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDataLines = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colImportDate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnSummaryReport = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AltitudeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FeetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MetersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TemperatureToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CelsiusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FahrenheitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SpeedUnitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.KmHMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MilesHMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.KnotsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InternalMapMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GoogleEarthProMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BackupDBI3ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BackupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestoreToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddLogFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenDataFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewHelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RegisterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExpiredToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Expired1ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ResetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RefreshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CleanDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.GroupBoxDevice = New System.Windows.Forms.GroupBox()
        Me.cboDeviceSelect = New System.Windows.Forms.ComboBox()
        Me.lblFirmwareVersion = New System.Windows.Forms.Label()
        Me.lblSerialNumber = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblSummaryReportLoading = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.UserSettingsBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.GroupBoxDevice.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblStatus)
        Me.GroupBox1.Controls.Add(Me.progressBar)
        Me.GroupBox1.Location = New System.Drawing.Point(344, 467)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(444, 78)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Processing"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(5, 22)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(39, 15)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "Ready"
        '
        'progressBar
        '
        Me.progressBar.Location = New System.Drawing.Point(5, 42)
        Me.progressBar.Name = "progressBar"
        Me.progressBar.Size = New System.Drawing.Size(426, 23)
        Me.progressBar.TabIndex = 0
        '
        'UserSettingsBindingSource
        '
        Me.UserSettingsBindingSource.DataSource = GetType(UserSettings)
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.lblStats)
        Me.GroupBox3.Controls.Add(Me.btnView)
        Me.GroupBox3.Controls.Add(Me.lstLogFiles)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 113)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(776, 348)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Imported Log Files"
        '
        'lblStats
        '
        Me.lblStats.AutoSize = True
        Me.lblStats.Location = New System.Drawing.Point(6, 25)
        Me.lblStats.Name = "lblStats"
        Me.lblStats.Size = New System.Drawing.Size(35, 15)
        Me.lblStats.TabIndex = 2
        Me.lblStats.Text = "Stats:"
        '
        'btnView
        '
        Me.btnView.Location = New System.Drawing.Point(609, 21)
        Me.btnView.Name = "btnView"
        Me.btnView.Size = New System.Drawing.Size(161, 23)
        Me.btnView.TabIndex = 2
        Me.btnView.Text = "View"
        Me.btnView.UseVisualStyleBackColor = True
        '
        'lstLogFiles
        '
        Me.lstLogFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colDate, Me.colStartTime, Me.colFileName, Me.colFirmwareVersion, Me.colDataLines})
        Me.lstLogFiles.FullRowSelect = True
        Me.lstLogFiles.GridLines = True
        Me.lstLogFiles.Location = New System.Drawing.Point(6, 51)
        Me.lstLogFiles.Name = "lstLogFiles"
        Me.lstLogFiles.Size = New System.Drawing.Size(764, 291)
        Me.lstLogFiles.TabIndex = 0
        Me.lstLogFiles.UseCompatibleStateImageBehavior = False
        Me.lstLogFiles.View = System.Windows.Forms.View.Details
        '
        'colDate
        '
        Me.colDate.Text = "Date"
        Me.colDate.Width = 100
        '
        'colStartTime
        '
        Me.colStartTime.Text = "Start Time"
        Me.colStartTime.Width = 100
        '
        'colFileName
        '
        Me.colFileName.Text = "File Name"
        Me.colFileName.Width = 300
        '
        'colFirmwareVersion
        '
        Me.colFirmwareVersion.Text = "Firmware"
        Me.colFirmwareVersion.Width = 100
        '
        'colDataLines
        '
        Me.colDataLines.Text = "Data Lines"
        Me.colDataLines.Width = 100
        '
        'colImportDate
        '
        Me.colImportDate.Text = "Import Date"
        Me.colImportDate.Width = 100
        '
        'btnSummaryReport
        '
        Me.btnSummaryReport.Location = New System.Drawing.Point(114, 473)
        Me.btnSummaryReport.Name = "btnSummaryReport"
        Me.btnSummaryReport.Size = New System.Drawing.Size(161, 23)
        Me.btnSummaryReport.TabIndex = 3
        Me.btnSummaryReport.Text = "Summary Report"
        Me.btnSummaryReport.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SettingsToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem, Me.TestingToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(803, 24)
        Me.MenuStrip1.TabIndex = 3
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AltitudeToolStripMenuItem, Me.TemperatureToolStripMenuItem, Me.SpeedUnitToolStripMenuItem, Me.MapViewToolStripMenuItem})
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'AltitudeToolStripMenuItem
        '
        Me.AltitudeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FeetToolStripMenuItem, Me.MetersToolStripMenuItem})
        Me.AltitudeToolStripMenuItem.Name = "AltitudeToolStripMenuItem"
        Me.AltitudeToolStripMenuItem.Size = New System.Drawing.Size(140, 22)
        Me.AltitudeToolStripMenuItem.Text = "Altitude"
        '
        'FeetToolStripMenuItem
        '
        Me.FeetToolStripMenuItem.Checked = True
        Me.FeetToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.FeetToolStripMenuItem.Name = "FeetToolStripMenuItem"
        Me.FeetToolStripMenuItem.Size = New System.Drawing.Size(110, 22)
        Me.FeetToolStripMenuItem.Text = "Feet"
        '
        'MetersToolStripMenuItem
        '
        Me.MetersToolStripMenuItem.Name = "MetersToolStripMenuItem"
        Me.MetersToolStripMenuItem.Size = New System.Drawing.Size(110, 22)
        Me.MetersToolStripMenuItem.Text = "Meters"
        '
        'TemperatureToolStripMenuItem
        '
        Me.TemperatureToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CelsiusToolStripMenuItem, Me.FahrenheitToolStripMenuItem})
        Me.TemperatureToolStripMenuItem.Name = "TemperatureToolStripMenuItem"
        Me.TemperatureToolStripMenuItem.Size = New System.Drawing.Size(140, 22)
        Me.TemperatureToolStripMenuItem.Text = "Temperature"
        '
        'CelsiusToolStripMenuItem
        '
        Me.CelsiusToolStripMenuItem.Checked = True
        Me.CelsiusToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CelsiusToolStripMenuItem.Name = "CelsiusToolStripMenuItem"
        Me.CelsiusToolStripMenuItem.Size = New System.Drawing.Size(130, 22)
        Me.CelsiusToolStripMenuItem.Text = "Celsius"
        '
        'FahrenheitToolStripMenuItem
        '
        Me.FahrenheitToolStripMenuItem.Name = "FahrenheitToolStripMenuItem"
        Me.FahrenheitToolStripMenuItem.Size = New System.Drawing.Size(130, 22)
        Me.FahrenheitToolStripMenuItem.Text = "Fahrenheit"
        '
        'SpeedUnitToolStripMenuItem
        '
        Me.SpeedUnitToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.KmHMenuItem, Me.MilesHMenuItem, Me.KnotsMenuItem})
        Me.SpeedUnitToolStripMenuItem.Name = "SpeedUnitToolStripMenuItem"
        Me.SpeedUnitToolStripMenuItem.Size = New System.Drawing.Size(140, 22)
        Me.SpeedUnitToolStripMenuItem.Text = "Speed Unit"
        '
        'KmHMenuItem
        '
        Me.KmHMenuItem.Name = "KmHMenuItem"
        Me.KmHMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.KmHMenuItem.Text = "Km/h"
        '
        'MilesHMenuItem
        '
        Me.MilesHMenuItem.Name = "MilesHMenuItem"
        Me.MilesHMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.MilesHMenuItem.Text = "Miles/h"
        '
        'KnotsMenuItem
        '
        Me.KnotsMenuItem.Name = "KnotsMenuItem"
        Me.KnotsMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.KnotsMenuItem.Text = "Knots"
        '
        'MapViewToolStripMenuItem
        '
        Me.MapViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InternalMapMenuItem, Me.GoogleEarthProMenuItem})
        Me.MapViewToolStripMenuItem.Name = "MapViewToolStripMenuItem"
        Me.MapViewToolStripMenuItem.Size = New System.Drawing.Size(140, 22)
        Me.MapViewToolStripMenuItem.Text = "Map View"
        '
        'InternalMapMenuItem
        '
        Me.InternalMapMenuItem.Checked = True
        Me.InternalMapMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.InternalMapMenuItem.Name = "InternalMapMenuItem"
        Me.InternalMapMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.InternalMapMenuItem.Text = "Internal"
        '
        'GoogleEarthProMenuItem
        '
        Me.GoogleEarthProMenuItem.Name = "GoogleEarthProMenuItem"
        Me.GoogleEarthProMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.GoogleEarthProMenuItem.Text = "Google Earth Pro"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BackupDBI3ToolStripMenuItem, Me.BackupToolStripMenuItem, Me.RestoreToolStripMenuItem, Me.AddLogFilesToolStripMenuItem, Me.OpenDataFolderToolStripMenuItem, Me.ClearToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(46, 20)
        Me.ToolsToolStripMenuItem.Text = "Tools"
        '
        'BackupDBI3ToolStripMenuItem
        '
        Me.BackupDBI3ToolStripMenuItem.Name = "BackupDBI3ToolStripMenuItem"
        Me.BackupDBI3ToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.BackupDBI3ToolStripMenuItem.Text = "Download DBI3"
        '
        'BackupToolStripMenuItem
        '
        Me.BackupToolStripMenuItem.Name = "BackupToolStripMenuItem"
        Me.BackupToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.BackupToolStripMenuItem.Text = "Backup"
        '
        'RestoreToolStripMenuItem
        '
        Me.RestoreToolStripMenuItem.Name = "RestoreToolStripMenuItem"
        Me.RestoreToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.RestoreToolStripMenuItem.Text = "Restore"
        '
        'AddLogFilesToolStripMenuItem
        '
        Me.AddLogFilesToolStripMenuItem.Name = "AddLogFilesToolStripMenuItem"
        Me.AddLogFilesToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.AddLogFilesToolStripMenuItem.Text = "Add Log Files"
        '
        'OpenDataFolderToolStripMenuItem
        '
        Me.OpenDataFolderToolStripMenuItem.Name = "OpenDataFolderToolStripMenuItem"
        Me.OpenDataFolderToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.OpenDataFolderToolStripMenuItem.Text = "Open Data Folder"
        '
        'ClearToolStripMenuItem
        '
        Me.ClearToolStripMenuItem.Name = "ClearToolStripMenuItem"
        Me.ClearToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.ClearToolStripMenuItem.Text = "Clear Database"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ViewHelpToolStripMenuItem, Me.RegisterToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'ViewHelpToolStripMenuItem
        '
        Me.ViewHelpToolStripMenuItem.Name = "ViewHelpToolStripMenuItem"
        Me.ViewHelpToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.ViewHelpToolStripMenuItem.Text = "Help File"
        '
        'RegisterToolStripMenuItem
        '
        Me.RegisterToolStripMenuItem.Name = "RegisterToolStripMenuItem"
        Me.RegisterToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.RegisterToolStripMenuItem.Text = "Register"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'TestingToolStripMenuItem
        '
        Me.TestingToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExpiredToolStripMenuItem, Me.Expired1ToolStripMenuItem, Me.ResetToolStripMenuItem})
        Me.TestingToolStripMenuItem.Name = "TestingToolStripMenuItem"
        Me.TestingToolStripMenuItem.Size = New System.Drawing.Size(56, 20)
        Me.TestingToolStripMenuItem.Text = "Testing"
        Me.TestingToolStripMenuItem.Visible = False
        '
        'ExpiredToolStripMenuItem
        '
        Me.ExpiredToolStripMenuItem.Name = "ExpiredToolStripMenuItem"
        Me.ExpiredToolStripMenuItem.Size = New System.Drawing.Size(127, 22)
        Me.ExpiredToolStripMenuItem.Text = "Expired"
        '
        'Expired1ToolStripMenuItem
        '
        Me.Expired1ToolStripMenuItem.Name = "Expired1ToolStripMenuItem"
        Me.Expired1ToolStripMenuItem.Size = New System.Drawing.Size(127, 22)
        Me.Expired1ToolStripMenuItem.Text = "Expired -1"
        '
        'ResetToolStripMenuItem
        '
        Me.ResetToolStripMenuItem.Name = "ResetToolStripMenuItem"
        Me.ResetToolStripMenuItem.Size = New System.Drawing.Size(127, 22)
        Me.ResetToolStripMenuItem.Text = "Reset"
        '
        'RefreshToolStripMenuItem
        '
        Me.RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        Me.RefreshToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.RefreshToolStripMenuItem.Text = "Refresh"
        Me.RefreshToolStripMenuItem.Visible = False
        '
        'CleanDataToolStripMenuItem
        '
        Me.CleanDataToolStripMenuItem.Name = "CleanDataToolStripMenuItem"
        Me.CleanDataToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.CleanDataToolStripMenuItem.Text = "Clean Data"
        Me.CleanDataToolStripMenuItem.Visible = False
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.Button1.BackgroundImage = CType(resources.GetObject("Button1.BackgroundImage"), System.Drawing.Image)
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button1.Location = New System.Drawing.Point(12, 473)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(84, 72)
        Me.Button1.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.Button1, "Download from DBI3")
        Me.Button1.UseVisualStyleBackColor = False
        '
        'GroupBoxDevice
        '
        Me.GroupBoxDevice.Controls.Add(Me.cboDeviceSelect)
        Me.GroupBoxDevice.Controls.Add(Me.lblFirmwareVersion)
        Me.GroupBoxDevice.Controls.Add(Me.lblSerialNumber)
        Me.GroupBoxDevice.Controls.Add(Me.Label3)
        Me.GroupBoxDevice.Controls.Add(Me.Label2)
        Me.GroupBoxDevice.Location = New System.Drawing.Point(12, 27)
        Me.GroupBoxDevice.Name = "GroupBoxDevice"
        Me.GroupBoxDevice.Size = New System.Drawing.Size(776, 80)
        Me.GroupBoxDevice.TabIndex = 3
        Me.GroupBoxDevice.TabStop = False
        Me.GroupBoxDevice.Text = "Current Device"
        '
        'cboDeviceSelect
        '
        Me.cboDeviceSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDeviceSelect.FormattingEnabled = True
        Me.cboDeviceSelect.Location = New System.Drawing.Point(609, 33)
        Me.cboDeviceSelect.Name = "cboDeviceSelect"
        Me.cboDeviceSelect.Size = New System.Drawing.Size(161, 23)
        Me.cboDeviceSelect.TabIndex = 4
        '
        'lblFirmwareVersion
        '
        Me.lblFirmwareVersion.AutoSize = True
        Me.lblFirmwareVersion.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblFirmwareVersion.Location = New System.Drawing.Point(115, 50)
        Me.lblFirmwareVersion.Name = "lblFirmwareVersion"
        Me.lblFirmwareVersion.Size = New System.Drawing.Size(61, 15)
        Me.lblFirmwareVersion.TabIndex = 3
        Me.lblFirmwareVersion.Text = "Unknown"
        '
        'lblSerialNumber
        '
        Me.lblSerialNumber.AutoSize = True
        Me.lblSerialNumber.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblSerialNumber.Location = New System.Drawing.Point(115, 25)
        Me.lblSerialNumber.Name = "lblSerialNumber"
        Me.lblSerialNumber.Size = New System.Drawing.Size(113, 15)
        Me.lblSerialNumber.TabIndex = 2
        Me.lblSerialNumber.Text = "No device selected"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 15)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Firmware Version:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 15)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Serial Number:"
        '
        'lblSummaryReportLoading
        '
        Me.lblSummaryReportLoading.AutoSize = True
        Me.lblSummaryReportLoading.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Italic)
        Me.lblSummaryReportLoading.ForeColor = System.Drawing.Color.Gray
        Me.lblSummaryReportLoading.Location = New System.Drawing.Point(163, 830)
        Me.lblSummaryReportLoading.Name = "lblSummaryReportLoading"
        Me.lblSummaryReportLoading.Size = New System.Drawing.Size(230, 15)
        Me.lblSummaryReportLoading.TabIndex = 4
        Me.lblSummaryReportLoading.Text = "🎈 Generating report..."
        Me.lblSummaryReportLoading.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblSummaryReportLoading.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(803, 555)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.btnSummaryReport)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBoxDevice)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.Text = "SelneTo"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.UserSettingsBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.GroupBoxDevice.ResumeLayout(False)
        Me.GroupBoxDevice.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
