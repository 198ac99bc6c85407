' Builds a KML flight-track document from a log's stored data points, and handles the menu
' commands for clearing and cleaning the database, sorting the file list, choosing units and map
' view, opening About and help, and switching devices. GenerateKMLFromData reads points through
' dbHelper.GetLogData, filters them, and writes one LineString path plus point placemarks. When
' there is no usable data it returns the output of GenerateEmptyKML, and when an exception is
' caught it returns GenerateErrorKML, so the caller gets a KML string instead of an exception.
' Unit and view choices are stored in My.Settings as plain strings such as "Feet", "Fahrenheit"
' and "Internal", and the conversion helpers and menu check marks compare against those exact
' strings. Handlers that change data or the selected device finish by calling
' LoadImportedFiles(currentSortColumn) and UpdateStatistics.
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Keeps the points in the order GetLogData returns them. The duration, launch point and
    ''' landing point are all taken from the first and last valid points in that order, and any
    ''' exception raised inside the Try block becomes an error KML document.
    ''' </summary>
    Private Function GenerateKMLFromData(logFileId As Long, fileName As String) As String
        Try
            ' Get GPS data points from database using existing method
            Dim logData As List(Of LogDataPoint) = dbHelper.GetLogData(logFileId)
            
            ' A null or empty result produces the short "no valid GPS data" document rather than a
            ' track with no coordinates.
            If logData Is Nothing OrElse logData.Count = 0 Then
                Return GenerateEmptyKML(fileName)
            End If
            
            ' Filter for valid GPS coordinates and convert to list with coordinates
            Dim validPoints As New List(Of LogDataPoint)()
            For Each dataPoint As LogDataPoint In logData
                ' A point is kept only if both coordinates are present, neither is exactly zero,
                ' and both lie within the latitude ±90 and longitude ±180 ranges. For example,
                ' latitude 51.5 with longitude 0.0 is dropped by the non-zero test, and latitude
                ' 95 is dropped by the range test.
                If dataPoint IsNot Nothing AndAlso dataPoint.Latitude.HasValue AndAlso dataPoint.Longitude.HasValue Then
                    ' Only include points with non-zero coordinates
                    If dataPoint.Latitude.Value <> 0 AndAlso dataPoint.Longitude.Value <> 0 Then
                        ' Additional validation for reasonable coordinate ranges
                        If dataPoint.Latitude.Value >= -90 AndAlso dataPoint.Latitude.Value <= 90 AndAlso
                           dataPoint.Longitude.Value >= -180 AndAlso dataPoint.Longitude.Value <= 180 Then
                            validPoints.Add(dataPoint)
                        End If
                    End If
                End If
            Next
            
            ' Returning here when every point was filtered out also means that First() and Last()
            ' below always have at least one element to read.
            If validPoints.Count = 0 Then
                Return GenerateEmptyKML(fileName)
            End If
            
            ' Build KML content
            Dim kmlBuilder As New StringBuilder()
            kmlBuilder.AppendLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            kmlBuilder.AppendLine("<kml xmlns=""http://www.opengis.net/kml/2.2"">")
            kmlBuilder.AppendLine("  <Document>")
            ' SecurityElement.Escape replaces the XML-special characters, so a file name such as
            ' "A&B" is written as "A&amp;B" and cannot break the markup.
            kmlBuilder.AppendLine("    <name>Flight Track - " & System.Security.SecurityElement.Escape(fileName) & "</name>")
            kmlBuilder.AppendLine("    <description>Flight track exported from SelneTo</description>")
            
            ' Calculate flight statistics
            Dim maxAltitude As Double? = Nothing
            ' Both maxima start as Nothing, so a flight with no readings of that kind omits the
            ' matching statistic line and placemark instead of reporting zero.
            Dim maxBalloonTemp As Double? = Nothing
            
            ' Find max altitude and max balloon temperature
            For Each dataPoint As LogDataPoint In validPoints
                If dataPoint.Altitude.HasValue Then
                    ' The comparison is strictly greater, so when several points tie, the first
                    ' one in list order sets the maximum. FirstOrDefault below then finds that
                    ' same point.
                    If Not maxAltitude.HasValue OrElse dataPoint.Altitude.Value > maxAltitude.Value Then
                        maxAltitude = dataPoint.Altitude.Value
                    End If
                End If
                
                ' The TopT readings are the values reported as balloon temperature in the
                ' statistics and placemark.
                If dataPoint.TopT.HasValue Then
                    If Not maxBalloonTemp.HasValue OrElse dataPoint.TopT.Value > maxBalloonTemp.Value Then
                        maxBalloonTemp = dataPoint.TopT.Value
                    End If
                End If
            Next
            
            ' Add flight statistics to description
            Dim firstTime As DateTime = validPoints.First().Timestamp
            Dim lastTime As DateTime = validPoints.Last().Timestamp
            ' Subtracts the first valid timestamp from the last. For example, 10:00:00 to 11:30:30
            ' gives 90.5 minutes, written as "90.5".
            Dim duration As TimeSpan = lastTime - firstTime
            
            ' This statistics text goes into a second description element after the fixed one
            ' above. Its numbers are formatted with the current culture because they are display
            ' text, not coordinates.
            kmlBuilder.AppendLine("    <description>")
            kmlBuilder.AppendLine("      Flight Duration: " & duration.TotalMinutes.ToString("F1") & " minutes")
            kmlBuilder.AppendLine("      GPS Points: " & validPoints.Count.ToString())
            kmlBuilder.AppendLine("      Date Range: " & firstTime.ToString("yyyy-MM-dd HH:mm:ss") & " to " & lastTime.ToString("yyyy-MM-dd HH:mm:ss"))
            If maxAltitude.HasValue Then
                ' The maximum is held in meters and converted only for display. For example, 1000
                ' m with the Feet setting becomes 3280.84 and is written as "3280.8 ft".
                kmlBuilder.AppendLine("      Peak Altitude: " & ConvertAltitude(maxAltitude.Value).ToString("F1") & " " & GetAltitudeUnit())
            End If
            If maxBalloonTemp.HasValue Then
                ' For example, 25 °C with the Fahrenheit setting is written as "77.0 °F".
                kmlBuilder.AppendLine("      Max Balloon Temp: " & ConvertTemperature(maxBalloonTemp.Value).ToString("F1") & " " & GetTemperatureUnit())
            End If
            kmlBuilder.AppendLine("    </description>")
            
            ' Add LineString for flight path
            kmlBuilder.AppendLine("    <Placemark>")
            kmlBuilder.AppendLine("      <name>Flight Track</name>")
            kmlBuilder.AppendLine("      <description>Complete flight track</description>")
            kmlBuilder.AppendLine("      <Style>")
            kmlBuilder.AppendLine("        <LineStyle>")
            kmlBuilder.AppendLine("          <color>ff0000ff</color>")
            kmlBuilder.AppendLine("          <width>3</width>")
            kmlBuilder.AppendLine("        </LineStyle>")
            kmlBuilder.AppendLine("      </Style>")
            kmlBuilder.AppendLine("      <LineString>")
            kmlBuilder.AppendLine("        <coordinates>")
            
            ' Add coordinates for LineString (longitude,latitude,altitude format)
            For Each dataPoint As LogDataPoint In validPoints
                ' KML expects longitude first, then latitude, then altitude. InvariantCulture
                ' forces a decimal point, because a comma would clash with the tuple separator.
                ' For example, latitude 47.123456789, longitude 8.5 and altitude 1234.56 become
                ' "8.500000,47.123457,1234.6". Altitude stays in raw meters, and a missing
                ' altitude is written as "0".
                kmlBuilder.AppendLine("          " & dataPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & dataPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & If(dataPoint.Altitude.HasValue, dataPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture), "0"))
            Next
            
            kmlBuilder.AppendLine("        </coordinates>")
            kmlBuilder.AppendLine("      </LineString>")
            kmlBuilder.AppendLine("    </Placemark>")
            
            ' Add placemarks for notable events
            
            ' Highest altitude point
            If maxAltitude.HasValue Then
                ' Exact equality is reliable here because maxAltitude was copied from one of these
                ' same values. The search returns the earliest point holding the peak.
                Dim maxAltitudePoint As LogDataPoint = validPoints.FirstOrDefault(Function(p) p.Altitude.HasValue AndAlso p.Altitude.Value = maxAltitude.Value)
                If maxAltitudePoint IsNot Nothing Then
                    kmlBuilder.AppendLine("    <Placemark>")
                    kmlBuilder.AppendLine("      <name>Peak Altitude</name>")
                    kmlBuilder.AppendLine("      <description>Peak Altitude: " & ConvertAltitude(maxAltitude.Value).ToString("F1") & " " & GetAltitudeUnit() & "</description>")
                    kmlBuilder.AppendLine("      <Style>")
                    kmlBuilder.AppendLine("        <IconStyle>")
                    ' In aabbggrr order, ff00ff00 is opaque green.
                    kmlBuilder.AppendLine("          <color>ff00ff00</color>") ' Green tint
                    kmlBuilder.AppendLine("        </IconStyle>")
                    kmlBuilder.AppendLine("      </Style>")
                    kmlBuilder.AppendLine("      <Point>")
                    kmlBuilder.AppendLine("        <coordinates>" & maxAltitudePoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & maxAltitudePoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & If(maxAltitudePoint.Altitude.HasValue, maxAltitudePoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture), "0") & "</coordinates>")
                    kmlBuilder.AppendLine("      </Point>")
                    kmlBuilder.AppendLine("    </Placemark>")
                End If
            End If
            
            ' Maximum balloon temperature point
            If maxBalloonTemp.HasValue Then
                ' Uses the same exact-match lookup as the peak altitude, applied to TopT. It
                ' returns the first point that reached the maximum temperature.
                Dim maxBalloonTempPoint As LogDataPoint = validPoints.FirstOrDefault(Function(p) p.TopT.HasValue AndAlso p.TopT.Value = maxBalloonTemp.Value)
                If maxBalloonTempPoint IsNot Nothing Then
                    kmlBuilder.AppendLine("    <Placemark>")
                    kmlBuilder.AppendLine("      <name>Max Balloon Temperature</name>")
                    kmlBuilder.AppendLine("      <description>Max Balloon Temp: " & ConvertTemperature(maxBalloonTemp.Value).ToString("F1") & " " & GetTemperatureUnit() & "</description>")
                    kmlBuilder.AppendLine("      <Style>")
                    kmlBuilder.AppendLine("        <IconStyle>")
                    ' In aabbggrr order, ffff0000 is opaque blue.
                    kmlBuilder.AppendLine("          <color>ffff0000</color>")
                    kmlBuilder.AppendLine("        </IconStyle>")
                    kmlBuilder.AppendLine("      </Style>")
                    kmlBuilder.AppendLine("      <Point>")
                    kmlBuilder.AppendLine("        <coordinates>" & maxBalloonTempPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & maxBalloonTempPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & If(maxBalloonTempPoint.Altitude.HasValue, maxBalloonTempPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture), "0") & "</coordinates>")
                    kmlBuilder.AppendLine("      </Point>")
                    kmlBuilder.AppendLine("    </Placemark>")
                End If
            End If
            
            ' Launch point (first valid point)
            If validPoints.Count > 0 Then
                ' Launch is simply the first valid point in list order. For a log with a single
                ' valid point, the launch and landing placemarks sit on the same spot.
                Dim launchPoint As LogDataPoint = validPoints.First()
                kmlBuilder.AppendLine("    <Placemark>")
                kmlBuilder.AppendLine("      <name>Launch Point</name>")
                kmlBuilder.AppendLine("      <description>Launch Time: " & launchPoint.Timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "</description>")
                kmlBuilder.AppendLine("      <Style>")
                kmlBuilder.AppendLine("        <IconStyle>")
                kmlBuilder.AppendLine("          <color>ff00ff00</color>") ' Green icon
                kmlBuilder.AppendLine("        </IconStyle>")
                kmlBuilder.AppendLine("      </Style>")
                kmlBuilder.AppendLine("      <Point>")
                kmlBuilder.AppendLine("        <coordinates>" & launchPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & launchPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & If(launchPoint.Altitude.HasValue, launchPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture), "0") & "</coordinates>")
                kmlBuilder.AppendLine("      </Point>")
                kmlBuilder.AppendLine("    </Placemark>")
                
                ' Landing point (last valid point)
                Dim landingPoint As LogDataPoint = validPoints.Last()
                kmlBuilder.AppendLine("    <Placemark>")
                kmlBuilder.AppendLine("      <name>Landing Point</name>")
                kmlBuilder.AppendLine("      <description>Landing Time: " & landingPoint.Timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "</description>")
                kmlBuilder.AppendLine("      <Style>")
                kmlBuilder.AppendLine("        <IconStyle>")
                ' Opaque blue, the same colour as the temperature placemark.
                kmlBuilder.AppendLine("          <color>ffff0000</color>")
                kmlBuilder.AppendLine("        </IconStyle>")
                kmlBuilder.AppendLine("      </Style>")
                kmlBuilder.AppendLine("      <Point>")
                kmlBuilder.AppendLine("        <coordinates>" & landingPoint.Longitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & landingPoint.Latitude.Value.ToString("F6", CultureInfo.InvariantCulture) & "," & If(landingPoint.Altitude.HasValue, landingPoint.Altitude.Value.ToString("F1", CultureInfo.InvariantCulture), "0") & "</coordinates>")
                kmlBuilder.AppendLine("      </Point>")
                kmlBuilder.AppendLine("    </Placemark>")
            End If
            
            ' Closing tags are written only on the success path. The empty and error documents
            ' write their own complete skeletons.
            kmlBuilder.AppendLine("  </Document>")
            kmlBuilder.AppendLine("</kml>")
            
            Return kmlBuilder.ToString()
            
        Catch ex As Exception
            ' Return error KML
            Return GenerateErrorKML(fileName, ex.Message)
        End Try
    End Function
    
    ''' <summary>
    ''' Writes a minimal KML document that has only a name and an explanatory description. It is
    ''' used whenever there are no usable points, so callers still get a document with the normal
    ''' header and escaped name.
    ''' </summary>
    Private Function GenerateEmptyKML(fileName As String) As String
        Dim kmlBuilder As New StringBuilder()
        kmlBuilder.AppendLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
        kmlBuilder.AppendLine("<kml xmlns=""http://www.opengis.net/kml/2.2"">")
        kmlBuilder.AppendLine("  <Document>")
        kmlBuilder.AppendLine("    <name>Flight Track - " & System.Security.SecurityElement.Escape(fileName) & "</name>")
        kmlBuilder.AppendLine("    <description>No valid GPS data found in this log file.</description>")
        kmlBuilder.AppendLine("  </Document>")
        kmlBuilder.AppendLine("</kml>")
        Return kmlBuilder.ToString()
    End Function
    
    ''' <summary>
    ''' The exception message is placed, XML-escaped, into the description text.
    ''' </summary>
    Private Function GenerateErrorKML(fileName As String, errorMessage As String) As String
        ' Uses the same skeleton as GenerateEmptyKML, so a failure during export still yields a
        ' well-formed KML document instead of an exception.
        Dim kmlBuilder As New StringBuilder()
        kmlBuilder.AppendLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
        kmlBuilder.AppendLine("<kml xmlns=""http://www.opengis.net/kml/2.2"">")
        kmlBuilder.AppendLine("  <Document>")
        kmlBuilder.AppendLine("    <name>Flight Track - " & System.Security.SecurityElement.Escape(fileName) & "</name>")
        kmlBuilder.AppendLine("    <description>Error generating KML: " & System.Security.SecurityElement.Escape(errorMessage) & "</description>")
        kmlBuilder.AppendLine("  </Document>")
        kmlBuilder.AppendLine("</kml>")
        Return kmlBuilder.ToString()
    End Function
    
    ' Helper methods for unit conversion
    Private Function ConvertAltitude(meters As Double) As Double
        ' Multiplies by 3.28084 feet per meter only when the setting is exactly "Feet". Any other
        ' value, including "Meters" or an empty string, returns meters unchanged; for example, 100
        ' becomes 328.084.
        Return If(My.Settings.Altitude = "Feet", meters * 3.28084, meters)
    End Function
    
    Private Function GetAltitudeUnit() As String
        ' The unit label uses the same "Feet" test as ConvertAltitude, so a number and its label
        ' always agree.
        Return If(My.Settings.Altitude = "Feet", "ft", "m")
    End Function
    
    Private Function ConvertTemperature(celsius As Double) As Double
        ' The expression 9 / 5 uses VB's floating-point division, so the factor is 1.8. For
        ' example, 25 gives 77, and -40 gives -40.
        Return If(My.Settings.Temperature = "Fahrenheit", celsius * 9 / 5 + 32, celsius)
    End Function
    
    Private Function GetTemperatureUnit() As String
        ' Must test the same "Fahrenheit" string as ConvertTemperature so the label matches the
        ' converted number.
        Return If(My.Settings.Temperature = "Fahrenheit", "°F", "°C")
    End Function

    ''' <summary>
    ''' The trial and licence check runs before anything else, so an expired, unlicensed user never
    ''' sees a confirmation for an action that would not run.
    ''' </summary>
    Private Sub btnClearDatabase_Click(sender As Object, e As EventArgs) Handles ClearToolStripMenuItem.Click
        ' Check trial status FIRST before showing confirmation dialog
        If TrialManager.IsTrialExpired() AndAlso Not New LicenseStorage().IsLicensed() Then
            ShowTrialExpiredMessage("clear database")
            Return
        End If
        
        ' The statistics only fill the confirmation text. TotalSize is divided by 1024 × 1024 and
        ' rounded to two places; for example, 5,242,880 shows as 5 MB.
        Dim stats As ImportStats = dbHelper.GetImportStatistics()
        
        ' Show confirmation dialog since this is a destructive operation
        Dim result As DialogResult = MessageBox.Show(
            "Are you sure you want to clear the database?" & vbCrLf & vbCrLf &
            "This will permanently delete:" & vbCrLf &
            $"• {stats.TotalFiles} log files" & vbCrLf &
            $"• {stats.TotalDataLines:N0} data points" & vbCrLf &
            $"• {Math.Round(stats.TotalSize / (1024 * 1024), 2)} MB of data" & vbCrLf & vbCrLf &
            "This action cannot be undone!",
            "Clear Database",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning
        )
        
        ' Any answer other than Yes leaves the database and the UI untouched.
        If result = DialogResult.Yes Then
            Try
                lblStatus.Text = "Clearing database..."
                ' Marquee style animates without needing a progress value while the clear runs.
                progressBar.Style = ProgressBarStyle.Marquee
                
                ' Clear the database
                dbHelper.ClearDatabase()
                
                ' Refresh the file list (should be empty now)
                LoadImportedFiles(currentSortColumn)
                ' Both refreshes run after the clear so the list and counters reflect the
                ' now-empty store.
                UpdateStatistics()
                
                ' Clear device info
                cboDeviceSelect.Items.Clear()
                ' After the items are cleared, nothing is selected. If SelectedIndexChanged fires
                ' at this point, its handler sees no SelectedItem and does nothing.
                cboDeviceSelect.SelectedIndex = -1
                lblSerialNumber.Text = "No device selected"
                lblFirmwareVersion.Text = "Unknown"
                ' Clearing the serial keeps it consistent with the "No device selected" label text
                ' above.
                currentDeviceSerialNumber = Nothing
                
                MessageBox.Show("Database cleared successfully!", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show($"Error clearing database: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' The Finally block restores the controls on both success and error. It returns
                ' the bar to Blocks style with value 0 after the marquee.
                btnView.Enabled = True
                lblStatus.Text = "Ready"
                progressBar.Style = ProgressBarStyle.Blocks
                progressBar.Value = 0
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the same trial and licence check as the clear command, run before the confirmation
    ''' dialog.
    ''' </summary>
    Private Sub btnCleanData_Click(sender As Object, e As EventArgs) Handles CleanDataToolStripMenuItem.Click
        ' Check trial status FIRST before showing confirmation dialog
        If TrialManager.IsTrialExpired() AndAlso Not New LicenseStorage().IsLicensed() Then
            ShowTrialExpiredMessage("clean data")
            Return
        End If
        
        ' Show confirmation dialog
        Dim result As DialogResult = MessageBox.Show(
            "This will remove all data points with null GPS coordinates (LAT/LONG = 0.0000X) or zero altitude (ALT = 0), and remove any files that end up with 0 data lines. This action cannot be undone. Continue?",
            "Confirm Clean Data",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning
        )
        
        If result = DialogResult.Yes Then
            Try
                lblStatus.Text = "Cleaning data..."
                progressBar.Style = ProgressBarStyle.Marquee
                ' DoEvents processes pending messages so the label and marquee repaint before the
                ' blocking call. It also processes queued user input, so other handlers can run at
                ' this point.
                Application.DoEvents() ' Update UI
                
                ' Clean invalid data
                Dim cleanResults As (DataPointsRemoved As Integer, FilesRemoved As Integer) = dbHelper.CleanInvalidData()
                
                ' Refresh the file list
                LoadImportedFiles(currentSortColumn)
                UpdateStatistics()
                
                ' Unlike the clear command there is no Finally block here. The bar and status are
                ' reset on this path and again in the Catch block, before each message box is
                ' shown.
                progressBar.Style = ProgressBarStyle.Blocks
                lblStatus.Text = "Ready"
                
                ' Show results
                Dim resultMessage As String =
                "Data cleaning completed." & vbCrLf & vbCrLf &
                $"Removed {cleanResults.DataPointsRemoved:N0} invalid data points." & vbCrLf &
                $"Removed {cleanResults.FilesRemoved:N0} files with 0 data lines."
                ' The counts come from the tuple returned by CleanInvalidData and are formatted
                ' with thousands separators, such as 12,345.
                MessageBox.Show(resultMessage, "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                progressBar.Style = ProgressBarStyle.Blocks
                lblStatus.Text = "Ready"
                MessageBox.Show($"Error cleaning data: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Maps the clicked column index to the column name passed to LoadImportedFiles. For example,
    ''' clicking column 4 loads the list sorted by "DataLines", while column 1 and any unknown index
    ''' use "StartDateTime".
    ''' </summary>
    Private Sub lstLogFiles_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lstLogFiles.ColumnClick
        Dim columnName As String
        Select Case e.Column
            Case 0 ' Start DateTime
                columnName = "StartDateTime"
            Case 1 ' End DateTime
                columnName = "StartDateTime" ' Sort by start datetime for now
            Case 2 ' File Name
                columnName = "FileName"
            Case 3 ' Firmware Version
                columnName = "FirmwareVersion"
            Case 4 ' Data Lines
                columnName = "DataLines"
            Case Else
                columnName = "StartDateTime"
        End Select
        
        LoadImportedFiles(columnName)
    End Sub
    
    Private Sub FeetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FeetToolStripMenuItem.Click
        ' The setting is saved at once, so the choice persists. The string must match the "Feet"
        ' checks in ConvertAltitude and LoadAltitudeSettings.
        My.Settings.Altitude = "Feet"
        My.Settings.Save()
        FeetToolStripMenuItem.Checked = True
        MetersToolStripMenuItem.Checked = False
    End Sub
    
    Private Sub MetersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MetersToolStripMenuItem.Click
        My.Settings.Altitude = "Meters"
        My.Settings.Save()
        FeetToolStripMenuItem.Checked = False
        MetersToolStripMenuItem.Checked = True
        ' Only this altitude handler reloads the file list, and it keeps the current sort column
        ' when it does.
        LoadImportedFiles(currentSortColumn)
    End Sub
    
    ''' <summary>
    ''' Reads the stored altitude unit into the two menu checks. An empty value is replaced with
    ''' "Feet" and saved, so this should run before any conversion if feet is meant to be the
    ''' default, because ConvertAltitude treats an empty value as meters. A value that is neither
    ''' "Feet" nor "Meters" leaves both menu items unchecked. On an exception, the Catch block
    ''' checks Feet without writing to settings.
    ''' </summary>
    Public Sub LoadAltitudeSettings()
        Try
            Dim currentAltitude As String = My.Settings.Altitude
            If String.IsNullOrEmpty(currentAltitude) Then
                currentAltitude = "Feet"
                My.Settings.Altitude = currentAltitude
                My.Settings.Save()
            End If
            FeetToolStripMenuItem.Checked = (currentAltitude = "Feet")
            MetersToolStripMenuItem.Checked = (currentAltitude = "Meters")
        Catch ex As Exception
            FeetToolStripMenuItem.Checked = True
            MetersToolStripMenuItem.Checked = False
        End Try
    End Sub
    
    ''' <summary>
    ''' Uses the same pattern as the altitude loader. Its "Celsius" default agrees with
    ''' ConvertTemperature, which treats anything other than "Fahrenheit" as Celsius.
    ''' </summary>
    Public Sub LoadTemperatureSettings()
        Try
            Dim currentTemperature As String = My.Settings.Temperature
            If String.IsNullOrEmpty(currentTemperature) Then
                currentTemperature = "Celsius"
                My.Settings.Temperature = currentTemperature
                My.Settings.Save()
            End If
            CelsiusToolStripMenuItem.Checked = (currentTemperature = "Celsius")
            FahrenheitToolStripMenuItem.Checked = (currentTemperature = "Fahrenheit")
        Catch ex As Exception
            CelsiusToolStripMenuItem.Checked = True
            FahrenheitToolStripMenuItem.Checked = False
        End Try
    End Sub
    
    ''' <summary>
    ''' An empty map-view setting is stored as "Internal". An unrecognised value leaves both menu
    ''' items unchecked.
    ''' </summary>
    Public Sub LoadMapViewSettings()
        Try
            Dim currentMapView As String = My.Settings.MapView
            If String.IsNullOrEmpty(currentMapView) Then
                currentMapView = "Internal"
                My.Settings.MapView = currentMapView
                My.Settings.Save()
            End If
            InternalMapMenuItem.Checked = (currentMapView = "Internal")
            GoogleEarthProMenuItem.Checked = (currentMapView = "Google Earth Pro")
        Catch ex As Exception
            InternalMapMenuItem.Checked = True
            GoogleEarthProMenuItem.Checked = False
        End Try
    End Sub
    
    ''' <summary>
    ''' An empty speed unit is stored as "Km/h" before the menu checks are refreshed. The Catch
    ''' block forces Km/h to be checked.
    ''' </summary>
    Public Sub LoadSpeedUnitSettings()
        Try
            Dim currentSpeedUnit As String = My.Settings.SpeedUnit
            If String.IsNullOrEmpty(currentSpeedUnit) Then
                currentSpeedUnit = "Km/h"
                My.Settings.SpeedUnit = currentSpeedUnit
                My.Settings.Save()
            End If
            UpdateSpeedUnitMenuChecks()
        Catch ex As Exception
            KmHMenuItem.Checked = True
            MilesHMenuItem.Checked = False
            KnotsMenuItem.Checked = False
        End Try
    End Sub
    
    ''' <summary>
    ''' Saves "Celsius" and sets the two checks directly, without reloading the file list.
    ''' </summary>
    Private Sub CelsiusToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CelsiusToolStripMenuItem.Click
        My.Settings.Temperature = "Celsius"
        My.Settings.Save()
        CelsiusToolStripMenuItem.Checked = True
        FahrenheitToolStripMenuItem.Checked = False
    End Sub
    
    ''' <summary>
    ''' Saves "Fahrenheit", which ConvertTemperature and GetTemperatureUnit test for, and sets the
    ''' two checks directly.
    ''' </summary>
    Private Sub FahrenheitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FahrenheitToolStripMenuItem.Click
        My.Settings.Temperature = "Fahrenheit"
        My.Settings.Save()
        CelsiusToolStripMenuItem.Checked = False
        FahrenheitToolStripMenuItem.Checked = True
    End Sub
    
    Private Sub InternalMapMenuItem_Click(sender As Object, e As EventArgs) Handles InternalMapMenuItem.Click
        My.Settings.MapView = "Internal"
        My.Settings.Save()
        ' Refreshes the checks by reading the setting back instead of setting them by hand.
        UpdateMapViewMenuChecks()
    End Sub
    
    Private Sub GoogleEarthProMenuItem_Click(sender As Object, e As EventArgs) Handles GoogleEarthProMenuItem.Click
        My.Settings.MapView = "Google Earth Pro"
        My.Settings.Save()
        ' The value "Google Earth Pro" must match the comparison in UpdateMapViewMenuChecks
        ' exactly.
        UpdateMapViewMenuChecks()
    End Sub
    
    
    ''' <summary>
    ''' Derives both check marks from the stored string, so at most one is checked, and an unknown
    ''' value leaves neither checked.
    ''' </summary>
    Public Sub UpdateMapViewMenuChecks()
        Dim currentMapView As String = My.Settings.MapView
        InternalMapMenuItem.Checked = (currentMapView = "Internal")
        GoogleEarthProMenuItem.Checked = (currentMapView = "Google Earth Pro")
    End Sub
    
    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim aboutForm As New AboutForm()
        ' ShowDialog opens the form modally and blocks this handler until the form is closed.
        aboutForm.ShowDialog()
    End Sub
    
    Private Sub ViewHelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ViewHelpToolStripMenuItem.Click
        Try
            ' Looks for Help.html next to the executable. UseShellExecute must be True so the file
            ' opens in its associated application instead of being started as a program.
            Dim helpFile As String = System.IO.Path.Combine(Application.StartupPath, "Help.html")
            If System.IO.File.Exists(helpFile) Then
                System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(helpFile) With {.UseShellExecute = True})
            Else
                MessageBox.Show("Help file not found.", "Help", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to open help file: " & ex.Message, "Help Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    
    Private Sub HelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HelpToolStripMenuItem.Click
    End Sub
    
    ''' <summary>
    ''' Continuous is the only style for which the value is written. The value is first clamped to
    ''' the bar's range, so with a range of 0 to 100, an input of 150 becomes 100 and -5 becomes 0.
    ''' Any exception is swallowed.
    ''' </summary>
    Private Sub SafeSetProgressBarValue(value As Integer)
        ' Only sets values when progress bar is in Continuous mode
        Try
            If progressBar.Style = ProgressBarStyle.Continuous Then
                Dim clampedValue As Integer = Math.Max(progressBar.Minimum, Math.Min(value, progressBar.Maximum))
                progressBar.Value = clampedValue
            End If
        Catch ex As Exception
            ' Ignore any errors in progress bar updates to prevent crashes
        End Try
    End Sub
    
    
    ''' <summary>
    ''' Does nothing when no item is selected, which covers the moment the device list is cleared.
    ''' </summary>
    Private Sub cboDeviceSelect_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDeviceSelect.SelectedIndexChanged
        Try
            If cboDeviceSelect.SelectedItem IsNot Nothing Then
                ' If the item is not a DeviceInfo, CType throws, and the Catch block reports the
                ' exception as a device-switch error.
                Dim selectedDevice As DeviceInfo = CType(cboDeviceSelect.SelectedItem, DeviceInfo)
                
                ' The serial is assigned and saved before the display and list refresh calls
                ' below, so they run with the new device already recorded as selected.
                currentDeviceSerialNumber = selectedDevice.SerialNumber
                ' Save as last selected device
                My.Settings.LastSelectedSerialNumber = currentDeviceSerialNumber
                My.Settings.Save()
                
                ' Debug: Check what files this device has
                DebugDeviceFiles(selectedDevice.SerialNumber)
                
                UpdateDeviceDisplay()
                
                ' Reload files for the newly selected device
                LoadImportedFiles(currentSortColumn)
                UpdateStatistics()
                
            End If
        Catch ex As Exception
            MessageBox.Show($"Error switching device: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    

End Class
