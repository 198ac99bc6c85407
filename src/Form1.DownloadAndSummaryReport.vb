' Imports logs from the application data folder, builds a summary report, and backs up log files
' from a connected DBI3 media device before scanning them. Long work runs either through awaited
' Task.Run calls or through blocking waits with timeouts, with Application.DoEvents keeping the
' label and bar painting. progressBar and lblStatus are shared by every path: each path sets them
' up, then restores Blocks style, value 0 and "Ready" when it finishes or fails. The report and
' backup first check the trial and license. The backup falls back to RunScanAndCleanupOnly
' whenever TryDownloadFromDevice returns False.
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.IO.Compression

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Holds copied and skipped counts. The constructor requires both counts and leaves
    ''' ErrorMessage empty when no message is passed.
    ''' </summary>
    Private Class CopyResult
        Public Property CopiedCount As Integer = 0
        Public Property SkippedCount As Integer = 0
        Public Property ErrorMessage As String = ""

        Public Sub New(copied As Integer, skipped As Integer, Optional message As String = "")
            CopiedCount = copied
            SkippedCount = skipped
            ErrorMessage = message
        End Sub
    End Class

    ''' <summary>
    ''' Starts out as a failure with an empty message, zero files and zero bytes until a caller sets
    ''' the properties.
    ''' </summary>
    Private Class BackupResult
        Public Property Success As Boolean = False
        Public Property ErrorMessage As String = ""
        Public Property FileCount As Integer = 0
        Public Property TotalSize As Long = 0
    End Class

    ''' <summary>
    ''' Scans on a worker thread, reports the tally and refreshes the lists, then always runs
    ''' database cleanup. Any exception from the scan, the refresh or the cleanup goes to one Catch,
    ''' and the Finally resets the bar either way.
    ''' </summary>
    Private Async Sub btnScan_Click(sender As Object, e As EventArgs)
        Dim appDataFolder As String = GetApplicationDataFolder()

        ' Returns before the progress bar is touched, so a missing folder leaves the UI as it was.
        If Not Directory.Exists(appDataFolder) Then
            MessageBox.Show("The application data folder does not exist.", "Invalid Folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Reset progress bar
        progressBar.Style = ProgressBarStyle.Continuous
        ' Uses a fixed 0–100 range here, unlike the device download, which sets Maximum to the
        ' file count.
        progressBar.Minimum = 0
        progressBar.Maximum = 100
        progressBar.Value = 0
        lblStatus.Text = "Scanning for log files..."

        Try
            ' Run scan on background thread
            Dim result As ScanResult = Await Task.Run(Function()
                                                          ' ScanFolder runs on a thread-pool thread, so any
                                                          ' UpdateProgress calls it makes come from that
                                                          ' thread rather than the UI thread.
                                                          Return scanner.ScanFolder(appDataFolder, AddressOf UpdateProgress)
                                                      End Function)

            ' Show results
            If result.HasErrors Then
                ' The result can carry one overall message, a list of per-file errors, or both,
                ' and each gets its own box. The completion summary below still appears
                ' afterwards.
                If Not String.IsNullOrEmpty(result.ErrorMessage) Then
                    MessageBox.Show(result.ErrorMessage, "Scan Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                If result.Errors.Count > 0 Then
                    MessageBox.Show("The following errors occurred during scanning:" & vbNewLine & vbNewLine & String.Join(vbNewLine, result.Errors),
                                  "Scan Errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If

            MessageBox.Show("Scan completed!" & vbNewLine & vbNewLine &
                          $"Total files scanned: {result.TotalScanned}" & vbNewLine &
                          $"Files imported: {result.ImportedCount}" & vbNewLine &
                          $"Files skipped (duplicates): {result.SkippedCount}",
                          "Scan Results", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' Refresh UI to show new imports
            LoadImportedFiles(currentSortColumn)
            UpdateStatistics()
            LoadDeviceComboBox()

            ' ALWAYS run cleanup after scan
            lblStatus.Text = "Cleaning data..."
            progressBar.Style = ProgressBarStyle.Marquee
            ' CleanInvalidData runs on the UI thread and blocks it, so DoEvents lets the new label
            ' and marquee paint once before the wait.
            Application.DoEvents()

            ' Item1 is reported as invalid points removed and Item2 as files with zero data lines.
            ' N0 adds group separators, e.g. 12345 shows as 12,345 in an English culture.
            Dim cleanupResult = dbHelper.CleanInvalidData()

            ' Refresh UI after cleanup
            LoadImportedFiles(currentSortColumn)
            ' This second refresh makes the grid and totals drop the rows that cleanup removed.
            UpdateStatistics()

            ' Show cleanup results
            progressBar.Style = ProgressBarStyle.Blocks
            lblStatus.Text = "Ready"

            MessageBox.Show("Data cleaning completed." & vbNewLine & vbNewLine &
                          $"Removed {cleanupResult.Item1:N0} invalid data points." & vbNewLine &
                          $"Removed {cleanupResult.Item2:N0} files with 0 data lines.",
                          "Cleanup Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Covers failures in the scan, the refreshes and the cleanup alike.
            MessageBox.Show($"An error occurred during scanning: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Reset progress bar
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            lblStatus.Text = "Ready"
        End Try
    End Sub

    ''' <summary>
    ''' Builds the report off the UI thread, then shows it in a modal SummaryReportForm that
    ''' receives this form's dbHelper, the current device serial and the form itself.
    ''' </summary>
    Private Async Sub btnSummaryReport_Click(sender As System.Object, e As System.EventArgs) Handles btnSummaryReport.Click

        ' Check trial status and license
        If TrialManager.IsTrialExpired Then
            ' Once the trial has expired, only a stored license lets the report run. Otherwise a
            ' message names the blocked action and nothing else changes.
            Dim licenseStore As New LicenseStorage()
            If Not licenseStore.IsLicensed() Then
                ShowTrialExpiredMessage("generate summary report")
                Return
            End If
        End If

        Try
            ' Show background processing message
            lblStatus.Text = "🎈 Generating Report..."
            progressBar.Style = ProgressBarStyle.Marquee

            ' Run report generation on background thread
            Dim report As SummaryReport = Await Task.Run(Function()
                                                             ' An exception thrown by GenerateSummaryReport is
                                                             ' rethrown at the Await and handled by the Catch
                                                             ' below.
                                                             Return GenerateSummaryReport()
                                                         End Function)

            ' Back on UI thread - show the form
            Dim reportForm As New SummaryReportForm(report, dbHelper, currentDeviceSerialNumber, Me)

            ' Subscribe to ReportLoaded event to reset progress bar after form loads
            AddHandler reportForm.ReportLoaded, Sub(sender2, e2)
                                                    ' Runs when the form raises ReportLoaded, so the
                                                    ' marquee keeps going while the report form loads.
                                                    progressBar.Style = ProgressBarStyle.Blocks
                                                    progressBar.Value = 0
                                                    lblStatus.Text = "Ready"
                                                End Sub

            ' Blocks this handler until the report form closes.
            reportForm.ShowDialog()
            ' A form shown with ShowDialog is not disposed when it closes
            reportForm.Dispose()
        Catch ex As Exception
            ' The reset happens here because on failure the ReportLoaded handler was never
            ' attached or never fired.
            MessageBox.Show($"Error generating summary report: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblStatus.Text = "Ready"
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
        End Try
    End Sub


    ''' <summary>
    ''' Button1 and the menu item share this handler. Both stay disabled for the whole run, so a
    ''' second backup cannot start, and the Finally re-enables them even after an error.
    ''' </summary>
    Private Async Sub btnBackup_Click(sender As Object, e As EventArgs) Handles Button1.Click, BackupDBI3ToolStripMenuItem.Click

        ' Check trial status and license
        If TrialManager.IsTrialExpired Then
            Dim licenseStore As New LicenseStorage()
            If Not licenseStore.IsLicensed() Then
                ShowTrialExpiredMessage("download/backup")
                Return
            End If
        End If

        Try
            BackupDBI3ToolStripMenuItem.Enabled = False
            Button1.Enabled = False

            ' Get application data folder
            Dim backupDir As String = GetApplicationDataFolder()

            ' Try to download from device first
            Dim deviceDownloadSuccess As Boolean = Await TryDownloadFromDevice(backupDir)

            ' If no device found, run automatic scan and cleanup since files already exist
            If Not deviceDownloadSuccess Then
                ' TryDownloadFromDevice also returns False when the DBI3 folder is missing or
                ' empty or the download throws, so each of those cases falls through to scanning
                ' the files already on disk.
                lblStatus.Text = "No device found or download failed. Scanning existing directory..."
                progressBar.Style = ProgressBarStyle.Marquee
                Application.DoEvents()

                ' Always use RunScanAndCleanupOnly since files exist in backup directory
                Await RunScanAndCleanupOnly()
            End If

        Catch ex As Exception
            ' Resets the UI only when an exception is caught here. Normal paths leave the status
            ' to the methods they call.
            lblStatus.Text = "Ready"
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            MessageBox.Show("Backup failed: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            BackupDBI3ToolStripMenuItem.Enabled = True
            Button1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a device whose friendly name contains DBI3 and copies the log files not yet in
    ''' backupDir. It then runs RunAutomaticScanAndCleanup and returns True. Each slow device call
    ''' runs in Task.Run behind a blocking Wait with a timeout. It returns False when no device
    ''' matches, the folder is missing or empty, or an exception is caught.
    ''' </summary>
    Private Async Function TryDownloadFromDevice(backupDir As String) As Task(Of Boolean)

        Try
            ' Set up progress bar
            progressBar.Style = ProgressBarStyle.Continuous
            progressBar.Minimum = 0
            progressBar.Maximum = 100
            progressBar.Value = 0
            lblStatus.Text = "Searching for DBI3 device..."

            ' Find DBI3 device
            Dim deviceFound As Boolean = False
            ' deviceFound becomes True only once a name matches, which decides whether the
            ' not-found message below appears.
            Dim devices = MediaDevices.MediaDevice.GetDevices()
            Dim totalFiles As Integer = 0
            Dim copiedFiles As Integer = 0
            Dim actuallyDownloaded As Integer = 0

            For Each device In devices
                Try
                    ' Do device connection with timeout
                    If Task.Run(Sub() device.Connect()).Wait(TimeSpan.FromSeconds(10)) Then
                        If device.FriendlyName.Contains("DBI3") Then
                            deviceFound = True

                            Dim sourcePath As String = "\\DBI3\\DBI3\\log_files\\log"

                            ' Check if device folder exists
                            lblStatus.Text = "Checking device folder..."
                            Application.DoEvents()

                            Dim folderExists As Boolean = False
                            Try
                                ' A failed folder check skips to the next device rather than
                                ' ending the search.
                                folderExists = device.DirectoryExists(sourcePath)
                            Catch ex As Exception
                                Continue For
                            End Try

                            If folderExists Then
                                Dim files As IEnumerable(Of String) = Nothing

                                ' Get files with timeout
                                Try
                                    Dim filesTask = Task.Run(Function() device.EnumerateFiles(sourcePath))
                                    ' Enumeration gets 15 seconds. A timeout or an exception also
                                    ' moves on to the next device.
                                    If filesTask.Wait(TimeSpan.FromSeconds(15)) Then
                                        files = filesTask.Result
                                    Else
                                        Continue For
                                    End If
                                Catch ex As Exception
                                    Continue For
                                End Try

                                If files Is Nothing Then
                                    MessageBox.Show("Error enumerating files on device.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Continue For
                                End If

                                ' totalFiles becomes the bar's Maximum, so each counted file
                                ' advances the bar by one.
                                totalFiles = files.Count()

                                If totalFiles = 0 Then
                                    MessageBox.Show("No log files found on device.", "No Files", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    ' Returns at the first matching device whose folder is empty,
                                    ' so other devices are not tried. The Finally still
                                    ' disconnects this one.
                                    Return False
                                End If

                                lblStatus.Text = $"Found {totalFiles} files. Starting backup..."
                                progressBar.Maximum = totalFiles
                                progressBar.Value = 0
                                Application.DoEvents()

                                ' Download files
                                For Each deviceFile As String In files
                                    ' Only the file name is kept, so device files land flat in
                                    ' backupDir, and any local file with the same name counts as
                                    ' already backed up.
                                    Dim fileName As String = Path.GetFileName(deviceFile)
                                    Dim destPath As String = Path.Combine(backupDir, fileName)

                                    ' Only copy if file doesn't exist locally
                                    If Not File.Exists(destPath) Then
                                        lblStatus.Text = $"Backing up: {fileName}"
                                        Application.DoEvents()

                                        ' Do the file copy with timeout, into a part file that
                                        ' becomes the log only once it is complete, so a timed-out
                                        ' or failed copy is fetched again on the next run
                                        Try
                                            Dim partPath As String = destPath & ".part"
                                            Dim copyTask = Task.Run(Sub() device.DownloadFile(deviceFile, partPath))
                                            ' Each file gets 30 seconds, during which the UI
                                            ' thread is blocked.
                                            Dim success = copyTask.Wait(TimeSpan.FromSeconds(30))

                                            If Not success Then
                                                lblStatus.Text = $"Timeout downloading: {fileName}"
                                                Application.DoEvents()
                                                ' Continue For skips the counter below, so a
                                                ' timed-out file does not advance the bar. With 5
                                                ' files and 2 timeouts, the bar stops at 3 until it
                                                ' is forced full after the loop.
                                                Continue For
                                            End If

                                            ' Verify the file was actually copied
                                            If File.Exists(partPath) Then
                                                ' destPath was checked absent above, so the finished
                                                ' part file takes the real name, and only then is it
                                                ' counted as downloaded.
                                                File.Move(partPath, destPath)
                                                lblStatus.Text = $"Successfully downloaded: {fileName}"
                                                actuallyDownloaded += 1
                                            Else
                                                lblStatus.Text = $"Failed to download: {fileName}"
                                            End If
                                        Catch ex As Exception
                                            lblStatus.Text = $"Error downloading {fileName}: {ex.Message}"
                                            Application.DoEvents()
                                            Continue For
                                        End Try
                                    Else
                                        lblStatus.Text = $"Skipping existing file: {fileName}"
                                        Application.DoEvents()
                                    End If

                                    ' Reached for existing files, completed moves and copies that
                                    ' left no part file. Timeouts and exceptions jump past it.
                                    copiedFiles += 1
                                    SafeSetProgressBarValue(copiedFiles)
                                    Application.DoEvents()
                                    ' Pauses 100 ms per file on the UI thread, so 50 files add
                                    ' about 5 seconds.
                                    System.Threading.Thread.Sleep(100)
                                Next

                                lblStatus.Text = "Backup complete! Starting scan..."
                                ' Fills the bar even when timeouts left copiedFiles below
                                ' totalFiles.
                                SafeSetProgressBarValue(totalFiles)

                                ' The skipped figure is derived, e.g. 10 processed with 7
                                ' downloaded shows 3.
                                MessageBox.Show("Backup complete!" & vbNewLine & vbNewLine &
                                      $"Files processed: {copiedFiles}" & vbNewLine &
                                      $"Files downloaded: {actuallyDownloaded}" & vbNewLine &
                                      $"Files skipped (already existed): {copiedFiles - actuallyDownloaded}" & vbNewLine & vbNewLine &
                                      "Starting automatic scan and cleanup...",
                                      "Backup Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)

                                ' Automatically run scan and cleanup after successful backup
                                Await RunAutomaticScanAndCleanup()

                                ' True tells btnBackup_Click that scan and cleanup have already
                                ' run, so it does not scan again.
                                Return True
                            Else
                                MessageBox.Show("Log folder not found on device.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Return False
                            End If
                        End If
                    End If
                Finally
                    ' Always disconnect to free up resources
                    device.Disconnect()
                End Try
            Next

            ' No device found
            If Not deviceFound Then
                ' Reached when no device name contained DBI3, including devices whose Connect
                ' timed out before the name was read.
                lblStatus.Text = "Ready"
                progressBar.Style = ProgressBarStyle.Blocks
                progressBar.Value = 0
                MessageBox.Show("DBI3 device not found.", "Device Not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            ' A DBI3 device matched, but every attempt on it ended in Continue For, so nothing was
            ' downloaded.
            Return False

        Catch ex As Exception
            ' Also catches exceptions from GetDevices, from RunAutomaticScanAndCleanup, and from
            ' Disconnect in the Finally.
            lblStatus.Text = "Ready"
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            MessageBox.Show("Device download failed: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

End Class
