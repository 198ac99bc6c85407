' Drives the altitude chart's secondary-axis display and finds estimated launch and touchdown rows
' in the logged session cached in chartAltitude.Tag under "DataPoints". The find buttons read that
' cached list, get an index from FindEstimatedLaunchPoint or FindEstimatedLandingPoint, and then
' move the data display, the grid highlight and the scroll bar to that row. Landing search reuses
' launch detection: it reverses the list, mirrors the timestamps, negates the climb rate and maps
' the found index back. The remaining helpers score a candidate window from GPS distance and
' heading, ground-speed stability, altitude and climb-rate trend, and whether motion in the minute
' after a candidate clearly exceeds the motion before it. Several of them take a relaxed flag that
' loosens their thresholds.
Partial Public Class DataViewerForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Update chart series visibility based on control states
    ''' </summary>
    Private Sub UpdateChartSeriesVisibility()
        ' Exceptions are caught and discarded, so a failure part-way leaves whatever series and
        ' axis settings were already applied.
        Try
            ' Handle Y2 axis based on secondary axis mode
            If secondaryYAxisMode = SecondaryYAxisModes.Temperature Then
                ' Temperature mode - show temperature series, hide speed
                For Each series As System.Windows.Forms.DataVisualization.Charting.Series In chartAltitude.Series
                    Select Case series.Name
                        Case "Altitude"
                            ' Main traces follow IsMainTraceLineEnabled, while the marker series
                            ' are forced on or off by mode alone.
                            series.Enabled = IsMainTraceLineEnabled("Altitude")
                        Case "Ambient Temp"
                            series.Enabled = IsMainTraceLineEnabled("Ambient Temp")
                        Case "Balloon Temp"
                            series.Enabled = IsMainTraceLineEnabled("Balloon Temp")
                        Case "Speed Over Ground"
                            series.Enabled = False
                        Case "Max Balloon Temp (Orange Diamond)"
                            series.Enabled = True
                        Case "Max Climb Rate (Green Diamond)"
                            series.Enabled = True
                        Case "Max Descent Rate (Red Diamond)"
                            series.Enabled = True
                        Case "Peak Altitude (Purple Diamond)"
                            series.Enabled = True
                        Case "Current Position (Orange)"
                            series.Enabled = True
                        Case "Peak Speed (Purple Diamond)"
                            series.Enabled = False
                    End Select
                Next

                ' Configure Y2 axis for temperature - use chart area instance
                If chartAltitude.ChartAreas.Count > 0 Then
                    ' Only the first chart area is styled, and its Y2 axis is shared by whichever
                    ' series are plotted against it.
                    Dim chartArea As System.Windows.Forms.DataVisualization.Charting.ChartArea = chartAltitude.ChartAreas(0)
                    chartArea.AxisY2.Title = $"Temperature ({GetTemperatureUnit()})"
                    chartArea.AxisY2.LineColor = Color.Red
                    chartArea.AxisY2.TitleForeColor = Color.Red
                    chartArea.AxisY2.LabelStyle.ForeColor = Color.Red
                    ' Apply temperature range defaults based on unit so charts with no valid
                    ' data points still render a sensible Y2 range when the chart is redrawn.
                    Dim tempUnit As String = My.Settings.Temperature
                    ' An empty setting is treated as Celsius.
                    If String.IsNullOrEmpty(tempUnit) Then tempUnit = "Celsius"
                    ' Both ranges cover the same span: -10 °C is 14 °F and 140 °C is 284 °F. Only
                    ' the exact text "Fahrenheit" picks the Fahrenheit range, and any other value
                    ' gets the Celsius one.
                    If tempUnit = "Fahrenheit" Then
                        chartArea.AxisY2.Minimum = 14
                        chartArea.AxisY2.Maximum = 284
                    Else
                        chartArea.AxisY2.Minimum = -10
                        chartArea.AxisY2.Maximum = 140
                    End If
                End If
            Else
                ' Speed mode - show speed series, hide temperature series
                For Each series As System.Windows.Forms.DataVisualization.Charting.Series In chartAltitude.Series
                    Select Case series.Name
                        Case "Altitude"
                            series.Enabled = IsMainTraceLineEnabled("Altitude")
                        Case "Speed Over Ground"
                            series.Enabled = True
                        Case "Ambient Temp", "Balloon Temp"
                            series.Enabled = False
                        Case "Peak Speed (Purple Diamond)", "Max Climb Rate (Green Diamond)", "Max Descent Rate (Red Diamond)", "Peak Altitude (Purple Diamond)", "Current Position (Orange)"
                            series.Enabled = True
                        Case "Max Balloon Temp (Orange Diamond)"
                            series.Enabled = False
                    End Select
                Next

                ' Configure Y2 axis for speed - use chart area instance
                If chartAltitude.ChartAreas.Count > 0 Then
                    Dim chartArea As System.Windows.Forms.DataVisualization.Charting.ChartArea = chartAltitude.ChartAreas(0)
                    chartArea.AxisY2.Title = $"SOG ({GetSpeedUnit()})"
                    chartArea.AxisY2.LineColor = Color.Purple
                    chartArea.AxisY2.TitleForeColor = Color.Purple
                    chartArea.AxisY2.LabelStyle.ForeColor = Color.Purple
                    ' Also reapply SOG Y2 range here based on cached DataPoints so that
                    ' toggling between modes immediately corrects any prior Y2 range changes.
                    Dim tagDict = TryCast(chartAltitude.Tag, Dictionary(Of String, Object))
                    ' If the Tag is not a dictionary holding "DataPoints", the previous Y2 range
                    ' is left as it was.
                    If tagDict IsNot Nothing AndAlso tagDict.ContainsKey("DataPoints") Then
                        Dim dataPoints = DirectCast(tagDict("DataPoints"), List(Of LogDataPoint))
                        If dataPoints IsNot Nothing Then SetYAxis2RangeForSOG(dataPoints)
                    End If
                End If
            End If

            ' Refresh forces an immediate redraw, so the Enabled and axis changes show without
            ' waiting for another invalidation.
            chartAltitude.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles the click event for the find launch button.
    ''' </summary>
    Private Sub BtnFindLaunch_Click(sender As Object, e As EventArgs)
        Try
            ' The buttons do nothing until a chart has been loaded with a "DataPoints" entry in
            ' its Tag dictionary.
            Dim chartData = TryCast(chartAltitude.Tag, Dictionary(Of String, Object))
            If chartData Is Nothing OrElse Not chartData.ContainsKey("DataPoints") Then Return
            Dim dataPoints As List(Of LogDataPoint) = DirectCast(chartData("DataPoints"), List(Of LogDataPoint))
            ' Fewer than 10 points is treated as too short to search.
            If dataPoints Is Nothing OrElse dataPoints.Count < 10 Then Return
            Dim launchIndex As Integer = FindEstimatedLaunchPoint(dataPoints)
            ' A negative index means no candidate was found, and nothing is moved.
            If launchIndex < 0 Then Return
            ' The elapsed-time base comes from the same list, so the displayed elapsed time
            ' matches the chart axis.
            Dim sessionStartTime As DateTime = GetChartElapsedTimeBase(dataPoints)
            UpdateDataDisplay(launchIndex, dataPoints, sessionStartTime)
            HighlightDataGridRow(launchIndex)
            If chartScrollBar IsNot Nothing AndAlso chartScrollBar.Enabled Then
                ' Math.Min keeps the value within range, because ScrollBar.Value throws when set
                ' above Maximum. For example, index 950 with Maximum 900 scrolls to 900.
                chartScrollBar.Value = Math.Min(launchIndex, chartScrollBar.Maximum)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles the click event for the find landing button.
    ''' </summary>
    Private Sub BtnFindLanding_Click(sender As Object, e As EventArgs)
        Try
            Dim chartData = TryCast(chartAltitude.Tag, Dictionary(Of String, Object))
            If chartData Is Nothing OrElse Not chartData.ContainsKey("DataPoints") Then Return
            Dim dataPoints As List(Of LogDataPoint) = DirectCast(chartData("DataPoints"), List(Of LogDataPoint))
            If dataPoints Is Nothing OrElse dataPoints.Count < 10 Then Return
            ' Same flow as the launch button, except the index comes from the reversed-data
            ' search.
            Dim landingIndex As Integer = FindEstimatedLandingPoint(dataPoints)
            If landingIndex < 0 Then Return
            Dim sessionStartTime As DateTime = GetChartElapsedTimeBase(dataPoints)
            UpdateDataDisplay(landingIndex, dataPoints, sessionStartTime)
            HighlightDataGridRow(landingIndex)
            If chartScrollBar IsNot Nothing AndAlso chartScrollBar.Enabled Then
                chartScrollBar.Value = Math.Min(landingIndex, chartScrollBar.Maximum)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a time-re-based copy of session points with climb rate negated so the same
    ''' launch-detection algorithm applies to descent/cruise at the end of flight.
    ''' </summary>
    Private Function BuildSyntheticReversedCopyForLandingSearch(dataPoints As List(Of LogDataPoint)) As List(Of LogDataPoint)
        ' Empty or Nothing input gives an empty list rather than Nothing.
        If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then Return New List(Of LogDataPoint)()
        Dim n As Integer = dataPoints.Count
        Dim t0 As DateTime = dataPoints(0).Timestamp
        Dim tEnd As DateTime = dataPoints(n - 1).Timestamp
        Dim synthetic As New List(Of LogDataPoint)(n)
        ' Position p in the copy holds source index n-1-p, so the first synthetic element is the
        ' last real sample.
        For p As Integer = 0 To n - 1
            Dim src As LogDataPoint = dataPoints(n - 1 - p)
            If src Is Nothing Then
                ' Nothing entries stay in place so that positions match the reversed source and
                ' the index mapping in FindEstimatedLandingPoint stays exact.
                synthetic.Add(Nothing)
                Continue For
            End If
            ' Timestamps are mirrored about the session span so time still increases along the
            ' copy. Real offsets 0 s, 540 s and 600 s become 600 s, 60 s and 0 s, which read in
            ' list order as 0, 60, 600.
            Dim tNew As DateTime = t0.AddSeconds((tEnd - src.Timestamp).TotalSeconds)
            Dim rocNew As Double?
            rocNew = Nothing
            ' Negating the climb rate turns the final descent into an apparent climb, which is
            ' what launch detection looks for. A missing rate stays missing, and altitude values
            ' are copied unchanged.
            If src.RateOfClimb.HasValue Then rocNew = -src.RateOfClimb.Value
            ' A new object is built for each point, so the shifted time and negated rate are kept
            ' apart from the caller's points.
            synthetic.Add(New LogDataPoint With {
                .Id = src.Id,
                .Timestamp = tNew,
                .Altitude = src.Altitude,
                .Barometric = src.Barometric,
                .RateOfClimb = rocNew,
                .TopTS = src.TopTS,
                .TopT = src.TopT,
                .AmbientTemp = src.AmbientTemp,
                .AmbientHumidity = src.AmbientHumidity,
                .GpsStatus = src.GpsStatus,
                .SpeedOverGround = src.SpeedOverGround,
                .CourseOverGround = src.CourseOverGround,
                .Longitude = src.Longitude,
                .Latitude = src.Latitude,
                .MslAltitude = src.MslAltitude,
                .GpsDate = src.GpsDate,
                .BatteryVoltage = src.BatteryVoltage,
                .BoardTemp = src.BoardTemp,
                .RawData = src.RawData
            })
        Next
        Return synthetic
    End Function

    ''' <summary>
    ''' Finds the approximate touchdown index by running launch detection on a reversed,
    ''' time-based climb view of the data (climb phase in synthetic time ≈ descent phase
    ''' in real time, reversed).
    ''' </summary>
    Private Function FindEstimatedLandingPoint(dataPoints As List(Of LogDataPoint)) As Integer
        Dim synthetic As List(Of LogDataPoint) = BuildSyntheticReversedCopyForLandingSearch(dataPoints)
        Dim s As Integer = FindEstimatedLaunchPoint(synthetic)
        If s < 0 Then Return -1
        ' Synthetic index s maps to real index Count-1-s. With 200 points and s = 12, the landing
        ' row is 187.
        Return dataPoints.Count - 1 - s
    End Function

    Private Function RocMetersPerSecondFromFtPerMin(ftPerMin As Double) As Double
        ' One metre per second is 196.8504 feet per minute, so 393.7 ft/min gives about 2.0 m/s.
        Return ftPerMin / 196.8504R
    End Function

    ' --- Launch window (run at the proposed start candidate) ---

    Private Function FindIndexAtLeastSecondsLater(dataPoints As List(Of LogDataPoint), startIdx As Integer, minSeconds As Double) As Integer
        ' Returns the first non-Nothing index at or after startIdx whose timestamp is at least
        ' minSeconds later, or -1 if the log ends first. With one-second samples, start 10 and 60
        ' s give 70.
        If startIdx < 0 OrElse startIdx >= dataPoints.Count Then Return -1
        Dim t0 As DateTime = dataPoints(startIdx).Timestamp
        For i As Integer = startIdx To dataPoints.Count - 1
            If dataPoints(i) Is Nothing Then Continue For
            If (dataPoints(i).Timestamp - t0).TotalSeconds >= minSeconds Then Return i
        Next
        Return -1
    End Function

    Private Function FindIndexAtLeastSecondsBefore(dataPoints As List(Of LogDataPoint), endIdx As Integer, minSeconds As Double) As Integer
        ' Searches backward from endIdx-1 for the nearest index at least minSeconds earlier. Index
        ' 0 has nothing before it and returns -1, and so does a Nothing point at endIdx.
        If endIdx <= 0 OrElse endIdx >= dataPoints.Count Then Return -1
        If dataPoints(endIdx) Is Nothing Then Return -1
        Dim tEnd As DateTime = dataPoints(endIdx).Timestamp
        For i As Integer = endIdx - 1 To 0 Step -1
            If dataPoints(i) Is Nothing Then Continue For
            If (tEnd - dataPoints(i).Timestamp).TotalSeconds >= minSeconds Then Return i
        Next
        Return -1
    End Function

    Private Function SumPathHaversineMeters(dataPoints As List(Of LogDataPoint), iFrom As Integer, iTo As Integer) As Double
        ' Sums the great-circle lengths of consecutive segments. A pair where either point is
        ' Nothing or lacks a fix is skipped rather than bridged, so gaps shorten the total. An
        ' empty or reversed range returns 0.
        If iFrom < 0 OrElse iTo <= iFrom OrElse iTo >= dataPoints.Count Then Return 0R
        Dim s As Double = 0
        For i As Integer = iFrom To iTo - 1
            Dim a As LogDataPoint = dataPoints(i)
            Dim b As LogDataPoint = dataPoints(i + 1)
            If a Is Nothing OrElse b Is Nothing Then Continue For
            If Not a.Latitude.HasValue OrElse Not a.Longitude.HasValue OrElse Not b.Latitude.HasValue OrElse Not b.Longitude.HasValue Then Continue For
            s += HaversineMeters(a.Latitude.Value, a.Longitude.Value, b.Latitude.Value, b.Longitude.Value)
        Next
        Return s
    End Function

    Private Function NetDisplacementMeters(dataPoints As List(Of LogDataPoint), iFrom As Integer, iTo As Integer) As Double
        ' Measures the straight-line distance between the two endpoints only. A missing point or
        ' fix returns 0, which the tests that follow read the same as no movement.
        If iFrom < 0 OrElse iTo >= dataPoints.Count OrElse iTo <= iFrom Then Return 0R
        Dim a As LogDataPoint = dataPoints(iFrom)
        Dim b As LogDataPoint = dataPoints(iTo)
        If a Is Nothing OrElse b Is Nothing Then Return 0
        If Not a.Latitude.HasValue OrElse Not a.Longitude.HasValue OrElse Not b.Latitude.HasValue OrElse Not b.Longitude.HasValue Then Return 0
        Return HaversineMeters(a.Latitude.Value, a.Longitude.Value, b.Latitude.Value, b.Longitude.Value)
    End Function

    Private Function MeanSpeedOverGround(dataPoints As List(Of LogDataPoint), iFrom As Integer, iTo As Integer) As Double
        ' Averages SpeedOverGround over the inclusive range, skipping Nothing points and missing
        ' speeds, in whatever unit the log stores. It returns 0 when no sample is present.
        If iFrom < 0 OrElse iTo > dataPoints.Count - 1 OrElse iTo < iFrom Then Return 0R
        Dim s As Double = 0
        Dim n As Integer = 0
        For i As Integer = iFrom To iTo
            If dataPoints(i) Is Nothing Then Continue For
            If Not dataPoints(i).SpeedOverGround.HasValue Then Continue For
            s += dataPoints(i).SpeedOverGround.Value
            n += 1
        Next
        If n = 0 Then Return 0R
        Return s / n
    End Function

    ''' <summary>
    ''' Full-minute kinematics from the proposed launch start: sustained lateral motion
    ''' must exceed a modest "still" band and clearly escape the motion seen in the
    ''' preceding minute. Out-and-back wander is rejected.
    ''' Pre-first-tick dwell that ends with clear continued drift may pass (see primary branch).
    ''' </summary>
    Private Function LaunchMinuteMotionExceedsWander(dataPoints As List(Of LogDataPoint), candidateStart As Integer, relaxed As Boolean) As Boolean
        ' The test window runs from the candidate to the first sample at least 60 s later, so a
        ' log that ends sooner cannot pass.
        Dim j As Integer = FindIndexAtLeastSecondsLater(dataPoints, candidateStart, 60.0R)
        If j < 0 Then Return False
        Dim pathM As Double = SumPathHaversineMeters(dataPoints, candidateStart, j)
        Dim disp As Double = NetDisplacementMeters(dataPoints, candidateStart, j)
        Dim sogMean As Double = MeanSpeedOverGround(dataPoints, candidateStart, j)
        ' Under 3 m of path and under 8 m net is treated as standing still.
        If pathM < 3R AndAlso disp < 8R Then Return False
        ' A ratio near 1 means a straight leg, and near 0 means returning toward the start. With
        ' relaxed off, 100 m of path and 10 m net give 0.10 and are rejected. Paths of 22 m or
        ' less skip this test.
        Dim ratio As Double = If(pathM > 1R, disp / pathM, 0R)
        Dim ratioSoft As Double = If(relaxed, 0.13R, 0.16R)
        If pathM > 22R AndAlso ratio < ratioSoft Then Return False
        ' The baseline is the minute before the candidate, the same span length as the test
        ' window.
        Dim iPre As Integer = FindIndexAtLeastSecondsBefore(dataPoints, candidateStart, 60.0R)
        Dim priorDisp As Double
        Dim priorSog As Double
        If iPre >= 0 Then
            priorDisp = NetDisplacementMeters(dataPoints, iPre, candidateStart)
            priorSog = MeanSpeedOverGround(dataPoints, iPre, candidateStart)
        Else
            ' A candidate at index 0 has no history. The minute is therefore split at its first
            ' sample 30 s in, and the second half must clearly outdo the first.
            If candidateStart = 0 Then
                Dim iPreRel As Integer = FindIndexAtLeastSecondsLater(dataPoints, 0, 30.0R)
                If iPreRel < 0 OrElse iPreRel >= j Then Return False
                Dim preDisp As Double = NetDisplacementMeters(dataPoints, 0, iPreRel)
                Dim primaryDisp As Double = NetDisplacementMeters(dataPoints, iPreRel, j)
                Dim sogPre0 As Double = MeanSpeedOverGround(dataPoints, 0, iPreRel)
                Dim sogPrim As Double = MeanSpeedOverGround(dataPoints, iPreRel, j)
                ' Strict example: 5 m net in the first half needs at least 5*1.55+11 = 18.75 m in
                ' the second half, unless the second half's mean speed beats the first half's by
                ' 0.1.
                Dim dispRel As Boolean = primaryDisp >= preDisp * If(relaxed, 1.35R, 1.55R) + If(relaxed, 8R, 11R)
                Dim sogRel As Boolean = sogPrim >= sogPre0 + If(relaxed, 0.07R, 0.1R)
                Dim minEsc As Double = If(relaxed, 26R, 32R)
                ' The whole minute must also cover at least 32 m net (26 relaxed) and average a
                ' speed of at least 0.17 (0.14 relaxed).
                Return disp >= minEsc AndAlso (dispRel OrElse sogRel) AndAlso sogMean >= If(relaxed, 0.14R, 0.17R)
            ElseIf dataPoints(0) Is Nothing OrElse dataPoints(candidateStart) Is Nothing Then
                Return False
            ElseIf (dataPoints(candidateStart).Timestamp - dataPoints(0).Timestamp).TotalSeconds < 28.0R Then
                Return False
            Else
                priorDisp = NetDisplacementMeters(dataPoints, 0, candidateStart)
                priorSog = MeanSpeedOverGround(dataPoints, 0, candidateStart)
            End If
        End If
        Dim dispMult As Double = If(relaxed, 1.42R, 1.62R)
        Dim dispAdd As Double = If(relaxed, 11R, 15R)
        Dim sogAdd As Double = If(relaxed, 0.11R, 0.15R)
        ' Strict example: a 10 m baseline needs at least 10*1.62+15 = 31.2 m net in the launch
        ' minute.
        Dim dispEscape As Boolean = disp >= priorDisp * dispMult + dispAdd
        Dim sogEscape As Boolean = sogMean >= priorSog + sogAdd
        Dim minEsc2 As Double = If(relaxed, 28R, 36R)
        ' A minute under 36 m net (28 relaxed) can pass only on the speed test. Otherwise at least
        ' one of the two escape tests must hold.
        If disp < minEsc2 AndAlso Not sogEscape Then Return False
        If Not dispEscape AndAlso Not sogEscape Then Return False
        ' This final floor on mean speed applies to every candidate that reaches it.
        Return sogMean >= If(relaxed, 0.14R, 0.18R)
    End Function

    ''' <summary>
    ''' Returns the length of the mean unit vector of the angles, from 0 for headings that cancel to
    ''' 1 for identical ones. For example, 0° and 180° give 0, while 10°, 20° and 30° give about
    ''' 0.99. Math.Min caps rounding just above 1.
    ''' </summary>
    Private Function MeanResultantLengthDegrees(degrees As List(Of Double)) As Double
        If degrees Is Nothing OrElse degrees.Count = 0 Then Return 0
        Dim s As Double = 0
        Dim c As Double = 0
        For Each d As Double In degrees
            Dim r As Double = d * Math.PI / 180.0R
            s += Math.Cos(r)
            c += Math.Sin(r)
        Next
        Dim n As Integer = degrees.Count
        Return Math.Min(1.0R, Math.Sqrt(s * s + c * c) / n)
    End Function

    ''' <summary>
    ''' Gives the initial great-circle bearing from the first fix to the second, in degrees
    ''' clockwise from north. Two identical fixes give 0°.
    ''' </summary>
    Private Function BearingDegrees(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim φ1 As Double = lat1 * Math.PI / 180.0R
        Dim φ2 As Double = lat2 * Math.PI / 180.0R
        Dim dLon As Double = (lon2 - lon1) * Math.PI / 180.0R
        Dim y As Double = Math.Sin(dLon) * Math.Cos(φ2)
        Dim x As Double = Math.Cos(φ1) * Math.Sin(φ2) - Math.Sin(φ1) * Math.Cos(φ2) * Math.Cos(dLon)
        ' Adding 360 before Mod maps Atan2's -180..180 range onto 0..360, so -90 becomes 270.
        Return (Math.Atan2(y, x) * 180.0R / Math.PI + 360.0R) Mod 360.0R
    End Function

    Private Function HaversineMeters(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim φ1 As Double = lat1 * Math.PI / 180.0R
        Dim φ2 As Double = lat2 * Math.PI / 180.0R
        Dim dφ As Double = (lat2 - lat1) * Math.PI / 180.0R
        Dim dλ As Double = (lon2 - lon1) * Math.PI / 180.0R
        Dim a As Double = Math.Pow(Math.Sin(dφ / 2.0R), 2) + Math.Cos(φ1) * Math.Cos(φ2) * Math.Pow(Math.Sin(dλ / 2.0R), 2)
        ' 12742000 m is twice the mean Earth radius of 6371 km, which folds in the factor 2 of the
        ' haversine formula.
        Const R As Double = 12742000.0R
        ' Clamping sqrt(a) to 1 keeps rounding from pushing Asin out of its domain, which would
        ' give NaN.
        Return R * Math.Asin(Math.Min(1.0R, Math.Sqrt(a)))
    End Function

    ''' <summary>
    ''' Measures how steady the heading is across [i, j] inclusive and returns it through the two
    ''' ByRef outputs, which stay 0 when there is too little data.
    ''' </summary>
    Private Sub GetLaunchHeadingConsistency(dataPoints As List(Of LogDataPoint), i As Integer, j As Integer, ByRef resultant As Double, ByRef sampleCount As Integer)
        resultant = 0
        sampleCount = 0
        Dim angles As New List(Of Double)()
        For k As Integer = i To j
            If dataPoints(k) Is Nothing Then Continue For
            If Not dataPoints(k).CourseOverGround.HasValue Then Continue For
            angles.Add(dataPoints(k).CourseOverGround.Value)
        Next
        ' Logged course over ground is used once at least three readings exist.
        If angles.Count >= 3 Then
            resultant = MeanResultantLengthDegrees(angles)
            sampleCount = angles.Count
            Return
        End If
        ' Otherwise headings come from consecutive fixes, and at least two segments are needed.
        ' Latitudes beyond ±90 are skipped, and a stationary pair counts as due north.
        Dim segHeads As New List(Of Double)()
        For k As Integer = i To j - 1
            Dim p0 As LogDataPoint = dataPoints(k)
            Dim p1 As LogDataPoint = dataPoints(k + 1)
            If p0 Is Nothing OrElse p1 Is Nothing Then Continue For
            If Not p0.Latitude.HasValue OrElse Not p0.Longitude.HasValue OrElse Not p1.Latitude.HasValue OrElse Not p1.Longitude.HasValue Then Continue For
            If Math.Abs(p0.Latitude.Value) > 90 OrElse Math.Abs(p1.Latitude.Value) > 90 Then Continue For
            segHeads.Add(BearingDegrees(p0.Latitude.Value, p0.Longitude.Value, p1.Latitude.Value, p1.Longitude.Value))
        Next
        If segHeads.Count >= 2 Then
            resultant = MeanResultantLengthDegrees(segHeads)
            sampleCount = segHeads.Count
        End If
    End Sub

    Private Function LaunchWindowHasStableGroundSpeed(dataPoints As List(Of LogDataPoint), i As Integer, j As Integer, relaxed As Boolean) As Boolean
        Dim speeds As New List(Of Double)()
        For k As Integer = i To j
            If dataPoints(k) Is Nothing Then Continue For
            If Not dataPoints(k).SpeedOverGround.HasValue Then Continue For
            speeds.Add(dataPoints(k).SpeedOverGround.Value)
        Next
        ' At least 5 readings (4 relaxed) are needed.
        If speeds.Count < (If(relaxed, 4, 5)) Then Return False
        speeds.Sort()
        ' For even counts this takes the upper middle value: sorted 0.2, 0.3, 0.5, 0.9 gives 0.5.
        Dim med As Double = speeds(speeds.Count \ 2)
        Dim minS As Double = speeds(0)
        Dim spread As Double = speeds(speeds.Count - 1) - minS
        Dim minEdge As Double = If(relaxed, 0.06R, 0.1R)
        ' A median below 0.1 (0.06 relaxed) is treated as not really moving.
        If med < minEdge Then Return False
        ' Strict example: a median of 1.0 allows a spread up to max(2.2, 2.4) = 2.4. Readings from
        ' 0.3 to 2.9 (spread 2.6) therefore fail.
        Dim maxSpread As Double = If(relaxed, Math.Max(2.8R, med * 2.2R + 1.0R), Math.Max(2.2R, med * 1.8R + 0.6R))
        Return spread <= maxSpread
    End Function

    Private Function LaunchWindowSoftAltitudeAndRoc(dataPoints As List(Of LogDataPoint), i As Integer, j As Integer, relaxed As Boolean) As Boolean
        If dataPoints(i) Is Nothing OrElse dataPoints(j) Is Nothing Then Return False
        If Not dataPoints(i).Altitude.HasValue OrElse Not dataPoints(j).Altitude.HasValue Then Return False
        ' The net altitude change from i to j must lie between -3 and 90 (strict) or -4.5 and 120
        ' (relaxed), in the unit of Altitude.
        Dim dAlt As Double = dataPoints(j).Altitude.Value - dataPoints(i).Altitude.Value
        Dim topLoss As Double = If(relaxed, -4.5R, -3.0R)
        Dim topGain As Double = If(relaxed, 120.0R, 90.0R)
        If dAlt < topLoss OrElse dAlt > topGain Then Return False
        Dim dec As Integer = 0
        Dim pairs As Integer = 0
        ' Counts consecutive pairs where the altitude drops; equal heights do not count as drops.
        For k As Integer = i To j - 1
            If dataPoints(k) Is Nothing OrElse dataPoints(k + 1) Is Nothing Then Continue For
            If Not dataPoints(k).Altitude.HasValue OrElse Not dataPoints(k + 1).Altitude.HasValue Then Continue For
            pairs += 1
            If dataPoints(k + 1).Altitude.Value < dataPoints(k).Altitude.Value Then dec += 1
        Next
        If pairs > 0 Then
            Dim maxF As Double = If(relaxed, 0.62R, 0.52R)
            ' The / operator gives a floating result, so 6 drops in 10 pairs is 0.6. That fails
            ' the strict limit of 0.52 but passes the relaxed 0.62.
            If dec / pairs > maxF Then Return False
        End If
        Dim strongNeg As Integer = 0
        Dim rocN As Integer = 0
        For k As Integer = i To j
            If dataPoints(k) Is Nothing Then Continue For
            If Not dataPoints(k).RateOfClimb.HasValue Then Continue For
            rocN += 1
            If dataPoints(k).RateOfClimb.Value < If(relaxed, -0.45R, -0.35R) Then strongNeg += 1
        Next
        ' The share of strongly negative climb-rate readings is checked only when there are at
        ' least six readings. For example, 2 of 10 (0.2) fails strict 0.18 and passes relaxed
        ' 0.28.
        If rocN >= 6 Then
            If strongNeg / rocN > If(relaxed, 0.28R, 0.18R) Then Return False
        End If
        Return True
    End Function

    ''' <summary>Reject out-and-back tracks that inflate path length vs mostly one leg.</summary>
    Private Function LaunchPathNotPureWander(dataPoints As List(Of LogDataPoint), i As Integer, j As Integer) As Boolean
        ' The path uses the same gap-skipping sum as SumPathHaversineMeters.
        Dim pathM As Double = 0
        For k As Integer = i To j - 1
            Dim a As LogDataPoint = dataPoints(k)
            Dim b As LogDataPoint = dataPoints(k + 1)
            If a Is Nothing OrElse b Is Nothing Then Continue For
            If Not a.Latitude.HasValue OrElse Not a.Longitude.HasValue OrElse Not b.Latitude.HasValue OrElse Not b.Longitude.HasValue Then Continue For
            pathM += HaversineMeters(a.Latitude.Value, a.Longitude.Value, b.Latitude.Value, b.Longitude.Value)
        Next
        If Not dataPoints(i).Latitude.HasValue OrElse Not dataPoints(i).Longitude.HasValue OrElse Not dataPoints(j).Latitude.HasValue OrElse Not dataPoints(j).Longitude.HasValue Then Return False
        Dim chord As Double = HaversineMeters(dataPoints(i).Latitude.Value, dataPoints(i).Longitude.Value, dataPoints(j).Latitude.Value, dataPoints(j).Longitude.Value)
        ' The path skips gaps while the chord spans the endpoints, so the chord can exceed the
        ' path. A near-zero path passes only if its endpoints are at least 7 m apart.
        If pathM < 4R Then
            Return chord >= 7R
        End If
        Dim ratio As Double = chord / pathM
        ' Paths under 18 m need 6 m net and a straight-line share of at least 0.17.
        If pathM < 18R Then
            Return chord >= 6R AndAlso ratio >= 0.17R
        End If
        If chord < 2R Then Return False
        ' Longer paths need a share of at least 0.11. For example, 50 m of path with 5 m net gives
        ' 0.10 and is rejected.
        Return ratio >= 0.11R
    End Function

End Class
