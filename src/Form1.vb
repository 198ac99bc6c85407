Imports System.Configuration
Imports System.Data.SQLite
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents RestoreToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SpeedUnitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents KmHMenuItem As ToolStripMenuItem
    Friend WithEvents MilesHMenuItem As ToolStripMenuItem
    Friend WithEvents KnotsMenuItem As ToolStripMenuItem
    Friend WithEvents MapViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InternalMapMenuItem As ToolStripMenuItem
    Friend WithEvents GoogleEarthProMenuItem As ToolStripMenuItem
    Friend WithEvents lblSummaryReportLoading As Label

    Private dbHelper As DatabaseHelper
    Private ReadOnly scanner As LogFileScanner
    Private currentSortColumn As String = "StartDateTime" ' Default sort by StartDateTime
    Private currentDeviceSerialNumber As String = Nothing ' Currently selected device serial number

    Public Sub New()
        InitializeComponent()
        dbHelper = New DatabaseHelper()
        ' The scanner shares the same DatabaseHelper, so dbHelper must be created first.
        scanner = New LogFileScanner(dbHelper)
        ' The form cannot be resized or maximized, so column widths computed once in Form1_Load
        ' stay valid.
        Me.MaximizeBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        TrialManager.InitializeTrial()
        LoadImportedFiles("StartDateTime")
        UpdateStatistics()
        UpdateLicenseStatus()
    End Sub

    ''' <summary>
    ''' Looks for a drive whose caption, model or name contains deviceName, walking WMI from disk
    ''' drive to partition to logical disk. If that finds nothing, it checks ready removable drives
    ''' by volume label and root name. The match is case-sensitive. It returns a root like "E:\", or
    ''' Nothing when no drive matches or when the search throws, in which case the error is shown
    ''' first.
    ''' </summary>
    Private Function FindMTPDevice(deviceName As String) As String
        Try
            ' Simple WMI query to find MTP devices that match the device name using System.Management

            ' Use System.Management to query for devices
            Using searcher As New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive WHERE MediaType = 'Removable Media' OR InterfaceType = 'USB'")
                For Each drive As System.Management.ManagementObject In searcher.Get()
                    ' Each drive gets its own Try, so one drive that fails to report does not end
                    ' the search for the rest.
                    Try
                        Dim deviceCaption As String = If(drive("Caption"), "").ToString()
                        Dim deviceModel As String = If(drive("Model"), "").ToString()
                        Dim deviceDescription As String = If(drive("Name"), "").ToString()

                        ' Check if this drive contains the device name
                        If deviceCaption.Contains(deviceName) OrElse
                           deviceModel.Contains(deviceName) OrElse
                           deviceDescription.Contains(deviceName) Then

                            ' This is likely our device - now find the associated drive letter
                            Using partitionSearcher As New System.Management.ManagementObjectSearcher($"ASSOCIATORS OF {{Win32_DiskDrive.DeviceID='{drive("DeviceID")}'}} WHERE AssocClass=Win32_DiskDriveToDiskPartition")
                                For Each partition As System.Management.ManagementObject In partitionSearcher.Get()
                                    Using logicalDiskSearcher As New System.Management.ManagementObjectSearcher($"ASSOCIATORS OF {{Win32_DiskPartition.DeviceID='{partition("DeviceID")}'}} WHERE AssocClass=Win32_LogicalDiskToPartition")
                                        For Each logicalDisk As System.Management.ManagementObject In logicalDiskSearcher.Get()
                                            Dim driveLetter As String = If(logicalDisk("DeviceID"), "").ToString()
                                            If Not String.IsNullOrEmpty(driveLetter) Then
                                                ' Win32_LogicalDisk.DeviceID has the form "E:", so
                                                ' the backslash gives the same root form that
                                                ' DriveInfo.Name returns in the fallback below.
                                                Return driveLetter & "\"
                                            End If
                                        Next
                                    End Using
                                Next
                            End Using
                        End If

                    Catch ex As Exception
                        ' Skip problematic drives
                    End Try
                Next
            End Using

            ' If WMI approach didn't work, try a simpler approach - look for new drive letters
            Dim currentDrives = IO.DriveInfo.GetDrives()
            For Each drive As IO.DriveInfo In currentDrives
                Try
                    ' IsReady is tested first because reading VolumeLabel on a drive that is not
                    ' ready throws.
                    If drive.DriveType = IO.DriveType.Removable AndAlso drive.IsReady Then
                        ' Check if the volume label or drive name contains part of our device name
                        Dim volumeLabel As String = drive.VolumeLabel
                        If Not String.IsNullOrEmpty(volumeLabel) AndAlso volumeLabel.Contains(deviceName) Then
                            Return drive.Name
                        End If

                        ' For Android devices, check if the drive name is a common Android drive identifier
                        If drive.Name.Contains(deviceName) Then
                            Return drive.Name
                        End If
                    End If
                Catch ex As Exception
                    ' Skip problematic drives
                End Try
            Next

            Return Nothing

        Catch ex As Exception
            MessageBox.Show($"Error searching for MTP device: {ex.Message}", "MTP Device Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function


    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles RefreshToolStripMenuItem.Click
        LoadImportedFiles(currentSortColumn)
        UpdateStatistics()
        LoadDeviceComboBox()
        UpdateDeviceDisplay()
    End Sub

    Private Sub UpdateProgress(message As String, current As Integer, total As Integer)
        ' Controls may only be touched on the UI thread. Invoke re-enters this method there and
        ' blocks the calling thread until the update is done.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Sub() UpdateProgress(message, current, total)))
        Else
            lblStatus.Text = message

            ' Safe progress update with validation
            Try
                ' A zero total would divide by zero, and a Marquee bar ignores Value, so both
                ' cases only update the label.
                If total > 0 AndAlso progressBar.Style = ProgressBarStyle.Continuous Then
                    ' / divides in floating point before scaling. For example, 1 of 3 gives 33.3
                    ' and CInt makes it 33, while 12 of 10 gives 120 and is clamped to 100 below.
                    Dim progressValue As Integer = CInt(current / total * 100)
                    ' Ensure progress value is within valid range (0-100)
                    progressValue = Math.Max(progressBar.Minimum, Math.Min(progressValue, progressBar.Maximum))
                    progressBar.Value = progressValue
                End If
            Catch ex As Exception
                ' Ignore progress setting errors
            End Try
        End If
    End Sub

    Private Sub LoadImportedFiles(Optional sortBy As String = "StartDateTime")
        ' Cleared before the Try, so a failed query leaves the list empty rather than stale.
        lstLogFiles.Items.Clear()
        ' Stored before UpdateColumnHeaders, which reads currentSortColumn to place the indicator.
        currentSortColumn = sortBy

        ' Update column headers to show sorting indicator
        UpdateColumnHeaders()

        Try
            ' Use updated method that supports sorting and filtering
            Dim importedFiles As List(Of LogFileInfo) = dbHelper.GetAllImportedFiles(sortBy, currentDeviceSerialNumber)

            ' Add the LogFile ID column if not already there
            If lstLogFiles.Columns.Count < 6 Then
                lstLogFiles.Columns.Add("LogFile ID", 80, HorizontalAlignment.Left)
            End If

            For Each fileInfo In importedFiles
                Dim item As New ListViewItem()

                ' Populate columns according to the new layout: Date, Start Time, File Name, Firmware, Data Lines
                If fileInfo.StartDateTime.HasValue Then
                    item.Text = fileInfo.StartDateTime.Value.ToString("yyyy-MM-dd")
                Else
                    item.Text = "N/A"
                End If

                If fileInfo.StartDateTime.HasValue Then
                    ' This is 12-hour time, so 14:05 shows as "02:05 PM".
                    item.SubItems.Add(fileInfo.StartDateTime.Value.ToString("hh:mm tt")) ' Start Time column
                Else
                    item.SubItems.Add("N/A") ' Start Time column
                End If
                item.SubItems.Add(fileInfo.FileName) ' File Name column
                item.SubItems.Add(If(String.IsNullOrEmpty(fileInfo.FirmwareVersion), "Unknown", fileInfo.FirmwareVersion)) ' Firmware Version column
                ' N0 groups thousands and drops decimals, so 12345 shows as "12,345" in an en-US
                ' culture.
                item.SubItems.Add(fileInfo.DataLineCount.ToString("N0")) ' Data Lines column

                ' Add LogFile ID column (debugging info)
                Dim logId As Long? = dbHelper.GetLogFileId(fileInfo.FilePath)
                item.SubItems.Add(If(logId.HasValue, logId.Value.ToString(), "?"))

                ' Store any other data we might need
                item.Tag = fileInfo.FilePath

                Me.lstLogFiles.Items.Add(item)
            Next

        Catch ex As Exception
            MessageBox.Show($"Error loading imported files: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub UpdateColumnHeaders()
        ' Clear all sort indicators
        colDate.Text = "Date"
        colStartTime.Text = "Start Time"
        colFileName.Text = "File Name"
        colDataLines.Text = "Data Lines"
        colFirmwareVersion.Text = "Firmware"

        ' Add sort indicator to current column
        Select Case currentSortColumn.ToLower()
            Case "startdatetime", "startdate", "datetime", "date"
                colDate.Text = "Date ▼"
            Case "starttime"
                colStartTime.Text = "Start Time ▼"
            Case "filename"
                colFileName.Text = "File Name ▼"
            Case "datalines"
                colDataLines.Text = "Data Lines ▼"
            Case "firmwareversion"
                colFirmwareVersion.Text = "Firmware ▼"
        End Select
    End Sub

    Private Sub UpdateStatistics()
        Try
            Dim stats As ImportStats = dbHelper.GetImportStatistics()
            ' Divides by 1,048,576 bytes per MB, so 5,767,168 bytes shows as 5.5.
            Dim totalSizeMB As Double = Math.Round(stats.TotalSize / (1024.0 * 1024.0), 2)

            ' Check if filtering by device
            If Not String.IsNullOrEmpty(currentDeviceSerialNumber) Then
                ' Show device-specific statistics
                Dim deviceFiles As List(Of LogFileInfo) = dbHelper.GetAllImportedFiles("StartDateTime", currentDeviceSerialNumber)
                Dim deviceFileCount As Integer = deviceFiles.Count
                Dim deviceDataLines As Integer = deviceFiles.Sum(Function(f) f.DataLineCount)
                Dim deviceTotalSize As Long = deviceFiles.Sum(Function(f) f.FileSize)
                Dim deviceSizeMB As Double = Math.Round(deviceTotalSize / (1024.0 * 1024.0), 2)

                lblStats.Text = $"Current Device ({currentDeviceSerialNumber}): {deviceFileCount} files | {deviceSizeMB} MB | {deviceDataLines:N0} data lines"
            Else
                ' Show overall statistics
                lblStats.Text = $"Total Files: {stats.TotalFiles} | Total Size: {totalSizeMB} MB | Total Data Lines: {stats.TotalDataLines:N0}"
            End If
        Catch ex As Exception
            lblStats.Text = "Error loading statistics"
        End Try
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Debug output to trace any issues
        Try
            Console.WriteLine("Form1_Load: Starting...")

            ' Center the form on screen
            Me.CenterToScreen()
            Console.WriteLine("Form1_Load: Form centered.")

            ' Form designer already configured most properties
            lstLogFiles.View = View.Details
            lstLogFiles.FullRowSelect = True
            lstLogFiles.GridLines = True

            ' Adjust column widths to fit the form
            Dim totalWidth As Integer = CInt((lstLogFiles.Width - 20) / 6)
            Dim fileWidth As Integer = totalWidth * 2 ' Give more space to filename

            colDate.Width = totalWidth
            colStartTime.Width = totalWidth
            colFileName.Width = fileWidth
            colFirmwareVersion.Width = totalWidth
            colDataLines.Width = totalWidth

            ' These indices follow the order items are filled in LoadImportedFiles: Date, Start
            ' Time, File Name, Firmware, Data Lines.
            lstLogFiles.Columns(0).Width = totalWidth
            lstLogFiles.Columns(1).Width = totalWidth
            lstLogFiles.Columns(2).Width = fileWidth
            lstLogFiles.Columns(3).Width = totalWidth
            lstLogFiles.Columns(4).Width = totalWidth
            Console.WriteLine("Form1_Load: ListView configured.")

            ' Initialize altitude settings menu
            LoadAltitudeSettings()
            Console.WriteLine("Form1_Load: Altitude settings loaded.")

            ' Initialize temperature settings menu
            LoadTemperatureSettings()
            Console.WriteLine("Form1_Load: Temperature settings loaded.")

            ' Initialize map view settings menu
            LoadMapViewSettings()
            Console.WriteLine("Form1_Load: Map view settings loaded.")

            ' Initialize speed unit settings menu
            LoadSpeedUnitSettings()
            Console.WriteLine("Form1_Load: Speed unit settings loaded.")

            ' Load any existing imported files
            LoadImportedFiles("StartDateTime")
            Console.WriteLine("Form1_Load: Files loaded.")

            ' Initialize device combo box
            LoadDeviceComboBox()
            UpdateDeviceDisplay()
            Console.WriteLine("Form1_Load: Device display initialized.")

            ' Update license status
            UpdateLicenseStatus()
            Console.WriteLine("Form1_Load: License status updated.")

            ' Initialize speed unit checkmarks
            UpdateSpeedUnitMenuChecks()
            Console.WriteLine("Form1_Load: Completed successfully.")

        Catch ex As Exception
            Console.WriteLine($"Form1_Load: Error: {ex.Message}")
            MessageBox.Show($"Error in Form1_Load: {ex.Message}", "Form Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnView_Click(sender As Object, e As EventArgs) Handles btnView.Click
        ' Check if trial has expired and require license for viewing
        If TrialManager.IsTrialExpired() Then
            Dim licenseStorage As New LicenseStorage()
            If Not licenseStorage.IsLicensed() Then
                ShowTrialExpiredMessage("view data")
                Return
            End If
        End If

        If lstLogFiles.SelectedItems.Count = 0 Then
            MessageBox.Show("Please select a log file to view.", "No File Selected", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim selectedItem As ListViewItem = lstLogFiles.SelectedItems(0)
        Dim filePath As String = selectedItem.Tag.ToString()
        ' Index 2 is the File Name sub-item in the order LoadImportedFiles adds them.
        Dim fileName As String = selectedItem.SubItems(2).Text ' File Name column (index 2)

        Try
            ' Get the log file ID from the database
            Dim logFileId As Long? = dbHelper.GetLogFileId(filePath)

            If logFileId.HasValue Then
                ' Open the data viewer form
                Dim dataViewer As New DataViewerForm(logFileId.Value, fileName, dbHelper, currentDeviceSerialNumber)

                ' Subscribe to the LogFileDeleted event to refresh list when file is deleted
                AddHandler dataViewer.LogFileDeleted, AddressOf OnLogFileDeleted

                dataViewer.ShowDialog(Me)

                ' Unsubscribe from the event after dialog closes
                RemoveHandler dataViewer.LogFileDeleted, AddressOf OnLogFileDeleted
                ' A form shown with ShowDialog is not disposed when it closes
                dataViewer.Dispose()

                Try
                    ' Ensure the main window regains focus when the dialog closes
                    If Me.WindowState = FormWindowState.Minimized Then
                        Me.WindowState = FormWindowState.Normal
                    End If
                    Me.BringToFront()
                    Me.Activate()
                Catch
                    ' If focus setting fails, continue without error
                End Try
            Else
                MessageBox.Show("Could not find the selected log file in the database.", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show($"Error opening data viewer: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the LogFileDeleted event to refresh the file list when a file is deleted
    ''' </summary>
    Private Sub OnLogFileDeleted(sender As Object, e As DataViewerForm.LogFileDeletedEventArgs)
        Try
            ' Refresh the file list to remove the deleted file
            LoadImportedFiles(currentSortColumn)
            UpdateStatistics()

            ' Update status label to show file was deleted and how many remain
            lblStatus.Text = $"File '{e.DeletedFileName}' deleted. {e.RemainingFileCount} files remaining."

            ' This is a one-shot delay: the Tick handler stops the timer on its first tick, hiding
            ' NotifyIcon1 after 3000 ms.
            Dim tmr As New System.Windows.Forms.Timer()
            tmr.Interval = 3000
            AddHandler tmr.Tick, Sub()
                                     tmr.Stop()
                                     NotifyIcon1.Visible = False
                                 End Sub
            tmr.Start()
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetApplicationDataFolder() As String
        Try
            ' The folder is under the user's roaming application data and is created when missing.
            Dim folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SelneTo")

            ' Create folder if it doesn't exist
            If Not IO.Directory.Exists(folder) Then
                IO.Directory.CreateDirectory(folder)
            End If

            Return folder
        Catch ex As Exception
            ' Fallback to temp folder if application data fails
            Return IO.Path.Combine(IO.Path.GetTempPath(), "SelneTo")
        End Try
    End Function

    Private Sub btnExportKML_Click(sender As Object, e As EventArgs)
        ' Check if trial has expired and require license for exporting
        If TrialManager.IsTrialExpired() Then
            Dim licenseStorage As New LicenseStorage()
            If Not licenseStorage.IsLicensed() Then
                ShowTrialExpiredMessage("export KML")
                Return
            End If
        End If

        If lstLogFiles.SelectedItems.Count = 0 Then
            MessageBox.Show("Please select a log file to export.", "No File Selected", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim selectedItem As ListViewItem = lstLogFiles.SelectedItems(0)
        Dim filePath As String = selectedItem.Tag.ToString()
        Dim fileName As String = selectedItem.SubItems(2).Text ' File Name column (index 2)

        Try
            ' Get the log file ID from the database
            Dim logFileId As Long? = dbHelper.GetLogFileId(filePath)

            If logFileId.HasValue Then
                ' Generate KML directly from database data
                Dim kmlContent As String = GenerateKMLFromData(logFileId.Value, fileName)

                ' Create KML file in Application Data folder (no user prompt)
                Dim appDataFolder As String = GetApplicationDataFolder()
                ' The output name keeps only the base name, so "track01.csv" becomes
                ' "track01.kml". WriteAllText overwrites any earlier export with the same name.
                Dim kmlFileName As String = IO.Path.GetFileNameWithoutExtension(fileName) & ".kml"
                Dim outputPath As String = IO.Path.Combine(appDataFolder, kmlFileName)

                IO.File.WriteAllText(outputPath, kmlContent)

                ' Try to open with Google Earth, fall back to showing location
                Try
                    ' On .NET 8 UseShellExecute defaults to False. It must be True to open the
                    ' .kml through its registered file association instead of trying to run it as
                    ' a program.
                    System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(outputPath) With {.UseShellExecute = True})
                    MessageBox.Show($"KML file created successfully: {outputPath}" & vbCrLf & "Attempting to open in Google Earth...",
                                  "KML Export Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    ' If external app fails to open, just show the file location
                    MessageBox.Show($"KML file created successfully: {outputPath}" & vbCrLf & "Could not open automatically. Please open manually in Google Earth.",
                                  "KML Export Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Try

            Else
                MessageBox.Show("Could not find the selected log file in the database.", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show($"Error exporting KML: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
