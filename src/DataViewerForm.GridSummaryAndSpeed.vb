' Answers the data grid's CellValueNeeded requests, builds the summary card in panelSummary, sizes
' the top layout row to fit that card, and converts speeds for the grid, the summary and the
' altitude chart's secondary Y axis. UpdateSummaryPanel replaces the card and then calls
' ApplySyncedTopRowHeight, which measures the new card through MeasureSummaryPanelContentHeight
' and clamps the result. Both height calculations use the same margin formula, so they must change
' together. Each speed conversion reads My.Settings.SpeedUnit when it is called, so after a unit
' change RefreshSpeedUnitDisplay rebuilds the charts from the list stored in the chart's Tag and
' refreshes the grid headers.
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class DataViewerForm
    Inherits Form

''' <summary>
''' Each cell is formatted only when the grid asks for it, reading the point at the requested row of
''' dgvDataPoints; the column order is fixed at 0 to 9, and any other column index gets an empty
''' value.
''' </summary>
Private Sub dgvData_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs) Handles dgvData.CellValueNeeded
    ' A row index outside the list, for example while the grid's row count runs ahead of
    ' dgvDataPoints, yields an empty cell instead of an index exception.
    If dgvDataPoints Is Nothing OrElse e.RowIndex < 0 OrElse e.RowIndex >= dgvDataPoints.Count Then
        e.Value = Nothing
        Return
    End If

    Dim dataPoint As LogDataPoint = dgvDataPoints(e.RowIndex)

    Select Case e.ColumnIndex
        Case 0 ' UTC Timestamp
            e.Value = GetFormattedTime(dataPoint.Timestamp)
        Case 1 ' Altitude
            ' Altitude, speed, rate of climb and the two temperatures go through the unit
            ' converters; course, barometric, latitude and longitude are shown as stored, and
            ' latitude and longitude get four decimals instead of one.
            e.Value = If(dataPoint.Altitude.HasValue, ConvertAltitude(dataPoint.Altitude.Value).ToString("F1"), "N/A")
        Case 2 ' Speed Over Ground
            e.Value = If(dataPoint.SpeedOverGround.HasValue, ConvertSpeed(dataPoint.SpeedOverGround.Value).ToString("F1"), "N/A")
        Case 3 ' Course Over Ground
            e.Value = If(dataPoint.CourseOverGround.HasValue, dataPoint.CourseOverGround.Value.ToString("F1"), "N/A")
        Case 4 ' Rate of Climb
            e.Value = If(dataPoint.RateOfClimb.HasValue, ConvertROC(dataPoint.RateOfClimb.Value).ToString("F1"), "N/A")
        Case 5 ' TopT
            e.Value = If(dataPoint.TopT.HasValue, ConvertTemperature(dataPoint.TopT.Value).ToString("F1"), "N/A")
        Case 6 ' Ambient Temp
            e.Value = If(dataPoint.AmbientTemp.HasValue, ConvertTemperature(dataPoint.AmbientTemp.Value).ToString("F1"), "N/A")
        Case 7 ' Barometric
            e.Value = If(dataPoint.Barometric.HasValue, dataPoint.Barometric.Value.ToString("F1"), "N/A")
        Case 8 ' Latitude
            e.Value = If(dataPoint.Latitude.HasValue, dataPoint.Latitude.Value.ToString("F4"), "N/A")
        Case 9 ' Longitude
            e.Value = If(dataPoint.Longitude.HasValue, dataPoint.Longitude.Value.ToString("F4"), "N/A")
        Case Else
            e.Value = Nothing
    End Select
End Sub

    ''' <summary>
    ''' Rebuilds the summary card from scratch on each call; a Nothing or empty list still produces
    ''' every row, with dashes and a count of 0.
    ''' </summary>
    Private Sub UpdateSummaryPanel(dataPoints As List(Of LogDataPoint))
        panelSummary.SuspendLayout()
        ' The previous card's controls are disposed, not only removed, so their handles are freed.
        For Each oldControl As Control In panelSummary.Controls.Cast(Of Control)().ToList()
            ' The loop works on a ToList copy because disposing a child detaches it from
            ' panelSummary.Controls, which would otherwise change the collection during iteration.
            oldControl.Dispose()
        Next
        panelSummary.Controls.Clear()

        ' The shell is always panelSummary.Controls(0) and the card is its top-docked Panel;
        ' MeasureSummaryPanelContentHeight finds the card by exactly that structure.
        Dim shellPanel As New Panel()
        shellPanel.Dock = DockStyle.Fill
        shellPanel.AutoScroll = False
        panelSummary.Controls.Add(shellPanel)

        Dim summaryCard As New Panel()
        summaryCard.BackColor = Color.PowderBlue
        summaryCard.BorderStyle = BorderStyle.None
        summaryCard.Dock = DockStyle.Top
        summaryCard.AutoSize = False
        ' The 28-pixel bottom padding keeps the last row clear of the rounded bottom corners.
        summaryCard.Padding = New Padding(20, 18, 20, 28)
        shellPanel.Controls.Add(summaryCard)

        Dim valueFont As New Font("Segoe UI", 11, FontStyle.Regular)
        Dim labelFont As New Font("Segoe UI", 11, FontStyle.Bold)
        Dim valueColor As Color = Color.FromArgb(80, 80, 80)
        Dim labelColor As Color = Color.FromArgb(30, 60, 130)

        Dim summaryLayout As New TableLayoutPanel()
        summaryLayout.ColumnCount = 2
        summaryLayout.RowCount = 0
        summaryLayout.Dock = DockStyle.Top
        summaryLayout.AutoSize = True
        summaryLayout.AutoSizeMode = AutoSizeMode.GrowAndShrink
        summaryLayout.BackColor = Color.Transparent
        summaryLayout.Padding = New Padding(4, 4, 4, 4)
        summaryLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, SummaryLabelColumnWidth))
        summaryLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        summaryCard.Controls.Add(summaryLayout)

        ' The card is clipped once now and again on every resize; the handler belongs to this new
        ' card, and the old card was disposed above.
        ResizeSummaryCardBottomCorners(summaryCard, EventArgs.Empty)
        AddHandler summaryCard.Resize, AddressOf ResizeSummaryCardBottomCorners

        Dim rowIndex As Integer = 0
        ' The lambda captures rowIndex, so each call fills the next table row: the first call goes
        ' to row 0, the second to row 1, and so on.
        Dim addRow As Action(Of String, String) =
            Sub(label As String, value As String)
                AddSummaryRow(summaryLayout, rowIndex, label, value, labelFont, valueFont, labelColor, valueColor)
                rowIndex += 1
            End Sub

        Const naText As String = "—"
        Dim activePointCount As Integer = If(dataPoints Is Nothing, 0, dataPoints.Count)

        If activePointCount > 0 Then
            Dim startPoint = dataPoints.First()
            Dim endPoint = dataPoints.Last()
            ' Duration runs from the first list entry to the last, so it follows list order rather
            ' than the earliest and latest timestamps.
            Dim duration = endPoint.Timestamp - startPoint.Timestamp

            Dim altitudesConverted = dataPoints.Where(Function(dp) dp.Altitude.HasValue).Select(Function(dp) ConvertAltitude(dp.Altitude.Value)).ToList()
            Dim peakAltitude = If(altitudesConverted.Count > 0, $"{altitudesConverted.Max():F1} {GetAltitudeUnit()}", naText)

            Dim sogConverted = dataPoints.Where(Function(dp) dp.SpeedOverGround.HasValue).Select(Function(dp) ConvertSpeed(dp.SpeedOverGround.Value)).ToList()
            Dim maxSOG = If(sogConverted.Count > 0, $"{sogConverted.Max():F1} {GetSpeedUnit()}", naText)

            Dim rocConverted = dataPoints.Where(Function(dp) dp.RateOfClimb.HasValue).Select(Function(dp) ConvertROC(dp.RateOfClimb.Value)).ToList()
            Dim maxClimb = If(rocConverted.Count > 0, $"{rocConverted.Max():F1} {GetROCUnit()}", naText)
            ' Max descent is the most negative rate of climb, shown without its sign: a minimum of
            ' -3.2 shows as 3.2, while a minimum of 0.5 (no descent) shows as 0.5.
            Dim maxDescent As String = If(rocConverted.Count > 0,
                                          If(rocConverted.Min() < 0, $"{Math.Abs(rocConverted.Min()):F1} {GetROCUnit()}", $"{rocConverted.Min():F1} {GetROCUnit()}"),
                                          naText)

            ' Max TopT falls back in three steps: positive raw TopT readings first, then board
            ' temperature, then any TopT at all. For example, if every TopT is 0 and there is no
            ' board temperature, the third list shows 0.0.
            Dim tempsTopT = dataPoints.Where(Function(dp) dp.TopT.HasValue AndAlso dp.TopT.Value > 0).Select(Function(dp) ConvertTemperature(dp.TopT.Value)).ToList()
            Dim tempsTopTAny = dataPoints.Where(Function(dp) dp.TopT.HasValue).Select(Function(dp) ConvertTemperature(dp.TopT.Value)).ToList()
            Dim tempsBoard = dataPoints.Where(Function(dp) dp.BoardTemp.HasValue).Select(Function(dp) ConvertTemperature(dp.BoardTemp.Value)).ToList()
            Dim tempUnit = GetTemperatureUnit()
            Dim maxTopT As String
            If tempsTopT.Count > 0 Then
                maxTopT = $"{tempsTopT.Max():F1} {tempUnit}"
            ElseIf tempsBoard.Count > 0 Then
                maxTopT = $"{tempsBoard.Max():F1} {tempUnit}"
            ElseIf tempsTopTAny.Count > 0 Then
                maxTopT = $"{tempsTopTAny.Max():F1} {tempUnit}"
            Else
                maxTopT = naText
            End If

            ' Shows the weekday, ordinal day, month name and year of the first point; the names
            ' follow the current culture.
            addRow("Date", $"{startPoint.Timestamp:dddd}, {OrdinalDay(startPoint.Timestamp.Day)} {startPoint.Timestamp:MMMM yyyy}")
            addRow("Time", $"{startPoint.Timestamp:HH:mm:ss} – {endPoint.Timestamp:HH:mm:ss}")
            ' In this format hh is the hours component, so it wraps at 24 hours; TotalHours keeps
            ' the full length, so 26 h 30 min shows as 02:30:00 (26.5 h).
            addRow("Duration", $"{duration:hh\:mm\:ss}  ({duration.TotalHours:F1} h)")
            addRow("Peak altitude", peakAltitude)
            addRow("Max SOG", maxSOG)
            addRow("Max climb", maxClimb)
            addRow("Max descent", maxDescent)
            addRow("Max TopT", maxTopT)
        Else
            addRow("Date", naText)
            addRow("Time", naText)
            addRow("Duration", naText)
            addRow("Peak altitude", naText)
            addRow("Max SOG", naText)
            addRow("Max climb", naText)
            addRow("Max descent", naText)
            addRow("Max TopT", naText)
        End If

        ' File name and point count appear in both branches.
        addRow("File name", If(String.IsNullOrEmpty(fileName), naText, fileName))
        addRow("Total points", activePointCount.ToString())

        summaryLayout.PerformLayout()

        ' The card is re-clipped and laid out again after the rows exist, so the lowest child's
        ' Bottom reflects the filled table.
        ResizeSummaryCardBottomCorners(summaryCard, EventArgs.Empty)
        summaryLayout.PerformLayout()
        summaryCard.PerformLayout()
        Dim summaryMaxBottom As Integer = 0
        For Each childControl As Control In summaryCard.Controls
            summaryMaxBottom = Math.Max(summaryMaxBottom, childControl.Bottom)
        Next

        If summaryMaxBottom > 0 Then
            ' The height is the lowest child bottom plus the bottom padding, the corner radius and
            ' 12 pixels; for example, 260 + 28 + radius + 12. Setting Height raises Resize, which
            ' re-clips the card through the handler.
            summaryCard.Height = summaryMaxBottom + summaryCard.Padding.Bottom + SummaryCardCornerRadius + 12
        End If

        panelSummary.ResumeLayout()
        ' Runs after ResumeLayout so the measurement sees the finished card.
        ApplySyncedTopRowHeight()
    End Sub

    ''' <summary>
    ''' Adds one label/value row to the summary table.
    ''' </summary>
    Private Sub AddSummaryRow(layout As TableLayoutPanel, rowIndex As Integer, label As String, value As String,
                              labelFont As Font, valueFont As Font, labelColor As Color, valueColor As Color)
        ' Every row is AutoSize, and RowCount grows by one with each call.
        layout.RowCount = rowIndex + 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The label goes in column 0, at the fixed label width, and the value goes in column 1,
        ' which takes the remaining width.
        layout.Controls.Add(New Label With {.Text = label, .Font = labelFont, .ForeColor = labelColor, .AutoSize = True, .Margin = New Padding(0, 4, 8, 4)}, 0, rowIndex)
        layout.Controls.Add(New Label With {.Text = value, .Font = valueFont, .ForeColor = valueColor, .AutoSize = True, .Margin = New Padding(0, 4, 0, 4)}, 1, rowIndex)
    End Sub

    ''' <summary>
    ''' Clips the card to a shape whose bottom corners are rounded by SummaryCardCornerRadius.
    ''' </summary>
    Private Sub ResizeSummaryCardBottomCorners(sender As Object, e As EventArgs)
        ' Called directly and as the card's Resize handler; a zero-sized card is skipped because
        ' it has no shape to clip.
        Dim card = TryCast(sender, Control)
        If card Is Nothing OrElse card.Width <= 0 OrElse card.Height <= 0 Then Return
        ' The radius is capped at half the smaller side, using integer division. With a radius of
        ' 16 on a 300×20 card, Min(16, 10) gives a diameter of 20.
        Dim diameter = 2 * Math.Min(SummaryCardCornerRadius, Math.Min(card.Width, card.Height) \ 2)
        Using path As New Drawing2D.GraphicsPath()
            ' The top edge is a straight line, so the top corners stay square; the bottom-right
            ' arc sweeps from 0° to 90° and the bottom-left from 90° to 180°, and CloseFigure
            ' joins back to the top-left corner.
            path.AddLine(0, 0, card.Width, 0)
            path.AddArc(card.Width - diameter, card.Height - diameter, diameter, diameter, 0, 90)
            path.AddArc(0, card.Height - diameter, diameter, diameter, 90, 90)
            path.CloseFigure()
            card.Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Row 0 of tableLayoutModern gets the measured summary height, clamped between
    ''' MinDataTopRowHeight and MaxDataTopRowHeight, and row 1 takes the rest; nothing changes if
    ''' the table has fewer than two row styles.
    ''' </summary>
    Private Sub ApplySyncedTopRowHeight()
        Try
            Dim targetHeight As Integer = MeasureSummaryPanelContentHeight()
            targetHeight = Math.Max(MinDataTopRowHeight, Math.Min(MaxDataTopRowHeight, targetHeight))

            If tableLayoutModern IsNot Nothing AndAlso tableLayoutModern.RowStyles.Count >= 2 Then
                tableLayoutModern.RowStyles(0) = New RowStyle(SizeType.Absolute, targetHeight)
                tableLayoutModern.RowStyles(1) = New RowStyle(SizeType.Percent, 100)
                tableLayoutModern.PerformLayout()
            End If
        Catch
            ' If layout calculations fail, keep existing row heights.
        End Try
    End Sub

    ''' <summary>
    ''' Adds panelSummary's padding and margins, 4 pixels, the shell's padding and the card height;
    ''' any missing layer falls back to that overhead plus 240, with MinDataTopRowHeight as the
    ''' floor.
    ''' </summary>
    Private Function MeasureSummaryPanelContentHeight() As Integer
        If panelSummary Is Nothing Then
            Return MinDataTopRowHeight
        End If

        panelSummary.PerformLayout()

        Dim result As Integer = panelSummary.Padding.Vertical + panelSummary.Margin.Top + panelSummary.Margin.Bottom + 4

        If panelSummary.Controls.Count = 0 Then
            Return Math.Max(MinDataTopRowHeight, result + 240)
        End If

        Dim shellPanel As Panel = TryCast(panelSummary.Controls(0), Panel)
        If shellPanel Is Nothing Then
            Return Math.Max(MinDataTopRowHeight, result + 240)
        End If

        shellPanel.PerformLayout()
        result += shellPanel.Padding.Vertical

        Dim summaryCard As Panel = Nothing
        For Each c As Control In shellPanel.Controls
            Dim p As Panel = TryCast(c, Panel)
            ' The first Panel docked Top is taken as the card, matching how UpdateSummaryPanel
            ' builds it.
            If p IsNot Nothing AndAlso p.Dock = DockStyle.Top Then
                summaryCard = p
                Exit For
            End If
        Next

        If summaryCard Is Nothing Then
            Return Math.Max(MinDataTopRowHeight, result + 240)
        End If

        Const minCardWidth As Integer = 180
        ' This width is used only by the preferred-size path below, when the card has no children.
        Dim cardInnerWidth As Integer = Math.Max(minCardWidth, shellPanel.ClientSize.Width - shellPanel.Padding.Horizontal)
        If cardInnerWidth <= 0 Then cardInnerWidth = 400

        summaryCard.PerformLayout()
        Dim maxChildBottom As Integer = 0
        For Each ch As Control In summaryCard.Controls
            maxChildBottom = Math.Max(maxChildBottom, ch.Bottom)
        Next

        Dim cardHeight As Integer
        If maxChildBottom > 0 Then
            ' This is the same formula UpdateSummaryPanel uses to set the card height, so the
            ' measured height equals the card's actual height.
            cardHeight = maxChildBottom + summaryCard.Padding.Bottom + SummaryCardCornerRadius + 12
        Else
            ' When the card has no children, its preferred height is used, never less than its
            ' current height, plus 52 pixels.
            Dim cardPreferred As Size = summaryCard.GetPreferredSize(New Size(cardInnerWidth, 0))
            cardHeight = cardPreferred.Height
            If cardHeight < summaryCard.Height Then
                cardHeight = summaryCard.Height
            End If
            cardHeight += 52
        End If

        ' Floor for the card height: with the card's padding of 18 + 28, it is 80 + 46 = 126
        ' pixels.
        Dim minCardMeaningful As Integer = 80 + summaryCard.Padding.Vertical
        If cardHeight < minCardMeaningful Then
            cardHeight = minCardMeaningful
        End If

        result += cardHeight

        Return result
    End Function

    ''' <summary>
    ''' 11, 12 and 13 (also 111 to 113 and so on) take "th"; otherwise the last digit decides,
    ''' giving 1st, 2nd, 3rd, 4th, 21st, 22nd and 23rd.
    ''' </summary>
    Private Function OrdinalDay(day As Integer) As String
        If (day Mod 100) >= 11 AndAlso (day Mod 100) <= 13 Then
            Return day.ToString() & "th"
        End If

        Select Case day Mod 10
            Case 1
                Return day.ToString() & "st"
            Case 2
                Return day.ToString() & "nd"
            Case 3
                Return day.ToString() & "rd"
            Case Else
                Return day.ToString() & "th"
        End Select
    End Function
    ''' <summary>
    ''' The input is in knots. An unrecognised setting converts to km/h, matching GetSpeedUnit's
    ''' default so the value and its label agree; 10 knots becomes 18.52 km/h or 11.5078 mph.
    ''' </summary>
    Private Function ConvertSpeed(knots As Double) As Double
        Dim speedUnit As String = My.Settings.SpeedUnit
        Select Case speedUnit
            Case "Km/h"
                Return knots * 1.852
            Case "Miles/h"
                Return knots * 1.15078
            Case "Knots"
                Return knots
            Case Else
                Return knots * 1.852 ' Default to Km/h
        End Select
    End Function

    ''' <summary>
    ''' Must cover the same setting values as ConvertSpeed, or labels and numbers would disagree.
    ''' </summary>
    Private Function GetSpeedUnit() As String
        Dim speedUnit As String = My.Settings.SpeedUnit
        Select Case speedUnit
            Case "Km/h"
                Return "km/h"
            Case "Miles/h"
                Return "mph"
            Case "Knots"
                Return "knots"
            Case Else
                Return "km/h"
        End Select
    End Function


    ''' <summary>
    ''' Resets the secondary axis to NaN, refreshes the chart and reads the limits back. If either
    ''' limit is NaN or they do not increase, the range is computed from the converted speeds
    ''' instead.
    ''' </summary>
    Private Sub SetYAxis2RangeForSOG(dataPoints As List(Of LogDataPoint))
        If chartAltitude.ChartAreas.Count > 0 Then
            Dim chartArea As ChartArea = chartAltitude.ChartAreas(0)


            chartArea.AxisY2.Minimum = Double.NaN
            chartArea.AxisY2.Maximum = Double.NaN
            chartAltitude.Refresh()

            Dim sogMin As Double = chartArea.AxisY2.Minimum
            Dim sogMax As Double = chartArea.AxisY2.Maximum


            If Double.IsNaN(sogMin) OrElse Double.IsNaN(sogMax) OrElse sogMin >= sogMax Then
                Console.WriteLine("Auto-scaling failed for Y2, using manual calculation")

                ' Starting from the extreme values means the first speed found replaces both
                ' bounds.
                Dim minSOG As Double = Double.MaxValue
                Dim maxSOG As Double = Double.MinValue
                For Each point In dataPoints
                    If point.SpeedOverGround.HasValue Then
                        Dim convertedSOG = ConvertSpeed(point.SpeedOverGround.Value)
                        If convertedSOG < minSOG Then
                            minSOG = convertedSOG
                        End If
                        If convertedSOG > maxSOG Then
                            maxSOG = convertedSOG
                        End If
                    End If
                Next

                ' Default values if no SOG data
                If minSOG = Double.MaxValue Then
                    ' With no speed data, the 0 to 1 range goes through the padding branch below
                    ' and ends as 0 to 1.1.
                    minSOG = 0
                    maxSOG = 1
                End If

                ' A flat series is widened by 5 on each side, never below 0: all values at 12 give
                ' 7 to 17, and all at 2 give 0 to 7.
                If Math.Abs(maxSOG - minSOG) < 0.001 Then
                    Dim centerSOG As Double = minSOG
                    minSOG = Math.Max(0, centerSOG - 5)
                    maxSOG = centerSOG + 5
                Else
                    ' Add 10% padding but ensure minimum doesn't go below 0
                    Dim sogPadding As Double = (maxSOG - minSOG) * 0.1
                    ' For example, speeds from 10 to 30 get a padding of 2, giving an axis from 8
                    ' to 32.
                    minSOG = Math.Max(0, minSOG - sogPadding)
                    maxSOG += sogPadding
                End If

                chartArea.AxisY2.Minimum = minSOG
                chartArea.AxisY2.Maximum = maxSOG
            Else

                ' The auto-scaled limits get 10% padding, or a fixed 5 when the range is under
                ' 0.001; the minimum is never below 0.
                Dim rangePadding As Double = (sogMax - sogMin) * 0.1

                ' If auto-scaling returned the same value, use a default range
                If (sogMax - sogMin) < 0.001 Then
                    rangePadding = 5 ' Default padding
                End If

                ' Add padding but ensure minimum doesn't go below 0
                chartArea.AxisY2.Minimum = Math.Max(0, sogMin - rangePadding)
                chartArea.AxisY2.Maximum = sogMax + rangePadding
            End If


            ' The purple styling is applied on both the manual and the auto-scaled paths.
            chartArea.AxisY2.TitleForeColor = Color.Purple
            chartArea.AxisY2.LabelStyle.ForeColor = Color.Purple
            chartArea.AxisY2.LineColor = Color.Purple
        End If
    End Sub

    ''' <summary>
    ''' The charts are rebuilt only when the Tag holds a dictionary with a "DataPoints" entry; the
    ''' grid headers are updated either way, and grid cells pick up the new unit through
    ''' ConvertSpeed the next time they are requested.
    ''' </summary>
    Public Sub RefreshSpeedUnitDisplay()
        ' Get the data points from the stored tag
        Dim chartData As Dictionary(Of String, Object) = TryCast(chartAltitude.Tag, Dictionary(Of String, Object))
        If chartData IsNot Nothing AndAlso chartData.ContainsKey("DataPoints") Then
            Dim dataPoints As List(Of LogDataPoint) = CType(chartData("DataPoints"), List(Of LogDataPoint))

            ' Refresh the chart
            CreateCharts(dataPoints)
        End If

        ' Refresh the DataGridView
        UpdateColumnHeaders()
    End Sub

End Class
