Imports System.Text.Json
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Partial Public Class DataViewerForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Configures the altitude chart with proper chart area settings for dual Y-axes
    ''' </summary>
    ''' <param name="chart">The chart to configure</param>
    ''' <param name="title">Chart title (can be empty string or null to exclude)</param>
    ''' <param name="xAxisTitle">Primary X-axis title</param>
    ''' <param name="primaryYAxisTitle">Primary Y-axis title (altitude)</param>
    ''' <param name="secondaryYAxisTitle">Secondary Y-axis title (temperature)</param>
    Private Sub ConfigureAltitudeChart(chart As System.Windows.Forms.DataVisualization.Charting.Chart,
                                     title As String,
                                     xAxisTitle As String,
                                     primaryYAxisTitle As String,
                                     secondaryYAxisTitle As String)
        If chart Is Nothing Then
            Console.WriteLine("Chart is null in ConfigureAltitudeChart")
            Return
        End If

        ' Clear any existing title to remove top line
        chart.Titles.Clear()

        If chart.ChartAreas.Count > 0 Then
            Dim ca = chart.ChartAreas(0)

            ' Debug output to verify configuration
            Console.WriteLine($"Configuring chart area: {ca.Name}")

            ' Basic area positioning
            ca.Position.Auto = False
            ' Chart element positions are percentages of the chart, and InnerPlotPosition is a
            ' percentage of the chart area. The area starts 15% down, below the legend.
            ca.Position.X = 5
            ca.Position.Y = 15 ' Give space for legend at top
            ca.Position.Width = 90
            ca.Position.Height = 80

            ' Inner plot area positioning
            ca.InnerPlotPosition.Auto = False
            ca.InnerPlotPosition.X = 10
            ca.InnerPlotPosition.Y = 10
            ca.InnerPlotPosition.Width = 75
            ca.InnerPlotPosition.Height = 75

            ' X-axis configuration (time in minutes)
            ca.AxisX.Title = xAxisTitle
            ca.AxisX.MajorGrid.LineColor = Color.LightGray
            ' X values are elapsed minutes from GetChartElapsedTimeBase, shown as whole numbers.
            ca.AxisX.LabelStyle.Format = "0" ' Show time in minutes

            ' Primary Y-axis (altitude) configuration - LEFT side
            ca.AxisY.Title = primaryYAxisTitle
            ca.AxisY.MajorGrid.LineColor = Color.LightGray
            ca.AxisY.LabelStyle.Format = "F1"
            ca.AxisY.LineColor = Color.Blue
            ca.AxisY.TitleForeColor = Color.Blue  ' Make the axis title blue
            ca.AxisY.LabelStyle.ForeColor = Color.Blue ' Make the axis labels blue

            ' Set minimum to 0 to show all altitude values
            ca.AxisY.Minimum = 0

            ' Let the chart choose appropriate maximum value
            ' We'll set this when we draw the data
            ca.AxisY.Maximum = Double.NaN

            ' Secondary Y-axis (temperature) configuration - RIGHT side
            ca.AxisY2.Enabled = DataVisualization.Charting.AxisEnabled.True

            ca.AxisY2.Title = secondaryYAxisTitle
            ca.AxisY2.MajorGrid.LineColor = Color.LightGray
            ca.AxisY2.LabelStyle.Format = "F1"
            ca.AxisY2.LineColor = Color.Red
            ca.AxisY2.TitleForeColor = Color.Red  ' Make the axis title red
            ca.AxisY2.LabelStyle.ForeColor = Color.Red ' Make the axis labels red

            ' Explicitly set the font and visibility for the right (Y2) axis labels
            ca.AxisY2.LabelStyle.Font = New Drawing.Font("Arial", 9, FontStyle.Bold)
            ca.AxisY2.IsReversed = False
            ca.AxisY2.IsStartedFromZero = False

            ' Ensure the Y2 axis (temperature) is visible on the right
            ca.AxisY2.LabelStyle.Enabled = True
            ca.AxisY2.LabelAutoFitStyle = DataVisualization.Charting.LabelAutoFitStyles.LabelsAngleStep30

            ' Make sure the Y2 axis appears with a major grid line
            ca.AxisY2.MajorGrid.Enabled = True
            ca.AxisY2.MajorGrid.LineColor = Color.LightGray
            ca.AxisY2.MajorGrid.LineDashStyle = DataVisualization.Charting.ChartDashStyle.Dash
            ca.AxisY2.MajorGrid.LineWidth = 1

            ' Make sure Y2 axis is visible with a specific font
            ca.AxisY2.LabelStyle.Enabled = True
            ca.AxisY2.TitleFont = New Drawing.Font("Arial", 9, FontStyle.Bold)
            ' This replaces the 9 pt bold label font set above. The last assignment is the one
            ' that renders.
            ca.AxisY2.LabelStyle.Font = New Drawing.Font("Arial", 8, FontStyle.Regular)

            ' Configure the legend for consistent spacing
            If chart.Legends.Count > 0 Then
                Dim legend = chart.Legends(0)
                legend.Docking = DataVisualization.Charting.Docking.Top
                legend.Alignment = StringAlignment.Center
                legend.Font = New Drawing.Font("Arial", 10, FontStyle.Bold)
                legend.BackColor = Color.White
                legend.BorderColor = Color.Gray
                legend.BorderWidth = 1
                legend.Enabled = True

                ' Make legend take up space at the top
                legend.Position.Auto = False
                legend.Position.X = 5
                ' The legend occupies 2%..12% of the chart height. This must stay above the chart
                ' area's Y of 15 or the two overlap.
                legend.Position.Y = 2
                legend.Position.Width = 90
                legend.Position.Height = 10
            End If


            ' Set default minimum value for temperature based on user preference
            Dim userTempPref As String = My.Settings.Temperature
            If String.IsNullOrEmpty(userTempPref) Then userTempPref = "Celsius"

            ' The comparison is exact and case-sensitive. Any stored value other than "Fahrenheit"
            ' uses the Celsius range.
            If userTempPref = "Fahrenheit" Then
                ' Set minimum to 14°F (below -10°C) to prevent rendering issues
                ca.AxisY2.Minimum = 14
                ca.AxisY2.Maximum = 284
            Else
                ' Set minimum to -10°C to prevent rendering issues
                ca.AxisY2.Minimum = -10
                ca.AxisY2.Maximum = 140
            End If

            Console.WriteLine("Chart area configuration completed")
        Else
            Console.WriteLine("No chart areas found in chart")
        End If
    End Sub

    ''' <summary>
    ''' Sets the Y-axis range based on data ranges
    ''' </summary>
    Private Sub SetYAxisRange(dataPoints As List(Of LogDataPoint))


        If chartAltitude.ChartAreas.Count > 0 Then
            Dim ca = chartAltitude.ChartAreas(0)

            ' First, reset any existing values using NaN to enable auto-scaling
            ca.AxisY.Minimum = Double.NaN
            ca.AxisY.Maximum = Double.NaN

            ' Force the chart to update and calculate appropriate bounds
            chartAltitude.Refresh()

            ' Get the min and max values calculated by the chart itself
            Dim actualMin As Double = ca.AxisY.Minimum
            Dim actualMax As Double = ca.AxisY.Maximum

            ' If values are still not valid, calculate manually
            If Double.IsNaN(actualMin) OrElse Double.IsNaN(actualMax) OrElse actualMin >= actualMax Then
                Console.WriteLine("Auto-scaling failed, using manual calculation")

                ' Calculate min and max altitude values from the data
                Dim minAlt As Double = Double.MaxValue
                Dim maxAlt As Double = Double.MinValue

                For Each point In dataPoints
                    If point.Altitude.HasValue Then
                        ' The range is measured on ConvertAltitude's output, not on the stored
                        ' altitude.
                        Dim altValue = ConvertAltitude(point.Altitude.Value)
                        If altValue < minAlt Then minAlt = altValue
                        If altValue > maxAlt Then maxAlt = altValue
                    End If
                Next

                ' If we didn't find any valid altitude data, use a default range
                If minAlt = Double.MaxValue Then
                    minAlt = 0
                    maxAlt = 1000
                End If

                ' Add a 10% padding on each side of the data range for better visibility
                ' but ensure we have some minimum range to avoid a flat chart
                If Math.Abs(maxAlt - minAlt) < 0.001 Then
                    Dim altValue = minAlt
                    minAlt = Math.Max(0, altValue - 50)
                    maxAlt = altValue + 50
                Else
                    ' With data from 100 to 300, padding is 20, so the axis runs 80..320. The
                    ' lower bound never drops below 0.
                    Dim padding = (maxAlt - minAlt) * 0.1 ' 10% padding
                    minAlt = Math.Max(0, minAlt - padding) ' Ensure min is not negative for altitude
                    maxAlt = maxAlt + padding
                End If

                ' Explicitly set values (not NaN) to force a specific range
                ca.AxisY.Minimum = minAlt
                ca.AxisY.Maximum = maxAlt
            Else
                ' If the chart's auto-scaling provided valid results, add a bit of padding
                Dim range = actualMax - actualMin
                Dim padding = range * 0.1 ' 10% padding

                ' If range is too small, use a minimum padding
                If range < 0.001 Then padding = 50

                ' Ensure min is not negative for altitude
                ca.AxisY.Minimum = Math.Max(0, actualMin - padding)
                ca.AxisY.Maximum = actualMax + padding
            End If

            Console.WriteLine($"Y-axis range set: {ca.AxisY.Minimum} to {ca.AxisY.Maximum}")
        Else
            Console.WriteLine("No chart areas found in SetYAxisRange")
        End If
    End Sub
    ''' <summary>
    ''' Create chart scroll bar (ONLY called from SetupNavigation, never removes during normal updates)
    ''' </summary>
    Private Sub CreateChartScrollBar(dataPoints As List(Of LogDataPoint), baseTime As Date)
        If chartScrollHostPanel Is Nothing Then Return

        ' Remove and dispose the scrollbar if it exists
        If Not chartScrollBar Is Nothing Then
            chartScrollHostPanel.Controls.Remove(chartScrollBar)
            RemoveHandler chartScrollBar.ValueChanged, AddressOf ScrollBar_ValueChanged
            RemoveHandler chartScrollBar.Scroll, AddressOf ScrollBar_Scroll
            chartScrollBar.Dispose()
            chartScrollBar = Nothing
        End If

        ' If no data, collapse and show toggles
        If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then
            chartScrollHostPanel.SuspendLayout()
            chartScrollHostPanel.Visible = False
            chartScrollHostPanel.Height = 0
            chartScrollHostPanel.ResumeLayout()
            CreateChartToggles()
            Return
        End If

        ' Always create a new scrollbar before expanding
        chartScrollBar = New HScrollBar()
        chartScrollBar.Name = "chartScrollBar"
        chartScrollBar.Dock = DockStyle.Fill
        chartScrollBar.Margin = Padding.Empty
        chartScrollBar.Visible = True

        ' Optimize scrollbar configuration
        If dataPoints.Count <= 1 Then
            ' With one point there is nothing to scroll, so the bar is disabled. Maximum keeps its
            ' default, so nothing here relates Maximum to the data.
            chartScrollBar.Enabled = False
        Else
            ' LargeChange is a tenth of the point count, kept between 1 and 10. Under 20 points it
            ' is 1, and Maximum becomes Count - 1.
            chartScrollBar.LargeChange = Math.Max(1, Math.Min(10, dataPoints.Count \ 10))
            ' The reachable top of a WinForms scroll bar is Maximum - LargeChange + 1, so adding
            ' LargeChange - 2 makes the last reachable Value equal the last index. With 50 points,
            ' LargeChange = 5 and Maximum = 53, so Value runs 0..49.
            chartScrollBar.Maximum = Math.Max(0, dataPoints.Count + chartScrollBar.LargeChange - 2)
        End If

        chartScrollBar.SmallChange = 1
        ' Handlers are attached after Value is set, so setup raises no ValueChanged.
        chartScrollBar.Value = 0

        ' Add event handlers
        AddHandler chartScrollBar.ValueChanged, AddressOf ScrollBar_ValueChanged
        AddHandler chartScrollBar.Scroll, AddressOf ScrollBar_Scroll

        ' Expand the panel and add the scrollbar
        chartScrollHostPanel.SuspendLayout()
        ' This fixed height lines the bottom of the bar up with the minimize button.
        chartScrollHostPanel.Height = ChartScrollHostExpandedHeight
        chartScrollHostPanel.Visible = True
        chartScrollHostPanel.Controls.Add(chartScrollBar)
        chartScrollHostPanel.ResumeLayout()

        CreateChartToggles()
        If dataPoints.Count > 0 Then
            ' The marker starts at the first point, matching Value = 0.
            UpdateDataDisplay(0, dataPoints, baseTime)
        End If
    End Sub

    ''' <summary>
    ''' Handle scrollbar value changes - only update the data display
    ''' </summary>
    Private Sub ScrollBar_ValueChanged(sender As Object, e As EventArgs)
        Try
            Dim sb = DirectCast(sender, HScrollBar)

            ' Get data from chart tag
            Dim tagData = DirectCast(chartAltitude.Tag, Dictionary(Of String, Object))
            If tagData Is Nothing OrElse Not tagData.ContainsKey("DataPoints") Then Return

            Dim dataPoints = DirectCast(tagData("DataPoints"), List(Of LogDataPoint))
            If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then Return

            Dim baseTime = GetChartElapsedTimeBase(dataPoints)

            ' Get the data point index (1:1 mapping now)
            Dim dataPointIndex = Math.Min(sb.Value, dataPoints.Count - 1)

            ' Update the chart display
            UpdateChartDisplay(dataPointIndex, dataPoints, baseTime)

            ' Start a timer to check if scrolling has stopped for grid highlighting
            StartScrollUpdateTimer(dataPointIndex, dataPoints, baseTime)

        Catch ex As Exception
            ' Ignore errors - this is frequent and we don't want to annoy the user
        End Try
    End Sub

    ''' <summary>
    ''' Starts a timer that updates the grid highlight after scrolling stops
    ''' </summary>
    Private Sub StartScrollUpdateTimer(dataPointIndex As Integer, dataPoints As List(Of LogDataPoint), baseTime As Date)
        Try
            ' Cancel previous timer if running
            If Not scrollUpdateTimer Is Nothing Then
                scrollUpdateTimer.Stop()
                ' The old timer is disposed before it can tick, so an earlier index never
                ' overwrites a later highlight.
                scrollUpdateTimer.Dispose()
            End If

            ' Create a new timer that fires after scrolling stops
            scrollUpdateTimer = New Timer()
            scrollUpdateTimer.Interval = 500 ' 500ms delay after scrolling stops
            ' The lambda captures the index from this call. Every ValueChanged replaces the timer,
            ' so only the index from the last change is highlighted, 500 ms after changes stop.
            AddHandler scrollUpdateTimer.Tick, Sub(s, args)
                                                   scrollUpdateTimer.Stop()
                                                   ' Update the grid highlight after scrolling stops
                                                   HighlightDataGridRow(dataPointIndex)
                                               End Sub
            scrollUpdateTimer.Start()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handle scrollbar scroll events for smooth scrolling
    ''' </summary>
    Private Sub ScrollBar_Scroll(sender As Object, e As ScrollEventArgs)
        Try
            Dim sb = DirectCast(sender, HScrollBar)

            ' Get data from chart tag
            Dim tagData = DirectCast(chartAltitude.Tag, Dictionary(Of String, Object))
            If tagData Is Nothing OrElse Not tagData.ContainsKey("DataPoints") Then Return

            Dim dataPoints = DirectCast(tagData("DataPoints"), List(Of LogDataPoint))
            If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then Return

            Dim baseTime = GetChartElapsedTimeBase(dataPoints)

            ' Get the data point index (1:1 mapping now); Scroll is raised before Value changes
            Dim dataPointIndex = Math.Min(e.NewValue, dataPoints.Count - 1)

            ' Stop any pending timer since we're actively scrolling
            If Not scrollUpdateTimer Is Nothing Then
                scrollUpdateTimer.Stop()
                scrollUpdateTimer.Dispose()
                scrollUpdateTimer = Nothing
            End If

            ' Update the chart and highlight the row immediately
            UpdateDataDisplay(dataPointIndex, dataPoints, baseTime)

            ' Clear any existing row selection to prevent multi-row highlighting
            If dgvData.SelectedRows.Count = 1 Then
                HighlightDataGridRow(dataPointIndex)
            End If

        Catch ex As Exception
            ' Ignore errors - this is frequent and we don't want to annoy the user
        End Try
    End Sub

    ''' <summary>
    ''' Highlights the data grid row corresponding to the current scrollbar position without disturbing the chart scroll
    ''' </summary>
    Private Sub HighlightDataGridRow(dataPointIndex As Integer)
        Try
            ' Temporarily set the flag to indicate programmatic selection
            isProgrammaticSelection = True

            ' Clear any existing selection
            dgvData.ClearSelection()

            ' Select the row corresponding to the current scrollbar position WITHOUT scrolling
            If dataPointIndex >= 0 AndAlso dataPointIndex < dgvData.Rows.Count Then
                dgvData.Rows(dataPointIndex).Selected = True

                ' Optionally scroll the grid to show the highlighted row, but avoid full recentering
                dgvData.FirstDisplayedScrollingRowIndex = Math.Max(0, dataPointIndex - 5)

                ' Ensure the cell is visible but don't perform automatic scroll positioning
                If dgvData.Rows(dataPointIndex).Cells.Count > 0 Then
                    ' Setting CurrentCell can also change the selection. The flag is still set, so
                    ' that change is ignored too.
                    dgvData.CurrentCell = dgvData.Rows(dataPointIndex).Cells(0)
                End If
            End If

            ' Reset the flag
            isProgrammaticSelection = False

        Catch ex As Exception
            ' Reset in the handler too. A failure that left the flag set would make every later
            ' grid click be ignored.
            isProgrammaticSelection = False ' Make sure to reset the flag even on error
        End Try
    End Sub

    ''' <summary>
    ''' Handles when the user clicks directly on a row in the grid
    ''' </summary>
    Private Sub DataGrid_SelectionChanged(sender As Object, e As EventArgs)
        Try
            ' Don't run this code if the selection change was triggered programmatically
            If isProgrammaticSelection Then Return

            ' Only proceed if a row is selected (not deselected)
            If dgvData.SelectedRows.Count <> 1 Then Return

            Dim selectedRowIndex = dgvData.SelectedRows(0).Index

            ' Get data from chart tag
            Dim tagData = DirectCast(chartAltitude.Tag, Dictionary(Of String, Object))
            If tagData Is Nothing OrElse Not tagData.ContainsKey("DataPoints") Then Return

            Dim dataPoints = DirectCast(tagData("DataPoints"), List(Of LogDataPoint))
            If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then Return

            ' Calculate the corresponding scroll bar position and update the chart
            ScrollChartToDataPoint(selectedRowIndex, dataPoints)
        Catch ex As Exception
            ' Ignore errors - this is frequent and we don't want to annoy the user
        End Try
    End Sub

    ''' <summary>
    ''' Converts a data point index to the appropriate scrollbar value for positioning
    ''' </summary>
    Private Sub ScrollChartToDataPoint(dataPointIndex As Integer, dataPoints As List(Of LogDataPoint))
        Try
            If dataPointIndex >= 0 AndAlso dataPointIndex < dataPoints.Count Then
                Dim baseTime = GetChartElapsedTimeBase(dataPoints)

                ' Update the data display for the selected point
                UpdateDataDisplay(dataPointIndex, dataPoints, baseTime)

                ' Update scrollbar position with 1:1 mapping
                If Not chartScrollBar Is Nothing AndAlso Not chartScrollBar.IsDisposed Then
                    ' Setting Value above Maximum throws, hence the clamp. A changed Value raises
                    ' ValueChanged, which moves the marker again and starts the delayed grid
                    ' highlight for this same index.
                    chartScrollBar.Value = Math.Min(dataPointIndex, chartScrollBar.Maximum)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handle the chart view change to update the data grid and ensure scrollbar stays in sync
    ''' </summary>
    Private Sub Chart_AxisViewChanged(sender As Object, e As System.Windows.Forms.DataVisualization.Charting.ViewEventArgs)
        Try
            Dim chart = DirectCast(sender, System.Windows.Forms.DataVisualization.Charting.Chart)

            ' Get the current view range
            Dim ca = chart.ChartAreas(0)

            ' Get the tag data
            Dim tagData = DirectCast(chart.Tag, Dictionary(Of String, Object))
            If tagData Is Nothing OrElse Not tagData.ContainsKey("DataPoints") Then Return

            ' Get the data points
            Dim dataPoints = DirectCast(tagData("DataPoints"), List(Of LogDataPoint))
            If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then Return

            ' Calculate the center point of the current view
            Dim viewCenter = (ca.AxisX.Minimum + ca.AxisX.Maximum) / 2

            ' We know the data is sorted by timestamp from GetLogData, so we can use that to find
            ' the midpoint more efficiently than sorting the entire range
            Dim baseTime = GetChartElapsedTimeBase(dataPoints)
            Dim midpointIndex As Integer = -1

            ' Find the closest data point to the center of the view
            Dim minDiff = Double.MaxValue
            ' A linear scan for the point nearest the centre; on a tie, the earlier index wins.
            For i = 0 To dataPoints.Count - 1
                Dim elapsed = dataPoints(i).Timestamp - baseTime
                Dim diff = Math.Abs(elapsed.TotalMinutes - viewCenter)

                If diff < minDiff Then
                    minDiff = diff
                    midpointIndex = i
                End If
            Next

            ' Highlight the row corresponding to the midpoint of the current view
            If midpointIndex >= 0 AndAlso midpointIndex < dataPoints.Count Then
                ' Data grid highlighting removed to prevent top row highlighting
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Update only the data display without touching the chart scroll position
    ''' </summary>
    Private Sub UpdateDataDisplay(dataPointIndex As Integer, dataPoints As List(Of LogDataPoint), baseTime As Date)
        Try
            ' Get the chart and chart area
            Dim chart = chartAltitude
            Dim ca = chart.ChartAreas(0)

            ' Validate dataPointIndex is within the valid range
            If dataPointIndex >= 0 AndAlso dataPointIndex < dataPoints.Count Then
                ' Calculate elapsed time for this point
                Dim minutes = (dataPoints(dataPointIndex).Timestamp - baseTime).TotalMinutes

                ' Update the current position indicator
                Dim currentPositionSeries = chart.Series("Current Position (Orange)")
                If Not currentPositionSeries Is Nothing Then
                    currentPositionSeries.Points.Clear()

                    ' Get the current Y-axis range
                    Dim yMin = ca.AxisY.Minimum
                    Dim yMax = ca.AxisY.Maximum

                    ' Add points at both ends of the Y-axis to create a vertical line
                    currentPositionSeries.Points.AddXY(minutes, yMin)
                    currentPositionSeries.Points.AddXY(minutes, yMax)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Update chart display during scrolling (positions chart and updates data display)
    ''' </summary>
    Private Sub UpdateChartDisplay(dataPointIndex As Integer, dataPoints As List(Of LogDataPoint), baseTime As Date)
        Try
            ' Get the chart and chart area
            Dim chart = chartAltitude
            Dim ca = chart.ChartAreas(0)

            ' Validate dataPointIndex is within the valid range
            If dataPointIndex >= 0 AndAlso dataPointIndex < dataPoints.Count Then
                ' Calculate elapsed time for this point
                Dim minutes = (dataPoints(dataPointIndex).Timestamp - baseTime).TotalMinutes

                ' Update the current position indicator without modifying the visible Y-axis range
                Dim currentPositionSeries = chart.Series("Current Position (Orange)")
                If Not currentPositionSeries Is Nothing Then
                    currentPositionSeries.Points.Clear()

                    ' Get the current Y-axis range - don't modify this
                    Dim yMin = ca.AxisY.Minimum
                    Dim yMax = ca.AxisY.Maximum

                    ' Add points at both ends of the Y-axis to create a vertical line
                    currentPositionSeries.Points.AddXY(minutes, yMin)
                    currentPositionSeries.Points.AddXY(minutes, yMax)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles the click event for the close button
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handles the click event for the delete log file button
    ''' </summary>
    Private Sub btnDeleteLogFile_Click(sender As Object, e As EventArgs) Handles btnDeleteLogFile.Click
        Try
            ' Check if we have a valid log file to delete
            If allLogFiles Is Nothing OrElse currentFileIndex < 0 OrElse currentFileIndex >= allLogFiles.Count Then
                MessageBox.Show("No log file selected for deletion.", "Delete Log File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' This assumes logFileId is the id of allLogFiles(currentFileIndex). The dialog shows
            ' one and the deletion uses the other.
            Dim currentLogFile = allLogFiles(currentFileIndex)
            ' The points are loaded only so the dialogs and the event can report how many will be
            ' lost.
            Dim dataPoints = dbHelper.GetLogData(logFileId)

            ' Show confirmation dialog with detailed information
            Dim confirmMessage = "" &
                $"WARNING: You are about to permanently delete this log file and all its data!" & vbCrLf & vbCrLf &
                $"File: {currentLogFile.FileName}" & vbCrLf &
                $"Device: {currentLogFile.SerialNumber}" & vbCrLf &
                $"Date: {currentLogFile.StartDateTime:yyyy-MM-dd HH:mm:ss}" & vbCrLf &
                $"Data Points: {If(dataPoints IsNot Nothing, dataPoints.Count.ToString(), "0")}" & vbCrLf & vbCrLf &
                "This action will:" & vbCrLf &
                "• Delete the log file from the database" & vbCrLf &
                "• Remove all data points associated with this file" & vbCrLf &
                "• This action CANNOT be undone!" & vbCrLf & vbCrLf &
                "Are you absolutely sure you want to proceed?"

            Dim result = MessageBox.Show(confirmMessage, "Confirm Log File Deletion",
                                       MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                                       MessageBoxDefaultButton.Button2) ' Default to No

            If result <> DialogResult.Yes Then Return

            ' Second confirmation for extra safety
            Dim finalConfirm = MessageBox.Show(
                "FINAL WARNING: This will permanently delete the log file and all its data. This action cannot be undone. Are you absolutely certain?",
                "Final Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Stop, MessageBoxDefaultButton.Button2)

            If finalConfirm <> DialogResult.Yes Then Return

            ' Store data point count before deletion for the event message
            Dim deletedDataPointCount As Integer = 0
            If dataPoints IsNot Nothing Then
                deletedDataPointCount = dataPoints.Count
            End If

            ' Perform the deletion
            If dbHelper.DeleteLogFileAndData(logFileId) Then
                ' Refresh the allLogFiles list after deletion
                allLogFiles = dbHelper.GetAllImportedFiles("StartDateTime", currentDeviceSerialNumber)

                ' Create and raise the file deleted event
                Dim eventArgs As New LogFileDeletedEventArgs() With {
                    .DeletedFileName = currentLogFile.FileName,
                    .DeletedFilePath = currentLogFile.FilePath,
                    .DeletedDataPoints = deletedDataPointCount,
                    .RemainingFileCount = allLogFiles.Count
                }
                ' The event is raised after the list is reloaded, so RemainingFileCount is the
                ' count after the deletion.
                RaiseEvent LogFileDeleted(Me, eventArgs)

                ' Navigate to appropriate file or close if no files remain
                If allLogFiles.Count > 0 Then
                    ' Move to next file, or previous if this was the last one
                    Dim newIndex As Integer = currentFileIndex
                    If newIndex >= allLogFiles.Count Then
                        newIndex = allLogFiles.Count - 1
                    End If

                    currentFileIndex = newIndex
                    Dim nextLogFile = allLogFiles(newIndex)
                    Dim nextLogFileId = dbHelper.GetLogFileId(nextLogFile.FilePath)

                    ' When no id is found for the path, nothing is reloaded and the form keeps its
                    ' current contents.
                    If nextLogFileId.HasValue Then
                        logFileId = nextLogFileId.Value
                        fileName = nextLogFile.FileName
                        ' Update the form title and load data for the next file
                        Me.Text = $"Data Viewer - {nextLogFile.FileName}"
                        LoadDataForFile(nextLogFileId.Value)
                        ' SetupNavigation runs after LoadDataForFile and rebuilds the scroll bar
                        ' for the new points.
                        SetupNavigation()
                    End If
                Else
                    ' No more files, close the form
                    MessageBox.Show("No log files remaining. The data viewer will now close.", "No Files", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Me.Close()
                End If
            Else
                MessageBox.Show("Failed to delete the log file. Please try again or contact support if the problem persists.", "Deletion Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show($"Error during log file deletion: {ex.Message}", "Deletion Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the click event for the trim data button
    ''' </summary>
    Private Sub btnTrim_Click(sender As Object, e As EventArgs) Handles btnTrim.Click
        Try
            ' Get all data points for this log file
            Dim dataPoints = dbHelper.GetLogData(logFileId)

            If dataPoints.Count = 0 Then
                MessageBox.Show("No data points found to trim.", "No Data", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Find the first record where TOPT > 0
            Dim firstTOPTIndex As Integer = -1
            Dim cutoffTime As DateTime = DateTime.MinValue

            ' The scan follows list order, so "first" means the first in the order GetLogData
            ' returns. A TopT with no value counts as not positive.
            For i = 0 To dataPoints.Count - 1
                If dataPoints(i).TopT.HasValue AndAlso dataPoints(i).TopT.Value > 0.0 Then
                    firstTOPTIndex = i
                    cutoffTime = dataPoints(i).Timestamp
                    Exit For
                End If
            Next

            ' Check if we found any records with TOPT > 0
            If firstTOPTIndex = -1 Then
                MessageBox.Show("No records found with TOPT > 0. Nothing to trim.", "No TOPT Data", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Calculate how many records will be deleted
            Dim recordsToDelete As Integer = firstTOPTIndex

            ' Calculate time span to be removed
            Dim timeSpanToRemove = cutoffTime - dataPoints(0).Timestamp

            ' Show confirmation dialog
            Dim confirmMessage = $"Found first record with TOPT > 0 at index {firstTOPTIndex + 1}." & vbCrLf & vbCrLf &
                $"This will delete {recordsToDelete:N0} records before this point." & vbCrLf &
                $"Time span to be removed: {timeSpanToRemove.TotalMinutes:F1} minutes" & vbCrLf & vbCrLf &
                $"Cutoff time: {cutoffTime:HH:mm:ss}" & vbCrLf & vbCrLf &
                "This action cannot be undone. Continue?"

            Dim result = MessageBox.Show(confirmMessage, "Confirm Trim",
                                       MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

            If result = DialogResult.Yes Then
                ' Perform the deletion
                Dim recordsDeleted = dbHelper.DeleteDataPointsBeforeTimestamp(logFileId, cutoffTime)

                ' The view is reloaded only when rows were actually removed.
                If recordsDeleted > 0 Then
                    ' Reload the data to reflect changes
                    LoadDataForFile(logFileId)


                    MessageBox.Show($"Successfully deleted {recordsDeleted:N0} records before the first TOPT > 0 reading.",
                                  "Trim Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("No records were deleted. The data may have already been trimmed.",
                                  "Trim Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If

        Catch ex As Exception

            MessageBox.Show($"Error during trim operation: {ex.Message}", "Trim Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
