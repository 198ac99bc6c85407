' Turns a log file's stored data points into two outputs: a KML flight-track document with marker
' placemarks, and an HTML summary page shown in the form's WebView2 control. LoadDataForFile is
' the display entry point: it fetches the points once through dbHelper and hands the same list to
' the grid, charts, map and summary panel, in that order. UpdateMap passes the list through
' GenerateHtmlMap and then DisplayHtmlMap, and both return early while the WebView2 core is not
' yet available. The KML and HTML generators apply the same GPS validity filter, and both fall
' back to an empty string or a substitute page on failure instead of throwing.
Imports System.IO
Imports System.Data.SQLite
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class DataViewerForm
    Inherits System.Windows.Forms.Form

#Region "KML Generation"

    ''' <summary>
    ''' Generates KML content for Google Earth.
    ''' </summary>
    Private Function GenerateKMLContent(logFileId As Long, fileName As String) As String
        ' Builds the whole KML document in memory and returns it as one string. It returns an
        ' empty string when no points are loaded, when none has usable GPS, or when any exception
        ' occurs, so callers cannot tell failure apart from missing data. Track coordinates stay
        ' in raw stored units, while the marker descriptions go through the Convert* and Get*Unit
        ' helpers for display.
        Try

            ' Get all data points for this log file
            Dim dataPoints As List(Of LogDataPoint) = dbHelper.GetLogData(logFileId)

            ' Both a Nothing result and an empty list from the database end here, before any
            ' filtering.
            If dataPoints Is Nothing OrElse dataPoints.Count = 0 Then
                Return ""  ' Can't generate KML without data
            End If

            ' Filter to valid GPS points
            Dim validPoints As New List(Of LogDataPoint)()
            For Each p As LogDataPoint In dataPoints
                ' A point counts only if it has both coordinates, neither is exactly zero, and
                ' each is within its legal range. A zero test on either axis also drops real fixes
                ' on the equator or the prime meridian, so latitude 0.0 with longitude 12.5 is
                ' rejected.
                If p IsNot Nothing AndAlso
               p.Latitude.HasValue AndAlso p.Longitude.HasValue AndAlso
               p.Latitude.Value <> 0 AndAlso p.Longitude.Value <> 0 AndAlso
               p.Latitude.Value >= -90 AndAlso p.Latitude.Value <= 90 AndAlso
               p.Longitude.Value >= -180 AndAlso p.Longitude.Value <= 180 Then
                    validPoints.Add(p)
                End If
            Next

            ' If we have no valid GPS points, there is no track to export
            If validPoints.Count = 0 Then
                ' Points that carry data but never a usable fix also produce an empty string,
                ' matching the no-data case above.
                Return ""  ' Don't create an empty KML file
            End If

            ' Find key points for flags and markers
            Dim launchPoint As LogDataPoint = Nothing
            Dim landingPoint As LogDataPoint = Nothing
            Dim peakAltPoint As LogDataPoint = Nothing
            Dim peakSpeedPoint As LogDataPoint = Nothing
            Dim maxROCPoint As LogDataPoint = Nothing
            Dim minROCPoint As LogDataPoint = Nothing

            ' Sentinels start at the opposite extremes so the first real value always replaces
            ' them. Strict comparisons keep the earliest point when values tie.
            Dim maxAlt As Double = Double.MinValue
            Dim maxSpeed As Double = Double.MinValue
            Dim maxROC As Double = Double.MinValue
            Dim minROC As Double = Double.MaxValue

            ' This scan runs over every loaded point, not only over validPoints. A peak may
            ' therefore sit on a point whose coordinates failed the filter; the flag blocks below
            ' only test that its coordinates are present.
            For Each point As LogDataPoint In dataPoints

                If point IsNot Nothing Then
                    ' Find peak altitude
                    If point.Altitude.HasValue AndAlso point.Altitude.Value > maxAlt Then
                        maxAlt = point.Altitude.Value
                        peakAltPoint = point
                    End If

                    ' Find peak speed
                    If point.SpeedOverGround.HasValue AndAlso point.SpeedOverGround.Value > maxSpeed Then
                        maxSpeed = point.SpeedOverGround.Value
                        peakSpeedPoint = point
                    End If

                    ' Find maximum rate of climb
                    If point.RateOfClimb.HasValue AndAlso point.RateOfClimb.Value > maxROC Then
                        maxROC = point.RateOfClimb.Value
                        maxROCPoint = point
                    End If

                    ' Find minimum rate of climb (for max descent)
                    If point.RateOfClimb.HasValue AndAlso point.RateOfClimb.Value < minROC Then
                        minROC = point.RateOfClimb.Value
                        minROCPoint = point
                    End If
                End If
            Next

            ' Create KML content with metadata in the main file
            Dim kml As New System.Text.StringBuilder()
            kml.AppendLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            kml.AppendLine("<kml xmlns=""http://www.opengis.net/kml/2.2"">")
            kml.AppendLine("  <Document>")
            ' SecurityElement.Escape replaces XML-special characters in the file name, for example
            ' & becomes &amp;, so a name such as "A&B.log" keeps the document well-formed.
            kml.AppendLine("    <name>Flight Track - " & System.Security.SecurityElement.Escape(fileName) & "</name>")
            kml.AppendLine("    <description>Flight track exported from SelneTo</description>")

            ' Add the path line with LineString
            kml.AppendLine("    <Placemark>")
            kml.AppendLine("      <name>Flight Track</name>")
            kml.AppendLine("      <Style>")
            kml.AppendLine("        <LineStyle>")
            ' KML colors are written as alpha, blue, green, red hex pairs, not the usual
            ' red-green-blue order.
            kml.AppendLine("          <color>ff00ffff</color>") ' Yellow
            kml.AppendLine("          <width>3</width>")
            kml.AppendLine("        </LineStyle>")
            kml.AppendLine("      </Style>")
            kml.AppendLine("      <LineString>")
            ' With absolute mode, each third coordinate is read as height above sea level. Extrude
            ' then drops a wall from the line to the ground.
            kml.AppendLine("        <altitudeMode>absolute</altitudeMode>")
            kml.AppendLine("        <extrude>1</extrude>")
            kml.AppendLine("        <coordinates>")

            ' Add coordinates from validPoints list
            For Each point As LogDataPoint In validPoints
                ' Each vertex is written as longitude, latitude, altitude, in KML order.
                ' InvariantCulture keeps a period as the decimal mark, so the commas between
                ' fields stay unambiguous under any system locale. Longitude -1.5, latitude 51.25
                ' with no altitude gives "-1.500000,51.250000,0".
                kml.AppendLine("          " & point.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                              point.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                              If(point.Altitude Is Nothing, "0", point.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture)))
            Next

            kml.AppendLine("        </coordinates>")
            kml.AppendLine("      </LineString>")
            kml.AppendLine("    </Placemark>")

            ' Serialize per-vertex times and altitudes as JSON and add as a hidden metadata placemark
            Dim vertexTimes As List(Of String) = validPoints.Select(Function(p) p.Timestamp.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")).ToList()
            ' A missing altitude becomes 0 here, as it does in the coordinate text, and values are
            ' rounded to two places, so 123.456 is stored as 123.46.
            Dim vertexAlts As List(Of Double) = validPoints.Select(Function(p) Math.Round(If(p.Altitude, 0.0), 2)).ToList()

            Dim metaData As New Dictionary(Of String, Object) From {
              {"vertexTimes", vertexTimes},
              {"vertexAlts", vertexAlts}
            }
            ' The JSON holds only formatted timestamps and numbers, so it cannot contain the "]]>"
            ' sequence that would end the CDATA section below early.
            Dim metaJson As String = JsonSerializer.Serialize(metaData)

            kml.AppendLine("    <Placemark>")
            kml.AppendLine("      <name>CyvavoTraceMeta</name>")
            ' Visibility 0 hides this placemark in viewers. Its description exists only to carry
            ' the JSON payload alongside the track.
            kml.AppendLine("      <visibility>0</visibility>")
            kml.AppendLine("      <description><![CDATA[" & metaJson & "]]></description>")
            kml.AppendLine("    </Placemark>")

            ' Add launch point flag (using a green pushpin)
            If validPoints.Count > 0 Then
                ' Launch and landing are the first and last valid points in the order the database
                ' returned them. They are not chosen by smallest or largest timestamp.
                Dim launchPt As LogDataPoint = validPoints.First()
                kml.AppendLine("    <Placemark>")
                kml.AppendLine("      <name>Launch Point</name>")
                ' This time is formatted with the current culture and the timestamp's own Kind,
                ' unlike the UTC vertex times in the JSON above.
                kml.AppendLine("      <description>Launch Time: " & launchPt.Timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "</description>")
                kml.AppendLine("      <Style>")
                kml.AppendLine("        <IconStyle>")
                kml.AppendLine("          <color>ff00ff00</color>") ' Green
                kml.AppendLine("        </IconStyle>")
                kml.AppendLine("      </Style>")
                kml.AppendLine("      <Point>")
                kml.AppendLine("        <coordinates>" & launchPt.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           launchPt.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           If(launchPt.Altitude Is Nothing, "0", launchPt.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture)) & "</coordinates>")
                kml.AppendLine("      </Point>")
                kml.AppendLine("    </Placemark>")
            End If

            ' Add landing point flag (using a blue pushpin)
            If validPoints.Count > 0 Then
                ' With a single valid point, launch and landing are the same point, and two flags
                ' are stacked on one spot.
                Dim landingPt As LogDataPoint = validPoints.Last()
                kml.AppendLine("    <Placemark>")
                kml.AppendLine("      <name>Landing Point</name>")
                kml.AppendLine("      <description>Landing Time: " & landingPt.Timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "</description>")
                kml.AppendLine("      <Style>")
                kml.AppendLine("        <IconStyle>")
                kml.AppendLine("          <color>ffff0000</color>") ' Blue
                kml.AppendLine("        </IconStyle>")
                kml.AppendLine("      </Style>")
                kml.AppendLine("      <Point>")
                kml.AppendLine("        <coordinates>" & landingPt.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           landingPt.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           If(landingPt.Altitude Is Nothing, "0", landingPt.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture)) & "</coordinates>")
                kml.AppendLine("      </Point>")
                kml.AppendLine("    </Placemark>")
            End If

            ' === HIGHEST ALTITUDE FLAG (Purple) ===
            If peakAltPoint IsNot Nothing AndAlso peakAltPoint.Latitude.HasValue AndAlso peakAltPoint.Longitude.HasValue Then
                kml.AppendLine("    <Placemark>")
                kml.AppendLine("      <name>Peak Altitude</name>")
                ' Altitude.Value is safe to read here because peakAltPoint is only ever set from a
                ' point whose Altitude has a value. The display value is unit-converted, while the
                ' coordinate below keeps the raw altitude.
                kml.AppendLine("      <description>Peak Altitude: " & ConvertAltitude(peakAltPoint.Altitude.Value).ToString("F1") & " " &
                                       GetAltitudeUnit() & vbCrLf & "Time: " & peakAltPoint.Timestamp.ToString("HH:mm:ss") & "</description>")
                kml.AppendLine("      <Style>")
                kml.AppendLine("        <IconStyle>")
                kml.AppendLine("          <color>ff8000ff</color>") ' Purple
                kml.AppendLine("          <scale>1.2</scale>")
                kml.AppendLine("        </IconStyle>")
                kml.AppendLine("      </Style>")
                kml.AppendLine("      <Point>")
                kml.AppendLine("        <coordinates>" & peakAltPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           peakAltPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           If(peakAltPoint.Altitude Is Nothing, "0", peakAltPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture)) & "</coordinates>")
                kml.AppendLine("      </Point>")
                kml.AppendLine("    </Placemark>")
            End If

            ' === HIGHEST SPEED FLAG (Purple) ===
            If peakSpeedPoint IsNot Nothing AndAlso peakSpeedPoint.Latitude.HasValue AndAlso peakSpeedPoint.Longitude.HasValue Then
                kml.AppendLine("    <Placemark>")
                kml.AppendLine("      <name>Peak Speed</name>")
                kml.AppendLine("      <description>Peak Speed: " & ConvertSpeed(peakSpeedPoint.SpeedOverGround.Value).ToString("F1") & " " &
                                       GetSpeedUnit() & vbCrLf & "Time: " & peakSpeedPoint.Timestamp.ToString("HH:mm:ss") & "</description>")
                kml.AppendLine("      <Style>")
                kml.AppendLine("        <IconStyle>")
                kml.AppendLine("          <color>ff800080</color>") ' Purple
                kml.AppendLine("          <scale>1.2</scale>")
                kml.AppendLine("        </IconStyle>")
                kml.AppendLine("      </Style>")
                kml.AppendLine("      <Point>")
                kml.AppendLine("        <coordinates>" & peakSpeedPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           peakSpeedPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           If(peakSpeedPoint.Altitude Is Nothing, "0", peakSpeedPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture)) & "</coordinates>")
                kml.AppendLine("      </Point>")
                kml.AppendLine("    </Placemark>")
            End If

            ' === MAXIMUM RATE OF ASCENT FLAG (Green) ===
            If maxROCPoint IsNot Nothing AndAlso maxROCPoint.Latitude.HasValue AndAlso maxROCPoint.Longitude.HasValue Then
                kml.AppendLine("    <Placemark>")
                kml.AppendLine("      <name>Max Rate of Climb</name>")
                kml.AppendLine("      <description>Max ROC: " & ConvertROC(maxROCPoint.RateOfClimb.Value).ToString("F1") & " " &
                                       GetROCUnit() & vbCrLf & "Time: " & maxROCPoint.Timestamp.ToString("HH:mm:ss") & "</description>")
                kml.AppendLine("      <Style>")
                kml.AppendLine("        <IconStyle>")
                kml.AppendLine("          <color>ff008000</color>") ' Green
                kml.AppendLine("          <scale>1.2</scale>")
                kml.AppendLine("        </IconStyle>")
                kml.AppendLine("      </Style>")
                kml.AppendLine("      <Point>")
                kml.AppendLine("        <coordinates>" & maxROCPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           maxROCPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           If(maxROCPoint.Altitude Is Nothing, "0", maxROCPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture)) & "</coordinates>")
                kml.AppendLine("      </Point>")
                kml.AppendLine("    </Placemark>")
            End If

            ' === MAXIMUM RATE OF DESCENT FLAG (Dark blue) ===
            If minROCPoint IsNot Nothing AndAlso minROCPoint.Latitude.HasValue AndAlso minROCPoint.Longitude.HasValue Then
                kml.AppendLine("    <Placemark>")
                kml.AppendLine("      <name>Max Rate of Descent</name>")
                ' The rate is shown with its sign as converted by ConvertROC, so a descent
                ' normally appears as a negative number.
                kml.AppendLine("      <description>Max ROD: " & ConvertROC(minROCPoint.RateOfClimb.Value).ToString("F1") & " " &
                                       GetROCUnit() & vbCrLf & "Time: " & minROCPoint.Timestamp.ToString("HH:mm:ss") & "</description>")
                kml.AppendLine("      <Style>")
                kml.AppendLine("        <IconStyle>")
                kml.AppendLine("          <color>ff800000</color>") ' Dark blue
                kml.AppendLine("          <scale>1.2</scale>")
                kml.AppendLine("        </IconStyle>")
                kml.AppendLine("      </Style>")
                kml.AppendLine("      <Point>")
                kml.AppendLine("        <coordinates>" & minROCPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           minROCPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," &
                                           If(minROCPoint.Altitude Is Nothing, "0", minROCPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture)) & "</coordinates>")
                kml.AppendLine("      </Point>")
                kml.AppendLine("    </Placemark>")
            End If

            ' The document closes after all placemarks: track, hidden metadata, launch, landing,
            ' then up to four peak flags, in that order.
            kml.AppendLine("  </Document>")
            kml.AppendLine("</kml>")

            Return kml.ToString()

        Catch ex As Exception
            ' Any exception during building discards the partial text. The same empty string is
            ' returned as for "no data".
            Return ""  ' Return empty string on error
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Loads one log file's points and refreshes every view from that single list. A Nothing result
    ''' is replaced by an empty list so the grid, chart, map and summary routines all receive a
    ''' usable list. Any exception is logged to the console and shown to the user in one message
    ''' box, and the steps after the failing one are skipped.
    ''' </summary>
    Private Sub LoadDataForFile(fileId As Long)
        Try
            Console.WriteLine("=== LoadDataForFile Started ===")
            Console.WriteLine($"File ID: {fileId}")

            ' Load data points
            Dim dataPoints As List(Of LogDataPoint) = dbHelper.GetLogData(fileId)
            Console.WriteLine($"Data points loaded: {If(dataPoints Is Nothing, "NULL", dataPoints.Count.ToString())}")

            If dataPoints Is Nothing Then
                dataPoints = New List(Of LogDataPoint)
                Console.WriteLine("Created empty data points list")
            End If

            ' Update data grid
            Console.WriteLine("About to populate data grid...")
            ' Each step runs only if the one before it did not throw. A failure while filling the
            ' grid leaves the charts, map and summary showing the previous file.
            PopulateDataGrid(dataPoints)
            Console.WriteLine("Data grid populated")

            ' Create charts
            Console.WriteLine("About to create charts...")
            CreateCharts(dataPoints)
            Console.WriteLine("Charts created")

            ' Update map
            Console.WriteLine("About to update map...")
            ' UpdateMap exits silently when the WebView2 core is not ready, so a load that happens
            ' before initialization leaves the map pane unchanged.
            UpdateMap(dataPoints)
            Console.WriteLine("Map updated")

            Console.WriteLine("=== LoadDataForFile Completed ===")

            ' Update summary
            UpdateSummaryPanel(dataPoints)

        Catch ex As Exception
            Console.WriteLine($"ERROR in LoadDataForFile: {ex.Message}")
            Console.WriteLine($"Stack trace: {ex.StackTrace}")
            ' Only exceptions that escape the called routines reach this handler. UpdateMap and
            ' DisplayHtmlMap catch their own.
            MessageBox.Show($"Error loading data: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#Region "Map Functionality"
    ''' <summary>
    ''' Produces the page for the given points and shows it. Errors are swallowed, so a failure
    ''' leaves whatever page was already displayed.
    ''' </summary>
    Private Sub UpdateMap(dataPoints As List(Of LogDataPoint))
        Try
            ' CoreWebView2 stays Nothing until the control's core has finished initializing.
            ' Returning here skips the HTML work entirely in that case.
            If webView2Map Is Nothing OrElse webView2Map.CoreWebView2 Is Nothing Then Return

            ' Generate HTML with embedded map
            Dim htmlContent As String = GenerateHtmlMap(dataPoints)

            ' Display it in WebView2
            DisplayHtmlMap(htmlContent)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Replaces the WebView2 content with the given markup. The content is loaded from a string,
    ''' not a file or URL, so no page is saved to disk.
    ''' </summary>
    Private Sub DisplayHtmlMap(htmlContent As String)
        Try
            If webView2Map Is Nothing OrElse webView2Map.CoreWebView2 Is Nothing Then Return

            ' Navigate to the HTML content
            webView2Map.CoreWebView2.NavigateToString(htmlContent)
        Catch ex As Exception
        End Try
    End Sub
#End Region


#Region "HTML Map Generation"

    ''' <summary>
    ''' Builds a styled HTML summary page, not an interactive map: title, point count, time span,
    ''' duration and four peak statistics. It returns GenerateNoDataHtml when there is no list or no
    ''' valid fix, and GenerateErrorHtml with the exception message if building fails.
    ''' </summary>
    Private Function GenerateHtmlMap(dataPoints As List(Of LogDataPoint)) As String
        Try
            If dataPoints Is Nothing Then Return GenerateNoDataHtml()

            ' Filter points with valid GPS coordinates (non-zero, within valid range)
            Dim validPoints As New List(Of LogDataPoint)()
            For Each point As LogDataPoint In dataPoints
                ' The same validity rule as the KML export, so both outputs agree on which points
                ' count as GPS fixes.
                If point IsNot Nothing AndAlso
               point.Latitude.HasValue AndAlso point.Longitude.HasValue AndAlso
               point.Latitude.Value <> 0 AndAlso point.Longitude.Value <> 0 AndAlso
               point.Latitude.Value >= -90 AndAlso point.Latitude.Value <= 90 AndAlso
               point.Longitude.Value >= -180 AndAlso point.Longitude.Value <= 180 Then
                    validPoints.Add(point)
                End If
            Next

            ' Return no data HTML if we have no valid GPS points
            If validPoints.Count = 0 Then Return GenerateNoDataHtml()

            ' Calculate statistics
            Dim maxAltitude As Double? = Nothing
            Dim maxROC As Double? = Nothing
            Dim maxROD As Double? = Nothing
            Dim maxBalloonTemp As Double? = Nothing

            ' Statistics are taken over all loaded points, including those without a usable fix,
            ' while the count and time span below use only validPoints.
            For Each point As LogDataPoint In dataPoints
                If point IsNot Nothing Then
                    ' Track maximum altitude
                    If point.Altitude.HasValue AndAlso (maxAltitude Is Nothing OrElse point.Altitude.Value > maxAltitude) Then
                        maxAltitude = point.Altitude.Value
                    End If

                    ' Track maximum climb and descent rates
                    If point.RateOfClimb.HasValue AndAlso (maxROC Is Nothing OrElse point.RateOfClimb.Value > maxROC) Then
                        maxROC = point.RateOfClimb.Value
                    End If
                    ' The smallest climb rate is used as the maximum descent. For rates 1.2, -4.0
                    ' and -0.5 it ends at -4.0.
                    If point.RateOfClimb.HasValue AndAlso (maxROD Is Nothing OrElse point.RateOfClimb.Value < maxROD) Then
                        maxROD = point.RateOfClimb.Value
                    End If

                    ' Track maximum temp
                    If point.TopT.HasValue AndAlso (maxBalloonTemp Is Nothing OrElse point.TopT.Value > maxBalloonTemp) Then
                        maxBalloonTemp = point.TopT.Value
                    End If

                End If
            Next

            ' The page is built by repeated string concatenation. It has a fixed number of lines,
            ' so it does not grow with the size of the data.
            Dim html As String = ""

            ' HTML document start
            html &= "<!DOCTYPE html>" & vbCrLf
            html &= "<html>" & vbCrLf
            html &= "<head>" & vbCrLf
            html &= "    <title>Track Data</title>" & vbCrLf
            html &= "    <meta charset='utf-8' />" & vbCrLf

            ' CSS Styles
            html &= "    <style>" & vbCrLf
            html &= "        body { font-family: Arial, sans-serif; margin: 5px; background-color: #f5f5f5; }" & vbCrLf
            html &= "        .header { background-color: #2c3e50; color: white; padding: 0 0 0 5px; border-radius: 5px; margin-bottom: 5px; }" & vbCrLf
            html &= "        .summary { background-color: #ecf0f1; padding: 5px; border-radius: 5px; margin-bottom: 10px; }" & vbCrLf
            html &= "        table { width: 100%; border-collapse: collapse; background-color: white; border-radius: 5px; overflow: hidden; box-shadow: 0 2px 5px rgba(0,0,0,0.1); }" & vbCrLf
            html &= "        th { background-color: #34495e; color: white; padding: 12px; text-align: left; }" & vbCrLf
            html &= "        td { padding: 10px; border-bottom: 1px solid #ddd; }" & vbCrLf
            html &= "        tr:nth-child(even) { background-color: #f9f9f9; }" & vbCrLf
            html &= "        tr:hover { background-color: #f0f0f0; }" & vbCrLf
            html &= "        .coordinate { font-family: monospace; font-weight: bold; color: #2980b9; }" & vbCrLf
            html &= "        .altitude { color: #27ae60; }" & vbCrLf
            html &= "        .temperature { color: #e74c3c; }" & vbCrLf
            html &= "        .stats { color: #e67e22; font-weight: bold; }" & vbCrLf
            html &= "    </style>" & vbCrLf
            html &= "</head>" & vbCrLf

            ' HTML body
            html &= "<body>" & vbCrLf

            ' Header
            html &= "    <div class='header'>" & vbCrLf
            ' fileName here is a member of the form, not a parameter, and it is inserted into the
            ' markup as is, without escaping.
            html &= "        <h1>" & fileName & "</h1>" & vbCrLf
            html &= "    </div>" & vbCrLf

            ' Summary
            html &= "    <div class='summary'>" & vbCrLf
            html &= "        <p><strong>Total GPS points:</strong> " & validPoints.Count & "<BR>" & vbCrLf
            ' Start and end come from list order, as in the KML launch and landing flags.
            html &= "        <strong>Date range:</strong> " & validPoints.First().Timestamp.ToString("yyyy-MM-dd HH:mm:ss") & " to " & validPoints.Last().Timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "<BR>" & vbCrLf
            ' Duration is the gap between the last and first valid points in minutes, to one
            ' decimal. A 10:00:00 start and a 10:45:30 end give "45.5".
            html &= "        <strong>Duration:</strong> " & (validPoints.Last().Timestamp - validPoints.First().Timestamp).TotalMinutes.ToString("F1") & " minutes</p>" & vbCrLf

            ' Each statistic goes through its unit converter and unit label only when present.
            ' Otherwise the literal "N/A" is shown.
            html &= "        <p class='stats'><strong>Peak Altitude:</strong> " & If(maxAltitude.HasValue, ConvertAltitude(maxAltitude.Value).ToString("F1") & " " & GetAltitudeUnit(), "N/A") & "<BR>" & vbCrLf
            html &= "        <strong>Max Climb rate:</strong> " & If(maxROC.HasValue, ConvertROC(maxROC.Value).ToString("F1") & " " & GetROCUnit(), "N/A") & "<BR>" & vbCrLf
            html &= "        <strong>Max Descent rate:</strong> " & If(maxROD.HasValue, ConvertROC(maxROD.Value).ToString("F1") & " " & GetROCUnit(), "N/A") & "<BR>" & vbCrLf
            html &= "        <strong>Max Balloon Temp:</strong> " & If(maxBalloonTemp.HasValue, ConvertTemperature(maxBalloonTemp.Value).ToString("F1") & " " & GetTemperatureUnit(), "N/A") & "</p>" & vbCrLf

            html &= "    </div>" & vbCrLf

            ' HTML document end
            html &= "</body>" & vbCrLf
            html &= "</html>"

            Return html

        Catch ex As Exception
            ' Any exception while building the page becomes an error page carrying its message, so
            ' the WebView always gets something to show.
            Return GenerateErrorHtml(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a fixed page used both when no list is supplied and when no point passes the GPS
    ''' filter. It takes no input, so its output is always the same.
    ''' </summary>
    Private Function GenerateNoDataHtml() As String
        Dim html As String = ""

        html &= "<!DOCTYPE html>" & vbCrLf
        html &= "<html>" & vbCrLf
        html &= "<head>" & vbCrLf
        html &= "    <title>No GPS Data</title>" & vbCrLf
        html &= "    <meta charset='utf-8' />" & vbCrLf
        html &= "    <style>" & vbCrLf
        html &= "        body { font-family: Arial, sans-serif; margin: 20px; background-color: #f5f5f5; text-align: center; }" & vbCrLf
        html &= "        .message { background-color: white; padding: 40px; border-radius: 10px; box-shadow: 0 2px 10px rgba(0,0,0,0.1); margin-top: 50px; }" & vbCrLf
        html &= "        .icon { font-size: 48px; color: #95a5a6; margin-bottom: 20px; }" & vbCrLf
        html &= "    </style>" & vbCrLf
        html &= "</head>" & vbCrLf
        html &= "<body>" & vbCrLf
        html &= "    <div class='message'>" & vbCrLf
        ' The page declares utf-8 so this non-ASCII pin character displays correctly.
        html &= "        <div class='icon'>📍</div>" & vbCrLf
        html &= "        <h2>No GPS Data Available</h2>" & vbCrLf
        html &= "        <p>This log file does not contain valid GPS coordinates.</p>" & vbCrLf
        html &= "        <p>Check that the GPS receiver was working during the flight.</p>" & vbCrLf
        html &= "    </div>" & vbCrLf
        html &= "</body>" & vbCrLf
        html &= "</html>"

        Return html
    End Function
#End Region


End Class
