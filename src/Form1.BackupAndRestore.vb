' Zips a folder on a worker thread and restores .log, .kml and .db files from a chosen zip into
' the application data folder. A restore runs in this order: pick the zip, choose whether to
' overwrite, extract in the background, and then either switch to a restored database or rescan
' the folder. In the rescan path the code scans, cleans invalid data and reloads the views. The
' counters and dbPath are written inside the background lambda and read on the UI thread only
' after its Await returns. The progress bar, status label and menu item are reset on the success
' path and in the Catch.
Option Strict On
Option Explicit On

Imports System.Windows.Forms.DataVisualization.Charting
Imports Microsoft.Web.WebView2.Core
Imports System.IO
Imports System.Text.Json
Imports System.IO.Compression
Imports MediaDevices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Backup"

    ' Async method to create backup zip file
    Private Async Function CreateBackupZipAsync(sourceFolder As String, zipFilePath As String) As Task(Of BackupResult)
        ' The work runs on the thread pool, so the caller's thread is not blocked. Any exception
        ' is caught and stored in the returned BackupResult instead of being thrown to the
        ' awaiting caller.
        Return Await Task.Run(Function()
                                  Dim result As New BackupResult()

                                  Try
                                      ' Get all files in the directory
                                      Dim files = Directory.GetFiles(sourceFolder, "*.*", SearchOption.AllDirectories)
                                      ' FileCount is the number of files found, not the number
                                      ' archived. Files that later fail in the loop are still
                                      ' included here.
                                      result.FileCount = files.Length

                                      ' Create the zip file
                                      Using archive = ZipFile.Open(zipFilePath, ZipArchiveMode.Create)
                                          ' Each file has its own Try, so one unreadable or locked
                                          ' file does not abort the whole archive.
                                          For Each filePath In files
                                              Try

                                                  ' The entry name is the path relative to
                                                  ' sourceFolder. For example, with source C:\Data and
                                                  ' file C:\Data\logs\a.log, Substring gives
                                                  ' \logs\a.log and TrimStart gives logs\a.log, which
                                                  ' keeps the folder structure inside the zip.
                                                  Dim entryName = filePath.Substring(sourceFolder.Length).TrimStart(Path.DirectorySeparatorChar)


                                                  archive.CreateEntryFromFile(filePath, entryName)

                                                  ' Add file size to total
                                                  Dim info As New FileInfo(filePath)
                                                  ' This runs after the entry is created, so TotalSize
                                                  ' sums the uncompressed sizes of files actually
                                                  ' added and ignores skipped ones.
                                                  result.TotalSize += info.Length

                                              Catch ex As Exception
                                                  ' Skip files that can't be added
                                              End Try
                                          Next
                                      End Using

                                      ' Success is True even when some files were skipped by the
                                      ' inner Catch. Only a failure to list the folder or to open
                                      ' the zip makes it False.
                                      result.Success = True

                                  Catch ex As Exception
                                      ' The message from the listing or zip-open failure is
                                      ' returned for the caller to show.
                                      result.Success = False
                                      result.ErrorMessage = ex.Message
                                  End Try

                                  Return result
                              End Function)
    End Function

#End Region

