' Backs the main window's device selector, license and trial gating, list column sizing,
' speed-unit menu and flight summary report. The shared field currentDeviceSerialNumber holds the
' chosen device. UpdateDeviceListAndSelectMostRecent and UpdateDeviceDisplay set it, from the most
' recent import, the saved setting or the first device, and then sync the labels and the combo
' box. GenerateSummaryReport and the list reload read that field. LoadDeviceComboBox must fill the
' combo before any selection loop runs, because those loops search its items. UpdateLicenseStatus
' turns the same six controls on or off depending on the license and trial state.
Imports System.Data.SQLite
Imports MediaDevices
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO
Imports System.Threading

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Debug function to test database connectivity and device file fetching
    ''' </summary>
    ''' <param name="deviceSerialNumber">Device serial number to test</param>
    Private Sub DebugDeviceFiles(deviceSerialNumber As String)
        ' Output goes only to the console, and any exception from the database helper is caught
        ' and printed, so calling this never interrupts the caller.
        Try
            Console.WriteLine($"=== Debug: Device {deviceSerialNumber} ===")

            ' Test GetAllImportedFiles for specific device
            Dim deviceFiles = dbHelper.GetAllImportedFiles("StartDateTime", deviceSerialNumber)
            ' The first query passes the serial number to get one device's files; the second
            ' passes Nothing, and its count is printed as the database total.
            Console.WriteLine($"Files found for device {deviceSerialNumber}: {deviceFiles.Count}")

            For Each logFile In deviceFiles
                Console.WriteLine($"  - {logFile.FileName} (SN: {logFile.SerialNumber}, FW: {logFile.FirmwareVersion})")
            Next

            ' Test all files
            Dim allFiles = dbHelper.GetAllImportedFiles("StartDateTime", Nothing)
            Console.WriteLine($"Total files in database: {allFiles.Count}")

            ' Group by serial number to see available devices
            Dim deviceGroups = allFiles.GroupBy(Function(f) f.SerialNumber).ToList()
            ' Each distinct SerialNumber forms one group, so files with serials A, A, B print two
            ' groups: A with 2 files and B with 1.
            Console.WriteLine($"Device groups found: {deviceGroups.Count}")

            For Each group In deviceGroups
                Console.WriteLine($"  Device {group.Key}: {group.Count()} files")
            Next

            Console.WriteLine("=== End Debug ===")

        Catch ex As Exception
            Console.WriteLine($"Debug error: {ex.Message}")
        End Try
    End Sub

    Private Sub LoadDeviceComboBox()
        Try
            ' Clearing first keeps repeated calls from duplicating entries; on error a message box
            ' appears and the combo may be left empty.
            cboDeviceSelect.Items.Clear()

            ' Get devices from the database
            Dim devices = dbHelper.GetAvailableDevices()
            ' Items are DeviceInfo objects, not strings; the selection loops below cast every item
            ' back to DeviceInfo, so any other item type would make those casts throw.
            For Each device In devices
                cboDeviceSelect.Items.Add(device)
            Next

            ' Set display member for the device entries
            cboDeviceSelect.DisplayMember = "DisplayText"

        Catch ex As Exception
            MessageBox.Show($"Error loading devices: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub UpdateDeviceListAndSelectMostRecent()
        Try
            ' Store the current serial number before updating
            Dim currentSerialNumber = currentDeviceSerialNumber

            ' Reload device list
            LoadDeviceComboBox()

            ' Get the most recently imported device
            Dim mostRecentDevice = dbHelper.GetMostRecentlyImportedDevice()

            ' The most recently imported device overrides whatever the user had selected; if the
            ' database reports none, the earlier serial is kept and only the labels are refreshed.
            If Not String.IsNullOrEmpty(mostRecentDevice) Then
                ' Set the current device to the most recent
                currentDeviceSerialNumber = mostRecentDevice

                ' Update the combobox selection
                For i = 0 To cboDeviceSelect.Items.Count - 1
                    ' When no item matches the serial, SelectedIndex is left unchanged.
                    Dim itemDevice = CType(cboDeviceSelect.Items(i), DeviceInfo)
                    If itemDevice.SerialNumber = mostRecentDevice Then
                        cboDeviceSelect.SelectedIndex = i
                        Exit For
                    End If
                Next

                ' Save the new selection
                My.Settings.LastSelectedSerialNumber = currentDeviceSerialNumber
                ' Saving the serial lets UpdateDeviceDisplay restore this device on a later start,
                ' when currentDeviceSerialNumber is still empty.
                My.Settings.Save()

                ' Update device display
                UpdateDeviceDisplay()

                ' Update the file list to show files for the most recent device
                LoadImportedFiles(currentSortColumn)
                ' currentDeviceSerialNumber is set above before these reloads run, so the file
                ' list and statistics see the new device.
                UpdateStatistics()
            Else
                ' No devices found, keep current selection
                If Not String.IsNullOrEmpty(currentSerialNumber) Then
                    currentDeviceSerialNumber = currentSerialNumber
                    UpdateDeviceDisplay()
                End If
            End If
        Catch ex As Exception
            MessageBox.Show($"Error updating device list: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the device in this order: the serial already set, then the saved setting, then the
    ''' first device in the database. For example, if the saved serial is X, X is not in the
    ''' database and the devices are A and B, the current device becomes A.
    ''' </summary>
    Private Sub UpdateDeviceDisplay()
        Try
            ' Use the current device if it's already set, otherwise try to get from settings
            If String.IsNullOrEmpty(currentDeviceSerialNumber) Then
                Dim savedSerialNumber = My.Settings.LastSelectedSerialNumber

                ' Only use the saved device if it actually exists in our database
                If Not String.IsNullOrEmpty(savedSerialNumber) AndAlso dbHelper.GetAvailableDevices().FirstOrDefault(Function(d) d.SerialNumber = savedSerialNumber) IsNot Nothing Then
                    currentDeviceSerialNumber = savedSerialNumber
                End If

                ' If still no device, try to get the first available device
                If String.IsNullOrEmpty(currentDeviceSerialNumber) Then
                    Dim devices = dbHelper.GetAvailableDevices()
                    If devices.Count > 0 Then
                        currentDeviceSerialNumber = devices.First().SerialNumber
                    End If
                End If
            End If


            If Not String.IsNullOrEmpty(currentDeviceSerialNumber) Then
                ' Get device info from the database
                Dim allDevices = dbHelper.GetAvailableDevices()
                Dim currentDevice = allDevices.FirstOrDefault(Function(d) d.SerialNumber = currentDeviceSerialNumber)

                ' If the chosen serial is not among the devices, the labels say so and the combo
                ' selection is cleared, but currentDeviceSerialNumber itself is kept.
                If currentDevice IsNot Nothing Then
                    lblSerialNumber.Text = currentDevice.SerialNumber
                    lblFirmwareVersion.Text = currentDevice.FirmwareVersion

                    ' Update the combobox selection to match the current device
                    For i As Integer = 0 To cboDeviceSelect.Items.Count - 1
                        Dim comboDeviceInfo = CType(cboDeviceSelect.Items(i), DeviceInfo)
                        If comboDeviceInfo.SerialNumber = currentDeviceSerialNumber Then
                            cboDeviceSelect.SelectedIndex = i
                            Exit For
                        End If
                    Next

                Else
                    lblSerialNumber.Text = "Device not found"
                    lblFirmwareVersion.Text = "Unknown"
                    cboDeviceSelect.SelectedIndex = -1
                End If
            Else
                lblSerialNumber.Text = "No device selected"
                lblFirmwareVersion.Text = "Unknown"
                cboDeviceSelect.SelectedIndex = -1

            End If
        Catch ex As Exception
            ' Any failure, including a database error, resets the labels and clears the combo
            ' selection without showing a message.
            lblSerialNumber.Text = "Error loading device"
            lblFirmwareVersion.Text = "Unknown"
            cboDeviceSelect.SelectedIndex = -1

        End Try
    End Sub

    Private Sub ShowRegistrationDialog()
        Dim regForm As New RegistrationForm()
        Dim result = regForm.ShowDialog()

        ' Only an OK result refreshes the window; after a cancel the controls keep their current
        ' state.
        If result = DialogResult.OK Then
            ' Registration successful, update UI
            UpdateLicenseStatus()
            ' Refresh the file list to show all files
            LoadImportedFiles(currentSortColumn)
            UpdateStatistics()
        End If
    End Sub

    Private Sub UpdateLicenseStatus()
        Dim storage As New LicenseStorage()

        ' Both branches set all six gated controls one way or the other, so calling this again at
        ' any time brings the controls in line with the current license and trial state.
        If storage.IsLicensed() Then
            Me.Text = "SelneTo - Licensed"

            ' Enable all features
            EnableAllControls()
        Else
            Dim trialStatus = TrialManager.GetTrialStatusText()
            Me.Text = $"SelneTo - {trialStatus}"


            ' Disable trial-restricted features
            If TrialManager.IsTrialExpired() Then
                DisableTrialExpiredControls()
            Else
                EnableAllControls()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Touches exactly the six items that EnableAllControls turns back on; keep the two lists in
    ''' step, or a control added to only one would stay in the wrong state after a license change.
    ''' </summary>
    Private Sub DisableTrialExpiredControls()
        ' Disable backup
        BackupDBI3ToolStripMenuItem.Enabled = False

        ' Disable file import
        Button1.Enabled = False

        ' Disable data viewing
        btnView.Enabled = False

        ' Disable file management
        ClearToolStripMenuItem.Enabled = False
        RefreshToolStripMenuItem.Enabled = False

        ' Disable data cleaning
        CleanDataToolStripMenuItem.Enabled = False
    End Sub

    Private Sub EnableAllControls()
        ' Enable all features
        BackupDBI3ToolStripMenuItem.Enabled = True
        Button1.Enabled = True
        btnView.Enabled = True
        ClearToolStripMenuItem.Enabled = True
        RefreshToolStripMenuItem.Enabled = True
        CleanDataToolStripMenuItem.Enabled = True
    End Sub
    Private Sub RegisterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RegisterToolStripMenuItem.Click
        ShowRegistrationDialog()
    End Sub
    ' Helper method to show trial expired message
    Private Sub ShowTrialExpiredMessage(feature As String)
        ' The feature text is inserted as given into the first sentence; the rest of the message
        ' lists what stays available.
        MessageBox.Show($"The trial period has ended. The {feature} feature is no longer available." & vbCrLf & vbCrLf &
                       "To continue using all features, please register the software." & vbCrLf & vbCrLf &
                       "You can still:" & vbCrLf &
                       "• Browse and select folders" & vbCrLf &
                       "• View imported files in the list" & vbCrLf &
                       "• Access settings and help",
                       "Trial Period Ended", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    Private Sub SetTrialExpiredToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExpiredToolStripMenuItem.Click
        Try
            ' UpdateLicenseStatus runs right after, so this window shows the disabled state at
            ' once, although the message asks for a restart.
            TrialManager.SetTrialToExpired()
            MessageBox.Show("Trial has been set to expired. Restart the application to see the effect.", "Trial Expired", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateLicenseStatus()
        Catch ex As Exception
            MessageBox.Show($"Error setting trial expired: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub SetTrialExpiredToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ExpiredToolStripMenuItem.Click
        Try
            TrialManager.SetTrialToExpired()
            MessageBox.Show("Trial has been set to expired. Restart the application to see the effect.", "Trial Expired", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateLicenseStatus()
        Catch ex As Exception
            MessageBox.Show($"Error setting trial expired: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Expired1ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Expired1ToolStripMenuItem.Click
        Try
            TrialManager.SetTrialToExpireInDays(2)
            MessageBox.Show("Trial has been set to expire in one day. Restart the application to see the effect.", "Trial Expires tomorrow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateLicenseStatus()
        Catch ex As Exception
            MessageBox.Show($"Error setting trial expired: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ResetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetToolStripMenuItem.Click
        Try
            ' After the reset, UpdateLicenseStatus re-enables the controls once TrialManager no
            ' longer reports the trial as expired.
            TrialManager.ResetTrialToCurrentDate()
            MessageBox.Show("Trial has been set to start today. Restart the application to see the effect.", "Trial Started", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateLicenseStatus()
        Catch ex As Exception
            MessageBox.Show($"Error setting trial expired: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub OpenDataFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenDataFolderToolStripMenuItem.Click
        Try
            Dim dataFolder = GetApplicationDataFolder()
            ' UseShellExecute must be True to open a folder path through the shell; without it,
            ' starting a directory path as a process fails.
            Process.Start(New ProcessStartInfo(dataFolder) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show($"Error opening data folder: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub lstLogFiles_DoubleClick(sender As Object, e As EventArgs) Handles lstLogFiles.DoubleClick
        ' Reuses the View button's handler, so a double-click and the button take the same path.
        btnView_Click(sender, e)
    End Sub


    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            ' Set column widths proportionally relative to the full width of the ListView
            Dim availableWidth As Integer = lstLogFiles.Width - 20

            If availableWidth > 0 Then
                ' Four columns get one share each and the file name gets 1.6 shares, so 4 + 1.6 =
                ' 5.6 shares fill the width. For example, a ListView 580 wide leaves 560, giving
                ' 100 per column and 160 for the file name, 560 in total.
                Dim Colwidth As Integer = CInt(availableWidth / 5.6)
                Dim fileNameColwidth As Integer = CInt(Colwidth * 1.6)

                colDate.Width = Colwidth
                colStartTime.Width = Colwidth
                colFileName.Width = fileNameColwidth
                colFirmwareVersion.Width = Colwidth
                colDataLines.Width = Colwidth

                ' The index assignments run last, so if the column order were not date, start
                ' time, file name, firmware, data lines, the file-name width would land on
                ' whichever column sits at index 2.
                lstLogFiles.Columns(0).Width = Colwidth
                lstLogFiles.Columns(1).Width = Colwidth
                lstLogFiles.Columns(2).Width = fileNameColwidth
                lstLogFiles.Columns(3).Width = Colwidth
                lstLogFiles.Columns(4).Width = Colwidth

            End If

        Catch ex As Exception
            ' Prevent crashes during resize
        End Try
    End Sub

    Private Sub KmHMenuItem_Click(sender As Object, e As EventArgs) Handles KmHMenuItem.Click
        ' These strings must match ConvertSpeed and UpdateSpeedUnitMenuChecks exactly, because all
        ' three compare them as plain strings.
        My.Settings.SpeedUnit = "Km/h"
        My.Settings.Save()
        UpdateSpeedUnitMenuChecks()

        ' Update all open DataViewerForm instances
        RefreshOpenDataViewers()
    End Sub

    Private Sub MilesHMenuItem_Click(sender As Object, e As EventArgs) Handles MilesHMenuItem.Click
        My.Settings.SpeedUnit = "Miles/h"
        My.Settings.Save()
        UpdateSpeedUnitMenuChecks()

        ' Update all open DataViewerForm instances
        RefreshOpenDataViewers()
    End Sub

    Private Sub KnotsMenuItem_Click(sender As Object, e As EventArgs) Handles KnotsMenuItem.Click
        My.Settings.SpeedUnit = "Knots"
        My.Settings.Save()
        UpdateSpeedUnitMenuChecks()

        ' Update all open DataViewerForm instances
        RefreshOpenDataViewers()
    End Sub

    ''' <summary>
    ''' A stored unit that matches none of the three strings leaves every item unchecked, while
    ''' ConvertSpeed treats the same value as km/h.
    ''' </summary>
    Public Sub UpdateSpeedUnitMenuChecks()
        KmHMenuItem.Checked = (My.Settings.SpeedUnit = "Km/h")
        MilesHMenuItem.Checked = (My.Settings.SpeedUnit = "Miles/h")
        KnotsMenuItem.Checked = (My.Settings.SpeedUnit = "Knots")
    End Sub

    Private Sub RefreshOpenDataViewers()
        ' Find all open DataViewerForm instances and refresh their speed unit displays
        For Each openForm As Form In Application.OpenForms
            If TypeOf openForm Is DataViewerForm Then
                ' Every open viewer is refreshed in place, so a unit change takes effect without
                ' reopening them.
                CType(openForm, DataViewerForm).RefreshSpeedUnitDisplay()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called by a data viewer after it saved new units: the unit menu checks follow them.
    ''' </summary>
    Public Sub OnUnitSettingsChanged(sender As Object, e As EventArgs)
        LoadAltitudeSettings()
        LoadTemperatureSettings()
        LoadSpeedUnitSettings()
    End Sub


    ' Summary Report Generation Function
    Private Function GenerateSummaryReport() As SummaryReport
        ' An exception outside the per-file loop produces a report carrying only ErrorMessage;
        ' callers must check it before reading the values.
        Try
            Dim report As New SummaryReport()

            ' Get all imported files
            Dim allFiles = dbHelper.GetAllImportedFiles("StartDateTime", currentDeviceSerialNumber)

            ' A device with no files returns early with ErrorMessage set and every counter left at
            ' its default.
            If allFiles.Count = 0 Then
                report.ErrorMessage = "No log files found to generate summary report."
                Return report
            End If

            ' The maxima start at 0, so a metric records a file only when some value is above 0;
            ' if every altitude is negative, MaxAltitude stays 0 and MaxAltitudeFile is never set.
            ' MaxDescentRate starts at 0 as well and only changes when a negative rate appears.
            report.TotalLogs = allFiles.Count
            report.TotalHours = 0
            report.MaxAltitude = 0
            report.MaxRateOfClimb = 0
            report.MaxDescentRate = 0
            report.MaxSpeedOverGround = 0
            report.MaxTopT = 0
            report.MaxFlightDuration = 0

            ' Process each file
            For Each logFile In allFiles
                Try
                    ' Get the log file ID
                    Dim logFileId = dbHelper.GetLogFileId(logFile.FilePath)
                    If Not logFileId.HasValue Then
                        Continue For
                    End If

                    ' Get all data for this file
                    Dim logData = dbHelper.GetLogData(logFileId.Value)
                    If logData Is Nothing OrElse logData.Count = 0 Then
                        Continue For
                    End If

                    ' Calculate flight duration
                    Dim startTime = logData.First().Timestamp
                    ' Duration is the last point's timestamp minus the first as returned, so it
                    ' spans the flight only if GetLogData returns the points in time order. For
                    ' example, 10:00 to 11:30 gives 1.5 hours.
                    Dim endTime = logData.Last().Timestamp
                    Dim flightDuration = (endTime - startTime).TotalHours

                    ' Add to total hours
                    report.TotalHours += flightDuration

                    ' Check for maximum flight duration
                    If flightDuration > report.MaxFlightDuration Then
                        report.MaxFlightDuration = flightDuration
                        report.MaxFlightDurationFile = logFile
                    End If

                    ' Check for maximum altitude
                    Dim maxAlt = logData.Where(Function(p) p.Altitude.HasValue).Select(Function(p) p.Altitude.Value).DefaultIfEmpty().Max()
                    If maxAlt > report.MaxAltitude Then
                        report.MaxAltitude = maxAlt
                        report.MaxAltitudeFile = logFile
                    End If

                    ' Check for maximum rate of climb
                    Dim maxROC = logData.Where(Function(p) p.RateOfClimb.HasValue).Select(Function(p) p.RateOfClimb.Value).DefaultIfEmpty().Max()
                    If maxROC > report.MaxRateOfClimb Then
                        report.MaxRateOfClimb = maxROC
                        report.MaxRateOfClimbFile = logFile
                    End If

                    ' Check for maximum descent rate (most negative value)
                    Dim maxDescent = logData.Where(Function(p) p.RateOfClimb.HasValue).Select(Function(p) p.RateOfClimb.Value).DefaultIfEmpty().Min()
                    If maxDescent < report.MaxDescentRate Then
                        report.MaxDescentRate = maxDescent
                        report.MaxDescentRateFile = logFile
                    End If

                    ' Check for maximum speed over ground
                    Dim maxSpeed = logData.Where(Function(p) p.SpeedOverGround.HasValue).Select(Function(p) p.SpeedOverGround.Value).DefaultIfEmpty().Max()
                    If maxSpeed > report.MaxSpeedOverGround Then
                        report.MaxSpeedOverGround = maxSpeed
                        report.MaxSpeedOverGroundFile = logFile
                    End If

                    ' Check for maximum top temperature
                    Dim maxTopT = logData.Where(Function(p) p.TopT.HasValue).Select(Function(p) p.TopT.Value).DefaultIfEmpty().Max()
                    If maxTopT > report.MaxTopT Then
                        report.MaxTopT = maxTopT
                        report.MaxTopTFile = logFile
                    End If

                Catch ex As Exception
                    ' Skip files that cause errors during processing
                    Continue For
                End Try
            Next

            ' Convert units if necessary
            report.MaxAltitude = ConvertAltitude(report.MaxAltitude)
            ' Units are converted once, after all files are read. Until here the maxima stay in
            ' the units ConvertSpeed and ConvertROC take as input (knots and m/s), and TotalHours
            ' and MaxFlightDuration are never converted.
            report.MaxRateOfClimb = ConvertROC(report.MaxRateOfClimb)
            report.MaxDescentRate = ConvertROC(report.MaxDescentRate)
            report.MaxSpeedOverGround = ConvertSpeed(report.MaxSpeedOverGround)
            report.MaxTopT = ConvertTemperature(report.MaxTopT)

            Return report

        Catch ex As Exception
            Dim report As New SummaryReport()
            report.ErrorMessage = $"Error generating summary report: {ex.Message}"
            Return report
        End Try
    End Function

    ' Conversion functions
    Private Function ConvertSpeed(knots As Double) As Double
        ' Converts a knots value into the unit chosen on the speed menu. For example, 10 knots
        ' gives 18.52 km/h or 11.5078 mph.
        Select Case My.Settings.SpeedUnit
            Case "Km/h"
                Return knots * 1.852  ' Convert knots to km/h
            Case "Miles/h"
                Return knots * 1.15078  ' Convert knots to mph
            Case "Knots"
                Return knots
            Case Else
                ' An empty or unknown setting is treated the same as "Km/h".
                Return knots * 1.852  ' Default to km/h
        End Select
    End Function

    Private Function ConvertROC(metersPerSecond As Double) As Double
        If My.Settings.Altitude = "Feet" Then
            ' Rate of climb follows the Altitude setting rather than a setting of its own. For
            ' example, 2 m/s becomes 2 × 3.28084 × 60 ≈ 393.7 ft/min.
            Return metersPerSecond * 3.28084 * 60  ' Convert m/s to ft/min
        Else
            Return metersPerSecond  ' Already in m/s
        End If
    End Function

    ''' <summary>
    ''' Uses the same test as ConvertROC, so a converted value and its label always agree.
    ''' </summary>
    Private Function GetROCUnit() As String
        If My.Settings.Altitude = "Feet" Then
            Return "ft/min"
        Else
            Return "m/s"
        End If
    End Function

    Public Sub LocateAndHighlightLogFile(logFileId As Integer, fileName As String)
        Try
            ' Clear any existing selection
            lstLogFiles.SelectedItems.Clear()

            ' Find the item with the matching log file ID
            For Each item As ListViewItem In lstLogFiles.Items
                ' Rows are matched by the log file ID held as text in the subitem at index 5; rows
                ' with five or fewer subitems are skipped, and fileName is used only in the
                ' messages.
                If item.SubItems.Count > 5 AndAlso item.SubItems(5).Text = logFileId.ToString() Then
                    ' Select and highlight the item
                    item.Selected = True
                    item.Focused = True
                    item.EnsureVisible()

                    ' Update status message
                    lblStatus.Text = $"Located file: {fileName}"

                    ' Clear the status message after a few seconds
                    Dim highlightTimer As New System.Windows.Forms.Timer()
                    ' Each successful locate creates its own one-shot timer; its handler stops and
                    ' disposes it on the first tick, three seconds later. That tick clears
                    ' lblStatus even if another message was written in the meantime.
                    highlightTimer.Interval = 3000 ' 3 seconds
                    AddHandler highlightTimer.Tick, Sub()
                                                        lblStatus.Text = ""
                                                        highlightTimer.Stop()
                                                        highlightTimer.Dispose()
                                                    End Sub
                    highlightTimer.Start()

                    ' Returning here means only the first matching row is selected and the
                    ' not-found message is skipped.
                    Return
                End If
            Next

            ' If we didn't find the file, show a message
            MessageBox.Show($"Could not locate file '{fileName}' in the main window.",
                           "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Catch ex As Exception
            MessageBox.Show($"Error locating file in main window: {ex.Message}",
                           "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Every read rebuilds the report from the database, so a caller that needs consistent values
    ''' should read the property once and keep the result.
    ''' </summary>
    Friend ReadOnly Property CurrentSummaryReport As SummaryReport
        Get
            Return GenerateSummaryReport()
        End Get
    End Property

End Class
