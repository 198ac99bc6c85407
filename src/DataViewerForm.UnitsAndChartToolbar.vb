' Supplies the unit conversions for the altitude chart, an HTML error page for the map view, and
' the chart toolbar in `chartToolbarFlowPanel`. `CreateChartToggles` rebuilds the toolbar from
' scratch. It adds series checkboxes handled by `Toggle_CheckedChanged`, a mode button that flips
' `secondaryYAxisMode` and swaps which of `btnMaxTopTRef`/`btnPeakSOGRef` is visible, and jump,
' find and delete buttons. `Toggle_CheckedChanged`, `IsMainTraceLineEnabled` and `JumpToKeyPoint`
' each choose their action by control `Name`, so control names are a contract between the builder
' and the handlers. Jump buttons only work once `chartAltitude.Tag` holds the `DataPoints` list
' and `KeyPoints` dictionary. `BtnDeleteAfter_Click` deletes rows by Id from the database and then
' reloads the file.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class DataViewerForm
    Inherits System.Windows.Forms.Form

#Region "Map Helper Methods"
    ''' <summary>
    ''' Builds a standalone HTML page with inline styles, so it needs no external resources. The
    ''' message is interpolated as the paragraph body exactly as passed in.
    ''' </summary>
    Private Function GenerateErrorHtml(errorMessage As String) As String
        Return "" &
               "<!DOCTYPE html>" & vbCrLf &
               "<html>" & vbCrLf &
               "<head>" & vbCrLf &
               "    <title>Error</title>" & vbCrLf &
               "    <meta charset='utf-8' />" & vbCrLf &
               "    <style>" & vbCrLf &
               "        body { font-family: Arial, sans-serif; margin: 20px; background-color: #f5f5f5; text-align: center; }" & vbCrLf &
               "        .error { background-color: #f8d7da; color: #721c24; padding: 20px; border-radius: 5px; border: 1px solid #f5c6cb; }" & vbCrLf &
               "    </style>" & vbCrLf &
               "</head>" & vbCrLf &
               "<body>" & vbCrLf &
               "    <div class='error'>" & vbCrLf &
               "        <h3>Error Generating Map</h3>" & vbCrLf &
               $"        <p>{errorMessage}</p>" & vbCrLf &
               "    </div>" & vbCrLf &
               "</body>" & vbCrLf &
               "</html>"
    End Function


    Private Sub WebView2_NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)
        If e.IsSuccess Then
        End If
    End Sub
#End Region

