Imports System.Reflection
Imports System.Windows.Forms.DataVisualization.Charting

''' <summary>
''' The data viewer's jobs on the sample logs: its own code with the chart and WebView2 stand-ins.
''' </summary>
Public Class ViewerTests
    ''' <summary>
    ''' Each test gets its own instance, so the constructor resets the shared state and imports the
    ''' sample logs again, and every test starts from the full set of imported points.
    ''' </summary>
    Private ReadOnly db As DatabaseHelper

    Public Sub New()
        ResetState()
        db = ImportSamples()
    End Sub

    ''' <summary>
    ''' Finds the imported record by file name and then looks up its id by that record's full path.
    ''' Single throws if no imported file, or more than one, has that name, and .Value throws if no
    ''' id comes back.
    ''' </summary>
    Private Function IdOf(fileName As String) As Long
        Return db.GetLogFileId(db.GetAllImportedFiles().Single(Function(f) f.FileName = fileName).FilePath).Value
    End Function

    ''' <summary>
    ''' The serial number is read first. The form is then built and shown inside Ui.Run, so it is
    ''' created on the UI thread and the helper returns it already loaded.
    ''' </summary>
    Private Function OpenViewer(fileName As String) As DataViewerForm
        Dim serial = db.GetAllImportedFiles().Single(Function(f) f.FileName = fileName).SerialNumber
        Return Ui.Run(Function()
                          Dim viewer As New DataViewerForm(IdOf(fileName), fileName, db, serial)
                          viewer.Show()
                          Return viewer
                      End Function)
    End Function

    ''' <summary>
    ''' Reads the index of the first selected grid row and throws if no row is selected, so every
    ''' caller first needs an action that selects one.
    ''' </summary>
    Private Shared Function SelectedRow(viewer As DataViewerForm) As Integer
        Return Ui.Run(Function() viewer.dgvData.SelectedRows(0).Index)
    End Function

    ''' <summary>The value beside a label of the summary card.</summary>
    Private Shared Function Summary(viewer As DataViewerForm, label As String) As String
        ' Collects the text of every label under the summary panel in control order and returns
        ' the text that follows the caption. This depends on each value label coming straight
        ' after its caption label. If the caption is missing, IndexOf gives -1 and the first
        ' label's text is returned.
        Return Ui.Run(Function()
                          Dim texts = Descendants(viewer.panelSummary).OfType(Of Label)().Select(Function(l) l.Text).ToList()
                          Return texts(texts.IndexOf(label) + 1)
                      End Function)
    End Function

    ''' <summary>
    ''' Recurses pre-order: each control is yielded before its own children. This keeps a caption
    ''' and its value next to each other when they share a container.
    ''' </summary>
    Private Shared Function Descendants(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    ''' <summary>
    ''' Reads the X value of the marker series' first point. The tests treat it as minutes since the
    ''' log's first timestamp.
    ''' </summary>
    Private Shared Function MarkerMinutes(viewer As DataViewerForm) As Double
        Return Ui.Run(Function() viewer.chartAltitude.Series("Current Position (Orange)").Points.XValues(0))
    End Function

    Private Shared Sub Click(viewer As DataViewerForm, name As String)
        Ui.Run(Sub() Ui.Find(Of Button)(viewer, name).PerformClick())
    End Sub

    ''' <summary>
    ''' Folds over the indices and replaces the best one only on a strictly greater value, so a tie
    ''' keeps the earliest index. For example, values 3, 5, 5 give 1. An empty list throws, because
    ''' Aggregate has no seed.
    ''' </summary>
    Private Shared Function ArgMax(points As List(Of LogDataPoint), value As Func(Of LogDataPoint, Double)) As Integer
        Return Enumerable.Range(0, points.Count).Aggregate(Function(best, i) If(value(points(i)) > value(points(best)), i, best))
    End Function

    <Fact>
    Public Sub ViewOpensTheChosenLogWithSummaryGridChartMarkerAndScrollBar()
        Dim main = OpenMain()
        ' Selects the first log in the main window's list, which the assertions below expect to be
        ' the first sample log.
        Ui.Run(Sub() main.lstLogFiles.Items(0).Selected = True)

        ' Post queues the click without waiting for it. The test then polls until some viewer form
        ' has rows, and only then reads it.
        Ui.Post(Sub() main.btnView.PerformClick())
        Ui.WaitFor(Function() Application.OpenForms.OfType(Of DataViewerForm)().Any(Function(v) v.dgvData.RowCount > 0))
        Dim viewer = Ui.OpenForm(Of DataViewerForm)()

        Assert.Equal("Data Viewer - flight_2025-09-18.log", Ui.Run(Function() viewer.Text))
        Assert.Equal("flight_2025-09-18.log", Summary(viewer, "File name"))
        Assert.Equal("90", Summary(viewer, "Total points"))
        Assert.Equal("Thursday, 18th September 2025", Summary(viewer, "Date"))
        Assert.Equal(90, Ui.Run(Function() viewer.dgvData.RowCount))
        Assert.Equal(90, Ui.Run(Function() viewer.chartAltitude.Series("Altitude").Points.Count))
        ' The marker starts on the first point, at minute zero.
        Assert.Equal(0.0, MarkerMinutes(viewer))
        ' A scroll bar can only reach Maximum - LargeChange + 1. With 90 points that comes to 89,
        ' the index of the last point, so there is one bar position per point.
        Assert.Equal(89, Ui.Run(Function() Peek(Of HScrollBar)(viewer, "chartScrollBar").Maximum - Peek(Of HScrollBar)(viewer, "chartScrollBar").LargeChange + 1))
        Ui.Run(Sub() viewer.Close())
    End Sub

    <Fact>
    Public Sub NextAndPreviousShowTheNeighbouringLogAndTheCardAndMapNameIt()
        Dim viewer = OpenViewer("flight_2025-09-18.log")

        ' Next loads the following log into the same form. Its id, grid, title and summary card
        ' all change together.
        Ui.Run(Sub() viewer.btnNext.PerformClick())

        Assert.Equal("Data Viewer - flight_2025-09-20.log", Ui.Run(Function() viewer.Text))
        Assert.Equal(60, Ui.Run(Function() viewer.dgvData.RowCount))
        Assert.Equal(IdOf("flight_2025-09-20.log"), Peek(Of Long)(viewer, "logFileId"))
        Assert.Equal("flight_2025-09-20.log", Summary(viewer, "File name"))
        ' Next is disabled once the last log is showing.
        Assert.False(Ui.Run(Function() viewer.btnNext.Enabled))
        ' The map KML is written into the data folder, named after the log that is showing now. No
        ' KML exists for the log shown before.
        Ui.Run(Sub() viewer.btnViewMap.PerformClick())
        Assert.Equal("KML Viewer - flight_2025-09-20.log", Ui.Run(Function() Peek(Of Form)(viewer, "kmlViewerForm").Text))
        Assert.Contains("<name>Flight Track - flight_2025-09-20.log</name>", IO.File.ReadAllText(Path.Combine(DataFolder, "flight_2025-09-20.kml")))
        Assert.False(IO.File.Exists(Path.Combine(DataFolder, "flight_2025-09-18.kml")))

        ' The open map follows, its coordinates dot-decimal where a comma is the decimal mark.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture changes only around the Previous click and is restored straight afterwards,
        ' so the assertions and later tests run under the original culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Ui.Run(Sub() viewer.btnPrevious.PerformClick())
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Assert.Equal("flight_2025-09-18.log", Summary(viewer, "File name"))
        Assert.Equal(90, Ui.Run(Function() viewer.dgvData.RowCount))
        ' The map window that is already open is reloaded for the log now showing, with a fixed
        ' dot-decimal coordinate triple.
        Assert.Contains("7.441000,46.512500,120.0", Ui.Run(Function() Peek(Of Microsoft.Web.WebView2.WinForms.WebView2)(viewer, "kmlViewerWebView").Text))
    End Sub

    <Fact>
    Public Sub AChartClickGridRowOrScrollBarSelectsAPointAndTheOthersFollow()
        Dim viewer = OpenViewer("flight_2025-09-18.log")
        Dim points = db.GetLogData(IdOf("flight_2025-09-18.log"))
        Dim chart = viewer.chartAltitude
        ' Converts the chart's middle pixel column to axis minutes, then finds the point whose
        ' minutes since the first timestamp are closest. The range check keeps that expected index
        ' away from both ends of the data.
        Dim x = Ui.Run(Function() chart.ClientSize.Width \ 2)
        Dim minutes = Ui.Run(Function() chart.ChartAreas(0).AxisX.PixelPositionToValue(x))
        Dim expected = Enumerable.Range(0, points.Count).OrderBy(Function(i) Math.Abs((points(i).Timestamp - points(0).Timestamp).TotalMinutes - minutes)).First()
        Assert.InRange(expected, 20, 70)

        ' OnMouseClick is protected, so reflection raises it directly, with a left click at the
        ' chart's centre. The chart's MouseClick handlers then run as if the user had clicked.
        Ui.Run(Sub() GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).
                   Invoke(chart, {New MouseEventArgs(MouseButtons.Left, 1, x, chart.ClientSize.Height \ 2, 0)}))

        ' A chart click moves all three views: the grid's selected row, the scroll bar value and
        ' the marker. The marker is compared to 6 decimal places.
        Assert.Equal(expected, SelectedRow(viewer))
        Assert.Equal(expected, Ui.Run(Function() Peek(Of HScrollBar)(viewer, "chartScrollBar").Value))
        Assert.Equal((points(expected).Timestamp - points(0).Timestamp).TotalMinutes, MarkerMinutes(viewer), 6)

        ' Changing the grid's current cell is enough to move the scroll bar and the marker to row
        ' 20.
        Ui.Run(Sub() viewer.dgvData.CurrentCell = viewer.dgvData.Rows(20).Cells(0))
        Assert.Equal(20, Ui.Run(Function() Peek(Of HScrollBar)(viewer, "chartScrollBar").Value))
        Assert.Equal((points(20).Timestamp - points(0).Timestamp).TotalMinutes, MarkerMinutes(viewer), 6)

        ' Setting the scroll bar value on its own moves the marker to point 40.
        Ui.Run(Sub() Peek(Of HScrollBar)(viewer, "chartScrollBar").Value = 40)
        Assert.Equal((points(40).Timestamp - points(0).Timestamp).TotalMinutes, MarkerMinutes(viewer), 6)
    End Sub

    <Fact>
    Public Sub KeyPointButtonsAndFindLaunchAndLandingSelectTheirPoints()
        Dim viewer = OpenViewer("flight_2025-09-18.log")
        Dim points = db.GetLogData(IdOf("flight_2025-09-18.log"))
        ' The peak index is the earliest row with the highest altitude, which matches how ArgMax
        ' breaks ties.
        Dim peak = ArgMax(points, Function(p) p.Altitude.Value)

        Click(viewer, "btnPeakAltitude")
        Assert.Equal(peak, SelectedRow(viewer))
        Click(viewer, "btnMaxClimb")
        Assert.Equal(ArgMax(points, Function(p) p.RateOfClimb.Value), SelectedRow(viewer))
        Click(viewer, "btnMaxDescent")
        ' Maximum descent is found as the largest negated rate of climb.
        Assert.Equal(ArgMax(points, Function(p) -p.RateOfClimb.Value), SelectedRow(viewer))
        Click(viewer, "btnMaxTopT")
        Assert.Equal(ArgMax(points, Function(p) p.TopT.Value), SelectedRow(viewer))

        ' Landing must fall after the peak and before the last point. Launch, found afterwards,
        ' must fall after the first point and before landing, and the scroll bar must follow the
        ' launch selection.
        Click(viewer, "btnFindLanding")
        Dim landing = SelectedRow(viewer)
        Assert.InRange(landing, peak + 1, points.Count - 2)
        Click(viewer, "btnFindLaunch")
        Dim launch = SelectedRow(viewer)
        Assert.InRange(launch, 1, landing - 1)
        Assert.Equal(launch, Ui.Run(Function() Peek(Of HScrollBar)(viewer, "chartScrollBar").Value))
    End Sub

    <Fact>
    Public Sub TogglesHideSeriesAndTheSogButtonSwapsTheRightAxis()
        Dim viewer = OpenViewer("flight_2025-09-18.log")
        Dim points = db.GetLogData(IdOf("flight_2025-09-18.log"))
        ' Reads whether a named chart series is enabled, on the UI thread.
        Dim series = Function(name As String) Ui.Run(Function() viewer.chartAltitude.Series(name).Enabled)

        Ui.Run(Sub() Ui.Find(Of CheckBox)(viewer, "chkAltitude").Checked = False)
        Assert.False(series("Altitude"))

        ' Checking the toggle switches the right axis to speed over ground and hides both
        ' temperature series.
        Ui.Run(Sub() Ui.Find(Of CheckBox)(viewer, "chkSogTempsToggle").Checked = True)
        Assert.Equal("SOG (km/h)", Ui.Run(Function() viewer.chartAltitude.ChartAreas(0).AxisY2.Title))
        Assert.True(series("Speed Over Ground"))
        Assert.False(series("Ambient Temp") OrElse series("Balloon Temp"))
        ' Stored speeds are multiplied by 1.852 to give km/h. The right axis maximum must lie
        ' between that peak and 20% above it: a peak of 10 gives 18.52, so the range is 18.52 to
        ' 22.224.
        Dim maxSog = points.Max(Function(p) p.SpeedOverGround.Value) * 1.852
        Assert.InRange(Ui.Run(Function() viewer.chartAltitude.ChartAreas(0).AxisY2.Maximum), maxSog, maxSog * 1.2)
        Click(viewer, "btnPeakSOG")
        Assert.Equal(ArgMax(points, Function(p) p.SpeedOverGround.Value), SelectedRow(viewer))

        ' Unchecking brings the temperatures back. Altitude stays hidden because its own checkbox
        ' is still cleared.
        Ui.Run(Sub() Ui.Find(Of CheckBox)(viewer, "chkSogTempsToggle").Checked = False)
        Assert.Equal("Temperature (°C)", Ui.Run(Function() viewer.chartAltitude.ChartAreas(0).AxisY2.Title))
        Assert.True(series("Ambient Temp") AndAlso series("Balloon Temp"))
        Assert.False(series("Speed Over Ground") OrElse series("Altitude"))
    End Sub

    <Fact>
    Public Sub DeleteBeforeAfterAndSelectedRemoveThosePointsAndReloadBringsThemBack()
        Dim viewer = OpenViewer("flight_2025-09-18.log")
        Dim points = db.GetLogData(IdOf("flight_2025-09-18.log"))
        Dim rowCount = Function() Ui.Run(Function() viewer.dgvData.RowCount)
        ' Clears the selection first, so only the given rows end up selected.
        Dim selectRows = Sub(rows As Integer()) Ui.Run(Sub()
                                                           viewer.dgvData.ClearSelection()
                                                           For Each row In rows
                                                               viewer.dgvData.Rows(row).Selected = True
                                                           Next
                                                       End Sub)

        selectRows({10})
        ' Ui.Answer queues the reply for the confirmation dialog the next click raises. Deleting
        ' before row 10 removes rows 0 to 9, so 90 rows become 80 and the stored log now starts at
        ' point 10.
        Ui.Answer("Yes")
        Click(viewer, "btnDeleteBefore")
        Assert.Equal(80, rowCount())
        Assert.Equal(points(10).Timestamp, db.GetLogData(IdOf("flight_2025-09-18.log")).First().Timestamp)

        ' Row 69 of the 80 remaining rows is selected. Deleting after it removes rows 70 to 79,
        ' leaving 70.
        selectRows({69})
        Ui.Answer("Yes")
        Click(viewer, "btnDeleteAfter")
        Assert.Equal(70, rowCount())

        selectRows({0, 1})
        ' The second queued answer dismisses the completion message. Removing two rows takes 70
        ' down to 68 in the grid, in the stored points and in the imported file's line count.
        Ui.Answer("Yes", "OK")
        Click(viewer, "btnDeleteSelected")
        Assert.Contains("Deleted 2 data points.", Ui.WaitForDialog("Delete Complete"))
        ' The failure message lists every dialog seen, to show what interrupted the delete.
        Assert.True(68 = rowCount(), String.Join(" | ", Ui.Dialogs))
        Assert.Equal(68, db.GetLogData(IdOf("flight_2025-09-18.log")).Count)
        Assert.Equal(68, db.GetAllImportedFiles().Single(Function(f) f.FileName = "flight_2025-09-18.log").DataLineCount)
        ' Original point 50 is still stored, because the kept range is original points 12 to 79.
        ' Deleting it directly through the database returns 1 and bypasses the viewer.
        Assert.Equal(1, db.DeleteDataPointByTimestamp(IdOf("flight_2025-09-18.log"), points(50).Timestamp))

        Ui.Answer("Yes")
        ' Reload restores all 90 points, including the one removed behind the viewer's back.
        Ui.Run(Sub() viewer.btnReload.PerformClick())
        Assert.Contains("Original data restored with 90 data points.", Ui.WaitForDialog("Reload Complete"))
        Assert.Equal(90, rowCount())
    End Sub

    <Fact>
    Public Sub ALogWithAClimbLoggedWithoutAltitudeChartsAndCleanCountsEachBadPointOnce()
        ' The template takes altitude, rate of climb, longitude and latitude. Below it are four
        ' data lines after the header: a normal one, one with an unreadable altitude, one with
        ' zero coordinates and altitude, and another normal one.
        Dim line = "ALT={0} BAR=998.8 ROC={1} TOPTS=1 TOPT=40.0 AMBT=17.2 AMBHUM=55.0 GPSS=1 SOG=001.0 COG=70.0 LONG={2}E LAT={3}N MSLALT=120.0 GPSDAT=011125 BATM=4.1 BRDT=35.2"
        IO.File.WriteAllLines(Path.Combine(DataFolder, "gaps.log"), {"SN=900001-TEST FWVER=1.0 DATE=2025-11-01 TIME=09:00:00",
            String.Format(line, "100", "0.5", "726.460000", "4630.750000"), String.Format(line, "X", "9.9", "726.460000", "4630.750000"),
            String.Format(line, "0", "0.0", "0.000000", "0.000000"), String.Format(line, "200", "-1.0", "726.470000", "4630.760000")})
        ' Scanning the data folder imports the new log so the viewer can open it.
        Call New LogFileScanner(db).ScanFolder(DataFolder, Nothing)

        Dim viewer = OpenViewer("gaps.log")

        Assert.DoesNotContain(Ui.Dialogs, Function(d) d.Contains("Error loading data"))
        ' Loading raises no error dialog, and the altitude series leaves out the line whose
        ' altitude cannot be read, charting three of the four.
        Assert.Equal(3, Ui.Run(Function() viewer.chartAltitude.Series("Altitude").Points.Count))
        ' Answering No declines the clean. The test only checks the confirmation text, which
        ' counts one point to remove and three remaining.
        Ui.Answer("No")
        Ui.Run(Sub() viewer.btnClean.PerformClick())
        Dim confirm = Ui.WaitForDialog("Confirm Clean")
        Assert.Contains("Total to remove: 1 points", confirm)
        Assert.Contains("Remaining points: 3", confirm)
    End Sub

    <Fact>
    Public Sub DeleteLogShowsTheNextLogAndLaterEditsActOnIt()
        Dim viewer = OpenViewer("flight_2025-09-18.log")

        ' Both queued Yes answers go to the prompts raised by deleting the log. Afterwards the
        ' log's import record is gone and the viewer shows the next log.
        Ui.Answer("Yes", "Yes")
        Ui.Run(Sub() viewer.btnDeleteLogFile.PerformClick())

        Assert.DoesNotContain(db.GetAllImportedFiles(), Function(f) f.FileName = "flight_2025-09-18.log")
        Assert.Equal("Data Viewer - flight_2025-09-20.log", Ui.Run(Function() viewer.Text))
        Assert.Equal("flight_2025-09-20.log", Summary(viewer, "File name"))
        ' The delete that follows works on the newly shown log: deleting before row 10 takes it
        ' from 60 points to 50, both stored and in the grid.
        Ui.Run(Sub() viewer.dgvData.Rows(10).Selected = True)
        Ui.Answer("Yes")
        Click(viewer, "btnDeleteBefore")
        Assert.Equal(50, db.GetLogData(IdOf("flight_2025-09-20.log")).Count)
        Assert.Equal(50, Ui.Run(Function() viewer.dgvData.RowCount))
    End Sub

    <Fact>
    Public Sub CleanRemovesALogWithoutGpsAndShowsTheNextOne()
        ' Scanning the sample folder imports the log with no GPS fix, so the viewer can open it.
        Call New LogFileScanner(db).ScanFolder(SampleLogs, Nothing)
        Dim viewer = OpenViewer("nofix_2025-10-05.log")
        Assert.Equal(6, Ui.Run(Function() viewer.dgvData.RowCount))

        ' When a clean finds every point invalid, the whole log is removed, and the viewer moves
        ' to the next log, with its id, summary and rows.
        Ui.Answer("Yes", "OK")
        Ui.Run(Sub() viewer.btnClean.PerformClick())

        Assert.Contains("All 6 data points were invalid", Ui.WaitForDialog("Clean Complete"))
        Assert.DoesNotContain(db.GetAllImportedFiles(), Function(f) f.FileName.StartsWith("nofix"))
        Assert.Equal(IdOf("flight_2025-10-02.log"), Peek(Of Long)(viewer, "logFileId"))
        Assert.Equal("flight_2025-10-02.log", Summary(viewer, "File name"))
        Assert.Equal(45, Ui.Run(Function() viewer.dgvData.RowCount))
    End Sub

    <Fact>
    Public Sub ViewMapOpensTheInternalMapOrHandsTheKmlToGoogleEarth()
        Dim viewer = OpenViewer("flight_2025-09-18.log")
        Dim kml = Path.Combine(DataFolder, "flight_2025-09-18.kml")

        ' With the internal map chosen, View Map writes the KML and opens the map form. The form's
        ' web view then shows that log's track.
        Ui.Run(Sub() viewer.btnViewMap.PerformClick())

        Dim map = Peek(Of Form)(viewer, "kmlViewerForm")
        Assert.Equal("KML Viewer - flight_2025-09-18.log", Ui.Run(Function() map.Text))
        Assert.Contains("7.44", IO.File.ReadAllText(kml))
        Dim web = Peek(Of Microsoft.Web.WebView2.WinForms.WebView2)(viewer, "kmlViewerWebView")
        Assert.Contains("flight_2025-09-18", Ui.Run(Function() web.Text))
        ' A preferences message sent from the page is saved into the application settings.
        Ui.Run(Sub() web.CoreWebView2.PostMessageFromPage("{""type"":""kmlViewerPrefs"",""useEsri"":true,""fullColour"":true}"))
        Assert.True(SelneTo.My.MySettings.Default.KmlViewerUseEsri AndAlso SelneTo.My.MySettings.Default.KmlViewerFullColourTrack)

        ' After the KML is deleted and the external-viewer menu item is chosen, View Map writes
        ' the file again. It then hands the file's path to the desktop, as recorded by
        ' FakeDesktop, alongside a manual-action notice.
        IO.File.Delete(kml)
        Dim opened = FakeDesktop()
        Ui.Run(Sub() viewer.GoogleEarthProMenuItem.PerformClick())
        Ui.Run(Sub() viewer.btnViewMap.PerformClick())
        Assert.True(IO.File.Exists(kml))
        Assert.Contains(kml, DesktopHandOff(opened, "Manual Action Required:"))
    End Sub

    <Fact>
    Public Sub UnitsChosenInTheViewerApplyThereAndInTheMainWindowAndReport()
        Dim main = OpenMain()
        ' Opens the summary report for one device serial and waits until its page has rendered
        ' before any units change.
        Dim report = Ui.Run(Function()
                                Dim form As New SummaryReportForm(main.CurrentSummaryReport, db, "710549-SLIP0009", main)
                                form.Show()
                                Return form
                            End Function)
        Ui.WaitFor(Function() report.webView.Text.Contains("Personal Records"))
        Dim viewer = OpenViewer("flight_2025-09-18.log")
        Dim peak = db.GetLogData(IdOf("flight_2025-09-18.log")).Max(Function(p) p.Altitude.Value)
        ' Feet are the starting unit: the peak in metres times 3.28084, shown to one decimal
        ' place.
        Assert.Equal($"{peak * 3.28084:F1} ft", Summary(viewer, "Peak altitude"))

        ' Choosing metres in the viewer updates the summary card, the grid header and cells, and
        ' the chart axis title. It also moves the main window's unit check marks and re-renders
        ' the report.
        Ui.Run(Sub() viewer.MetersToolStripMenuItem.PerformClick())

        Assert.Equal($"{peak:F1} m", Summary(viewer, "Peak altitude"))
        Assert.Equal("Altitude (m)", Ui.Run(Function() viewer.dgvData.Columns("colAltitude").HeaderText))
        Assert.Equal("120.0", Ui.Run(Function() viewer.dgvData.Rows(0).Cells(1).Value))
        Assert.Equal("Altitude (m)", Ui.Run(Function() viewer.chartAltitude.ChartAreas(0).AxisY.Title))
        Assert.True(Ui.Run(Function() main.MetersToolStripMenuItem.Checked AndAlso Not main.FeetToolStripMenuItem.Checked))
        ' The expected report figure is the highest altitude across every log imported for that
        ' serial.
        Dim devicePeak = db.GetAllImportedFiles("StartDateTime", "710549-SLIP0009").Max(Function(f) db.GetLogData(db.GetLogFileId(f.FilePath).Value).Max(Function(p) p.Altitude.Value))
        Assert.Contains($"{devicePeak:F1} m</div>", Ui.Run(Function() report.webView.Text))
    End Sub
End Class
