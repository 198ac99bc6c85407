' Builds the form's log-file maintenance workflows: scanning the application data folder into the
' database, importing log files from a user-chosen folder, and zipping that folder as a backup.
' Each workflow disables its menu item, runs file work through Task.Run, and then calls
' dbHelper.CleanInvalidData on the UI thread. Afterwards it refreshes the file list, statistics
' and device views and reports counts in a message box. The shared label and progress bar are set
' to a marquee while work runs and reset to "Ready" and an empty Blocks bar at the end or on
' error.
Imports System.IO.Compression
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing.Drawing2D
Imports MediaDevices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "DBI3 Scan and Cleanup Workflow"

    ''' <summary>
    ''' Scans the application data folder, cleans invalid data, refreshes the UI and reports scan
    ''' and cleanup counts; the menu item is disabled for the whole run so it cannot be started
    ''' twice.
    ''' </summary>
    Private Async Function RunScanAndCleanupOnly() As Task
        Try
            BackupDBI3ToolStripMenuItem.Enabled = False
            lblStatus.Text = "Scanning existing files..."
            progressBar.Style = ProgressBarStyle.Marquee
            ' DoEvents lets the label and marquee repaint before the awaited scan starts, since
            ' nothing else has yielded to the message loop yet.
            Application.DoEvents()

            ' Step 1: Scan existing files
            Dim scanResult As ScanResult = Await Task.Run(Function() ScanExistingFiles())

            ' Handle scan errors
            If scanResult.HasErrors Then
                ' A failed scan does not stop the workflow: the single ErrorMessage is shown as an
                ' error and the per-file Errors list as a warning (both can appear), and cleanup
                ' still runs on whatever was imported.
                If Not String.IsNullOrEmpty(scanResult.ErrorMessage) Then
                    MessageBox.Show(scanResult.ErrorMessage, "Scan Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                If scanResult.Errors.Count > 0 Then
                    MessageBox.Show("The following errors occurred during scanning:" & vbCrLf & vbCrLf &
                                    String.Join(vbCrLf, scanResult.Errors), "Scan Errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If

            ' CleanInvalidData below is not wrapped in Task.Run, so it blocks the UI thread; this
            ' DoEvents is the only chance to paint "Cleaning data..." first.
            lblStatus.Text = "Cleaning data..."
            progressBar.Style = ProgressBarStyle.Marquee
            Application.DoEvents()

            ' Step 2: Data cleanup
            Dim cleanupResult As (invalidDataPointsRemoved As Integer, emptyFilesRemoved As Integer) = dbHelper.CleanInvalidData()

            ' Update device list in UI
            UpdateDeviceListAndSelectMostRecent()

            ' Update UI
            LoadImportedFiles(currentSortColumn)
            UpdateStatistics()
            ' Only the cleanup counts use the N0 format, so for example 12345 removed points reads
            ' "12,345" while scan counts print unformatted.
            Dim summaryMessage As String =
                "Scan and cleanup completed!" & vbCrLf & vbCrLf &
                "Scan Results:" & vbCrLf &
                $"• Total files scanned: {scanResult.TotalScanned}" & vbCrLf &
                $"• Files imported: {scanResult.ImportedCount}" & vbCrLf &
                $"• Files skipped: {scanResult.SkippedCount}" & vbCrLf & vbCrLf &
                "Cleanup Results:" & vbCrLf &
                $"• Removed {cleanupResult.invalidDataPointsRemoved:N0} invalid data points" & vbCrLf &
                $"• Removed {cleanupResult.emptyFilesRemoved:N0} files with 0 data lines"
            ' The UI is reset before the modal message box, so the status already reads "Ready"
            ' while the user reads the summary.
            lblStatus.Text = "Ready"
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            MessageBox.Show(summaryMessage, "Scan and Cleanup Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Resets the same controls as the success path; the menu item is re-enabled in Finally
            ' so that it happens on both paths.
            lblStatus.Text = "Ready"
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            MessageBox.Show($"Error during scan/cleanup: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            BackupDBI3ToolStripMenuItem.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as RunScanAndCleanupOnly, with different status and summary texts,
    ''' and its scan goes through ScanBackedUpFiles.
    ''' </summary>
    Private Async Function RunAutomaticScanAndCleanup() As Task
        Try
            ' Complete workflow
            BackupDBI3ToolStripMenuItem.Enabled = False
            lblStatus.Text = "Scanning backed up files..."
            progressBar.Style = ProgressBarStyle.Marquee
            Application.DoEvents()

            ' Step 1: Scan backed up files
            Dim scanResult As ScanResult = Await Task.Run(Function() ScanBackedUpFiles())

            ' Handle scan errors
            If scanResult.HasErrors Then
                If Not String.IsNullOrEmpty(scanResult.ErrorMessage) Then
                    MessageBox.Show(scanResult.ErrorMessage, "Scan Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                If scanResult.Errors.Count > 0 Then
                    MessageBox.Show("The following errors occurred during scanning:" & vbCrLf & vbCrLf &
                                    String.Join(vbCrLf, scanResult.Errors), "Scan Errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If

            lblStatus.Text = "Cleaning data..."
            progressBar.Style = ProgressBarStyle.Marquee
            Application.DoEvents()

            ' Step 2: Data cleanup
            Dim cleanupResult As (invalidDataPointsRemoved As Integer, emptyFilesRemoved As Integer) = dbHelper.CleanInvalidData()

            ' The device list is refreshed after cleanup, so its counts and the most recent
            ' device leave out the logs that cleanup removed.
            UpdateDeviceListAndSelectMostRecent()

            ' Update UI
            LoadImportedFiles(currentSortColumn)
            UpdateStatistics()
            Dim summaryMessage As String =
                "Complete workflow finished!" & vbCrLf & vbCrLf &
                "Scan Results:" & vbCrLf &
                $"• Total files scanned: {scanResult.TotalScanned}" & vbCrLf &
                $"• Files imported: {scanResult.ImportedCount}" & vbCrLf &
                $"• Files skipped: {scanResult.SkippedCount}" & vbCrLf & vbCrLf &
                "Cleanup Results:" & vbCrLf &
                $"• Removed {cleanupResult.invalidDataPointsRemoved:N0} invalid data points" & vbCrLf &
                $"• Removed {cleanupResult.emptyFilesRemoved:N0} files with 0 data lines"

            lblStatus.Text = "Ready"
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            MessageBox.Show(summaryMessage, "Workflow Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            lblStatus.Text = "Ready"
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            MessageBox.Show($"Error during automatic scan/cleanup: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            BackupDBI3ToolStripMenuItem.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Imports the data folder's new log files; called on the worker thread of the workflows above.
    ''' </summary>
    Private Function ScanExistingFiles() As ScanResult
        Return ScanFolderAndImportData(GetApplicationDataFolder())
    End Function

    ''' <summary>
    ''' Scans the same folder as ScanExistingFiles, GetApplicationDataFolder, so both workflows
    ''' import from one place.
    ''' </summary>
    Private Function ScanBackedUpFiles() As ScanResult
        Return ScanFolderAndImportData(GetApplicationDataFolder())
    End Function

    Private Function ScanFolderAndImportData(folder As String) As ScanResult
        ' UpdateProgress is passed as the progress callback to scanner.ScanFolder; every caller in
        ' this file reaches this through Task.Run.
        Return scanner.ScanFolder(folder, AddressOf UpdateProgress)
    End Function