#Region "Restore"

    Private Async Sub RestoreToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RestoreToolStripMenuItem.Click
        Using ofd As New OpenFileDialog
            ofd.Title = "Select a SelneTo Backup (.zip)"
            ofd.Filter = "Zip Files (*.zip)|*.zip"
            ofd.RestoreDirectory = True
            ' The file dialog starts in the downloads folder, and RestoreDirectory puts the
            ' working directory back after the dialog closes.
            ofd.InitialDirectory = GetDownloadsFolder()

            If ofd.ShowDialog() <> DialogResult.OK Then Exit Sub

            Dim zipPath = ofd.FileName
            Dim applicationDataFolder = GetApplicationDataFolder()
            ' The comparer is case-insensitive, so entries ending in .LOG or .Db are also
            ' restored.
            Dim validExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".log", ".kml", ".db"}

            ' Ask whether to overwrite existing files
            Dim overwriteResult As DialogResult = MessageBox.Show(
            "Do you want to overwrite all files in the application data folder with the files from the backup?" & vbCrLf & vbCrLf &
            "'Yes' to overwrite all, or" & vbCrLf &
            "'No' to only add new files.",
            "Restore Options",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question
        )

            ' Cancel, which is also returned when the box is closed, leaves before any UI or file
            ' changes.
            If overwriteResult = DialogResult.Cancel Then Exit Sub

            Dim overwriteAll = (overwriteResult = DialogResult.Yes)

            Try
                ' Update UI to show restore in progress
                progressBar.Style = ProgressBarStyle.Marquee
                lblStatus.Text = "Restoring files..."

                ' Disabling the menu item keeps a second restore from starting while this one is
                ' awaited.
                RestoreToolStripMenuItem.Enabled = False

                ' Extract zip file in background
                Dim filesRestored As Integer = 0
                Dim filesSkipped As Integer = 0
                Dim filesError As Integer = 0
                Dim hadLogsToClean As Boolean = False
                ' dbPath stays Nothing unless a .db entry is actually extracted. If the zip holds
                ' several, the last one extracted wins.
                Dim dbPath As String = Nothing

                Await Task.Run(Sub()
                                   Using archive = ZipFile.OpenRead(zipPath)
                                       Dim validEntries As New List(Of ZipArchiveEntry)
                                       For Each entry In archive.Entries
                                           If validExtensions.Contains(Path.GetExtension(entry.FullName)) Then
                                               hadLogsToClean = True
                                               validEntries.Add(entry)
                                           End If
                                       Next
                                       ' An exception thrown here passes through the Await to the
                                       ' Catch below, which resets the UI and shows this message.
                                       If validEntries.Count = 0 Then
                                           Throw New Exception("The selected zip file does not contain any .log, .kml, or .db files.")
                                       End If

                                       For Each entry In validEntries
                                           Try
                                               ' GetFileName flattens folders, so logs/a.log and
                                               ' old/a.log both target the same file. With
                                               ' overwrite the later entry replaces the earlier
                                               ' one; without it the later entry is counted as
                                               ' skipped.
                                               Dim destinationPath = Path.Combine(applicationDataFolder, Path.GetFileName(entry.FullName))

                                               ' In no-overwrite mode an existing file is never
                                               ' touched. It is counted as skipped rather than as
                                               ' an error.
                                               If File.Exists(destinationPath) AndAlso Not overwriteAll Then
                                                   filesSkipped += 1
                                                   Continue For
                                               End If

                                               ' The overwrite flag is passed through. In
                                               ' no-overwrite mode the file did not exist at the
                                               ' check, so extraction only fails if it was created
                                               ' in between; that failure is counted as an error.
                                               entry.ExtractToFile(destinationPath, overwriteAll)
                                               filesRestored += 1
                                               ' Only an extracted .db is recorded, so a database
                                               ' skipped because it already existed is not offered
                                               ' for loading.
                                               If Path.GetExtension(entry.FullName).Equals(".db", StringComparison.OrdinalIgnoreCase) Then
                                                   dbPath = destinationPath
                                               End If

                                           Catch ex As Exception
                                               ' A failed entry is counted and the loop continues
                                               ' with the next entry.
                                               filesError += 1
                                           End Try
                                       Next
                                   End Using
                               End Sub)

                ' Reset progress bar
                progressBar.Style = ProgressBarStyle.Continuous
                progressBar.Value = 0
                lblStatus.Text = "Ready"

                RestoreToolStripMenuItem.Enabled = True

                ' Check if we should offer to load the restored database
                If Not String.IsNullOrEmpty(dbPath) AndAlso File.Exists(dbPath) Then
                    Dim loadDbResult As DialogResult = MessageBox.Show(
                    "A database file was restored. Do you want to use the restored database (replacing the current one)?" & vbCrLf & vbCrLf &
                    "'Yes' to use the restored database, or " & vbCrLf &
                    "'No' to scan and import the log files into a new database.",
                    "Database Restore",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question
                )

                    ' Choosing Yes replaces the helper instance and rebuilds the file list,
                    ' statistics and device views from it.
                    If loadDbResult = DialogResult.Yes Then
                        ' Load the restored database
                        dbHelper = New DatabaseHelper()
                        ' Reload data
                        LoadImportedFiles(currentSortColumn)
                        UpdateStatistics()
                        LoadDeviceComboBox()
                        UpdateDeviceDisplay()

                        MessageBox.Show("Restored database loaded successfully!", "Database Restored", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Exit Sub skips the summary message and the log rescan entirely.
                        Exit Sub
                    End If
                End If

                ' Show completion message
                MessageBox.Show($"Restore complete!" & vbCrLf & vbCrLf &
                             $"Files restored: {filesRestored}" & vbCrLf &
                             $"Files skipped: {filesSkipped}" & vbCrLf &
                             $"Errors: {filesError}",
                             "Restore Complete",
                             MessageBoxButtons.OK,
                             MessageBoxIcon.Information)

                ' Scan log files for data if any .log files were restored
                progressBar.Style = ProgressBarStyle.Marquee
                lblStatus.Text = "Scanning and cleaning restored log files..."

                Await Task.Run(Sub()
                                   ' The whole application data folder is scanned, not just the
                                   ' restored files, with UpdateProgress receiving progress
                                   ' updates.
                                   scanner.ScanFolder(applicationDataFolder, AddressOf UpdateProgress)
                               End Sub)

                ' Clean invalid data
                dbHelper.CleanInvalidData()

                ' Reload data
                LoadImportedFiles(currentSortColumn)
                UpdateStatistics()
                LoadDeviceComboBox()
                UpdateDeviceDisplay()

                ' Reset progress bar
                progressBar.Style = ProgressBarStyle.Continuous
                progressBar.Value = 0
                lblStatus.Text = "Ready"

            Catch ex As Exception
                ' Reset UI on error
                progressBar.Style = ProgressBarStyle.Continuous
                progressBar.Value = 0
                lblStatus.Text = "Ready"

                RestoreToolStripMenuItem.Enabled = True

                MessageBox.Show($"Error during restore: {ex.Message}", "Restore Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

#End Region

End Class
