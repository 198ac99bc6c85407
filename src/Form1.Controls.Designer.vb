Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents lblStatus As Label
    Friend WithEvents progressBar As ProgressBar
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents lblStats As Label
    Friend WithEvents btnView As Button
    Friend WithEvents btnSummaryReport As Button
    Friend WithEvents lstLogFiles As ListView
    Friend WithEvents colDate As ColumnHeader
    Friend WithEvents colStartTime As ColumnHeader
    Friend WithEvents colFileName As ColumnHeader
    Friend WithEvents colDataLines As ColumnHeader
    Friend WithEvents colImportDate As ColumnHeader
    Friend WithEvents colFirmwareVersion As ColumnHeader
    Friend WithEvents UserSettingsBindingSource As BindingSource
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents SettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AltitudeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FeetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MetersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TemperatureToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CelsiusToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FahrenheitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClearToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RefreshToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CleanDataToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Button1 As Button
    Friend WithEvents BackupDBI3ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents GroupBoxDevice As GroupBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents lblSerialNumber As Label
    Friend WithEvents lblFirmwareVersion As Label
    Friend WithEvents cboDeviceSelect As ComboBox
    Friend WithEvents RegisterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ViewHelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TestingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExpiredToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Expired1ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ResetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenDataFolderToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AddLogFilesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BackupToolStripMenuItem As ToolStripMenuItem
End Class
