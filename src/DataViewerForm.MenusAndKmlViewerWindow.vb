' Handles the data viewer's unit and map menus and the floating KML map window. Each unit menu
' click writes one literal string into My.Settings, saves it, re-syncs the check marks from the
' stored value and calls RefreshDisplay. RefreshDisplay reloads the log rows for logFileId,
' rebuilds the grid, summary, charts and scroll bar, then tells the main form and any open summary
' report to reload. The KML viewer is one lazily created top-most Form holding a WebView2. The
' kmlViewerForm and kmlViewerWebView fields are shared by the open, update, close and
' bounds-saving code, and are cleared when that window closes so the next open builds a fresh one.
' The window's placement round-trips through My.Settings as an "x,y,w,h" string plus a maximized
' flag, and messages posted by the page write map preferences back into settings.
Imports System.Text.Json
Imports System.Windows.Forms.DataVisualization.Charting
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class DataViewerForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns early when either control is Nothing, so it can run before those controls exist
    ''' without throwing.
    ''' </summary>
    Private Sub ApplyModernDataViewerChrome()
        If dgvData Is Nothing OrElse chartAltitude Is Nothing Then Return
        dgvData.BorderStyle = BorderStyle.None
        dgvData.BackgroundColor = Color.White
        chartAltitude.BorderlineDashStyle = ChartDashStyle.Solid
        chartAltitude.BorderlineWidth = 1
        chartAltitude.BorderlineColor = Color.FromArgb(210, 212, 218)
    End Sub

    ' Menu event handlers
    Private Sub FeetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FeetToolStripMenuItem.Click
        ' Set to Feet
        My.Settings.Altitude = "Feet"
        ' Saving at once keeps the chosen unit across restarts even if the refresh below fails;
        ' the check marks are then recomputed from the stored value rather than set directly.
        My.Settings.Save()
        UpdateAltitudeMenuChecks()

        ' Refresh the display immediately
        RefreshDisplay()
    End Sub

    Private Sub MetersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MetersToolStripMenuItem.Click
        ' Set to Meters
        My.Settings.Altitude = "Meters"
        My.Settings.Save()
        UpdateAltitudeMenuChecks()

        ' Refresh the display immediately
        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Each item is checked only when the stored string equals its exact literal, so an
    ''' unrecognised stored value leaves both unchecked; the literals must match those written by
    ''' the click handlers.
    ''' </summary>
    Private Sub UpdateAltitudeMenuChecks()
        Dim altitudeUnit As String = My.Settings.Altitude
        FeetToolStripMenuItem.Checked = (altitudeUnit = "Feet")
        MetersToolStripMenuItem.Checked = (altitudeUnit = "Meters")
    End Sub

    Private Sub CelsiusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CelsiusToolStripMenuItem.Click
        ' Set to Celsius
        My.Settings.Temperature = "Celsius"
        My.Settings.Save()
        UpdateTemperatureMenuChecks()

        ' Refresh the display immediately
        RefreshDisplay()
    End Sub

    Private Sub FahrenheitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FahrenheitToolStripMenuItem.Click
        ' Set to Fahrenheit
        My.Settings.Temperature = "Fahrenheit"
        My.Settings.Save()
        UpdateTemperatureMenuChecks()

        ' Refresh the display immediately
        RefreshDisplay()
    End Sub

    Private Sub UpdateTemperatureMenuChecks()
        Dim temperatureUnit As String = My.Settings.Temperature
        CelsiusToolStripMenuItem.Checked = (temperatureUnit = "Celsius")
        FahrenheitToolStripMenuItem.Checked = (temperatureUnit = "Fahrenheit")
    End Sub

    Private Sub KmHMenuItem_Click(sender As Object, e As EventArgs) Handles KmHMenuItem.Click
        My.Settings.SpeedUnit = "Km/h"
        My.Settings.Save()
        UpdateSpeedUnitMenuChecks()
        RefreshDisplay()
    End Sub

    Private Sub MilesHMenuItem_Click(sender As Object, e As EventArgs) Handles MilesHMenuItem.Click
        My.Settings.SpeedUnit = "Miles/h"
        My.Settings.Save()
        UpdateSpeedUnitMenuChecks()
        RefreshDisplay()
    End Sub

    Private Sub KnotsMenuItem_Click(sender As Object, e As EventArgs) Handles KnotsMenuItem.Click
        My.Settings.SpeedUnit = "Knots"
        My.Settings.Save()
        UpdateSpeedUnitMenuChecks()
        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Same exact-match rule over three literals, so at most one of the three items ends up
    ''' checked.
    ''' </summary>
    Private Sub UpdateSpeedUnitMenuChecks()
        Dim speedUnit As String = My.Settings.SpeedUnit
        KmHMenuItem.Checked = (speedUnit = "Km/h")
        MilesHMenuItem.Checked = (speedUnit = "Miles/h")
        KnotsMenuItem.Checked = (speedUnit = "Knots")
    End Sub

    ''' <summary>
    ''' Changing the map view only updates the setting and the check marks; there is no
    ''' RefreshDisplay call.
    ''' </summary>
    Private Sub InternalMapMenuItem_Click(sender As Object, e As EventArgs) Handles InternalMapMenuItem.Click
        ' Set to Internal
        My.Settings.MapView = "Internal"
        My.Settings.Save()
        UpdateMapViewMenuChecks()
    End Sub

    Private Sub GoogleEarthProMenuItem_Click(sender As Object, e As EventArgs) Handles GoogleEarthProMenuItem.Click
        ' Set to Google Earth Pro
        My.Settings.MapView = "Google Earth Pro"
        My.Settings.Save()
        UpdateMapViewMenuChecks()
    End Sub

    Private Sub UpdateMapViewMenuChecks()
        Dim mapView As String = My.Settings.MapView
        InternalMapMenuItem.Checked = (mapView = "Internal")
        GoogleEarthProMenuItem.Checked = (mapView = "Google Earth Pro")
    End Sub

    ''' <summary>
    ''' Re-reads the whole log from the database on every unit change instead of converting values
    ''' already on screen. Headers are updated before the rows so labels and values agree, and the
    ''' grid restarts at row 0. When no rows come back, nothing is redrawn, but other windows are
    ''' still notified.
    ''' </summary>
    Private Sub RefreshDisplay()
        ' Refresh the data display and charts with current settings
        Try
            Dim logData As List(Of LogDataPoint) = dbHelper.GetLogData(logFileId)
            If logData IsNot Nothing AndAlso logData.Count > 0 Then
                ' Rebuild the full-flight elapsed-time baseline
                Dim displayTimeBase As DateTime = GetChartElapsedTimeBase(logData)
                UpdateColumnHeaders()
                UpdateDataDisplay(0, logData, displayTimeBase)
                If dgvData IsNot Nothing Then dgvData.Refresh()
                UpdateSummaryPanel(logData)
                CreateCharts(logData)
                If chartScrollBar IsNot Nothing AndAlso Not chartScrollBar.IsDisposed Then
                    ' Rebuilt only when a scroll bar already exists and is not disposed; otherwise
                    ' none is created here.
                    CreateChartScrollBar(logData, displayTimeBase)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show($"Error refreshing the display: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Sits outside the Try, so other windows are notified even when the local rebuild failed
        ' or there was no data.
        NotifyMainFormSettingsChanged()
    End Sub

    ''' <summary>
    ''' The first pass stops at the first Form1 found; the second reaches every SummaryReportForm.
    ''' Invoke is synchronous, so each target finishes reloading before the loop moves on, and an
    ''' exception from any target ends all remaining notifications.
    ''' </summary>
    Private Sub NotifyMainFormSettingsChanged()
        ' Notify the main form that settings have changed so other views update
        ' Wrap in Try-Catch to prevent crashes during window closing
        Try
            For Each frm As Form In Application.OpenForms
                If TypeOf frm Is Form1 Then
                    ' Use Invoke to call the method on the UI thread safely
                    frm.Invoke(New Action(Sub()
                                              CType(frm, Form1).OnUnitSettingsChanged(Nothing, EventArgs.Empty)
                                          End Sub))
                    Exit For
                End If
            Next

            ' Also notify any open SummaryReportForm
            For Each frm As Form In Application.OpenForms
                If TypeOf frm Is SummaryReportForm Then
                    frm.Invoke(New Action(Sub()
                                              CType(frm, SummaryReportForm).LoadSummaryData()
                                          End Sub))
                End If
            Next
        Catch ex As Exception
            ' Ignore errors when notifying - this can happen during shutdown
        End Try
    End Sub

    ''' <summary>
    ''' Keeps at most one viewer: a live window is updated and raised, otherwise a new one is built,
    ''' wired up and shown.
    ''' </summary>
    Private Sub OpenKMLInViewer(kmlContent As String, fileName As String)
        Dim restoredBounds As Rectangle
        Try
            ' If we already have a KML viewer window open, update it
            If kmlViewerForm IsNot Nothing AndAlso Not kmlViewerForm.IsDisposed Then
                ' Update existing viewer with new content
                UpdateKMLViewer(kmlContent, fileName)
                ' Bring to front
                kmlViewerForm.BringToFront()
                Return
            End If

            ' Create new viewer window
            kmlViewerForm = New Form()
            kmlViewerForm.Text = $"KML Viewer - {fileName}"
            ' Saved placement is used only when it parses and overlaps a screen; otherwise the
            ' window opens at 1000x700, centred.
            Dim hasRestoredBounds As Boolean = TryParseKmlViewerSavedBounds(restoredBounds)
            If hasRestoredBounds Then
                kmlViewerForm.StartPosition = FormStartPosition.Manual
                kmlViewerForm.Bounds = restoredBounds
            Else
                kmlViewerForm.Size = New Size(1000, 700)
                kmlViewerForm.StartPosition = FormStartPosition.CenterScreen
            End If
            ' Maximizing is applied only together with valid saved bounds, which then become the
            ' size the window restores to.
            If hasRestoredBounds AndAlso My.Settings.KmlViewerWindowMaximized Then
                kmlViewerForm.WindowState = FormWindowState.Maximized
            End If
            kmlViewerForm.MinimizeBox = True
            kmlViewerForm.MaximizeBox = True
            kmlViewerForm.FormBorderStyle = FormBorderStyle.Sizable
            kmlViewerForm.TopMost = True  ' Keep viewer on top
            kmlViewerForm.Icon = Me.Icon  ' Match icon with parent form

            ' Create WebView2 control for the form using programmatic instantiation
            kmlViewerWebView = New WebView2()
            kmlViewerWebView.Dock = DockStyle.Fill
            kmlViewerForm.Controls.Add(kmlViewerWebView)

            ' Handle viewer form closed event - standard subscription
            AddHandler kmlViewerForm.FormClosed, AddressOf KMLViewerForm_Closed
            ' FormClosing fires before FormClosed clears the fields, so the final save still sees
            ' the form; LocationChanged fires repeatedly while dragging, so a move saves settings
            ' many times.
            AddHandler kmlViewerForm.FormClosing, Sub(s, ev) SaveKmlViewerWindowBounds()
            AddHandler kmlViewerForm.LocationChanged, Sub(s, ev) SaveKmlViewerWindowBounds()
            AddHandler kmlViewerForm.ResizeEnd, Sub(s, ev) SaveKmlViewerWindowBounds()

            ' Initialize WebView2 with default environment - started before Show
            Dim initializeAction = Async Sub()
                                       ' The viewer can be closed, which clears the field, or the
                                       ' runtime can fail while this runs after Show.
                                       Try
                                           Await kmlViewerWebView.EnsureCoreWebView2Async()
                                           ' Removing before adding leaves exactly one
                                           ' subscription even if this runs again against the same
                                           ' core.
                                           RemoveHandler kmlViewerWebView.CoreWebView2.WebMessageReceived, AddressOf KmlViewer_WebMessageReceived
                                           AddHandler kmlViewerWebView.CoreWebView2.WebMessageReceived, AddressOf KmlViewer_WebMessageReceived
                                           Dim html As String = GenerateLeafletKMLViewer(kmlContent, fileName)
                                           kmlViewerWebView.CoreWebView2.NavigateToString(html)
                                       Catch ex As Exception
                                           ' Shown only while the viewer still exists; if it was
                                           ' closed meanwhile, kmlViewerForm is Nothing and the
                                           ' failure is dropped.
                                           If kmlViewerForm IsNot Nothing Then MessageBox.Show($"Error opening KML viewer: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                       End Try
                                   End Sub
            ' Being an Async Sub, this returns at the first Await, so Show runs while the core is
            ' still starting and navigation happens later on the UI thread. Errors after that
            ' point are caught inside the lambda, not by the outer Catch.
            initializeAction()

            ' Show the viewer
            kmlViewerForm.Show()

        Catch ex As Exception
            MessageBox.Show($"Error opening KML viewer: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub, so OpenKMLInViewer brings the window to the front before this navigation
    ''' completes. The HTML is built before the Await.
    ''' </summary>
    Private Async Sub UpdateKMLViewer(kmlContent As String, fileName As String)
        ' Update an existing KML viewer window with new content
        Try
            If kmlViewerForm Is Nothing OrElse kmlViewerForm.IsDisposed OrElse kmlViewerWebView Is Nothing Then
                Return
            End If

            ' Update title
            kmlViewerForm.Text = $"KML Viewer - {fileName}"

            ' Generate new HTML and navigate once the core has started, so that a viewer still
            ' starting shows this content and not the one it was opened with
            Dim html As String = GenerateLeafletKMLViewer(kmlContent, fileName)
            Await kmlViewerWebView.EnsureCoreWebView2Async()
            kmlViewerWebView.CoreWebView2.NavigateToString(html)
        Catch ex As Exception
            ' Silently handle errors during update
        End Try
    End Sub

    ''' <summary>
    ''' Clearing both fields makes the next OpenKMLInViewer build a new window and makes the update
    ''' and bounds-saving methods return early.
    ''' </summary>
    Private Sub KMLViewerForm_Closed(sender As Object, e As FormClosedEventArgs)
        ' When KML viewer is closed
        kmlViewerForm = Nothing
        kmlViewerWebView = Nothing

        ' Defer restore/activate mostly to avoid "Unable to set the Visible property value to true" 
        ' and general UI re-entrancy crashes during the native cleanup of the WebView2 control
        If Not Me.IsDisposed Then
            ' Queued with BeginInvoke so it runs after this handler returns. A minimized data
            ' viewer is restored before it is raised.
            Me.BeginInvoke(New Action(Sub()
                                          Try
                                              ' Clean check to ensure form can be activated
                                              If Me.Visible AndAlso Me.Enabled AndAlso Not Me.IsDisposed Then
                                                  If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
                                                  Me.BringToFront()
                                                  Me.Activate()
                                              End If
                                          Catch
                                              ' Ignore any focus-related crashes during shutdown
                                          End Try
                                      End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Rejects sizes under 320x240 or over 16000 on either side, then needs only partial overlap
    ''' with any screen's working area. Example on one 1920x1080 screen at the origin: 1000x700 at
    ''' (-900,100) overlaps by 100 pixels and is accepted, while at (-1200,100) it misses and is
    ''' rejected.
    ''' </summary>
    Private Shared Function IsKmlViewerBoundsOnScreen(r As Rectangle) As Boolean
        If r.Width < 320 OrElse r.Height < 240 OrElse r.Width > 16000 OrElse r.Height > 16000 Then
            Return False
        End If
        For Each s As Screen In Screen.AllScreens
            If s.WorkingArea.IntersectsWith(r) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Expects exactly four comma-separated integers, with spaces allowed around each; " 100, 50
    ''' ,1000,700" gives Rectangle(100,50,1000,700). Negative coordinates parse. A blank string, a
    ''' wrong count or a non-integer returns False with bounds Empty. Parsed but off-screen bounds
    ''' return False with bounds still set, and the caller then ignores them.
    ''' </summary>
    Private Shared Function TryParseKmlViewerSavedBounds(ByRef bounds As Rectangle) As Boolean
        bounds = Rectangle.Empty
        Dim s As String = My.Settings.KmlViewerWindowBounds
        If String.IsNullOrWhiteSpace(s) Then Return False
        Dim parts = s.Split(","c)
        If parts.Length <> 4 Then Return False
        Dim x As Integer, y As Integer, w As Integer, h As Integer
        If Not Integer.TryParse(parts(0).Trim(), x) Then Return False
        If Not Integer.TryParse(parts(1).Trim(), y) Then Return False
        If Not Integer.TryParse(parts(2).Trim(), w) Then Return False
        If Not Integer.TryParse(parts(3).Trim(), h) Then Return False
        bounds = New Rectangle(x, y, w, h)
        Return IsKmlViewerBoundsOnScreen(bounds)
    End Function

    Private Sub SaveKmlViewerWindowBounds()
        Try
            If kmlViewerForm Is Nothing OrElse kmlViewerForm.IsDisposed Then Return
            Dim state = kmlViewerForm.WindowState
            My.Settings.KmlViewerWindowMaximized = (state = FormWindowState.Maximized)
            Dim r As Rectangle
            ' RestoreBounds gives the normal-state rectangle, so reopening does not start at
            ' full-screen size or at a minimized window's placeholder position.
            If state = FormWindowState.Maximized OrElse state = FormWindowState.Minimized Then
                r = kmlViewerForm.RestoreBounds
            Else
                r = kmlViewerForm.Bounds
            End If
            ' A zero or negative size is not stored; the previous saved value is kept.
            If r.Width < 1 OrElse r.Height < 1 Then Return
            My.Settings.KmlViewerWindowBounds = String.Format("{0},{1},{2},{3}", r.Left, r.Top, r.Width, r.Height)
            My.Settings.Save()
        Catch
            ' Ignore save failures
        End Try
    End Sub

    ''' <summary>
    ''' A page that posts a string arrives here as a JSON string literal, so it is unwrapped and
    ''' parsed a second time; a posted object arrives directly as an object. Example:
    ''' postMessage(JSON.stringify({type:...})) takes the string branch, while
    ''' postMessage({type:...}) takes the object branch. Any other root kind is ignored, and parse
    ''' errors are swallowed.
    ''' </summary>
    Private Sub KmlViewer_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Dim json As String = e.WebMessageAsJson
            If String.IsNullOrWhiteSpace(json) Then Return
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                If root.ValueKind = JsonValueKind.String Then
                    Dim inner As String = root.GetString()
                    If String.IsNullOrWhiteSpace(inner) Then Return
                    Using innerDoc = JsonDocument.Parse(inner)
                        ApplyKmlViewerPrefsFromJson(innerDoc.RootElement)
                    End Using
                ElseIf root.ValueKind = JsonValueKind.Object Then
                    ApplyKmlViewerPrefsFromJson(root)
                End If
            End Using
        Catch
            ' Ignore malformed messages
        End Try
    End Sub

    ''' <summary>
    ''' Applies only messages whose type is "kmlViewerPrefs". GetProperty and GetBoolean throw on a
    ''' missing or non-boolean field, and the caller's Catch absorbs that, so Save is skipped. If
    ''' useEsri was already assigned, it stays changed in memory, unsaved, until the next Save.
    ''' </summary>
    Private Sub ApplyKmlViewerPrefsFromJson(root As JsonElement)
        Dim t As JsonElement
        If root.ValueKind <> JsonValueKind.Object OrElse Not root.TryGetProperty("type", t) Then Return
        If t.GetString() <> "kmlViewerPrefs" Then Return
        My.Settings.KmlViewerUseEsri = root.GetProperty("useEsri").GetBoolean()
        My.Settings.KmlViewerFullColourTrack = root.GetProperty("fullColour").GetBoolean()
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Closing the viewer runs its FormClosing, which saves its bounds, and its FormClosed, which
    ''' clears the fields and queues activation of this form. The chart cleanup has its own Try so a
    ''' viewer failure cannot skip it.
    ''' </summary>
    Private Sub DataViewerForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Close the KML viewer if it's open to prevent parent form closing
        Try
            If kmlViewerForm IsNot Nothing AndAlso Not kmlViewerForm.IsDisposed Then
                kmlViewerForm.Close()
                kmlViewerForm = Nothing
                kmlViewerWebView = Nothing
            End If
        Catch ex As Exception
            ' Silently handle errors during viewer cleanup
        End Try

        ' Cleanup chart mouse handlers
        Try
            RemoveChartMouseHandlers()
        Catch ex As Exception
            ' Silently handle errors during cleanup
        End Try
    End Sub

    ''' <summary>
    ''' Only the first live Form1 is activated, through BeginInvoke so it runs after this form's
    ''' close has finished.
    ''' </summary>
    Private Sub DataViewerForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Restore focus to the main form
        Try
            For Each frm As Form In Application.OpenForms
                If TypeOf frm Is Form1 AndAlso Not frm.IsDisposed Then
                    Dim mainForm As Form1 = CType(frm, Form1)
                    mainForm.BeginInvoke(New Action(Sub()
                                                        mainForm.Activate()
                                                        mainForm.BringToFront()
                                                    End Sub))
                    Exit For
                End If
            Next
        Catch
            ' Ignore errors during restoring focus
        End Try
    End Sub
End Class
