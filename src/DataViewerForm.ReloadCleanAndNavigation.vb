' These handlers let the user restore the file on screen from its source data, strip points with
' bad GPS or zero altitude from it, and step through the imported file list. They share form
' state: allLogFiles, currentFileIndex, logFileId and fileName. Navigation turns a list entry into
' a database id through dbHelper.GetLogFileId before calling LoadDataForFile and SetupNavigation.
' Reload and Clean ask for confirmation with No as the default answer, call dbHelper, and reset
' the cursor and their button in Finally. When a clean deletes the whole file, the list is fetched
' again and the view moves to the entry now at the same position, or the form closes.
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class DataViewerForm
    Inherits System.Windows.Forms.Form

    Private Sub btnReload_Click(sender As Object, e As EventArgs) Handles btnReload.Click
        Try
            ' The guard checks only the list position; the reload itself acts on logFileId, which
            ' the navigation code sets together with currentFileIndex.
            If allLogFiles Is Nothing OrElse currentFileIndex < 0 OrElse currentFileIndex >= allLogFiles.Count Then
                MessageBox.Show("No log file selected for reload.", "Reload Log File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Dim currentFile = allLogFiles(currentFileIndex)
            ' This fetch only supplies the count shown in the dialog, and a Nothing result is
            ' shown as 0.
            Dim currentDataPoints = dbHelper.GetLogData(logFileId)

            ' Show confirmation dialog with reload information
            Dim confirmMessage As String = ""
            confirmMessage &= $"Reload log file from original data?" & vbCrLf & vbCrLf
            confirmMessage &= $"File: {currentFile.FileName}" & vbCrLf
            confirmMessage &= $"Current data points: {If(currentDataPoints IsNot Nothing, currentDataPoints.Count.ToString(), "0")}" & vbCrLf & vbCrLf
            confirmMessage &= "This will:" & vbCrLf
            confirmMessage &= "• Remove all current data points from the database" & vbCrLf
            confirmMessage &= "• Re-import the original log file data" & vbCrLf
            confirmMessage &= "• Skip the data cleaning process (include all original data)" & vbCrLf & vbCrLf
            confirmMessage &= "This action cannot be undone. Continue?"

            ' Button2 makes No the default, so pressing Enter cancels.
            Dim result = MessageBox.Show(confirmMessage, "Confirm Reload", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)

            If result = DialogResult.Yes Then
                ' Disable the reload button during operation
                Cursor = Cursors.WaitCursor
                ' The button is disabled only after the user confirms; the Finally block turns it
                ' back on whatever path leaves the Try.
                btnReload.Enabled = False

                ' Perform the reload operation
                Dim success As Boolean = dbHelper.ReloadLogFileFromOriginal(logFileId)

                ' The grid is refreshed first, then the data is read again from the database so
                ' the message reports the count actually stored.
                If success Then
                    ' Reload the data in the data viewer
                    LoadDataForFile(logFileId)

                    ' Count the new data points
                    Dim newDataPoints = dbHelper.GetLogData(logFileId)
                    Dim newCount As Integer = If(newDataPoints IsNot Nothing, newDataPoints.Count, 0)

                    MessageBox.Show("Log file successfully reloaded!" & vbCrLf & vbCrLf &
                                  $"Original data restored with {newCount:N0} data points." & vbCrLf &
                                  "All original data points included (no cleaning applied).",
                                  "Reload Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else
                    ' A False return lands here; exceptions thrown by the helper go to the Catch
                    ' below instead.
                    MessageBox.Show("Failed to reload the log file. The original file may not exist or there was an error during import.",
                                  "Reload Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show($"Error during reload operation: {ex.Message}", "Reload Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Re-enable the reload button
            Cursor = Cursors.Default
            ' Finally also runs after the early Return at the top, so the button ends up enabled
            ' even when nothing was selected.
            btnReload.Enabled = True
        End Try
    End Sub

    Private Sub btnClean_Click(sender As Object, e As EventArgs) Handles btnClean.Click
        Try
            If allLogFiles Is Nothing OrElse currentFileIndex < 0 OrElse currentFileIndex >= allLogFiles.Count Then
                MessageBox.Show("No log file selected for cleaning.", "Clean Log File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Dim currentFile = allLogFiles(currentFileIndex)
            Dim currentDataPoints = dbHelper.GetLogData(logFileId)

            ' A file with no points has nothing to clean, so the method stops before counting.
            If currentDataPoints Is Nothing OrElse currentDataPoints.Count = 0 Then
                MessageBox.Show("No data points found to clean.", "No Data", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Count the invalid data points
            Dim invalidGPSCount As Integer = 0
            Dim invalidAltitudeCount As Integer = 0
            Dim totalInvalidCount As Integer = 0

            For Each dp As LogDataPoint In currentDataPoints
                ' The sum of both counters before this point is checked, so a point that fails
                ' both tests adds only one to the total.
                Dim countedBefore As Integer = invalidGPSCount + invalidAltitudeCount
                ' Check for invalid GPS coordinates
                If dp.Latitude.HasValue AndAlso dp.Longitude.HasValue Then
                    ' A point is only checked when both coordinates are present, and a point
                    ' missing either one is never counted. Either coordinate being exactly 0 is
                    ' enough: latitude 51.5 with longitude 0 counts as invalid.
                    If dp.Latitude.Value = 0 OrElse dp.Longitude.Value = 0 OrElse
                       dp.Latitude.Value < -90 OrElse dp.Latitude.Value > 90 OrElse
                       dp.Longitude.Value < -180 OrElse dp.Longitude.Value > 180 Then
                        invalidGPSCount += 1
                    End If
                End If

                ' Check for zero altitude
                If dp.Altitude.HasValue AndAlso dp.Altitude.Value = 0 Then
                    ' A missing altitude is not counted; only a stored value of exactly 0 is.
                    invalidAltitudeCount += 1
                End If

                ' A point that fails both checks is counted in both totals but once here. For
                ' example, a point at 0,0 with altitude 0 adds 1 to each count and 1 to the total.
                If invalidGPSCount + invalidAltitudeCount > countedBefore Then totalInvalidCount += 1
            Next

            ' For example, 500 points with 20 bad GPS, 30 zero altitude and 10 of those in both
            ' give a total of 40 and 460 remaining. These figures come from this local pass, while
            ' the completion messages use the counts returned by CleanSingleLogFile.
            Dim remainingCount As Integer = currentDataPoints.Count - totalInvalidCount

            ' Show confirmation dialog
            Dim confirmMessage As String = ""
            confirmMessage &= $"Clean log file data?" & vbCrLf & vbCrLf
            confirmMessage &= $"File: {currentFile.FileName}" & vbCrLf
            confirmMessage &= $"Current data points: {currentDataPoints.Count:N0}" & vbCrLf & vbCrLf
            confirmMessage &= "This will remove:" & vbCrLf
            confirmMessage &= $"• Invalid GPS data: {invalidGPSCount:N0} points" & vbCrLf
            confirmMessage &= $"• Zero altitude data: {invalidAltitudeCount:N0} points" & vbCrLf
            confirmMessage &= $"• Total to remove: {totalInvalidCount:N0} points" & vbCrLf
            confirmMessage &= $"• Remaining points: {remainingCount:N0}" & vbCrLf & vbCrLf

            ' When nothing would survive, the dialog warns that the whole file goes, and the icon
            ' switches to Error.
            If remainingCount = 0 Then
                confirmMessage &= "⚠️ WARNING: All data points will be removed!" & vbCrLf
                confirmMessage &= "The entire log file will be deleted from the database." & vbCrLf & vbCrLf
            End If

            confirmMessage &= "This action cannot be undone. Continue?"

            Dim result = MessageBox.Show(confirmMessage, "Confirm Clean",
                                       MessageBoxButtons.YesNo, If(remainingCount = 0, MessageBoxIcon.Error, MessageBoxIcon.Warning),
                                       MessageBoxDefaultButton.Button2)

            If result = DialogResult.Yes Then
                ' Disable the clean button during operation
                Cursor = Cursors.WaitCursor
                btnClean.Enabled = False

                ' Perform the cleaning operation
                Dim cleanResult As CleanSingleFileResult = dbHelper.CleanSingleLogFile(logFileId)

                ' An empty ErrorMessage means success; RemovedFile then tells whether the log file
                ' record itself was deleted.
                If String.IsNullOrEmpty(cleanResult.ErrorMessage) Then
                    If cleanResult.RemovedFile Then
                        ' File was removed because all data points were invalid
                        MessageBox.Show("Log file cleaned and removed!" & vbCrLf & vbCrLf &
                                      $"All {cleanResult.RemovedDataPoints:N0} data points were invalid and have been removed." & vbCrLf &
                                      "The log file has been deleted from the database.",
                                      "Clean Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)

                        ' Raise the LogFileDeleted event
                        Dim args As New LogFileDeletedEventArgs() With {
                            .DeletedFileName = currentFile.FileName,
                            .DeletedFilePath = currentFile.FilePath,
                            .DeletedDataPoints = cleanResult.RemovedDataPoints,
                            .RemainingFileCount = allLogFiles.Count - 1
                        }
                        ' RemainingFileCount is taken from the list as it was before the refresh,
                        ' minus the one deleted file.
                        RaiseEvent LogFileDeleted(Me, args)

                        ' Refresh the file list and try to navigate to another file if available
                        allLogFiles = dbHelper.GetAllImportedFiles("StartDateTime", currentDeviceSerialNumber)

                        If allLogFiles.Count > 0 Then
                            ' Try to navigate to the next or previous file
                            Dim targetIndex = System.Math.Min(currentFileIndex, allLogFiles.Count - 1)
                            ' Keeping the same position selects the file that followed the deleted
                            ' one, or the new last file. With 5 files and index 4 deleted, Min(4,
                            ' 3) gives 3; with index 2 deleted, the index stays 2.
                            currentFileIndex = targetIndex
                            Dim targetFile = allLogFiles(targetIndex)
                            Dim newLogFileId = dbHelper.GetLogFileId(targetFile.FilePath)

                            ' The view only switches when the list entry's path resolves to a
                            ' database id.
                            If newLogFileId.HasValue Then
                                logFileId = newLogFileId.Value
                                fileName = targetFile.FileName
                                ' Reload the current form with the new file
                                Me.Text = $"Data Viewer - {targetFile.FileName}"
                                LoadDataForFile(newLogFileId.Value)
                                SetupNavigation()
                            End If
                        Else
                            ' No files remaining, close the form
                            MessageBox.Show("No log files remaining. The data viewer will now close.", "No Files",
                                          MessageBoxButtons.OK, MessageBoxIcon.Information)
                            ' The refreshed list is empty, so there is nothing left to show.
                            Me.Close()
                        End If

                    Else
                        ' File still has some valid data points - reload the data
                        LoadDataForFile(logFileId)

                        ' These counts come from the helper's result, not from the preview pass
                        ' above.
                        MessageBox.Show("Log file cleaned successfully!" & vbCrLf & vbCrLf &
                                      $"Removed {cleanResult.RemovedDataPoints:N0} invalid data points." & vbCrLf &
                                      $"Remaining data points: {cleanResult.RemainingDataPoints:N0}",
                                      "Clean Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                Else
                    ' The helper reports failure through ErrorMessage rather than by throwing;
                    ' thrown exceptions are still caught below.
                    MessageBox.Show($"Error during cleaning: {cleanResult.ErrorMessage}",
                                  "Clean Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show($"Error during cleaning operation: {ex.Message}", "Clean Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Re-enable the clean button
            Cursor = Cursors.Default
            btnClean.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as one point has both coordinates non-zero and within latitude ±90 and
    ''' longitude ±180. A Nothing list, an empty list, or a list with only Nothing entries returns
    ''' False.
    ''' </summary>
    Private Function HasGPSData(dataPoints As List(Of LogDataPoint)) As Boolean
        If dataPoints Is Nothing Then Return False

        For Each point In dataPoints
            If point IsNot Nothing Then
                ' Check if this point has valid GPS coordinates that are not 0,0
                If point.Latitude.HasValue AndAlso point.Longitude.HasValue AndAlso
                   point.Latitude.Value <> 0 AndAlso point.Longitude.Value <> 0 AndAlso
                   point.Latitude.Value >= -90 AndAlso point.Latitude.Value <= 90 AndAlso
                   point.Longitude.Value >= -180 AndAlso point.Longitude.Value <= 180 Then
                    ' The scan stops at the first usable point, so a long list with early GPS
                    ' returns quickly.
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        ' With an empty list, Count - 1 is -1, so the index can never move forward.
        If allLogFiles IsNot Nothing AndAlso currentFileIndex < allLogFiles.Count - 1 Then
            currentFileIndex += 1
            ' The index is advanced before LoadFileByIndex runs, and that method sets it again
            ' once the id resolves.
            LoadFileByIndex(currentFileIndex)
        End If
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As EventArgs) Handles btnPrevious.Click
        ' Index 0 is the first file, so Previous does nothing there.
        If allLogFiles IsNot Nothing AndAlso currentFileIndex > 0 Then
            currentFileIndex -= 1
            LoadFileByIndex(currentFileIndex)
        End If
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: resolve the id, update the shared state and title, load the
    ''' data, refresh the navigation buttons, then refresh the KML view. Out-of-range indexes,
    ''' Nothing entries and a missing dbHelper return without changing anything.
    ''' </summary>
    Private Sub LoadFileByIndex(index As Integer)
        If allLogFiles Is Nothing OrElse index < 0 OrElse index >= allLogFiles.Count Then
            Return
        End If

        Dim selectedFile = allLogFiles(index)
        If selectedFile Is Nothing OrElse dbHelper Is Nothing Then
            Return
        End If

        ' Files are matched to database records by FilePath, not by their position in the list.
        Dim newLogFileId = dbHelper.GetLogFileId(selectedFile.FilePath)

        ' When no id is found, the form keeps showing the previous file and its state.
        If newLogFileId.HasValue Then
            ' Update current index
            currentFileIndex = index

            ' Update current log file ID
            logFileId = newLogFileId.Value
            fileName = selectedFile.FileName

            ' Update form title
            Me.Text = $"Data Viewer - {selectedFile.FileName}"

            ' The new id is passed straight in so the data load does not depend on the order of
            ' the field updates above.
            LoadDataForFile(newLogFileId.Value)

            ' Update navigation button states
            SetupNavigation()

            'Update Kml Viewer
            UpdateKMLViewerForCurrentFile()
        End If
    End Sub

    Private Sub UpdateKMLViewerForCurrentFile()
        ' Any error is swallowed, so a KML problem never interrupts file navigation.
        Try
            ' Check if we have a valid KML viewer form
            If kmlViewerForm Is Nothing OrElse kmlViewerForm.IsDisposed Then
                ' Only an open, undisposed KML viewer is refreshed; none is opened here.
                Return
            End If

            ' Get the current file information
            If allLogFiles Is Nothing OrElse currentFileIndex < 0 OrElse currentFileIndex >= allLogFiles.Count Then
                Return
            End If

            Dim currentFile = allLogFiles(currentFileIndex)
            ' The id is looked up again from the current list entry rather than read from
            ' logFileId.
            Dim newLogFileId = dbHelper.GetLogFileId(currentFile.FilePath)

            If Not newLogFileId.HasValue Then
                Return
            End If

            ' Generate new KML content for the current file
            Dim kmlContent As String = GenerateKMLContent(newLogFileId.Value, currentFile.FileName)
            ' The KML is rebuilt from the database for the new file and passed to the viewer
            ' together with the file name.
            UpdateKMLViewer(kmlContent, currentFile.FileName)

        Catch ex As Exception
            ' Silent error handling for file navigation KML updates
        End Try
    End Sub

End Class
