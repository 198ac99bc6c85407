Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class DataViewerForm
    Inherits Form

    ''' <summary>
    ''' Create altitude/temperature/climb rate charts for the data points using Windows Forms Charting
    ''' </summary>
    ''' <param name="dataPoints">The data points to chart</param>
    Private Sub CreateCharts(dataPoints As List(Of LogDataPoint))
        ' With no chart control nothing is built or cleared, and the click handlers are never
        ' attached.
        If chartAltitude Is Nothing Then
            Console.WriteLine("Chart control is null")
            Return
        End If

        Console.WriteLine($"Chart control size: {chartAltitude.Width} x {chartAltitude.Height}")
        Console.WriteLine($"Chart control visible: {chartAltitude.Visible}")
        Console.WriteLine($"Chart control parent: {If(chartAltitude.Parent Is Nothing, "None", chartAltitude.Parent.Name)}")
        Console.WriteLine($"Chart control location: {chartAltitude.Location}")
        Console.WriteLine($"Chart control dock: {chartAltitude.Dock}")
        Console.WriteLine($"Chart control bounds: {chartAltitude.Bounds}")

        ' Ensure we have data to chart
        If dataPoints Is Nothing Then
            ' A null list is charted as empty. The loop then adds nothing, and the altitude series
            ' gets the default point further down.
            dataPoints = New List(Of LogDataPoint)()
        End If

        ' Special handling for single data point
        If dataPoints.Count = 1 Then
            ' These early returns happen before the chart is cleared, so an unusable single point
            ' leaves the previous chart on screen unchanged.
            Console.WriteLine("Single data point detected - applying special handling")

            ' Get the single data point
            Dim singlePoint = dataPoints(0)

            ' Check if we have a valid data point
            If singlePoint Is Nothing Then
                Console.WriteLine("Single data point is null - cannot create chart")
                Return
            End If

            ' Check if we have any values to plot
            If Not singlePoint.Altitude.HasValue AndAlso
           Not singlePoint.AmbientTemp.HasValue AndAlso
           Not singlePoint.TopT.HasValue AndAlso
           Not singlePoint.SpeedOverGround.HasValue AndAlso
           Not singlePoint.RateOfClimb.HasValue Then
                Console.WriteLine("Single data point has no valid data - cannot create chart")
                Return
            End If
        End If

        ' Clear existing series and chart areas
        chartAltitude.Series.Clear()
        chartAltitude.ChartAreas.Clear()
        chartAltitude.Legends.Clear()

        ' Add chart areas
        chartAltitude.ChartAreas.Add(New System.Windows.Forms.DataVisualization.Charting.ChartArea("AltitudeArea"))

        ' Add legend
        Dim legend As New System.Windows.Forms.DataVisualization.Charting.Legend("MainLegend")
        legend.Docking = System.Windows.Forms.DataVisualization.Charting.Docking.Top
        legend.Alignment = StringAlignment.Center
        legend.Font = New Font("Arial", 10, FontStyle.Bold)
        legend.BackColor = Color.White
        legend.BorderColor = Color.Gray
        legend.BorderWidth = 1
        legend.Enabled = True
        legend.Position.Auto = False
        legend.Position.X = 5
        legend.Position.Y = 25
        legend.Position.Width = 90
        legend.Position.Height = 10
        chartAltitude.Legends.Add(legend)

        ' Create series for altitude, temperatures, and SOG
        Dim seriesAltitude As New Series("Altitude")
        seriesAltitude.ChartType = SeriesChartType.Line
        seriesAltitude.Color = Color.Blue
        seriesAltitude.YAxisType = AxisType.Primary

        Dim seriesAmbientTemp As New Series("Ambient Temp")
        seriesAmbientTemp.ChartType = SeriesChartType.Line
        seriesAmbientTemp.Color = Color.Red
        seriesAmbientTemp.YAxisType = AxisType.Secondary

        Dim seriesBalloonTemp As New Series("Balloon Temp")
        seriesBalloonTemp.ChartType = SeriesChartType.Line
        seriesBalloonTemp.Color = Color.Green
        seriesBalloonTemp.YAxisType = AxisType.Secondary

        Dim seriesSOG As New Series("Speed Over Ground")
        seriesSOG.ChartType = SeriesChartType.Line
        seriesSOG.Color = Color.Purple
        seriesSOG.YAxisType = AxisType.Secondary
        seriesSOG.BorderWidth = 2
        seriesSOG.IsVisibleInLegend = True ' Enable legend visibility
        seriesSOG.Enabled = (secondaryYAxisMode = SecondaryYAxisModes.SOG)

        ' Add series for peak speed (purple with diamond markers)
        Dim seriesPeakSpeed As New System.Windows.Forms.DataVisualization.Charting.Series("Peak Speed (Purple Diamond)")
        seriesPeakSpeed.ChartType = SeriesChartType.Point
        seriesPeakSpeed.Color = Color.Purple
        seriesPeakSpeed.MarkerStyle = MarkerStyle.Diamond
        seriesPeakSpeed.MarkerSize = 10
        seriesPeakSpeed.YAxisType = AxisType.Secondary
        seriesPeakSpeed.IsVisibleInLegend = False ' Hidden from legend
        seriesPeakSpeed.Enabled = (secondaryYAxisMode = SecondaryYAxisModes.SOG)

        ' Add series for current position marker (orange vertical line)
        Dim seriesCurrentPosition As New System.Windows.Forms.DataVisualization.Charting.Series("Current Position (Orange)")
        seriesCurrentPosition.ChartType = SeriesChartType.Line
        seriesCurrentPosition.Color = Color.Orange
        seriesCurrentPosition.BorderWidth = 3 ' Make it thicker for visibility
        seriesCurrentPosition.YAxisType = AxisType.Primary
        seriesCurrentPosition.IsVisibleInLegend = False ' Hidden from legend

        ' Add series for key points markers
        Dim seriesPeakAltitude As New System.Windows.Forms.DataVisualization.Charting.Series("Peak Altitude (Purple Diamond)")
        seriesPeakAltitude.ChartType = SeriesChartType.Point
        seriesPeakAltitude.Color = Color.Purple
        seriesPeakAltitude.MarkerStyle = MarkerStyle.Diamond
        seriesPeakAltitude.MarkerSize = 10
        seriesPeakAltitude.YAxisType = AxisType.Primary
        seriesPeakAltitude.IsVisibleInLegend = False ' Hidden from legend

        Dim seriesMaxROC As New System.Windows.Forms.DataVisualization.Charting.Series("Max Climb Rate (Green Diamond)")
        seriesMaxROC.ChartType = SeriesChartType.Point
        seriesMaxROC.Color = Color.DarkGreen
        seriesMaxROC.MarkerStyle = MarkerStyle.Diamond
        seriesMaxROC.MarkerSize = 10
        seriesMaxROC.YAxisType = AxisType.Primary
        seriesMaxROC.IsVisibleInLegend = False ' Hidden from legend

        Dim seriesMinROC As New System.Windows.Forms.DataVisualization.Charting.Series("Max Descent Rate (Red Diamond)")
        seriesMinROC.ChartType = SeriesChartType.Point
        seriesMinROC.Color = Color.DarkRed
        seriesMinROC.MarkerStyle = MarkerStyle.Diamond
        seriesMinROC.MarkerSize = 10
        seriesMinROC.YAxisType = AxisType.Primary
        seriesMinROC.IsVisibleInLegend = False ' Hidden from legend

        Dim seriesMaxTopT As New System.Windows.Forms.DataVisualization.Charting.Series("Max Balloon Temp (Orange Diamond)")
        seriesMaxTopT.ChartType = SeriesChartType.Point
        seriesMaxTopT.Color = Color.Orange
        seriesMaxTopT.MarkerStyle = MarkerStyle.Diamond
        seriesMaxTopT.MarkerSize = 10
        seriesMaxTopT.YAxisType = AxisType.Secondary
        seriesMaxTopT.IsVisibleInLegend = False ' Hidden from legend

        ' Find the "elapsed time" base (typically start time)
        Dim baseTime As DateTime = GetChartElapsedTimeBase(dataPoints)

        ' Variables to track key points
        Dim peakAltitudeIndex As Integer = -1
        Dim maxROCIndex As Integer = -1
        Dim minROCIndex As Integer = -1
        Dim maxTopTIndex As Integer = -1
        ' MinValue and MaxValue are sentinels, so the first real value always replaces them. An
        ' index of -1 means no point had that value, and the marker and key-point entry are
        ' skipped.
        Dim maxTopTValue As Double = Double.MinValue

        Dim peakAltitudeValue As Double = Double.MinValue
        Dim maxROCValue As Double = Double.MinValue
        Dim minROCValue As Double = Double.MaxValue

        ' Track peak SOG for marker
        Dim peakSOGIndex As Integer = -1
        Dim peakSOGValue As Double = Double.MinValue

        ' Add data points to series
        For i As Integer = 0 To dataPoints.Count - 1
            Dim dp = dataPoints(i)

            ' Skip if data point is null
            If dp Is Nothing Then
                Console.WriteLine($"Data point at index {i} is null - skipping")
                Continue For
            End If

            ' X values are minutes from the base time, as a fraction. For example, with a base of
            ' 10:00:00 a point at 10:01:30 plots at 1.5. Points logged before the base get
            ' negative X.
            Dim elapsedMinutes As Double = (dp.Timestamp - baseTime).TotalMinutes

            ' Add altitude point
            If dp.Altitude.HasValue Then
                Dim altitude = ConvertAltitude(dp.Altitude.Value)
                seriesAltitude.Points.AddXY(elapsedMinutes, altitude)

                ' Track peak altitude
                If altitude > peakAltitudeValue Then
                    peakAltitudeValue = altitude
                    peakAltitudeIndex = i
                End If
            End If

            ' Add ambient temperature point
            If dp.AmbientTemp.HasValue Then
                Dim temp = ConvertTemperature(dp.AmbientTemp.Value)
                seriesAmbientTemp.Points.AddXY(elapsedMinutes, temp)
            End If

            ' Add balloon temperature point (TopT)
            If dp.TopT.HasValue Then
                Dim temp = ConvertTemperature(dp.TopT.Value)
                seriesBalloonTemp.Points.AddXY(elapsedMinutes, temp)
            End If

            ' Track max/min ROC values
            If dp.RateOfClimb.HasValue Then
                Dim roc = ConvertROC(dp.RateOfClimb.Value)
                If roc > maxROCValue Then
                    maxROCValue = roc
                    maxROCIndex = i
                End If
                If roc < minROCValue Then
                    minROCValue = roc
                    minROCIndex = i
                End If
            End If

            ' Track max TopT values
            If dp.TopT.HasValue Then
                Dim temp = ConvertTemperature(dp.TopT.Value)
                If temp > maxTopTValue Then
                    maxTopTValue = temp
                    maxTopTIndex = i
                End If
            End If

            ' Add SOG point
            If dp.SpeedOverGround.HasValue Then
                Dim sog = ConvertSpeed(dp.SpeedOverGround.Value)
                seriesSOG.Points.AddXY(elapsedMinutes, sog)

                ' Track peak SOG (but don't add marker yet)
                If dp.SpeedOverGround.Value > peakSOGValue Then
                    peakSOGValue = dp.SpeedOverGround.Value
                    peakSOGIndex = i
                End If
            End If
        Next

        ' Add key points
        If peakAltitudeIndex >= 0 Then
            Dim dp = dataPoints(peakAltitudeIndex)
            Dim elapsedMinutes As Double = (dp.Timestamp - baseTime).TotalMinutes
            seriesPeakAltitude.Points.AddXY(elapsedMinutes, ConvertAltitude(dp.Altitude.Value))
        End If

        ' A climb-rate extreme logged without an altitude has no place on the altitude line, so
        ' it gets no marker.
        If maxROCIndex >= 0 AndAlso dataPoints(maxROCIndex).Altitude.HasValue Then
            Dim dp = dataPoints(maxROCIndex)
            Dim elapsedMinutes As Double = (dp.Timestamp - baseTime).TotalMinutes
            ' The climb-rate markers sit on the altitude line, so they are plotted at that point's
            ' altitude rather than at its climb rate.
            seriesMaxROC.Points.AddXY(elapsedMinutes, ConvertAltitude(dp.Altitude.Value))
        End If

        If minROCIndex >= 0 AndAlso dataPoints(minROCIndex).Altitude.HasValue Then
            Dim dp = dataPoints(minROCIndex)
            Dim elapsedMinutes As Double = (dp.Timestamp - baseTime).TotalMinutes
            seriesMinROC.Points.AddXY(elapsedMinutes, ConvertAltitude(dp.Altitude.Value))
        End If

        If maxTopTIndex >= 0 Then
            Dim dp = dataPoints(maxTopTIndex)
            Dim elapsedMinutes As Double = (dp.Timestamp - baseTime).TotalMinutes
            seriesMaxTopT.Points.AddXY(elapsedMinutes, ConvertTemperature(dp.TopT.Value))
        End If

        ' Add peak SOG point with diamond marker (purple)
        If peakSOGIndex >= 0 Then
            Dim dp = dataPoints(peakSOGIndex)
            Dim elapsedMinutes As Double = (dp.Timestamp - baseTime).TotalMinutes
            seriesPeakSpeed.Points.AddXY(elapsedMinutes, ConvertSpeed(dp.SpeedOverGround.Value))
        End If

        ' Add line series to maintain order in legend
        chartAltitude.Series.Add(seriesAltitude)
        chartAltitude.Series.Add(seriesAmbientTemp)
        chartAltitude.Series.Add(seriesBalloonTemp)
        chartAltitude.Series.Add(seriesSOG)

        ' Add hidden series for current position marker
        chartAltitude.Series.Add(seriesCurrentPosition)

        ' Add key point markers to chart
        chartAltitude.Series.Add(seriesPeakAltitude)
        chartAltitude.Series.Add(seriesMaxROC)
        chartAltitude.Series.Add(seriesMinROC)
        chartAltitude.Series.Add(seriesMaxTopT)

        ' Add peak SOG point with diamond marker
        chartAltitude.Series.Add(seriesPeakSpeed)

        ' Configure chart appearance based on secondary axis mode
        If secondaryYAxisMode = SecondaryYAxisModes.SOG Then
            ConfigureAltitudeChart(chartAltitude,
                               "Altitude and SOG Over Time",
                               "Time (minutes)",
                               $"Altitude ({GetAltitudeUnit()})",
                               $"SOG ({GetSpeedUnit()})")

            ' Enable SOG series and disable temperature series
            seriesAmbientTemp.Enabled = False
            seriesBalloonTemp.Enabled = False
            seriesMaxTopT.Enabled = False
            seriesSOG.Enabled = True
            seriesPeakSpeed.Enabled = True
        Else
            ConfigureAltitudeChart(chartAltitude,
                           "Altitude and Temperature Over Time",
                           "Time (minutes)",
                           $"Altitude ({GetAltitudeUnit()})",
                           $"Temperature ({GetTemperatureUnit()})")

            ' Enable temperature series and disable SOG series
            seriesAmbientTemp.Enabled = True
            seriesBalloonTemp.Enabled = True
            seriesMaxTopT.Enabled = True
            seriesSOG.Enabled = False
            seriesPeakSpeed.Enabled = False
        End If

        ' Create the scroll bar for navigation
        CreateChartScrollBar(dataPoints, baseTime)

        ' Debug information
        Console.WriteLine($"Chart created with {dataPoints.Count} data points")
        Console.WriteLine($"Altitude series has {seriesAltitude.Points.Count} points")
        Console.WriteLine($"Chart has {chartAltitude.Series.Count} series")
        Console.WriteLine($"Chart has {chartAltitude.ChartAreas.Count} chart areas")

        ' Make sure we have at least one point in the altitude series
        If seriesAltitude.Points.Count = 0 Then
            ' Add a dummy point at 0,0 to make the chart visible
            seriesAltitude.Points.AddXY(0.0, 0.0)
            Console.WriteLine("Added default point to make chart visible")
        End If

        ' Force a refresh before setting axis ranges
        chartAltitude.Refresh()

        ' Now set the axis ranges
        Try
            ' A failure while setting ranges is only logged. The chart is still shown, with
            ' whatever axis ranges it had.
            SetYAxisRange(dataPoints)

            ' Only set SOG range if we're using SOG as secondary axis
            If secondaryYAxisMode = SecondaryYAxisModes.SOG Then
                ' The secondary axis range is set only in speed mode; in temperature mode it keeps
                ' its current scaling.
                SetYAxis2RangeForSOG(dataPoints)
            End If
        Catch ex As Exception
            Console.WriteLine($"Error setting axis ranges: {ex.Message}")
        End Try

        ' Force another refresh after setting axis ranges
        chartAltitude.Refresh()

        ' Log the final state
        Console.WriteLine($"Final chart series count: {chartAltitude.Series.Count}")
        Console.WriteLine($"Final chart areas count: {chartAltitude.ChartAreas.Count}")

        ' Double-check that the chart is visible
        chartAltitude.Visible = True
        chartAltitude.BringToFront()

        ' Force the chart to be redrawn
        If chartAltitude.Width <= 0 OrElse chartAltitude.Height <= 0 Then
            ' If the chart has no size, set a default size
            Console.WriteLine("Chart has no size, setting default size")
            ' A zero-sized control would draw nothing, so it gets a fixed fallback size of 800 by
            ' 400.
            chartAltitude.Size = New Size(800, 400)
        End If

        Console.WriteLine($"Final chart size: {chartAltitude.Width} x {chartAltitude.Height}")
        Console.WriteLine($"Final chart visible: {chartAltitude.Visible}")

        ' Store data points and key point indices in the chart's Tag property
        chartAltitude.Tag = dataPoints

        ' Store key point indices in a dictionary and assign to chart's Tag
        Dim keyPointsDict As New Dictionary(Of String, Integer)()
        If peakAltitudeIndex >= 0 Then
            keyPointsDict.Add("PeakAltitude", peakAltitudeIndex)
        End If
        If maxROCIndex >= 0 Then
            keyPointsDict.Add("MaxROC", maxROCIndex)
        End If
        If minROCIndex >= 0 Then
            keyPointsDict.Add("MinROC", minROCIndex)
        End If
        If maxTopTIndex >= 0 Then
            keyPointsDict.Add("MaxTopT", maxTopTIndex)
        End If

        ' Create a custom property container for both chart data and key points
        Dim chartInfo As New Dictionary(Of String, Object)()
        chartInfo.Add("DataPoints", dataPoints)
        chartInfo.Add("KeyPoints", keyPointsDict)

        ' Update the chart's Tag property with the chart info
        chartAltitude.Tag = chartInfo

        ' Add mouse click selection
        AddChartMouseSelection()
    End Sub

    ''' <summary>
    ''' Add mouse click selection to the chart
    ''' </summary>
    Private Sub AddChartMouseSelection()
        ' Removing first keeps one subscription however often the charts are built.
        RemoveChartMouseHandlers()

        ' Add click event handler
        AddHandler chartAltitude.MouseClick, AddressOf Chart_MouseClick

        ' Add mouse move event handler
        AddHandler chartAltitude.MouseMove, AddressOf Chart_MouseMove
    End Sub

    ''' <summary>
    ''' Handle mouse click on chart to select a data point
    ''' </summary>
    Private Sub Chart_MouseClick(sender As Object, e As MouseEventArgs)
        ' Any failure during selection is swallowed, so a bad click does nothing instead of
        ' raising an error.
        Try
            Dim chart = DirectCast(sender, Chart)
            ' DirectCast of a Nothing Tag yields Nothing, which is caught by the check below. A
            ' Tag of any other type throws and ends up in the empty Catch.
            Dim chartInfo = DirectCast(chart.Tag, Dictionary(Of String, Object))

            ' Make sure we have the chart info
            If chartInfo Is Nothing OrElse Not chartInfo.ContainsKey("DataPoints") Then Return

            ' Get data points from the chart info
            Dim dataPoints = DirectCast(chartInfo("DataPoints"), List(Of LogDataPoint))
            If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then Return

            ' Get chart area and values
            Dim chartArea = chart.ChartAreas(0)

            ' Convert mouse coordinates to chart coordinates
            Dim x As Double = chartArea.AxisX.PixelPositionToValue(e.X)

            ' Find the closest data point by time
            Dim baseTime As DateTime = GetChartElapsedTimeBase(dataPoints)
            ' This must use the same base time as the plotting code. Otherwise the clicked minutes
            ' map to the wrong timestamp.
            Dim clickedTime As DateTime = baseTime.AddMinutes(x)

            ' Find the closest data point index
            Dim closestIndex As Integer = FindClosestDataPoint(dataPoints, clickedTime)

            ' Ensure the index is valid
            If closestIndex >= 0 AndAlso closestIndex < dataPoints.Count Then
                ' Update the scroll bar to match the selected point
                If chartScrollBar IsNot Nothing Then
                    ' The index is clamped because assigning a Value above Maximum would throw.
                    chartScrollBar.Value = Math.Min(closestIndex, chartScrollBar.Maximum)
                End If

                ' Update the data display with the selected point
                UpdateDataDisplay(closestIndex, dataPoints, baseTime)

                ' Highlight the data grid row
                HighlightDataGridRow(closestIndex)

                ' Highlight the selected point on the chart
                HighlightSelectedPoint(chart, closestIndex, dataPoints, baseTime)
            End If
        Catch ex As Exception
            ' Silently handle any exceptions during click selection
        End Try
    End Sub

    ''' <summary>
    ''' Handle mouse move over chart
    ''' </summary>
    Private Sub Chart_MouseMove(sender As Object, e As MouseEventArgs)
    End Sub

    ''' <summary>
    ''' Find the closest data point to a given time
    ''' </summary>
    Private Function FindClosestDataPoint(dataPoints As List(Of LogDataPoint), targetTime As DateTime) As Integer
        If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then Return -1

        Dim closestIndex As Integer = 0
        ' Index 0 seeds the minimum, so the loop starts at 1. Ties keep the earlier index: with a
        ' target of 10:05:00, points at 10:04:50 and 10:05:10 are both 10 s away, and the first
        ' one wins.
        Dim minDifference As Double = Math.Abs((dataPoints(0).Timestamp - targetTime).TotalSeconds)

        For i As Integer = 1 To dataPoints.Count - 1
            Dim difference As Double = Math.Abs((dataPoints(i).Timestamp - targetTime).TotalSeconds)
            If difference < minDifference Then
                minDifference = difference
                closestIndex = i
            End If
        Next

        Return closestIndex
    End Function

    ''' <summary>
    ''' Highlight the selected data point on the chart
    ''' </summary>
    Private Sub HighlightSelectedPoint(chart As Chart, selectedIndex As Integer, dataPoints As List(Of LogDataPoint), baseTime As DateTime)
        Try
            ' Remove any existing selection point series
            Dim existingSelection = chart.Series.FirstOrDefault(Function(s) s.Name = "SelectionPoint")
            If existingSelection IsNot Nothing Then
                chart.Series.Remove(existingSelection)
            End If

            ' Create a new point series for the selection
            Dim selectionSeries As New System.Windows.Forms.DataVisualization.Charting.Series("SelectionPoint")
            selectionSeries.ChartType = SeriesChartType.Point
            selectionSeries.MarkerStyle = MarkerStyle.Circle
            selectionSeries.MarkerSize = 12
            selectionSeries.MarkerColor = Color.Yellow
            selectionSeries.MarkerBorderColor = Color.Black
            selectionSeries.MarkerBorderWidth = 2

            ' Make sure the selection point doesn't have a line
            selectionSeries.BorderWidth = 0

            ' Hide the selection point from the legend
            selectionSeries.IsVisibleInLegend = False

            ' Get the selected data point
            Dim dataPoint = dataPoints(selectedIndex)

            ' Calculate minutes since base time
            Dim elapsedMinutes As Double = (dataPoint.Timestamp - baseTime).TotalMinutes

            ' Use altitude for the y-value
            Dim altitudeValue As Double = 0
            If dataPoint.Altitude.HasValue Then
                altitudeValue = ConvertAltitude(dataPoint.Altitude.Value)
            End If

            ' Add the selection point to the series
            selectionSeries.Points.AddXY(elapsedMinutes, altitudeValue)

            ' Add the selection series to the chart
            chart.Series.Add(selectionSeries)

            ' Setup a timer to remove the selection highlight after a short period
            Dim highlightTimer As New Timer()
            highlightTimer.Interval = 3000 ' 3 seconds
            ' Tick is raised on the UI thread, so the chart's series can be changed directly here.
            AddHandler highlightTimer.Tick, Sub(s, ev)
                                                ' Find and remove this click's selection series, not a newer one
                                                Dim selection = chart.Series.FirstOrDefault(Function(ser) ser Is selectionSeries)
                                                If selection IsNot Nothing Then
                                                    chart.Series.Remove(selection)
                                                End If

                                                ' Stop and dispose the timer
                                                highlightTimer.Stop()
                                                highlightTimer.Dispose()
                                            End Sub
            highlightTimer.Start()

        Catch ex As Exception
            ' Silently handle any exceptions during highlighting
        End Try
    End Sub

End Class
