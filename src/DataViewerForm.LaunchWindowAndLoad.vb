' Finds the estimated launch point in a flight log and sets up the embedded map browser when the
' form loads. FindEstimatedLaunchPoint tests, for each index, a window reaching at least 30
' seconds ahead with QualifiesEarliestLaunchWindow. It tries a strict pass, then a relaxed pass,
' then a rate-of-climb jump fallback. The window test chains motion, heading, ground-speed,
' altitude/climb and wander checks and rejects at the first one that fails. Form load creates the
' WebView2 map, hooks its initialization event, then initializes it with a user data folder under
' the temp path.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms


Partial Public Class DataViewerForm
    Inherits Form

    ''' <summary>
    ''' Carries the deleted file's name, path, data point count and remaining file count to
    ''' LogFileDeletedEventHandler subscribers.
    ''' </summary>
    Public Class LogFileDeletedEventArgs
        Inherits EventArgs

        Public Property DeletedFileName As String
        Public Property DeletedFilePath As String
        Public Property DeletedDataPoints As Integer
        Public Property RemainingFileCount As Integer
    End Class

    Public Delegate Sub LogFileDeletedEventHandler(sender As Object, e As LogFileDeletedEventArgs)

    Private Enum SecondaryYAxisModes As Integer
        Temperature = 0
        SOG = 1
    End Enum

    Private Function QualifiesEarliestLaunchWindow(dataPoints As List(Of LogDataPoint), i As Integer, j As Integer, relaxed As Boolean) As Boolean
        '=============================================================
        '  Earliest long-motion onset: reject pre-launch ground shuffle,
        '  drift in-basket, and tiny hops.
        '=============================================================

        If i < 0 OrElse j <= i OrElse j >= dataPoints.Count Then Return False
        ' Motion at the start index must exceed wander before the window-wide heading and speed
        ' checks run.
        If Not LaunchMinuteMotionExceedsWander(dataPoints, i, relaxed) Then Return False

        Dim hdgCov As Double = 0.0
        Dim consist As Integer = 0
        GetLaunchHeadingConsistency(dataPoints, i, j, hdgCov, consist)

        ' The consistency count from GetLaunchHeadingConsistency must reach 3 in strict mode or 2
        ' in relaxed mode.
        Dim minConsist As Integer = If(relaxed, 2, 3)
        If consist < minConsist Then Return False

        ' Higher consistency lowers the coverage bar. Strict mode needs 0.76, or 0.72 once consist
        ' reaches 5. Relaxed mode needs 0.68, or 0.62 once consist reaches 4.
        Dim minCov As Double = If(relaxed, If(consist >= 4, 0.62, 0.68), If(consist >= 5, 0.72, 0.76))
        If hdgCov < minCov Then Return False

        If Not LaunchWindowHasStableGroundSpeed(dataPoints, i, j, relaxed) Then Return False
        If Not LaunchWindowSoftAltitudeAndRoc(dataPoints, i, j, relaxed) Then Return False
        If Not LaunchPathNotPureWander(dataPoints, i, j) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Earliest launch onset: strict windows first, then relaxed windows, then the
    ''' rate-of-climb transition fallback (<see cref="QualifiesEarliestLaunchWindow"/>).
    ''' </summary>
    Private Function FindEstimatedLaunchPoint(dataPoints As List(Of LogDataPoint)) As Integer
        Try
            ' Fewer than five points is treated the same as finding no launch.
            If dataPoints Is Nothing OrElse dataPoints.Count < 5 Then
                Return -1
            End If

            For i = 0 To dataPoints.Count - 1
                Dim j = FindIndexAtLeastSecondsLater(dataPoints, i, 30.0)
                ' The scan stops at the first index that has no point at least 30 seconds later.
                If j < 0 Then Exit For
                If QualifiesEarliestLaunchWindow(dataPoints, i, j, False) Then
                    Return i
                End If
            Next

            ' This relaxed pass only runs when no index passed strictly, so a later strict match
            ' wins over an earlier relaxed one.
            For i = 0 To dataPoints.Count - 1
                Dim j = FindIndexAtLeastSecondsLater(dataPoints, i, 30.0)
                If j < 0 Then Exit For
                If QualifiesEarliestLaunchWindow(dataPoints, i, j, True) Then
                    Return i
                End If
            Next

            Dim rocT = FindLaunchFallbackRocTransition(dataPoints)
            If rocT >= 0 Then Return rocT
            Return -1

        Catch ex As Exception
            ' Any exception returns -1, the same result as finding no launch.
            Return -1
        End Try
    End Function

    Private Function FindLaunchFallbackRocTransition(dataPoints As List(Of LogDataPoint)) As Integer
        ' The scan starts at Count \ 8, clamped to the range 1 to 10. For example, 40 points start
        ' at 5, 200 points at 10, and 5 points at 1. Starting at 1 or later keeps i - 1 valid.
        Dim startIndex As Integer = Math.Max(1, Math.Min(10, dataPoints.Count \ 8))
        Dim rocThreshold As Double = RocMetersPerSecondFromFtPerMin(10.0)

        For i = startIndex To dataPoints.Count - 1
            Dim current As LogDataPoint = dataPoints(i)
            Dim previous As LogDataPoint = dataPoints(i - 1)
            If current Is Nothing OrElse previous Is Nothing Then Continue For
            If Not current.RateOfClimb.HasValue OrElse Not previous.RateOfClimb.HasValue Then Continue For
            ' The previous point must be near level, at or below half the 10 ft/min threshold,
            ' while the current point reaches the full threshold.
            If previous.RateOfClimb.Value > rocThreshold * 0.5 Then Continue For
            If current.RateOfClimb.Value < rocThreshold Then Continue For

            Dim sustained As Boolean = True
            ' Up to four following points must each keep at least 35% of the threshold. Near the
            ' end of the list fewer points are checked, and at the last index none are.
            For k = 1 To Math.Min(4, dataPoints.Count - i - 1)
                Dim following As LogDataPoint = dataPoints(i + k)
                If following Is Nothing OrElse Not following.RateOfClimb.HasValue OrElse following.RateOfClimb.Value < rocThreshold * 0.35 Then
                    sustained = False
                    Exit For
                End If
            Next

            ' Altitude may dip at most 0.3 below the previous point. A missing altitude on either
            ' point rejects this index.
            If sustained AndAlso current.Altitude.HasValue AndAlso previous.Altitude.HasValue AndAlso current.Altitude.Value >= previous.Altitude.Value - 0.3 Then
                Return i
            End If
        Next

        Return -1
    End Function

    Private Async Sub DataViewerForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Initialize the WebView2 control for the map
            webView2Map = New WebView2()
            webView2Map.Dock = DockStyle.Fill
            panelSummary.Controls.Add(webView2Map)
            ' The handler is attached before initialization starts so the completion event is not
            ' missed.
            AddHandler webView2Map.CoreWebView2InitializationCompleted, AddressOf WebView2_InitializationCompleted

            Dim userDataFolder As String = System.IO.Path.Combine(
            System.IO.Path.GetTempPath(),
            "SelneTo_WebView2")
            ' The environment with the custom data folder must exist before
            ' EnsureCoreWebView2Async uses it.
            Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, userDataFolder)
            Await webView2Map.EnsureCoreWebView2Async(env)

        Catch ex As Exception
            MessageBox.Show($"Error during Form_Load: {ex.Message}{vbCrLf}{ex.StackTrace}", "Form Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
