Partial Class DataViewerForm
    Inherits System.Windows.Forms.Form

    '''<summary>
    '''Méthode requise pour la prise en charge du concepteur - ne modifiez pas
    '''le contenu de cette méthode avec l'éditeur de code.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(DataViewerForm))
        SplitContainer1 = New SplitContainer()
        lblFileInfo = New Label()
        btnClose = New Button()
        btnNext = New Button()
        btnPrevious = New Button()
        btnTrim = New Button()
        btnReload = New Button()
        btnClean = New Button()
        btnViewMap = New Button()
        btnDeleteLogFile = New Button()
        panelSummary = New Panel()
        dgvData = New DataGridView()
        colTime = New DataGridViewTextBoxColumn()
        colAltitude = New DataGridViewTextBoxColumn()
        colSOG = New DataGridViewTextBoxColumn()
        colCOG = New DataGridViewTextBoxColumn()
        colRateOfClimb = New DataGridViewTextBoxColumn()
        colBalloonTemp = New DataGridViewTextBoxColumn()
        colAmbientTemp = New DataGridViewTextBoxColumn()
        colBarometric = New DataGridViewTextBoxColumn()
        colLatitude = New DataGridViewTextBoxColumn()
        colLongitude = New DataGridViewTextBoxColumn()
        MenuStrip1 = New MenuStrip()
        SettingsToolStripMenuItem = New ToolStripMenuItem()
        AltitudeToolStripMenuItem = New ToolStripMenuItem()
        FeetToolStripMenuItem = New ToolStripMenuItem()
        MetersToolStripMenuItem = New ToolStripMenuItem()
        TemperatureToolStripMenuItem = New ToolStripMenuItem()
        CelsiusToolStripMenuItem = New ToolStripMenuItem()
        FahrenheitToolStripMenuItem = New ToolStripMenuItem()
        SpeedUnitToolStripMenuItem = New ToolStripMenuItem()
        KmHMenuItem = New ToolStripMenuItem()
        MilesHMenuItem = New ToolStripMenuItem()
        KnotsMenuItem = New ToolStripMenuItem()
        MapViewToolStripMenuItem = New ToolStripMenuItem()
        InternalMapMenuItem = New ToolStripMenuItem()
        GoogleEarthProMenuItem = New ToolStripMenuItem()
        panelLayoutHost = New Panel()
        panelLayoutModern = New Panel()
        tableLayoutModern = New TableLayoutPanel()
        modernHostSummary = New Panel()
        modernHostGrid = New Panel()
        modernHostChart = New Panel()
        colBatteryVoltage = New DataGridViewTextBoxColumn()
        colBoardTemp = New DataGridViewTextBoxColumn()
        chartAltitude = New DataVisualization.Charting.Chart()
        toolTipMap = New ToolTip(components)
        CType(SplitContainer1, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainer1.Panel1.SuspendLayout()
        SplitContainer1.Panel2.SuspendLayout()
        SplitContainer1.SuspendLayout()
        tableLayoutModern.SuspendLayout()
        CType(dgvData, ComponentModel.ISupportInitialize).BeginInit()
        MenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' SplitContainer1
        ' 
        SplitContainer1.Dock = DockStyle.Fill
        SplitContainer1.FixedPanel = FixedPanel.Panel1
        SplitContainer1.IsSplitterFixed = True
        SplitContainer1.Location = New Point(0, 24)
        SplitContainer1.Margin = New Padding(4, 3, 4, 3)
        SplitContainer1.Name = "SplitContainer1"
        SplitContainer1.Orientation = Orientation.Horizontal
        ' 
        ' SplitContainer1.Panel1
        ' 
        SplitContainer1.Panel1.Controls.Add(lblFileInfo)
        SplitContainer1.Panel1.Controls.Add(btnClose)
        SplitContainer1.Panel1.Controls.Add(btnNext)
        SplitContainer1.Panel1.Controls.Add(btnPrevious)
        SplitContainer1.Panel1.Controls.Add(btnTrim)
        SplitContainer1.Panel1.Controls.Add(btnReload)
        SplitContainer1.Panel1.Controls.Add(btnClean)
        SplitContainer1.Panel1.Controls.Add(btnViewMap)
        SplitContainer1.Panel1.Controls.Add(btnDeleteLogFile)
        ' 
        ' SplitContainer1.Panel2
        ' 
        SplitContainer1.Panel2.Controls.Add(panelLayoutHost)
        SplitContainer1.Size = New Size(1381, 941)
        SplitContainer1.SplitterDistance = 58
        SplitContainer1.SplitterWidth = 5
        SplitContainer1.TabIndex = 0
        ' 
        ' lblFileInfo
        ' 
        lblFileInfo.AutoSize = True
        lblFileInfo.Location = New Point(420, 20)
        lblFileInfo.Margin = New Padding(4, 0, 4, 0)
        lblFileInfo.Name = "lblFileInfo"
        lblFileInfo.Size = New Size(49, 15)
        lblFileInfo.TabIndex = 3
        lblFileInfo.Text = "File Info"
        lblFileInfo.Visible = False
        ' 
        ' btnClose
        ' 
        btnClose.Location = New Point(850, 14)
        btnClose.Margin = New Padding(4, 3, 4, 3)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(88, 27)
        btnClose.TabIndex = 2
        btnClose.Text = "Close"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' btnNext
        ' 
        btnNext.Location = New Point(111, 14)
        btnNext.Margin = New Padding(4, 3, 4, 3)
        btnNext.Name = "btnNext"
        btnNext.Size = New Size(88, 27)
        btnNext.TabIndex = 1
        btnNext.Text = "Next >>"
        btnNext.UseVisualStyleBackColor = True
        ' 
        ' btnPrevious
        ' 
        btnPrevious.Location = New Point(14, 14)
        btnPrevious.Margin = New Padding(4, 3, 4, 3)
        btnPrevious.Name = "btnPrevious"
        btnPrevious.Size = New Size(88, 27)
        btnPrevious.TabIndex = 0
        btnPrevious.Text = "<< Previous"
        btnPrevious.UseVisualStyleBackColor = True
        ' 
        ' btnTrim
        ' 
        btnTrim.Location = New Point(304, 14)
        btnTrim.Margin = New Padding(4, 3, 4, 3)
        btnTrim.Name = "btnTrim"
        btnTrim.Size = New Size(88, 27)
        btnTrim.TabIndex = 4
        btnTrim.Text = "Trim"
        btnTrim.UseVisualStyleBackColor = True
        btnTrim.Visible = False
        ' 
        ' btnReload
        ' 
        btnReload.Location = New Point(400, 14)
        btnReload.Margin = New Padding(4, 3, 4, 3)
        btnReload.Name = "btnReload"
        btnReload.Size = New Size(88, 27)
        btnReload.TabIndex = 5
        btnReload.Text = "Reload"
        btnReload.UseVisualStyleBackColor = True
        ' 
        ' btnClean
        ' 
        btnClean.Location = New Point(497, 14)
        btnClean.Margin = New Padding(4, 3, 4, 3)
        btnClean.Name = "btnClean"
        btnClean.Size = New Size(88, 27)
        btnClean.TabIndex = 6
        btnClean.Text = "Clean"
        btnClean.UseVisualStyleBackColor = True
        ' 
        ' btnViewMap
        ' 
        btnViewMap.Location = New Point(594, 14)
        btnViewMap.Margin = New Padding(4, 3, 4, 3)
        btnViewMap.Name = "btnViewMap"
        btnViewMap.Size = New Size(120, 27)
        btnViewMap.TabIndex = 7
        btnViewMap.Text = "View Map"
        btnViewMap.UseVisualStyleBackColor = True
        ' 
        ' btnDeleteLogFile
        ' 
        btnDeleteLogFile.BackColor = Color.IndianRed
        btnDeleteLogFile.FlatStyle = FlatStyle.Flat
        btnDeleteLogFile.ForeColor = Color.White
        btnDeleteLogFile.Location = New Point(207, 14)
        btnDeleteLogFile.Margin = New Padding(4, 3, 4, 3)
        btnDeleteLogFile.Name = "btnDeleteLogFile"
        btnDeleteLogFile.Size = New Size(88, 27)
        btnDeleteLogFile.TabIndex = 9
        btnDeleteLogFile.Text = "Delete Log"
        btnDeleteLogFile.UseVisualStyleBackColor = False
        ' 
        ' panelLayoutHost
        ' 
        panelLayoutHost.Dock = DockStyle.Fill
        panelLayoutHost.Location = New Point(0, 0)
        panelLayoutHost.Name = "panelLayoutHost"
        panelLayoutHost.Size = New Size(1381, 878)
        panelLayoutHost.TabIndex = 0
        panelLayoutHost.Controls.Add(panelLayoutModern)
        ' 
        ' panelLayoutModern
        ' 
        panelLayoutModern.Dock = DockStyle.Fill
        panelLayoutModern.Location = New Point(0, 0)
        panelLayoutModern.Name = "panelLayoutModern"
        panelLayoutModern.Size = New Size(1381, 878)
        panelLayoutModern.TabIndex = 1
        panelLayoutModern.Visible = True
        panelLayoutModern.BackColor = Color.FromArgb(237, 238, 242)
        panelLayoutModern.Controls.Add(tableLayoutModern)
        ' 
        ' tableLayoutModern
        ' 
        tableLayoutModern.ColumnCount = 2
        tableLayoutModern.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38F))
        tableLayoutModern.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62F))
        tableLayoutModern.Controls.Add(modernHostSummary, 0, 0)
        tableLayoutModern.Controls.Add(modernHostGrid, 1, 0)
        tableLayoutModern.Controls.Add(modernHostChart, 0, 1)
        tableLayoutModern.Dock = DockStyle.Fill
        tableLayoutModern.Location = New Point(0, 0)
        tableLayoutModern.Name = "tableLayoutModern"
        tableLayoutModern.Padding = New Padding(12, 10, 12, 10)
        tableLayoutModern.RowCount = 2
        tableLayoutModern.RowStyles.Add(New RowStyle(SizeType.Percent, 46F))
        tableLayoutModern.RowStyles.Add(New RowStyle(SizeType.Percent, 54F))
        tableLayoutModern.SetColumnSpan(modernHostChart, 2)
        tableLayoutModern.Size = New Size(1381, 878)
        tableLayoutModern.TabIndex = 0
        ' 
        ' modernHostSummary
        ' 
        modernHostSummary.BackColor = Color.White
        modernHostSummary.Dock = DockStyle.Fill
        modernHostSummary.Location = New Point(15, 13)
        modernHostSummary.Margin = New Padding(0, 0, 8, 8)
        modernHostSummary.Name = "modernHostSummary"
        modernHostSummary.Padding = New Padding(8)
        modernHostSummary.Size = New Size(518, 392)
        modernHostSummary.TabIndex = 0
        ' 
        ' modernHostGrid
        ' 
        modernHostGrid.BackColor = Color.White
        modernHostGrid.Dock = DockStyle.Fill
        modernHostGrid.Location = New Point(541, 13)
        modernHostGrid.Margin = New Padding(8, 0, 0, 8)
        modernHostGrid.Name = "modernHostGrid"
        modernHostGrid.Padding = New Padding(8)
        modernHostGrid.Size = New Size(848, 392)
        modernHostGrid.TabIndex = 1
        ' 
        ' modernHostChart
        ' 
        modernHostChart.BackColor = Color.White
        modernHostChart.Dock = DockStyle.Fill
        modernHostChart.Location = New Point(15, 413)
        modernHostChart.Margin = New Padding(0, 8, 0, 0)
        modernHostChart.Name = "modernHostChart"
        modernHostChart.Padding = New Padding(8)
        modernHostChart.Size = New Size(1374, 451)
        modernHostChart.TabIndex = 2
        modernHostSummary.Controls.Add(panelSummary)
        modernHostGrid.Controls.Add(dgvData)
        modernHostChart.Controls.Add(chartAltitude)
        ' 
        ' panelSummary
        ' 
        panelSummary.Dock = DockStyle.Fill
        panelSummary.Location = New Point(4, 3)
        panelSummary.Margin = New Padding(4, 3, 4, 3)
        panelSummary.Name = "panelSummary"
        panelSummary.Size = New Size(406, 354)
        panelSummary.TabIndex = 1
        ' 
        ' dgvData
        ' 
        dgvData.AllowUserToAddRows = False
        dgvData.AllowUserToDeleteRows = False
        dgvData.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvData.Columns.AddRange(New DataGridViewColumn() {colTime, colAltitude, colSOG, colCOG, colRateOfClimb, colBalloonTemp, colAmbientTemp, colBarometric, colLatitude, colLongitude})
        dgvData.Dock = DockStyle.Fill
        dgvData.Location = New Point(418, 3)
        dgvData.Margin = New Padding(4, 3, 4, 3)
        dgvData.Name = "dgvData"
        dgvData.ReadOnly = True
        dgvData.RowHeadersWidth = 62
        dgvData.Size = New Size(959, 354)
        dgvData.TabIndex = 0
        ' 
        ' chartAltitude
        ' 
        chartAltitude.Dock = DockStyle.Fill
        chartAltitude.Location = New Point(4, 363)
        chartAltitude.Margin = New Padding(4, 3, 4, 3)
        chartAltitude.Name = "chartAltitude"
        chartAltitude.Size = New Size(1373, 498)
        chartAltitude.TabIndex = 2
        chartAltitude.Text = "chartAltitude"
        ' 
        ' colTime
        ' 
        colTime.HeaderText = "Time"
        colTime.MinimumWidth = 8
        colTime.Name = "colTime"
        colTime.ReadOnly = True
        colTime.Width = 150
        ' 
        ' colAltitude
        ' 
        colAltitude.HeaderText = "Altitude"
        colAltitude.MinimumWidth = 8
        colAltitude.Name = "colAltitude"
        colAltitude.ReadOnly = True
        colAltitude.Width = 150
        ' 
        ' colSOG
        ' 
        colSOG.HeaderText = "SOG"
        colSOG.MinimumWidth = 8
        colSOG.Name = "colSOG"
        colSOG.ReadOnly = True
        colSOG.Width = 150
        ' 
        ' colCOG
        ' 
        colCOG.HeaderText = "COG"
        colCOG.MinimumWidth = 8
        colCOG.Name = "colCOG"
        colCOG.ReadOnly = True
        colCOG.Width = 150
        ' 
        ' colRateOfClimb
        ' 
        colRateOfClimb.HeaderText = "RoC"
        colRateOfClimb.MinimumWidth = 8
        colRateOfClimb.Name = "colRateOfClimb"
        colRateOfClimb.ReadOnly = True
        colRateOfClimb.Width = 150
        ' 
        ' colBalloonTemp
        ' 
        colBalloonTemp.HeaderText = "Top T"
        colBalloonTemp.MinimumWidth = 8
        colBalloonTemp.Name = "colBalloonTemp"
        colBalloonTemp.ReadOnly = True
        colBalloonTemp.Width = 150
        ' 
        ' colAmbientTemp
        ' 
        colAmbientTemp.HeaderText = "Amb Temp"
        colAmbientTemp.MinimumWidth = 8
        colAmbientTemp.Name = "colAmbientTemp"
        colAmbientTemp.ReadOnly = True
        colAmbientTemp.Width = 150
        ' 
        ' colBarometric
        ' 
        colBarometric.HeaderText = "Barometric"
        colBarometric.MinimumWidth = 8
        colBarometric.Name = "colBarometric"
        colBarometric.ReadOnly = True
        colBarometric.Width = 150
        ' 
        ' colLatitude
        ' 
        colLatitude.HeaderText = "Latitude"
        colLatitude.MinimumWidth = 8
        colLatitude.Name = "colLatitude"
        colLatitude.ReadOnly = True
        colLatitude.Width = 150
        ' 
        ' colLongitude
        ' 
        colLongitude.HeaderText = "Longitude"
        colLongitude.MinimumWidth = 8
        colLongitude.Name = "colLongitude"
        colLongitude.ReadOnly = True
        colLongitude.Width = 150
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.Items.AddRange(New ToolStripItem() {SettingsToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Padding = New Padding(4, 1, 0, 1)
        MenuStrip1.Size = New Size(1381, 24)
        MenuStrip1.TabIndex = 10
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' SettingsToolStripMenuItem
        ' 
        SettingsToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {AltitudeToolStripMenuItem, TemperatureToolStripMenuItem, SpeedUnitToolStripMenuItem, MapViewToolStripMenuItem})
        SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        SettingsToolStripMenuItem.Size = New Size(61, 22)
        SettingsToolStripMenuItem.Text = "Settings"
        ' 
        ' AltitudeToolStripMenuItem
        ' 
        AltitudeToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {FeetToolStripMenuItem, MetersToolStripMenuItem})
        AltitudeToolStripMenuItem.Name = "AltitudeToolStripMenuItem"
        AltitudeToolStripMenuItem.Size = New Size(140, 22)
        AltitudeToolStripMenuItem.Text = "Altitude"
        ' 
        ' FeetToolStripMenuItem
        ' 
        FeetToolStripMenuItem.Name = "FeetToolStripMenuItem"
        FeetToolStripMenuItem.Size = New Size(110, 22)
        FeetToolStripMenuItem.Text = "Feet"
        ' 
        ' MetersToolStripMenuItem
        ' 
        MetersToolStripMenuItem.Name = "MetersToolStripMenuItem"
        MetersToolStripMenuItem.Size = New Size(110, 22)
        MetersToolStripMenuItem.Text = "Meters"
        ' 
        ' TemperatureToolStripMenuItem
        ' 
        TemperatureToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {CelsiusToolStripMenuItem, FahrenheitToolStripMenuItem})
        TemperatureToolStripMenuItem.Name = "TemperatureToolStripMenuItem"
        TemperatureToolStripMenuItem.Size = New Size(140, 22)
        TemperatureToolStripMenuItem.Text = "Temperature"
        ' 
        ' CelsiusToolStripMenuItem
        ' 
        CelsiusToolStripMenuItem.Name = "CelsiusToolStripMenuItem"
        CelsiusToolStripMenuItem.Size = New Size(130, 22)
        CelsiusToolStripMenuItem.Text = "Celsius"
        ' 
        ' FahrenheitToolStripMenuItem
        ' 
        FahrenheitToolStripMenuItem.Name = "FahrenheitToolStripMenuItem"
        FahrenheitToolStripMenuItem.Size = New Size(130, 22)
        FahrenheitToolStripMenuItem.Text = "Fahrenheit"
        ' 
        ' SpeedUnitToolStripMenuItem
        ' 
        SpeedUnitToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {KmHMenuItem, MilesHMenuItem, KnotsMenuItem})
        SpeedUnitToolStripMenuItem.Name = "SpeedUnitToolStripMenuItem"
        SpeedUnitToolStripMenuItem.Size = New Size(140, 22)
        SpeedUnitToolStripMenuItem.Text = "Speed Unit"
        ' 
        ' KmHMenuItem
        ' 
        KmHMenuItem.Name = "KmHMenuItem"
        KmHMenuItem.Size = New Size(114, 22)
        KmHMenuItem.Text = "Km/h"
        ' 
        ' MilesHMenuItem
        ' 
        MilesHMenuItem.Name = "MilesHMenuItem"
        MilesHMenuItem.Size = New Size(114, 22)
        MilesHMenuItem.Text = "Miles/h"
        ' 
        ' KnotsMenuItem
        ' 
        KnotsMenuItem.Name = "KnotsMenuItem"
        KnotsMenuItem.Size = New Size(114, 22)
        KnotsMenuItem.Text = "Knots"
        ' 
        ' MapViewToolStripMenuItem
        ' 
        MapViewToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {InternalMapMenuItem, GoogleEarthProMenuItem})
        MapViewToolStripMenuItem.Name = "MapViewToolStripMenuItem"
        MapViewToolStripMenuItem.Size = New Size(140, 22)
        MapViewToolStripMenuItem.Text = "Map View"
        ' 
        ' InternalMapMenuItem
        ' 
        InternalMapMenuItem.Name = "InternalMapMenuItem"
        InternalMapMenuItem.Size = New Size(169, 22)
        InternalMapMenuItem.Text = "Internal"
        ' 
        ' GoogleEarthProMenuItem
        ' 
        GoogleEarthProMenuItem.Name = "GoogleEarthProMenuItem"
        GoogleEarthProMenuItem.Size = New Size(169, 22)
        GoogleEarthProMenuItem.Text = "Google Earth Pro"
        ' 
        ' colBatteryVoltage
        ' 
        colBatteryVoltage.HeaderText = "Battery"
        colBatteryVoltage.MinimumWidth = 8
        colBatteryVoltage.Name = "colBatteryVoltage"
        colBatteryVoltage.ReadOnly = True
        colBatteryVoltage.Width = 150
        ' 
        ' colBoardTemp
        ' 
        colBoardTemp.HeaderText = "Board Temp"
        colBoardTemp.MinimumWidth = 8
        colBoardTemp.Name = "colBoardTemp"
        colBoardTemp.ReadOnly = True
        colBoardTemp.Width = 150
        ' 
        ' DataViewerForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1381, 965)
        Controls.Add(SplitContainer1)
        Controls.Add(MenuStrip1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MainMenuStrip = MenuStrip1
        Margin = New Padding(4, 3, 4, 3)
        Name = "DataViewerForm"
        Text = "Data Viewer"
        SplitContainer1.Panel1.ResumeLayout(False)
        SplitContainer1.Panel1.PerformLayout()
        SplitContainer1.Panel2.ResumeLayout(False)
        CType(SplitContainer1, ComponentModel.ISupportInitialize).EndInit()
        SplitContainer1.ResumeLayout(False)
        tableLayoutModern.ResumeLayout(False)
        CType(dgvData, ComponentModel.ISupportInitialize).EndInit()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
