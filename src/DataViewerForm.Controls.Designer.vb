Imports System.Windows.Forms.DataVisualization.Charting

Partial Class DataViewerForm
    Inherits Form

    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents btnClose As Button
    Friend WithEvents btnNext As Button
    Friend WithEvents btnPrevious As Button
    Friend WithEvents btnTrim As Button
    Friend WithEvents btnReload As Button
    Friend WithEvents btnClean As Button
    Friend WithEvents btnViewMap As Button
    Friend WithEvents btnDeleteLogFile As Button

    'menu
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents SettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AltitudeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FeetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MetersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TemperatureToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CelsiusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FahrenheitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SpeedUnitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents KmHMenuItem As ToolStripMenuItem
    Friend WithEvents MilesHMenuItem As ToolStripMenuItem
    Friend WithEvents KnotsMenuItem As ToolStripMenuItem
    Friend WithEvents MapViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InternalMapMenuItem As ToolStripMenuItem
    Friend WithEvents GoogleEarthProMenuItem As ToolStripMenuItem

    Friend WithEvents panelLayoutHost As Panel
    Friend WithEvents panelLayoutModern As Panel
    Friend WithEvents tableLayoutModern As TableLayoutPanel
    Friend WithEvents modernHostSummary As Panel
    Friend WithEvents modernHostGrid As Panel
    Friend WithEvents modernHostChart As Panel
    Friend WithEvents lblFileInfo As Label
    Friend WithEvents toolTipMap As ToolTip

    Friend WithEvents dgvData As DataGridView
    Friend WithEvents colTime As DataGridViewTextBoxColumn
    Friend WithEvents colAltitude As DataGridViewTextBoxColumn
    Friend WithEvents colAmbientTemp As DataGridViewTextBoxColumn
    Friend WithEvents colBarometric As DataGridViewTextBoxColumn
    Friend WithEvents colRateOfClimb As DataGridViewTextBoxColumn
    Friend WithEvents colBatteryVoltage As DataGridViewTextBoxColumn
    Friend WithEvents colBoardTemp As DataGridViewTextBoxColumn
    Friend WithEvents colBalloonTemp As DataGridViewTextBoxColumn
    Friend WithEvents colLatitude As DataGridViewTextBoxColumn
    Friend WithEvents colLongitude As DataGridViewTextBoxColumn
    Friend WithEvents colSOG As DataGridViewTextBoxColumn
    Friend WithEvents colCOG As DataGridViewTextBoxColumn
    Friend WithEvents panelSummary As Panel
    Friend WithEvents chartAltitude As Chart

    Public Event LogFileDeleted As LogFileDeletedEventHandler
End Class