#Region "Chart Helpers"

    ''' <summary>
    ''' Converts altitude from meters to the user-preferred unit.
    ''' </summary>
    Private Function ConvertAltitude(meters As Double) As Double
        ' A null or empty setting is treated as "Feet". Any other value that is not exactly "Feet"
        ' (the comparison is case-sensitive) leaves meters unchanged. Example: 1000 m with the
        ' Feet setting gives 3280.84 ft.
        Dim units As String = My.Settings.Altitude
        If String.IsNullOrEmpty(units) Then units = "Feet"
        If units = "Feet" Then
            Return meters * 3.28084
        Else
            Return meters
        End If
    End Function

    ''' <summary>Converts Rate of Climb from m/s to the preferred units.</summary>
    Private Function ConvertROC(metersPerSecond As Double) As Double
        ' Uses the altitude setting, not a separate ROC setting, with the same "Feet" default and
        ' exact comparison as `ConvertAltitude`, so both chart axes switch together.
        Dim units As String = My.Settings.Altitude
        If String.IsNullOrEmpty(units) Then units = "Feet"
        If units = "Feet" Then
            ' Converts meters to feet, then seconds to minutes, giving ft/min to match
            ' `GetROCUnit`. Example: 5 m/s * 3.28084 * 60 = 984.25 ft/min. The metric branch keeps
            ' m/s rather than converting to m/min.
            Return metersPerSecond * 3.28084 * 60.0
        Else
            Return metersPerSecond
        End If
    End Function

    ''' <summary>Returns the user-preferred altitude unit label.</summary>
    Private Function GetAltitudeUnit() As String
        ' Must apply the same default and comparison as `ConvertAltitude`, or axis labels would
        ' disagree with plotted values. Changing the default in one of these four functions
        ' requires changing all of them.
        Dim units As String = My.Settings.Altitude
        If String.IsNullOrEmpty(units) Then units = "Feet"
        Return If(units = "Feet", "ft", "m")
    End Function

    ''' <summary>Returns the ROC unit string matching user-preferred altitude units.</summary>
    Private Function GetROCUnit() As String
        Dim units As String = My.Settings.Altitude
        If String.IsNullOrEmpty(units) Then units = "Feet"
        ' Pairs with `ConvertROC`: ft/min when the altitude setting is Feet, otherwise m/s
        ' unchanged.
        Return If(units = "Feet", "ft/min", "m/s")
    End Function

    Private Function ConvertTemperature(celsius As Double) As Double
        ' A null or empty setting falls back to Celsius. Only the exact string "Fahrenheit"
        ' triggers conversion; any other value returns the input unchanged.
        Dim units As String = My.Settings.Temperature
        If String.IsNullOrEmpty(units) Then units = "Celsius"
        If units = "Fahrenheit" Then
            ' Example: 20 °C * 9 / 5 + 32 = 68 °F. At -40 both scales give -40.
            Return celsius * 9.0 / 5.0 + 32.0
        End If
        Return celsius
    End Function

    Private Function GetTemperatureUnit() As String
        Dim units As String = My.Settings.Temperature
        If String.IsNullOrEmpty(units) Then units = "Celsius"
        ' Uses the same default and exact match as `ConvertTemperature`, so the label always
        ' describes the value it returned.
        Return If(units = "Fahrenheit", "°F", "°C")
    End Function

    Private Sub AddChartToolbarSeparator(host As FlowLayoutPanel, innerWidth As Integer)
        ' Draws the separator as a transparent 10 px panel as wide as the toolbar buttons, so the
        ' host flow panel wraps it like any other item.
        Dim sep As New Panel() With {
            .TabStop = False,
            .Width = innerWidth,
            .Height = 10,
            .Margin = New Padding(4, 10, 4, 4),
            .BackColor = Color.Transparent
        }
        AddHandler sep.Paint,
            Sub(s, eArgs)
                Dim p As Panel = DirectCast(s, Panel)
                ' Draws a 1 px grey line across the vertical middle of the panel. With the 10 px
                ' height, yMid is 5.
                Dim yMid As Integer = p.ClientSize.Height \ 2
                Using dash As New Pen(Color.FromArgb(150, 155, 165), 1.0F)
                    Dim xLeft As Integer = 2
                    ' The line runs from x=2 to width-4; for width 192 that is 2 to 188.
                    ' `Math.Max` keeps the right end at least at x=3 when the panel is narrower
                    ' than 7 px, so the line never reverses.
                    Dim xRight As Integer = Math.Max(xLeft + 1, p.ClientSize.Width - 4)
                    eArgs.Graphics.DrawLine(dash, xLeft, yMid, xRight, yMid)
                End Using
            End Sub
        host.Controls.Add(sep)
    End Sub

    Private Sub CreateChartToggles()
        ' Does nothing until the toolbar panel exists. Otherwise it clears and recreates every
        ' toolbar control, so calling it again replaces the previous set.
        If chartToolbarFlowPanel Is Nothing Then Exit Sub
        With chartToolbarFlowPanel
            ' One width is shared by the buttons and passed to the separators, keeping the column
            ' visually aligned.
            Dim toolbarButtonWidth As Integer = 192
            ' Layout is suspended while many controls are added and resumed once at the end,
            ' avoiding a relayout per `Add`.
            .SuspendLayout()
            .Controls.Clear()

            ' Series visibility toggles
            Dim chkAltitude As New CheckBox() With {
                .Name = "chkAltitude",
                .Text = "Altitude",
                .Checked = True,
                .AutoSize = True,
                .Margin = New Padding(4, 4, 4, 2),
                .ForeColor = Color.Blue
            }
            ' These checkbox names are matched literally in `Toggle_CheckedChanged` and
            ' `IsMainTraceLineEnabled`. Renaming one silently breaks the series mapping.
            AddHandler chkAltitude.CheckedChanged, AddressOf Toggle_CheckedChanged
            .Controls.Add(chkAltitude)

            Dim chkAmbientTemp As New CheckBox() With {
                .Name = "chkAmbientTemp",
                .Text = "Ambient Temp",
                .Checked = True,
                .AutoSize = True,
                .Margin = New Padding(4, 4, 4, 2),
                .ForeColor = Color.Red
            }
            AddHandler chkAmbientTemp.CheckedChanged, AddressOf Toggle_CheckedChanged
            .Controls.Add(chkAmbientTemp)

            Dim chkTopT As New CheckBox() With {
                .Name = "chkTopT",
                .Text = "Balloon Temp",
                .Checked = True,
                .AutoSize = True,
                .Margin = New Padding(4, 4, 4, 6),
                .ForeColor = Color.Green
            }
            AddHandler chkTopT.CheckedChanged, AddressOf Toggle_CheckedChanged
            .Controls.Add(chkTopT)

            ' Secondary axis toggle — caption tracks mode
            Dim chkSecondaryY As New CheckBox()
            ' This name is not in either name switch. The button has its own handler below instead
            ' of `Toggle_CheckedChanged`.
            chkSecondaryY.Name = "chkSogTempsToggle"
            chkSecondaryY.Appearance = Appearance.Button
            chkSecondaryY.AutoCheck = True
            chkSecondaryY.AutoSize = False
            chkSecondaryY.Width = toolbarButtonWidth
            chkSecondaryY.Height = ChartToolbarControlHeight
            chkSecondaryY.Margin = New Padding(4, 4, 4, 6)
            chkSecondaryY.FlatStyle = FlatStyle.Flat
            ' Initial state comes from the current mode (checked means SOG), so rebuilding the
            ' toolbar preserves the user's choice.
            chkSecondaryY.Checked = (secondaryYAxisMode = SecondaryYAxisModes.SOG)
            chkSecondaryY.Text = If(chkSecondaryY.Checked, "SOG", "Temps")
            .Controls.Add(chkSecondaryY)

            ' The handler is attached after `Checked` is set, so initialising the button does not
            ' fire a mode change. It updates the caption and the mode, swaps which jump button is
            ' visible, then redraws series through `UpdateChartSeriesVisibility`.
            AddHandler chkSecondaryY.CheckedChanged,
            Sub(sender, e)
                Dim cb = CType(sender, CheckBox)
                cb.Text = If(cb.Checked, "SOG", "Temps")

                If cb.Checked Then
                    secondaryYAxisMode = SecondaryYAxisModes.SOG

                    ' The reference fields are checked for Nothing because the handler reads them
                    ' when it runs, not when it is created.
                    If btnMaxTopTRef IsNot Nothing Then btnMaxTopTRef.Visible = False
                    If btnPeakSOGRef IsNot Nothing Then btnPeakSOGRef.Visible = True
                Else
                    secondaryYAxisMode = SecondaryYAxisModes.Temperature

                    If btnMaxTopTRef IsNot Nothing Then btnMaxTopTRef.Visible = True
                    If btnPeakSOGRef IsNot Nothing Then btnPeakSOGRef.Visible = False
                End If

                UpdateChartSeriesVisibility()
            End Sub

            ' Key point jump buttons
            Dim btnPeakAlt As New Button() With {
                .Name = "btnPeakAltitude",
                .Text = "Peak Alt",
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.Purple,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            ' One handler serves every jump button; `JumpToKeyPoint` picks the target by the
            ' sender's `Name`.
            AddHandler btnPeakAlt.Click, AddressOf JumpToKeyPoint
            .Controls.Add(btnPeakAlt)

            Dim btnMaxClimb As New Button() With {
                .Name = "btnMaxClimb",
                .Text = "Max Climb",
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.DarkGreen,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            AddHandler btnMaxClimb.Click, AddressOf JumpToKeyPoint
            .Controls.Add(btnMaxClimb)

            Dim btnMaxDescent As New Button() With {
                .Name = "btnMaxDescent",
                .Text = "Max Descent",
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.DarkRed,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            AddHandler btnMaxDescent.Click, AddressOf JumpToKeyPoint
            .Controls.Add(btnMaxDescent)

            Dim btnMaxTopT As New Button() With {
                .Name = "btnMaxTopT",
                .Text = "Max TopT",
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.Orange,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            AddHandler btnMaxTopT.Click, AddressOf JumpToKeyPoint
            .Controls.Add(btnMaxTopT)

            ' Kept in a field so the mode-toggle handler can reach this button after this method
            ' returns. `btnPeakSOGRef` is assigned the same way below.
            btnMaxTopTRef = btnMaxTopT

            Dim btnPeakSpeed As New Button() With {
                .Name = "btnPeakSOG",
                .Text = "Peak Speed",
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.Purple,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Visible = False
            }
            AddHandler btnPeakSpeed.Click, AddressOf JumpToKeyPoint
            .Controls.Add(btnPeakSpeed)

            btnPeakSOGRef = btnPeakSpeed

            ' Separators split the toolbar into groups: key-point jumps, launch trimming, landing
            ' trimming, and selected-row deletion.
            AddChartToolbarSeparator(chartToolbarFlowPanel, toolbarButtonWidth)

            ' FindLaunch section
            Dim btnFindLaunch As New Button() With {
                .Name = "btnFindLaunch",
                .Text = "Find Launch",
                .AutoSize = False,
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 8, 4, 6),
                .BackColor = Color.DarkBlue,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            AddHandler btnFindLaunch.Click, AddressOf BtnFindLaunch_Click
            .Controls.Add(btnFindLaunch)

            ' Delete Before button
            Dim btnDeleteBefore As New Button() With {
                .Name = "btnDeleteBefore",
                .Text = "Delete Before",
                .AutoSize = False,
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.IndianRed,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            AddHandler btnDeleteBefore.Click, AddressOf BtnDeleteBefore_Click
            .Controls.Add(btnDeleteBefore)

            AddChartToolbarSeparator(chartToolbarFlowPanel, toolbarButtonWidth)

            ' FindLanding section
            Dim btnFindLanding As New Button() With {
                .Name = "btnFindLanding",
                .Text = "Find Landing",
                .AutoSize = False,
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.DarkGreen,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            AddHandler btnFindLanding.Click, AddressOf BtnFindLanding_Click
            .Controls.Add(btnFindLanding)

            ' Delete After button
            Dim btnDeleteAfter As New Button() With {
                .Name = "btnDeleteAfter",
                .Text = "Delete After",
                .AutoSize = False,
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.IndianRed,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            AddHandler btnDeleteAfter.Click, AddressOf BtnDeleteAfter_Click
            .Controls.Add(btnDeleteAfter)

            AddChartToolbarSeparator(chartToolbarFlowPanel, toolbarButtonWidth)

            ' Delete Selected section
            Dim btnDeleteSelected As New Button() With {
                .Name = "btnDeleteSelected",
                .Text = "Delete Selected",
                .AutoSize = False,
                .Width = toolbarButtonWidth,
                .Height = ChartToolbarControlHeight,
                .Margin = New Padding(4, 4, 4, 6),
                .BackColor = Color.IndianRed,
                .ForeColor = Color.White
            }
            AddHandler btnDeleteSelected.Click, AddressOf BtnDeleteSelected_Click
            .Controls.Add(btnDeleteSelected)

            ' Final visibility sync: Max TopT has no initial `Visible` value, so both buttons are
            ' set here from the mode that was current when the toolbar was built.
            If secondaryYAxisMode = SecondaryYAxisModes.SOG Then
                btnMaxTopT.Visible = False
                btnPeakSpeed.Visible = True
            Else
                btnMaxTopT.Visible = True
                btnPeakSpeed.Visible = False
            End If

            ' `True` forces the pending layout to run now rather than waiting for the next layout
            ' event.
            .ResumeLayout(True)
        End With
    End Sub

    ''' <summary>
    ''' Maps a checkbox name to its chart series, finds that series by linear search in
    ''' `chartAltitude`, and enables or disables it. An unknown checkbox or a missing series ends
    ''' the handler with no change. Any exception is caught and the handler returns.
    ''' </summary>
    Private Sub Toggle_CheckedChanged(sender As Object, e As EventArgs)
        Try
            Dim chk = DirectCast(sender, CheckBox)
            Dim seriesName As String = Nothing
            Select Case chk.Name
                Case "chkAltitude" : seriesName = "Altitude"
                Case "chkAmbientTemp" : seriesName = "Ambient Temp"
                Case "chkTopT" : seriesName = "Balloon Temp"
                Case Else : Exit Sub
            End Select

            Dim toggledSeries As Series = Nothing
            For Each s In chartAltitude.Series
                If s.Name = seriesName Then toggledSeries = s : Exit For
            Next
            If toggledSeries Is Nothing Then Exit Sub

            ' While the secondary axis shows SOG, temperature series are not touched here. The
            ' checkbox's `Checked` state still changes and remains readable through
            ' `IsMainTraceLineEnabled`.
            If seriesName = "Ambient Temp" OrElse seriesName = "Balloon Temp" Then
                If secondaryYAxisMode = SecondaryYAxisModes.SOG Then
                    Exit Sub
                End If
            End If

            toggledSeries.Enabled = chk.Checked
            ' `Invalidate` requests a repaint so the enabled state shows without waiting for other
            ' chart changes.
            chartAltitude.Invalidate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the user wants a main trace shown by reading its toolbar checkbox. It
    ''' returns True when the toolbar is missing, the series name is not one of the three traces, or
    ''' no matching checkbox is found. Example: "Altitude" with `chkAltitude` unchecked gives False;
    ''' "SOG" gives True.
    ''' </summary>
    Private Function IsMainTraceLineEnabled(seriesName As String) As Boolean
        If chartToolbarFlowPanel Is Nothing Then Return True

        Dim checkBoxName As String = Nothing
        Select Case seriesName
            Case "Altitude" : checkBoxName = "chkAltitude"
            Case "Ambient Temp" : checkBoxName = "chkAmbientTemp"
            Case "Balloon Temp" : checkBoxName = "chkTopT"
            Case Else : Return True
        End Select

        For Each ctrl As Control In chartToolbarFlowPanel.Controls
            ' Ordinal, case-sensitive name match plus a type check, so a non-checkbox control with
            ' the same name is ignored.
            If String.Equals(ctrl.Name, checkBoxName, StringComparison.Ordinal) AndAlso
            TypeOf ctrl Is CheckBox Then
                Return DirectCast(ctrl, CheckBox).Checked
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Moves the chart scrollbar, data readout and grid to a key point chosen by the clicked
    ''' button's `Name`. Indices come from the `KeyPoints` dictionary in `chartAltitude.Tag`, except
    ''' Peak Speed, which is computed on each click. A missing key leaves `targetIndex` at -1 and
    ''' nothing happens.
    ''' </summary>
    Private Sub JumpToKeyPoint(sender As Object, e As EventArgs)
        Try
            Dim btn As Button = DirectCast(sender, Button)
            Dim chartTag = TryCast(chartAltitude.Tag, Dictionary(Of String, Object))
            If chartTag Is Nothing OrElse
           Not chartTag.ContainsKey("DataPoints") OrElse
           Not chartTag.ContainsKey("KeyPoints") Then Exit Sub

            Dim dataPoints = DirectCast(chartTag("DataPoints"), List(Of LogDataPoint))
            Dim keyPoints = DirectCast(chartTag("KeyPoints"), Dictionary(Of String, Integer))
            If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then Exit Sub

            Dim targetIndex As Integer = -1
            Select Case btn.Name
                Case "btnPeakAltitude"
                    If keyPoints.ContainsKey("PeakAltitude") Then targetIndex = keyPoints("PeakAltitude")
                Case "btnMaxClimb"
                    If keyPoints.ContainsKey("MaxROC") Then targetIndex = keyPoints("MaxROC")
                Case "btnMaxDescent"
                    If keyPoints.ContainsKey("MinROC") Then targetIndex = keyPoints("MinROC")
                Case "btnMaxTopT"
                    If keyPoints.ContainsKey("MaxTopT") Then targetIndex = keyPoints("MaxTopT")
                ' Points without a speed value are skipped. The strict comparison keeps the first
                ' occurrence on ties: SOG values [null, 3.2, 5.1, 5.1] give index 2. If no point
                ' has a value, the index stays -1.
                Case "btnPeakSOG"
                    ' Find peak SpeedOverGround directly from data points
                    Dim peakSOGIndex As Integer = -1
                    Dim maxSOG As Double = Double.MinValue
                    For i As Integer = 0 To dataPoints.Count - 1
                        If dataPoints(i).SpeedOverGround.HasValue Then
                            If dataPoints(i).SpeedOverGround.Value > maxSOG Then
                                maxSOG = dataPoints(i).SpeedOverGround.Value
                                peakSOGIndex = i
                            End If
                        End If
                    Next
                    If peakSOGIndex >= 0 Then targetIndex = peakSOGIndex
            End Select

            ' The range check also covers stored key-point indices that no longer fit the current
            ' list.
            If targetIndex >= 0 AndAlso targetIndex < dataPoints.Count Then
                If chartScrollBar IsNot Nothing AndAlso Not chartScrollBar.IsDisposed Then
                    ' Clamped to `Maximum` because a scrollbar throws when `Value` is set above
                    ' its range, which can be smaller than the data count.
                    chartScrollBar.Value = Math.Min(targetIndex, chartScrollBar.Maximum)
                End If
                ' The elapsed-time base is derived from the same list, so the readout's times are
                ' relative to the chart's start.
                Dim firstTime As DateTime = GetChartElapsedTimeBase(dataPoints)
                UpdateDataDisplay(targetIndex, dataPoints, firstTime)
                HighlightDataGridRow(targetIndex)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every data point after the selected grid row. The row index is used directly as an
    ''' index into `dgvDataPoints`, so grid rows must stay in the same order as that list. Ids that
    ''' are not positive are not sent for deletion. Example: 10 points with row 6 selected collects
    ''' the Ids at indices 7 to 9.
    ''' </summary>
    Private Sub BtnDeleteAfter_Click(sender As Object, e As EventArgs)
        ' Check if a row is selected in the DataGridView
        If dgvData.SelectedRows.Count = 0 Then Return

        ' Get the selected row index
        Dim selectedIndex As Integer = dgvData.SelectedRows(0).Index

        ' Validate index and check if there are any points after the selected row
        If dgvDataPoints Is Nothing OrElse selectedIndex < 0 OrElse selectedIndex >= dgvDataPoints.Count Then Return
        ' Selecting the final row leaves nothing after it, so the handler returns before asking
        ' for confirmation.
        If selectedIndex >= dgvDataPoints.Count - 1 Then Return

        ' Collect IDs of all rows after the selected one
        Dim idsToDelete As New List(Of Long)
        For i = selectedIndex + 1 To dgvDataPoints.Count - 1
            Dim id = dgvDataPoints(i).Id
            If id > 0 Then idsToDelete.Add(id)
        Next

        ' Nothing to delete
        If idsToDelete.Count = 0 Then Return

        ' Confirm deletion with the user
        Dim result = MessageBox.Show(
        $"Delete {idsToDelete.Count:N0} data point(s) after the selected row? This cannot be undone.",
        "Delete After", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

        ' Anything except an explicit Yes, including closing the dialog, cancels the deletion.
        If result <> DialogResult.Yes Then Return

        ' Stop any scroll update timer to prevent UI conflicts
        If scrollUpdateTimer IsNot Nothing Then
            ' The scroll timer is stopped and released before the reload, so it cannot fire
            ' against data that is being replaced.
            scrollUpdateTimer.Stop()
            scrollUpdateTimer.Dispose()
            scrollUpdateTimer = Nothing
        End If

        ' The wait cursor is restored in `Finally` even if deletion or reload throws. With no
        ' `Catch`, such an exception still propagates to the caller.
        Me.Cursor = Cursors.WaitCursor
        ' The database delete happens before `LoadDataForFile`, so the reloaded chart and grid
        ' reflect the removal. Old highlighting is then cleared.
        Try
            ' Delete data points from database
            dbHelper.DeleteDataPointsByIds(logFileId, idsToDelete)

            ' Reload data from the selected file to refresh chart and grid
            LoadDataForFile(logFileId)

            ' Clear any previous chart highlighting
            ClearChartHighlighting()

            ' Highlight and scroll to the last row in the grid
            If dgvData.RowCount > 0 Then
                ' The new last row is highlighted because every point after the selection was
                ' removed.
                Dim lastRow As Integer = dgvData.RowCount - 1
                HighlightDataGridRow(lastRow)

                ' Move scrollbar to last index safely
                If chartScrollBar IsNot Nothing AndAlso Not chartScrollBar.IsDisposed Then
                    ' Clamped into [`Minimum`, `Maximum`], since the reloaded scrollbar range may
                    ' not match the grid row count.
                    chartScrollBar.Value = Math.Max(chartScrollBar.Minimum, Math.Min(lastRow, chartScrollBar.Maximum))
                End If
            End If
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region

End Class