#End Region

#Region "Add Log Files Functionality"

    ''' <summary>
    ''' Copies log files from a chosen folder into the application data folder. Only when at least
    ''' one file was copied does it scan, clean and refresh the UI.
    ''' </summary>
    Private Async Sub AddLogFilesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddLogFilesToolStripMenuItem.Click
        ' Check trial status before allowing operation
        If TrialManager.IsTrialExpired() Then
            Dim licenseStorage As New LicenseStorage()
            ' An expired trial blocks the operation only when no license is stored; licensed users
            ' continue to the folder dialog.
            If Not licenseStorage.IsLicensed() Then
                ShowTrialExpiredMessage("add log files")
                Return
            End If
        End If

        Try
            ' The Using block disposes the dialog once the whole workflow, including the awaited
            ' copy and scan, has finished.
            Using folderDialog As New FolderBrowserDialog()
                folderDialog.Description = "Select folder containing log files to add"
                folderDialog.ShowNewFolderButton = False

                If folderDialog.ShowDialog() = DialogResult.OK Then
                    Dim selectedPath As String = folderDialog.SelectedPath
                    Dim appDataFolder As String = GetApplicationDataFolder()

                    ' Disable menu and show progress
                    AddLogFilesToolStripMenuItem.Enabled = False
                    progressBar.Style = ProgressBarStyle.Marquee
                    lblStatus.Text = "Copying files..."

                    ' Step 1: Copy files from selected folder to app data folder
                    Dim copyResult As CopyResult = Await CopyNewFilesAsync(selectedPath, appDataFolder)
                    ' A copy error is reported, but processing still continues below if some files
                    ' were copied before the failure.
                    If Not String.IsNullOrEmpty(copyResult.ErrorMessage) Then
                        MessageBox.Show($"Error copying log files: {copyResult.ErrorMessage}", "Copy Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                    ' With nothing copied, no scan or cleanup runs; the "No New Files" message
                    ' appears only if there was also no copy error.
                    If copyResult.CopiedCount > 0 Then
                        lblStatus.Text = $"Copied {copyResult.CopiedCount} new files. Processing..."

                        ' Step 2: Scan the app data folder
                        Dim scanResult As ScanResult = Await Task.Run(Function() ScanFolderAndImportData(appDataFolder))

                        ' Step 3: Clean invalid data
                        Dim cleanupResult As (invalidDataPointsRemoved As Integer, emptyFilesRemoved As Integer)

                        ' Handle scan errors
                        If scanResult.HasErrors Then
                            ' As in the other workflows, scan errors are shown but do not prevent
                            ' cleanup and the UI refresh.
                            If Not String.IsNullOrEmpty(scanResult.ErrorMessage) Then
                                MessageBox.Show(scanResult.ErrorMessage, "Scan Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                            If scanResult.Errors.Count > 0 Then
                                MessageBox.Show("The following errors occurred during scanning:" & vbCrLf & vbCrLf &
                                                String.Join(vbCrLf, scanResult.Errors), "Scan Errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            End If
                        End If

                        lblStatus.Text = "Cleaning data..."
                        Application.DoEvents()
                        ' Cleanup runs after the scan, so data imported from the newly copied
                        ' files is also checked.
                        cleanupResult = dbHelper.CleanInvalidData()

                        ' Update UI
                        LoadImportedFiles(currentSortColumn)
                        UpdateStatistics()
                        ' The device combo box is rebuilt and the device display refreshed after
                        ' cleanup, so they reflect the cleaned data.
                        LoadDeviceComboBox()
                        UpdateDeviceDisplay()

                        ' Show comprehensive results
                        Dim resultsMessage As String =
                            "Add Log Files completed!" & vbCrLf & vbCrLf &
                            "Copy Results:" & vbCrLf &
                            $"• Files copied: {copyResult.CopiedCount}" & vbCrLf &
                            $"• Files skipped (duplicates): {copyResult.SkippedCount}" & vbCrLf & vbCrLf &
                            "Scan Results:" & vbCrLf &
                            $"• Total files scanned: {scanResult.TotalScanned}" & vbCrLf &
                            $"• Files imported: {scanResult.ImportedCount}" & vbCrLf &
                            $"• Files skipped (duplicates): {scanResult.SkippedCount}" & vbCrLf & vbCrLf &
                            "Cleanup Results:" & vbCrLf &
                            $"• Removed {cleanupResult.invalidDataPointsRemoved:N0} invalid data points" & vbCrLf &
                            $"• Removed {cleanupResult.emptyFilesRemoved:N0} files with 0 data lines"
                        MessageBox.Show(resultsMessage, "Add Log Files Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ElseIf String.IsNullOrEmpty(copyResult.ErrorMessage) Then
                        ' No new files found
                        MessageBox.Show("No new files found to copy. All files in the selected folder already exist in the application data folder.", "No New Files", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Exceptions from the dialog, copy or scan end up here; Finally still restores the
            ' menu and progress UI.
            MessageBox.Show($"Error adding log files: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Re-enable menu and reset UI
            AddLogFilesToolStripMenuItem.Enabled = True
            ' Resets the UI even when the dialog was cancelled, though nothing was changed in that
            ' case.
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            lblStatus.Text = "Ready"
        End Try
    End Sub

    ' Copy new files asynchronously
    Private Async Function CopyNewFilesAsync(sourceFolder As String, destinationFolder As String) As Task(Of CopyResult)
        ' Runs on a worker thread and returns counts rather than throwing, so the caller can
        ' report partial progress.
        Return Await Task.Run(Function()
                                  Dim copiedCount As Integer = 0
                                  Dim skippedCount As Integer = 0

                                  Try
                                      ' Ensure destination folder exists
                                      If Not Directory.Exists(destinationFolder) Then
                                          ' CreateDirectory also creates any missing parent
                                          ' folders, so a fresh install's data folder is created
                                          ' on first use.
                                          Directory.CreateDirectory(destinationFolder)
                                      End If

                                      ' Get all files from source folder
                                      Dim sourceFiles As String() = Directory.GetFiles(sourceFolder, "*.*", SearchOption.AllDirectories)

                                      ' Copy files that don't already exist
                                      For Each sourceFile As String In sourceFiles
                                          ' Files from all subfolders are placed directly in the
                                          ' destination by file name alone. Two source files with
                                          ' the same name therefore map to the same destination,
                                          ' and the later one is compared against the one just
                                          ' copied.
                                          Dim fileName As String = Path.GetFileName(sourceFile)
                                          Dim destinationFile As String = Path.Combine(destinationFolder, fileName)

                                          If File.Exists(destinationFile) Then
                                              ' Check if the source file is newer or different
                                              Dim sourceInfo As New FileInfo(sourceFile)
                                              Dim destInfo As New FileInfo(destinationFile)

                                              ' The existing file is overwritten when sizes differ
                                              ' or the source is newer. For example, same size and
                                              ' an older source is skipped, while an older source
                                              ' of a different size still overwrites.
                                              If sourceInfo.Length <> destInfo.Length OrElse
                                                 sourceInfo.LastWriteTime > destInfo.LastWriteTime Then
                                                  File.Copy(sourceFile, destinationFile, True)
                                                  copiedCount += 1
                                              Else
                                                  skippedCount += 1
                                              End If
                                          Else
                                              ' Overwrite is False here, so a file that appears at
                                              ' the destination after the Exists check makes Copy
                                              ' throw, which ends the loop through the Catch
                                              ' below.
                                              File.Copy(sourceFile, destinationFile, False)
                                              copiedCount += 1
                                          End If
                                      Next

                                      Return New CopyResult(copiedCount, skippedCount)
                                  Catch ex As Exception
                                      ' The counts reached before the exception are kept: after 3
                                      ' copies and a failure, the result carries 3 copied plus the
                                      ' message, and the caller still goes on to scan.
                                      Return New CopyResult(copiedCount, skippedCount, ex.Message)
                                  End Try
                              End Function)
    End Function

#End Region

#Region "Backup Functionality"

    ''' <summary>
    ''' The path is built as the user profile folder plus "Downloads", not looked up as a shell
    ''' known folder.
    ''' </summary>
    Private Function GetDownloadsFolder() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
    End Function

    ''' <summary>
    ''' Zips every file under the application data folder, subfolders included, into a dated archive
    ''' in Downloads and offers to open that folder.
    ''' </summary>
    Private Async Sub BackupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BackupToolStripMenuItem.Click
        ' Check trial status before allowing operation
        If TrialManager.IsTrialExpired() Then
            Dim licenseStorage As New LicenseStorage()
            If Not licenseStorage.IsLicensed() Then
                ShowTrialExpiredMessage("create backup")
                Return
            End If
        End If

        Try
            BackupToolStripMenuItem.Enabled = False
            progressBar.Style = ProgressBarStyle.Marquee
            lblStatus.Text = "Creating backup..."

            Dim appDataFolder As String = GetApplicationDataFolder()

            ' Check if app data folder exists
            If Not Directory.Exists(appDataFolder) Then
                MessageBox.Show("No application data folder found to backup.", "No Data", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Returning inside Try still runs Finally, so the menu item and progress bar are
                ' restored on these early exits.
                Return
            End If

            ' Check if there are any files to backup
            Dim files As String() = Directory.GetFiles(appDataFolder, "*.*", SearchOption.AllDirectories)
            If files.Length = 0 Then
                MessageBox.Show("No files found in the application data folder to backup.", "No Files", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Get the downloads folder
            Dim downloadsFolder As String = GetDownloadsFolder()

            ' Create downloads folder if it doesn't exist
            If Not Directory.Exists(downloadsFolder) Then
                Directory.CreateDirectory(downloadsFolder)
            End If

            ' Get the backup filename and path
            Dim backupDate As String = DateTime.Now.ToString("yyMMdd")
            ' The date part is two-digit year, month and day, so only one base name exists per day
            ' and the loop below adds counters for repeat backups.
            Dim backupFileName As String = $"SelneTo_{backupDate}.zip"
            Dim backupFilePath As String = Path.Combine(downloadsFolder, backupFileName)

            ' Handle duplicate backup files by adding a counter
            Dim counter As Integer = 1
            Dim originalFilePath As String = backupFilePath
            ' The suffix is always built from the original name, so counters do not stack. If
            ' SelneTo_yyMMdd.zip and its _1 copy exist, this yields _2 rather than _1_2.
            While File.Exists(backupFilePath)
                Dim nameWithoutExt As String = Path.GetFileNameWithoutExtension(originalFilePath)
                Dim extension As String = Path.GetExtension(originalFilePath)
                backupFilePath = Path.Combine(downloadsFolder, $"{nameWithoutExt}_{counter}{extension}")
                counter += 1
            End While

            lblStatus.Text = "Compressing files..."
            Application.DoEvents()

            ' Create the backup zip file
            Dim result As BackupResult = Await CreateBackupZipAsync(appDataFolder, backupFilePath)

            ' Show results
            If result.Success Then
                ' TotalSize and FileCount come from the BackupResult of the zip step, not from the
                ' files array counted above.
                Dim resultMessage As String =
                    "Backup completed successfully!" & vbCrLf & vbCrLf &
                    $"Backup file: {Path.GetFileName(backupFilePath)}" & vbCrLf &
                    $"Location: {downloadsFolder}" & vbCrLf & vbCrLf &
                    $"Files included: {result.FileCount}" & vbCrLf &
                    $"Total size: {result.TotalSize:N0} bytes" & vbCrLf & vbCrLf &
                    "Would you like to open the downloads folder?"

                If MessageBox.Show(resultMessage, "Backup Complete", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    ' UseShellExecute is required for a folder path, so the shell opens it in the
                    ' default file browser instead of trying to run it as a program.
                    Process.Start(New ProcessStartInfo(downloadsFolder) With {.UseShellExecute = True})
                End If
            Else
                MessageBox.Show($"Error creating backup: {result.ErrorMessage}", "Backup Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show($"Error creating backup: {ex.Message}", "Backup Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on success, failure and the early Returns alike, so the menu item is never left
            ' disabled.
            BackupToolStripMenuItem.Enabled = True
            progressBar.Style = ProgressBarStyle.Blocks
            progressBar.Value = 0
            lblStatus.Text = "Ready"
        End Try
    End Sub

#End Region

End Class
