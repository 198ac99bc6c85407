' Handles deleting data points from the current log file, exporting its GPS track as KML for a map
' view, restoring unit and map preferences into menu check marks, and arranging the summary, grid
' and chart into the modern layout hosts. Both delete handlers write through dbHelper, then reload
' with LoadDataForFile and reset chart highlights with ClearChartHighlighting. The map handler
' filters points, builds KML text, saves it under the folder from GetApplicationDataFolder, and
' routes it by the MapView setting to the internal viewer or OpenInGoogleEarthPro.
' EnsureChartAreaHostStructure wraps the chart in plot and side-toolbar panels once. When that has
' run, ApplyDataViewerLayout moves the whole wrapper rather than the bare chart.
Imports System.Globalization
Imports System.IO

Partial Public Class DataViewerForm
    Inherits Form

    ''' <summary>
    ''' Delete data points before the selected row (from top of list to selected row - 1)
    ''' </summary>
    Private Sub BtnDeleteBefore_Click(sender As Object, e As EventArgs)
        ' The row at SelectedRows(0) sets the boundary, so with several rows selected only that
        ' one row counts.
        If dgvData.SelectedRows.Count = 0 Then Return

        Dim selectedRowIndex = dgvData.SelectedRows(0).Index
        ' Row 0 has nothing above it. Grid row indexes are used directly as positions in
        ' dgvDataPoints, so a selected index of 3 deletes list entries 0, 1 and 2.
        If selectedRowIndex <= 0 OrElse dgvDataPoints Is Nothing OrElse selectedRowIndex > dgvDataPoints.Count Then Return

        ' Collect IDs for all data points before the selected row (from 0 to selectedRowIndex-1)
        Dim idsToDelete As New List(Of Long)
        For i = 0 To selectedRowIndex - 1
            Dim dataId = dgvDataPoints(i).Id
            ' Points with an Id of 0 or below have no database id and are skipped, so the
            ' confirmed count can be lower than the number of rows above the selection.
            If dataId > 0 Then
                idsToDelete.Add(dataId)
            End If
        Next

        If idsToDelete.Count = 0 Then Return

        ' N0 adds group separators in the current culture, e.g. 1234 shows as "1,234" under en-US.
        Dim confirmResult = MessageBox.Show($"Delete {idsToDelete.Count:N0} data point(s) before the selected row? This cannot be undone.", "Delete Before", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

        If confirmResult = DialogResult.Yes Then
            ' Stop any scroll update timer
            If scrollUpdateTimer IsNot Nothing Then
                ' The timer is stopped and released before the grid is reloaded, so no pending
                ' scroll update runs against rows that are about to be replaced.
                scrollUpdateTimer.Stop()
                scrollUpdateTimer.Dispose()
                scrollUpdateTimer = Nothing
            End If

            ' Finally restores the cursor even if the delete or the reload throws. The exception
            ' itself is not caught here.
            Cursor = Cursors.WaitCursor
            Try
                ' Delete data points by IDs
                dbHelper.DeleteDataPointsByIds(logFileId, idsToDelete)

                ' Reload data
                LoadDataForFile(logFileId)
                ' This also leaves the chart click and move handlers attached once, besides
                ' clearing the strip lines.
                ClearChartHighlighting()

                ' Select the first row
                If dgvData.RowCount > 0 Then
                    ' The old selection index no longer points to the same point after the reload,
                    ' so the view restarts at the top.
                    HighlightDataGridRow(0)

                    If chartScrollBar IsNot Nothing AndAlso Not chartScrollBar.IsDisposed Then
                        Dim targetValue = 0
                        ' The target is clamped into Minimum..Maximum, so a bar whose Minimum is
                        ' above 0 lands on its Minimum instead.
                        chartScrollBar.Value = Math.Max(chartScrollBar.Minimum, Math.Min(targetValue, chartScrollBar.Maximum))
                    End If
                End If
            Finally
                Cursor = Cursors.Default
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes each selected row's data point one at a time, recounts the file's stored lines,
    ''' refreshes the file list and reloads the same file, found again by its path.
    ''' </summary>
    Private Sub BtnDeleteSelected_Click(sender As Object, e As EventArgs)
        If dgvData.SelectedRows.Count = 0 Then Return

        ' Protect against deleting all data points
        If dgvData.SelectedRows.Count >= dgvData.Rows.Count Then
            MessageBox.Show("Cannot delete all data points in a log file. At least one data point must remain.", "Delete Protection", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            dgvData.ClearSelection()
            Return
        End If

        Dim confirmResult = MessageBox.Show($"Delete {dgvData.SelectedRows.Count} selected data points? This cannot be undone.", "Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

        If confirmResult = DialogResult.Yes Then
            ' Save current file path before deletion
            Dim currentFilePath As String = ""
            ' The path is captured before the file list is replaced, because the index may point
            ' to a different file afterwards. The path is how the file is found again.
            If currentFileIndex >= 0 AndAlso allLogFiles IsNot Nothing AndAlso currentFileIndex < allLogFiles.Count Then
                currentFilePath = allLogFiles(currentFileIndex).FilePath
            End If

            ' Delete the selected data points
            Dim deletedCount As Integer = 0
            For Each row As DataGridViewRow In dgvData.SelectedRows
                Dim selectedIndex = row.Index
                ' Rows whose index falls outside dgvDataPoints are skipped and not counted.
                If selectedIndex >= 0 AndAlso selectedIndex < dgvDataPoints.Count Then
                    Dim dataPoint = dgvDataPoints(selectedIndex)
                    If dataPoint.Id > 0 Then
                        Dim rowsAffected = dbHelper.DeleteDataPointById(dataPoint.Id)
                        ' deletedCount adds up the rows the database reports as affected. A
                        ' timestamp match that hits several rows can therefore push it above the
                        ' number of selected rows.
                        deletedCount += rowsAffected
                    Else
                        ' Fallback to timestamp-based deletion for older data points
                        Dim rowsAffected = dbHelper.DeleteDataPointByTimestamp(logFileId, dataPoint.Timestamp)
                        deletedCount += rowsAffected
                    End If
                End If
            Next
            ' The stored line count is recomputed by re-reading all of the file's points, not by
            ' subtracting deletedCount.
            dbHelper.UpdateLogFileDataLineCount(logFileId, dbHelper.GetLogData(logFileId).Count)

            ' Refresh the file list to update the count
            allLogFiles = dbHelper.GetAllImportedFiles("StartDateTime", currentDeviceSerialNumber)

            ' Find the same file by path in the refreshed list
            Dim backToCurrentIndex As Integer = allLogFiles.FindIndex(Function(f) f.FilePath = currentFilePath)

            ' GetAllImportedFiles returns a new list, so the old index may no longer refer to the
            ' same file. The path lookup decides which branch runs.
            If backToCurrentIndex >= 0 Then
                ' Found the same file, update the index
                currentFileIndex = backToCurrentIndex
                ' The id is looked up again by path rather than reusing logFileId. If the lookup
                ' yields no value, nothing is reloaded.
                Dim updatedLogFileId = dbHelper.GetLogFileId(currentFilePath)
                If updatedLogFileId.HasValue Then
                    LoadDataForFile(updatedLogFileId.Value)
                    ClearChartHighlighting()
                End If
            Else
                ' Deleted file no longer exists, go to another file
                If allLogFiles.Count > 0 Then
                    ' Clamps to the last file when the list shrank; index 5 with 3 files left
                    ' gives index 2, and no current file (-1) gives the first.
                    currentFileIndex = Math.Max(0, Math.Min(currentFileIndex, allLogFiles.Count - 1))
                    ' The clamped index is written back to currentFileIndex before it is used, so
                    ' the form stays on the file that was loaded.
                    Dim fallbackFile As LogFileInfo = allLogFiles(currentFileIndex)
                    Dim updatedLogFileId = dbHelper.GetLogFileId(fallbackFile.FilePath)
                    If updatedLogFileId.HasValue Then
                        LoadDataForFile(updatedLogFileId.Value)
                        ClearChartHighlighting()
                    End If
                Else
                    ' No files left
                    dgvData.Rows.Clear()
                    ' Only the grid rows and the chart series are cleared. The strip lines and the
                    ' file list state are left as they are.
                    chartAltitude.Series.Clear()
                    MessageBox.Show("No log files remaining.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If

            ' This runs after every confirmed deletion, including the path where no files remain.
            MessageBox.Show($"Deleted {deletedCount} data points.", "Delete Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Any exception is swallowed. If clearing the strip lines throws, AddChartMouseSelection is
    ''' skipped for that call.
    ''' </summary>
    Private Sub ClearChartHighlighting()
        Try
            ' Clear strip lines
            If chartAltitude.ChartAreas.Count > 0 Then
                ' Only the first chart area's X-axis strip lines are cleared.
                chartAltitude.ChartAreas(0).AxisX.StripLines.Clear()
            End If

            ' Attach the mouse event handlers once again, after removing them
            AddChartMouseSelection()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes chart mouse event handlers safely
    ''' </summary>
    Private Sub RemoveChartMouseHandlers()
        ' In VB, RemoveHandler for a delegate that is not attached does nothing. The Try only
        ' guards other failures.
        Try
            RemoveHandler chartAltitude.MouseClick, AddressOf Chart_MouseClick
            RemoveHandler chartAltitude.MouseMove, AddressOf Chart_MouseMove
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gets the application data folder path, creating it if necessary
    ''' </summary>
    Private Function GetApplicationDataFolder() As String
        Try
            ' Returns a per-user roaming application data folder plus a fixed subfolder, creating
            ' the subfolder the first time.
            Dim appDataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SelneTo")

            If Not Directory.Exists(appDataFolder) Then
                Directory.CreateDirectory(appDataFolder)
            End If

            Return appDataFolder
        Catch ex As Exception
            ' Fallback to temp directory if ApplicationData is not accessible
            Return Path.Combine(Path.GetTempPath(), "SelneTo")
        End Try
    End Function

    ''' <summary>
    ''' Handles the View Map button - uses user preference to view flight track
    ''' </summary>
    Private Sub btnViewMap_Click(sender As Object, e As EventArgs) Handles btnViewMap.Click
        ' The whole export sits inside one Try, so failures in the query, the KML build or the
        ' file write all end in the error message box.
        Try
            ' Load user preference
            Dim mapView As String = My.Settings.MapView
            ' An empty setting falls back to the internal viewer, the same default LoadSettings
            ' uses.
            If String.IsNullOrEmpty(mapView) Then
                mapView = "Internal"
            End If

            ' Get all data points for the current log file
            Dim dataPoints As List(Of LogDataPoint) = dbHelper.GetLogData(logFileId)

            ' A missing list and an empty list give the same message.
            If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then
                MessageBox.Show("No data points available to export.", "View Map", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Filter out data points without valid coordinates
            Dim validPoints As New List(Of LogDataPoint)
            For Each dp In dataPoints
                ' An exact 0 on either axis counts as "no fix", so a point lying exactly on the
                ' equator or the prime meridian is dropped too. For example, latitude 0 with
                ' longitude 12.5 is excluded. Latitude must lie within -90..90 and longitude
                ' within -180..180.
                If dp IsNot Nothing AndAlso dp.Latitude.HasValue AndAlso dp.Longitude.HasValue AndAlso
                    dp.Latitude.Value <> 0 AndAlso dp.Longitude.Value <> 0 AndAlso
                    dp.Latitude.Value >= -90 AndAlso dp.Latitude.Value <= 90 AndAlso
                    dp.Longitude.Value >= -180 AndAlso dp.Longitude.Value <= 180 Then
                    validPoints.Add(dp)
                End If
            Next

            If validPoints.Count = 0 Then
                MessageBox.Show("No valid GPS data found in this log file.", "View Map", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Generate KML content
            Dim kmlBuilder As New System.Text.StringBuilder()
            kmlBuilder.AppendLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            kmlBuilder.AppendLine("<kml xmlns=""http://www.opengis.net/kml/2.2"">")
            kmlBuilder.AppendLine("  <Document>")
            ' fileName is XML-escaped because it goes into element text. For example, "&" becomes
            ' "&amp;".
            kmlBuilder.AppendLine("    <name>Flight Track - " & System.Security.SecurityElement.Escape(fileName) & "</name>")
            kmlBuilder.AppendLine("    <description>Flight track exported from SelneTo</description>")
            kmlBuilder.AppendLine("    <Placemark>")
            kmlBuilder.AppendLine("      <name>Flight Track</name>")
            kmlBuilder.AppendLine("      <Style>")
            kmlBuilder.AppendLine("        <LineStyle>")
            kmlBuilder.AppendLine("          <color>ff00ffff</color>") ' Cyan color
            kmlBuilder.AppendLine("          <width>3</width>")
            kmlBuilder.AppendLine("        </LineStyle>")
            kmlBuilder.AppendLine("      </Style>")
            kmlBuilder.AppendLine("      <LineString>")
            kmlBuilder.AppendLine("        <altitudeMode>absolute</altitudeMode>")
            kmlBuilder.AppendLine("        <extrude>1</extrude>")
            kmlBuilder.AppendLine("        <coordinates>")

            ' Add coordinates (longitude, latitude, altitude)
            For Each dp In validPoints
                ' KML coordinates are written as longitude,latitude,altitude. The invariant
                ' culture keeps "." as the decimal mark, so 46.5 is written as "46.500000" rather
                ' than with a comma that would split the tuple. A missing altitude is written as
                ' 0.
                kmlBuilder.AppendLine("          " & dp.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & dp.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & (If(dp.Altitude.HasValue, dp.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture), "0")))
            Next

            kmlBuilder.AppendLine("        </coordinates>")
            kmlBuilder.AppendLine("      </LineString>")
            kmlBuilder.AppendLine("    </Placemark>")

            ' Create per-vertex metadata JSON (times + altitudes)
            Dim vertexTimes = validPoints.Select(Function(p) p.Timestamp.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")).ToList()
            ' Altitudes are rounded to 2 decimals, e.g. 1234.5678 becomes 1234.57. 0R keeps a
            ' missing altitude as a Double, so the list stays List(Of Double).
            Dim vertexAlts = validPoints.Select(Function(p) If(p.Altitude.HasValue, Math.Round(p.Altitude.Value, 2), 0R)).ToList()
            ' This serializes to a single JSON object holding two parallel arrays.
            Dim traceJson = System.Text.Json.JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                {"vertexTimes", vertexTimes},
                {"vertexAlts", vertexAlts}
            })

            ' Add CDATA-wrapped metadata placemark (hidden in Google Earth)
            kmlBuilder.AppendLine("    <Placemark>")
            kmlBuilder.AppendLine("      <name>CyvavoTraceMeta</name>")
            kmlBuilder.AppendLine("      <visibility>0</visibility>")
            ' CDATA lets the JSON quotes and brackets pass without XML escaping.
            kmlBuilder.AppendLine("      <description><![CDATA[" & traceJson & "]]></description>")
            kmlBuilder.AppendLine("    </Placemark>")

            ' Add start and end markers
            If validPoints.Count > 0 Then
                Dim firstPoint = validPoints.First()
                kmlBuilder.AppendLine("    <Placemark>")
                kmlBuilder.AppendLine("      <name>Launch Point</name>")
                ' The launch time uses the point's own timestamp without UTC conversion, unlike
                ' vertexTimes.
                kmlBuilder.AppendLine("      <description>Launch Time: " & firstPoint.Timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "</description>")
                kmlBuilder.AppendLine("      <Style>")
                kmlBuilder.AppendLine("        <IconStyle>")
                kmlBuilder.AppendLine("          <color>ff00ff00</color>") ' Green color
                kmlBuilder.AppendLine("        </IconStyle>")
                kmlBuilder.AppendLine("      </Style>")
                kmlBuilder.AppendLine("      <Point>")
                kmlBuilder.AppendLine("        <coordinates>" & firstPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & firstPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & (If(firstPoint.Altitude.HasValue, firstPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture), "0")) & "</coordinates>")
                kmlBuilder.AppendLine("      </Point>")
                kmlBuilder.AppendLine("    </Placemark>")

                ' With a single valid point, the launch and landing markers sit at the same spot.
                Dim lastPoint = validPoints.Last()
                kmlBuilder.AppendLine("    <Placemark>")
                kmlBuilder.AppendLine("      <name>Landing Point</name>")
                kmlBuilder.AppendLine("      <description>Landing Time: " & lastPoint.Timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "</description>")
                kmlBuilder.AppendLine("      <Style>")
                kmlBuilder.AppendLine("        <IconStyle>")
                kmlBuilder.AppendLine("          <color>ff0000ff</color>") ' Red color
                kmlBuilder.AppendLine("        </IconStyle>")
                kmlBuilder.AppendLine("      </Style>")
                kmlBuilder.AppendLine("      <Point>")
                kmlBuilder.AppendLine("        <coordinates>" & lastPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & lastPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & (If(lastPoint.Altitude.HasValue, lastPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture), "0")) & "</coordinates>")
                kmlBuilder.AppendLine("      </Point>")
                kmlBuilder.AppendLine("    </Placemark>")
            End If

            kmlBuilder.AppendLine("  </Document>")
            kmlBuilder.AppendLine("</kml>")

            ' Save KML file to the application data folder
            Dim appDataFolder As String = GetApplicationDataFolder()
            ' The KML is named after the log file without its extension, e.g. "flight01.csv"
            ' becomes "flight01.kml". Exporting the same log again overwrites it.
            Dim kmlFileName As String = Path.GetFileNameWithoutExtension(fileName) & ".kml"
            Dim kmlFilePath As String = Path.Combine(appDataFolder, kmlFileName)
            ' The file is written before dispatch, even though the internal viewer receives the
            ' KML text itself rather than the path.
            File.WriteAllText(kmlFilePath, kmlBuilder.ToString())

            ' Open based on user preference
            Select Case mapView
                Case "Internal"
                    OpenKMLInViewer(kmlBuilder.ToString(), fileName)
                Case "Google Earth Pro"
                    OpenInGoogleEarthPro(kmlFilePath)
                Case Else
                    ' Default to internal viewer
                    OpenKMLInViewer(kmlBuilder.ToString(), fileName)
            End Select

        Catch ex As Exception
            MessageBox.Show($"Error viewing map: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens KML file in Google Earth Pro if installed, otherwise with the default application or Google Earth Web
    ''' </summary>
    Private Sub OpenInGoogleEarthPro(kmlFilePath As String)
        ' Paths are tried in order: the Pro client under Program Files, then under Program Files
        ' (x86), then the non-Pro folders. The first that exists and starts wins.
        Try
            ' Check if Google Earth Pro is installed in common locations
            Dim googleEarthPaths As String() = {
                IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Google", "Google Earth Pro", "client", "googleearth.exe"),
                IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Google", "Google Earth Pro", "client", "googleearth.exe"),
                IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Google", "Google Earth", "client", "googleearth.exe"),
                IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Google", "Google Earth", "client", "googleearth.exe")
            }

            Dim googleEarthFound As Boolean = False

            For Each candidatePath In googleEarthPaths
                If IO.File.Exists(candidatePath) Then
                    Try
                        ' The path is quoted so that spaces in it stay a single argument.
                        Process.Start(candidatePath, $"""{kmlFilePath}""")
                        googleEarthFound = True
                        Exit For
                    Catch ex As Exception
                        ' Continue to next path
                    End Try
                End If
            Next

            If Not googleEarthFound Then
                ' Try to open with the default application
                Try
                    ' UseShellExecute is needed to open a document through its file association
                    ' rather than run it as an executable.
                    Process.Start(New ProcessStartInfo(kmlFilePath) With {.UseShellExecute = True})
                Catch ex2 As Exception
                    ' Final fallback to web version
                    Try
                        ' This is reached only when both the installed client search and the file
                        ' association fail.
                        Process.Start(New ProcessStartInfo("https://earth.google.com/web") With {.UseShellExecute = True})
                        MessageBox.Show($"Could not open KML file automatically. Google Earth Web has been opened. You can manually upload the KML file from: {kmlFilePath}", "Manual Upload Required", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Catch ex3 As Exception
                        MessageBox.Show($"Could not open Google Earth or web browser. You can manually open the KML file from: {kmlFilePath}", "Manual Action Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try
                End Try
            End If
        Catch ex As Exception
            MessageBox.Show($"Error opening in Google Earth Pro: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub LoadSettings()
        ' Each setting falls back to a default when empty. A stored value matching none of the
        ' options leaves every item in its group unchecked, e.g. a SpeedUnit of "mph" checks none
        ' of the three.
        Try
            ' Load altitude setting
            Dim altitude As String = My.Settings.Altitude
            If String.IsNullOrEmpty(altitude) Then
                altitude = "Feet"
            End If
            FeetToolStripMenuItem.Checked = (altitude = "Feet")
            MetersToolStripMenuItem.Checked = (altitude = "Meters")

            ' Load temperature setting
            Dim temperature As String = My.Settings.Temperature
            If String.IsNullOrEmpty(temperature) Then
                temperature = "Celsius"
            End If
            CelsiusToolStripMenuItem.Checked = (temperature = "Celsius")
            FahrenheitToolStripMenuItem.Checked = (temperature = "Fahrenheit")

            ' Load speed unit setting
            Dim speedUnit As String = My.Settings.SpeedUnit
            If String.IsNullOrEmpty(speedUnit) Then
                speedUnit = "Km/h"
            End If
            KmHMenuItem.Checked = (speedUnit = "Km/h")
            MilesHMenuItem.Checked = (speedUnit = "Miles/h")
            KnotsMenuItem.Checked = (speedUnit = "Knots")

            ' Load map view setting
            Dim mapView As String = My.Settings.MapView
            If String.IsNullOrEmpty(mapView) Then
                mapView = "Internal"
            End If
            InternalMapMenuItem.Checked = (mapView = "Internal")
            GoogleEarthProMenuItem.Checked = (mapView = "Google Earth Pro")
        Catch ex As Exception
            ' Set defaults on error
            FeetToolStripMenuItem.Checked = True
            CelsiusToolStripMenuItem.Checked = True
            KmHMenuItem.Checked = True
            InternalMapMenuItem.Checked = True
        End Try
    End Sub

    ''' <summary>
    ''' Builds the chart host panels (plot area and side toolbar) inside the chart host once.
    ''' </summary>
    Private Sub EnsureChartAreaHostStructure()
        ' Once panelChartAreaHost exists, later calls return at once, so the build happens at most
        ' once. It is also skipped if any required control is missing.
        If panelChartAreaHost IsNot Nothing OrElse chartAltitude Is Nothing OrElse
           modernHostChart Is Nothing OrElse chartToolbarFlowPanel Is Nothing Then
            Return
        End If

        panelChartAreaHost = New Panel() With {
            .Name = "panelChartAreaHost",
            .Dock = DockStyle.Fill,
            .Margin = chartAltitude.Margin,
            .Padding = Padding.Empty
        }

        panelChartPlotHost = New Panel() With {
            .Name = "panelChartPlotHost",
            .Dock = DockStyle.Fill,
            .Padding = Padding.Empty,
            .Margin = Padding.Empty
        }

        ' The toolbar panel is docked right at ChartSideToolbarWidth, and the plot panel fills the
        ' remaining space.
        chartSideToolbarHost = New Panel() With {
            .Name = "chartSideToolbarHost",
            .Dock = DockStyle.Right,
            .Width = ChartSideToolbarWidth,
            .Padding = New Padding(8, 10, 10, 10),
            .Margin = Padding.Empty,
            .BackColor = Color.FromArgb(244, 245, 248)
        }

        ' The existing flow panel is moved into the side host rather than recreated, so its
        ' toolbar buttons come along.
        chartToolbarFlowPanel.Dock = DockStyle.Fill
        chartSideToolbarHost.Controls.Add(chartToolbarFlowPanel)

        ' The chart is detached from its current parent before being added to the plot panel.
        Dim chartContainer = chartAltitude.Parent
        If chartContainer IsNot Nothing Then
            chartContainer.SuspendLayout()
            chartContainer.Controls.Remove(chartAltitude)
            chartContainer.ResumeLayout(False)
        End If

        panelChartPlotHost.SuspendLayout()
        chartAltitude.Margin = Padding.Empty
        chartAltitude.Dock = DockStyle.Fill
        panelChartPlotHost.Controls.Add(chartAltitude)

        ' The scroll host stays docked at the bottom of the plot panel but collapsed to zero
        ' height and hidden.
        chartScrollHostPanel.Dock = DockStyle.Bottom
        chartScrollHostPanel.Height = 0
        chartScrollHostPanel.Visible = False
        panelChartPlotHost.Controls.Add(chartScrollHostPanel)
        panelChartPlotHost.ResumeLayout(False)

        panelChartAreaHost.SuspendLayout()
        panelChartAreaHost.Controls.Add(panelChartPlotHost)
        panelChartAreaHost.Controls.Add(chartSideToolbarHost)
        panelChartAreaHost.ResumeLayout(False)

        ' ResumeLayout(False) defers the layout pass. ApplyDataViewerLayout later runs it with
        ' ResumeLayout(True).
        modernHostChart.SuspendLayout()
        modernHostChart.Controls.Add(panelChartAreaHost)
        modernHostChart.ResumeLayout(False)
    End Sub

    Private Sub ApplyDataViewerLayout()
        ' Without all four modern hosts, the existing layout is left untouched.
        If panelLayoutModern Is Nothing OrElse modernHostSummary Is Nothing OrElse modernHostGrid Is Nothing OrElse modernHostChart Is Nothing Then
            Return
        End If

        SuspendLayout()
        Try
            ' Each control is detached from whatever parent it has before being added to its
            ' modern host.
            If panelSummary.Parent IsNot Nothing Then
                panelSummary.Parent.Controls.Remove(panelSummary)
            End If

            If dgvData.Parent IsNot Nothing Then
                dgvData.Parent.Controls.Remove(dgvData)
            End If

            ' The wrapper panel is moved when it exists. The chart is moved alone only when
            ' EnsureChartAreaHostStructure has not built it.
            If panelChartAreaHost IsNot Nothing AndAlso panelChartAreaHost.Parent IsNot Nothing Then
                panelChartAreaHost.Parent.Controls.Remove(panelChartAreaHost)
            ElseIf chartAltitude.Parent IsNot Nothing Then
                chartAltitude.Parent.Controls.Remove(chartAltitude)
            End If

            modernHostSummary.Controls.Add(panelSummary)
            modernHostGrid.Controls.Add(dgvData)
            If panelChartAreaHost IsNot Nothing Then
                modernHostChart.Controls.Add(panelChartAreaHost)
            Else
                modernHostChart.Controls.Add(chartAltitude)
            End If

            panelLayoutModern.Visible = True
            ' BringToFront places the modern layout above any sibling controls that share its
            ' parent.
            panelLayoutModern.BringToFront()
            panelSummary.Dock = DockStyle.Fill
            dgvData.Dock = DockStyle.Fill
            If panelChartAreaHost IsNot Nothing Then
                panelChartAreaHost.Dock = DockStyle.Fill
            End If
            chartAltitude.Dock = DockStyle.Fill

            ' These run while layout is suspended, so their changes are applied in the single
            ' layout pass below.
            ApplyModernDataViewerChrome()
            ApplySyncedTopRowHeight()
        Finally
            ' ResumeLayout(True) runs the pending layout at once, inside Finally, so layout
            ' resumes even if a reparenting step throws.
            ResumeLayout(True)
        End Try
    End Sub

End Class
