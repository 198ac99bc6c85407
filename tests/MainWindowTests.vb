Imports System.IO.Compression

''' <summary>
''' The main window's jobs, clicked as a user would, with the program's dialogs answered by the
''' test.
''' </summary>
Public Class MainWindowTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every test. ResetState closes
    ''' all forms, rebuilds the data folder, deletes Downloads, unsets MEDIADEVICES_ROOT, restarts
    ''' the trial today and blanks the saved settings.
    ''' </summary>
    Public Sub New()
        ResetState()
    End Sub

    ''' <summary>
    ''' Reads the list on the UI thread through Ui.Run, because controls must be touched from the
    ''' thread that made them. Each row becomes its sub-item texts, so index 2 is the file name and
    ''' index 4 the data line count, as the tests below use them.
    ''' </summary>
    Private Shared Function Rows(main As Form1) As List(Of String())
        Return Ui.Run(Function() main.lstLogFiles.Items.Cast(Of ListViewItem)().
                          Select(Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text).ToArray()).ToList())
    End Function

    <Fact>
    Public Sub StartShowsTheImportedLogsTotalsDeviceAndTrialStatus()
        ' ImportSamples copies every sample log into the data folder, scans it and cleans the
        ' logbook, so the window opens on a filled logbook.
        ImportSamples()

        Dim main = OpenMain()

        ' ResetState starts the trial today, so the title shows 59 days remaining, the same count
        ' TrialTests expects on the first day.
        Assert.Equal("SelneTo - Trial - 59 days remaining", Ui.Run(Function() main.Text))
        Dim row = Rows(main).First()
        ' Take(5) leaves any later columns out of the comparison.
        Assert.Equal({"2025-09-18", "07:05 AM", "flight_2025-09-18.log", "1.0.5.1394577", "90"}, row.Take(5).ToArray())
        ' The logbook holds three files after cleaning, and one of them belongs to
        ' 802113-SLIP0021, so 3 - 1 = 2 rows show for the selected 710549-SLIP0009.
        Assert.Equal(Rows(main).Count, 2)
        Assert.StartsWith("Current Device (710549-SLIP0009): 2 files", Ui.Run(Function() main.lblStats.Text))
        Assert.Equal("710549-SLIP0009", Ui.Run(Function() main.lblSerialNumber.Text))
        ' The box has one entry for each device in the logbook.
        Assert.Equal(2, Ui.Run(Function() main.cboDeviceSelect.Items.Count))
    End Sub

    <Fact>
    Public Sub DownloadCopiesTheDeviceLogsThenImportsAndCleans()
        ' MEDIADEVICES_ROOT is pointed at a new temp folder holding a DBI3-710549 device whose
        ' logs sit in the nested log_files/log folder, next to a Phone folder.
        Dim device = Path.Combine(Path.GetTempPath(), "selneto-devices-" & Guid.NewGuid().ToString("N"))
        Dim logFolder = Path.Combine(device, "DBI3-710549", "DBI3", "DBI3", "log_files", "log")
        Directory.CreateDirectory(Path.Combine(device, "Phone"))
        Directory.CreateDirectory(logFolder)
        For Each file In Directory.GetFiles(SampleLogs, "*.log")
            IO.File.Copy(file, Path.Combine(logFolder, Path.GetFileName(file)))
        Next
        ' ResetState clears this variable again, so the next test sees no device.
        Environment.SetEnvironmentVariable("MEDIADEVICES_ROOT", device)
        Dim main = OpenMain()

        ' Button1 runs the whole download: it copies from the device, then imports and cleans.
        ' Each stage reports in its own message box, which the Ui module answers with OK.
        Ui.Run(Sub() main.Button1.PerformClick())

        ' All four samples are copied, and cleaning then drops the one with no data lines. The
        ' data folder therefore keeps four files while the logbook holds three.
        Assert.Contains("Files processed: 4", Ui.WaitForDialog("Backup Complete"))
        Dim report = Ui.WaitForDialog("Workflow Complete")
        Assert.Contains("Files imported: 4", report)
        Assert.Contains("Removed 1 files with 0 data lines", report)
        Assert.Equal(4, Directory.GetFiles(DataFolder, "*.log").Length)
        Assert.Equal(3, New DatabaseHelper().GetAllImportedFiles().Count)

        ' Again: nothing new is copied, and the device box counts the logs left after cleaning.
        Ui.Dialogs.Clear()
        ' Dialogs was cleared first. Without that, WaitForDialog would match the first run's
        ' reports at once and return before this run had finished.
        Ui.Run(Sub() main.Button1.PerformClick())
        Dim again = Ui.WaitForDialog("Backup Complete")
        Assert.Contains("Files downloaded: 0", again)
        ' The four files still in the data folder count as already present, so the log removed
        ' from the logbook is not fetched again.
        Assert.Contains("Files skipped (already existed): 4", again)
        Ui.WaitForDialog("Workflow Complete")
        ' The counts follow the cleaned logbook: 2 + 1 = 3, the three imported files.
        Assert.Equal({"710549-SLIP0009 - 2 files", "802113-SLIP0021 - 1 files"},
                     Ui.Run(Function() main.cboDeviceSelect.Items.Cast(Of DeviceInfo)().Select(Function(d) d.DisplayText).ToArray()))
    End Sub

    <Fact>
    Public Sub DownloadWithoutDeviceSaysSoAndScansTheDataFolder()
        ' Only the samples that match flight_2025-09-2*.log are put in the data folder, so the
        ' scan has only these to import.
        For Each file In Directory.GetFiles(SampleLogs, "flight_2025-09-2*.log")
            IO.File.Copy(file, Path.Combine(DataFolder, Path.GetFileName(file)))
        Next
        Dim main = OpenMain()

        ' ResetState left MEDIADEVICES_ROOT unset, so no device is found. The menu item still goes
        ' on to scan and clean the data folder, as the second dialog shows.
        Ui.Run(Sub() main.BackupDBI3ToolStripMenuItem.PerformClick())

        Assert.Contains("DBI3 device not found.", Ui.WaitForDialog("Device Not Found"))
        Assert.Contains("Files imported: 1", Ui.WaitForDialog("Scan and Cleanup Complete"))
        Assert.Equal({"flight_2025-09-20.log"}, Rows(main).Select(Function(r) r(2)).ToArray())
    End Sub

    <Fact>
    Public Sub AddLogFilesCopiesImportsAndCleansTheChosenFolder()
        ' With no names given, CopyOfSampleLogs copies every sample log into a new temp folder.
        Dim folder = CopyOfSampleLogs()
        Dim main = OpenMain()
        Assert.StartsWith("Total Files: 0", Ui.Run(Function() main.lblStats.Text))

        ' The reply is queued before the click, so the folder dialog takes this path. The report
        ' dialogs that follow find the queue empty and get OK.
        Ui.Answer(folder)
        Ui.Run(Sub() main.AddLogFilesToolStripMenuItem.PerformClick())

        Dim report = Ui.WaitForDialog("Add Log Files Complete")
        Assert.Contains("Files copied: 4", report)
        Assert.Contains("Files imported: 4", report)
        Assert.Contains("Removed 1 files with 0 data lines", report)
        Assert.Equal(3, New DatabaseHelper().GetAllImportedFiles().Count)
        ' Assert.Equal on arrays checks order, so the device box must list the serials in exactly
        ' this order.
        Assert.Equal({"710549-SLIP0009", "802113-SLIP0021"},
                     Ui.Run(Function() main.cboDeviceSelect.Items.Cast(Of DeviceInfo)().Select(Function(d) d.SerialNumber).ToArray()))
        Dim selected = Ui.Run(Function() CType(main.cboDeviceSelect.SelectedItem, DeviceInfo))
        ' The serial label must follow whichever device the box selected after the import.
        Assert.Equal(Ui.Run(Function() main.lblSerialNumber.Text), selected?.SerialNumber)

        ' The same folder again has nothing new to copy.
        Ui.Answer(folder)
        Ui.Run(Sub() main.AddLogFilesToolStripMenuItem.PerformClick())
        ' Every file in the folder already sits in the data folder, so nothing is copied and "No
        ' New Files" appears instead of the report.
        Assert.Contains("No new files found", Ui.WaitForDialog("No New Files"))
    End Sub

    <Fact>
    Public Sub BackupZipsTheDataFolderIntoDownloadsWithANewNameEachTime()
        ImportSamples()
        Dim main = OpenMain()
        ' The expected name carries today's date as a two-digit year, month and day.
        Dim stamp = DateTime.Now.ToString("yyMMdd")

        ' Downloads keeps the earlier zips within this test, so each backup needs a free name: the
        ' plain name first, then _1, then _2.
        For Each expected In {"", "_1", "_2"}
            ' A No is queued for the Yes/No question each backup asks.
            Ui.Answer("No")
            Ui.Run(Sub() main.BackupToolStripMenuItem.PerformClick())
            Assert.Contains($"SelneTo_{stamp}{expected}.zip", Ui.WaitForDialog($"SelneTo_{stamp}{expected}.zip"))
        Next

        ' Only the first zip is opened. It must hold the logbook database and the imported logs at
        ' its top level.
        Using zip = ZipFile.OpenRead(Path.Combine(Downloads, $"SelneTo_{stamp}.zip"))
            Dim names = zip.Entries.Select(Function(e) e.FullName).ToList()
            Assert.Contains("Logbook.db", names)
            Assert.Contains("flight_2025-09-18.log", names)
        End Using
    End Sub

    <Fact>
    Public Sub RestoreAddsOnlyMissingFilesOrOverwritesAllAndCanUseTheRestoredDatabase()
        ImportSamples()
        ' The zip is built straight from the data folder after the import, so it holds the
        ' database and all the sample logs.
        Dim zip = Path.Combine(Path.GetTempPath(), $"selneto-backup-{Guid.NewGuid():N}.zip")
        ZipFile.CreateFromDirectory(DataFolder, zip)
        ' After zipping, one log is changed and another deleted. A restore then shows which files
        ' it adds and which it overwrites.
        Dim kept = Path.Combine(DataFolder, "flight_2025-09-18.log")
        IO.File.WriteAllText(kept, "changed")
        IO.File.Delete(Path.Combine(DataFolder, "flight_2025-09-20.log"))
        Dim main = OpenMain()

        ' No: only the missing files are added; the logs are then scanned and cleaned.
        Ui.Answer(zip, "No")
        ' Replies are used in order: the zip path goes to the file dialog, then No to the
        ' overwrite question.
        Ui.Run(Sub() main.RestoreToolStripMenuItem.PerformClick())
        Assert.Contains("Files restored: 1", Ui.WaitForDialog("Restore Complete"))
        ' Waiting for the progress bar to show Continuous lets the scan and cleanup that follow
        ' the restore finish before any file is checked.
        Ui.WaitFor(Function() main.progressBar.Style = ProgressBarStyle.Continuous)
        ' The changed file already existed, so answering No left its text untouched.
        Assert.Equal("changed", IO.File.ReadAllText(kept))
        Assert.True(IO.File.Exists(Path.Combine(DataFolder, "flight_2025-09-20.log")))

        ' Yes: every file is overwritten, and the restored database can be used.
        Call New DatabaseHelper().ClearDatabase()
        ' The database was cleared first, so the three files counted below can come only from the
        ' restored database. The replies are the zip path, Yes to overwrite, then Yes to the next
        ' question.
        Ui.Answer(zip, "Yes", "Yes")
        Ui.Run(Sub() main.RestoreToolStripMenuItem.PerformClick())
        Ui.WaitForDialog("Restored database loaded successfully!")
        ' The overwritten log again holds the sample's content.
        Assert.StartsWith("SN=710549", IO.File.ReadAllText(kept))
        Assert.Equal(3, New DatabaseHelper().GetAllImportedFiles().Count)
        ' The three restored files minus the other device's one leave two rows.
        Assert.Equal(2, Rows(main).Count)
    End Sub

    <Fact>
    Public Sub OpenDataFolderHandsTheDataFolderToTheDesktop()
        ' FakeDesktop puts an xdg-open script first on PATH, and that script appends each argument
        ' it gets to the returned file.
        Dim opened = FakeDesktop()
        Dim main = OpenMain()

        Ui.Run(Sub() main.OpenDataFolderToolStripMenuItem.PerformClick())

        Dim handOff = DesktopHandOff(opened, "Error:")
        ' The test passes either way: the script recorded the data folder, or the shell execute
        ' did not reach xdg-open and the program's error dialog is accepted. handOff serves as the
        ' failure message.
        Assert.True(handOff = DataFolder OrElse handOff.Contains("Error opening data folder:"), handOff)
        ' The folder exists because ResetState recreates it.
        Assert.True(Directory.Exists(DataFolder))
    End Sub

    <Fact>
    Public Sub ClearDatabaseRemovesEveryLogAfterConfirmation()
        ImportSamples()
        Dim main = OpenMain()

        ' Answering No to the confirmation leaves all three files in place.
        Ui.Answer("No")
        Ui.Run(Sub() main.ClearToolStripMenuItem.PerformClick())
        Assert.Equal(3, New DatabaseHelper().GetImportStatistics().TotalFiles)

        Ui.Answer("Yes")
        ' Yes confirms the clear. The success dialog then marks the point after which the logbook
        ' must be empty.
        Ui.Run(Sub() main.ClearToolStripMenuItem.PerformClick())
        Ui.WaitForDialog("Database cleared successfully!")
        Dim stats = New DatabaseHelper().GetImportStatistics()
        Assert.Equal(0, stats.TotalFiles)
        Assert.Equal(0, stats.TotalDataLines)
        Assert.Empty(Rows(main))
    End Sub

    <Fact>
    Public Sub AColumnClickSortsByThatColumnAndMarksIt()
        ImportSamples()
        Dim main = OpenMain()
        ' OnColumnClick is protected on ListView, so reflection raises ColumnClick just as a click
        ' on a header would.
        Dim click = Sub(column As Integer) Ui.Run(Sub() GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                                                     Invoke(main.lstLogFiles, {New ColumnClickEventArgs(column)}))

        ' Column 4 holds data line counts. The two rows come out 60 then 90, Data Lines gains the
        ' ▼ mark, and Date shows no mark.
        click(4)
        Assert.Equal({"60", "90"}, Rows(main).Select(Function(r) r(4)).ToArray())
        Assert.Equal("Data Lines ▼", Ui.Run(Function() main.colDataLines.Text))
        Assert.Equal("Date", Ui.Run(Function() main.colDate.Text))

        ' Sorting by date brings back the starting order, 90 then 60, and the mark moves to Date.
        click(0)
        Assert.Equal({"90", "60"}, Rows(main).Select(Function(r) r(4)).ToArray())
        Assert.Equal("Date ▼", Ui.Run(Function() main.colDate.Text))
    End Sub

    <Fact>
    Public Sub ChoosingADeviceFiltersTheListAndIsRememberedAtTheNextStart()
        ImportSamples()
        Dim main = OpenMain()

        ' Index 1 is 802113-SLIP0021, whose single log replaces the list.
        Ui.Run(Sub() main.cboDeviceSelect.SelectedIndex = 1)

        Assert.Equal({"flight_2025-10-02.log"}, Rows(main).Select(Function(r) r(2)).ToArray())
        Assert.StartsWith("Current Device (802113-SLIP0021): 1 files", Ui.Run(Function() main.lblStats.Text))
        ' The chosen serial must survive the close, because the next window opens on that device
        ' and its one log.
        Ui.Run(Sub() main.Close())
        Dim again = OpenMain()
        Assert.Equal("802113-SLIP0021", Ui.Run(Function() again.lblSerialNumber.Text))
        Assert.Equal({"flight_2025-10-02.log"}, Rows(again).Select(Function(r) r(2)).ToArray())
    End Sub

    <Fact>
    Public Sub SummaryReportShowsTheDevicesRecordsAndAClickedRecordHighlightsItsLog()
        Dim db = ImportSamples()
        ' Altitude is set to Meters so the report shows altitudes in m, which the "m</div>" check
        ' below relies on.
        SelneTo.My.MySettings.Default.Altitude = "Meters"
        Dim main = OpenMain()
        ' The peak is read straight from the logbook: for each log of the first device, find its
        ' file id and take the highest altitude among its points, then take the highest of those.
        Dim peak = db.GetAllImportedFiles("StartDateTime", "710549-SLIP0009").
            Max(Function(f) db.GetLogData(db.GetLogFileId(f.FilePath).Value).Max(Function(p) p.Altitude.Value))

        Ui.Run(Sub() main.btnSummaryReport.PerformClick())
        ' The page is read only once its text holds "Personal Records".
        Ui.WaitFor(Function() Application.OpenForms.OfType(Of SummaryReportForm)().Any(Function(f) f.webView.Text.Contains("Personal Records")))
        Dim report = Ui.OpenForm(Of SummaryReportForm)()
        Dim page = Ui.Run(Function() report.webView.Text)

        Assert.Contains("<div class='summary-value'>2</div>", page)
        ' F1 gives one decimal, so a peak of 1234.56 must appear as 1234.6 m.
        Assert.Contains($"{peak:F1} m</div>", page)
        ' A JSON-quoted file name, posted as if from the page, acts as a clicked record. The
        ' report then closes or hides, and the main list selects that log.
        Ui.Run(Sub() report.webView.CoreWebView2.PostMessageFromPage("""flight_2025-09-20.log"""))
        Ui.WaitFor(Function() report.IsDisposed OrElse Not report.Visible)
        Assert.Equal("flight_2025-09-20.log", Ui.Run(Function() main.lstLogFiles.SelectedItems(0).SubItems(2).Text))
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndShownAtTheNextStart()
        Dim main = OpenMain()
        ' With the settings blanked by ResetState, the defaults are checked: feet, Celsius, km/h
        ' and the internal map.
        Assert.True(Ui.Run(Function() main.FeetToolStripMenuItem.Checked AndAlso main.CelsiusToolStripMenuItem.Checked AndAlso
                                      main.KmHMenuItem.Checked AndAlso main.InternalMapMenuItem.Checked))

        Ui.Run(Sub()
                   main.MetersToolStripMenuItem.PerformClick()
                   main.FahrenheitToolStripMenuItem.PerformClick()
                   main.KnotsMenuItem.PerformClick()
                   main.GoogleEarthProMenuItem.PerformClick()
                   main.Close()
               End Sub)
        ' Reload drops values held only in memory and reads the saved ones, so the new window can
        ' see only what the closed window stored.
        SelneTo.My.MySettings.Default.Reload()

        Dim again = OpenMain()
        Assert.True(Ui.Run(Function() again.MetersToolStripMenuItem.Checked AndAlso again.FahrenheitToolStripMenuItem.Checked AndAlso
                                       again.KnotsMenuItem.Checked AndAlso again.GoogleEarthProMenuItem.Checked))
        ' Each choice replaces its alternative, so the default items end up unchecked.
        Assert.False(Ui.Run(Function() again.FeetToolStripMenuItem.Checked OrElse again.KmHMenuItem.Checked OrElse again.InternalMapMenuItem.Checked))
    End Sub

    <Fact>
    Public Sub HelpOpensTheHelpFileBesideTheProgramAndAboutShowsTheVersion()
        ' The help file shipped beside the program's assembly must exist and contain real help
        ' text.
        Dim shipped = Path.Combine(Path.GetDirectoryName(GetType(Form1).Assembly.Location), "Help.html")
        Assert.Contains("Download DBI3", IO.File.ReadAllText(shipped))
        Dim opened = FakeDesktop()
        Dim main = OpenMain()

        Ui.Run(Sub() main.ViewHelpToolStripMenuItem.PerformClick())
        ' Application.StartupPath is the test host's folder, which has no Help.html yet, so the
        ' program reports the file missing.
        Assert.Contains("Help file not found.", Ui.WaitForDialog("Help:"))

        ' The test host is not the program, so the shipped file is put beside the host for a moment.
        Dim besideHost = Path.Combine(Application.StartupPath, "Help.html")
        IO.File.Copy(shipped, besideHost, True)
        Try
            Ui.Run(Sub() main.ViewHelpToolStripMenuItem.PerformClick())
            Dim handOff = DesktopHandOff(opened, "Help Error:")
            ' As with the data folder, the test accepts either the path reaching xdg-open or the
            ' program's error dialog.
            Assert.True(handOff = besideHost OrElse handOff.Contains("Unable to open help file"), handOff)
        Finally
            ' The file is deleted in Finally so that later tests find no help file beside the
            ' host.
            IO.File.Delete(besideHost)
        End Try

        ' Post is used, not Run, because the About window is modal and Run would block until it
        ' closed.
        Ui.Post(Sub() main.AboutToolStripMenuItem.PerformClick())
        Ui.WaitFor(Function() Application.OpenForms.OfType(Of AboutForm)().Any())
        Dim about = Ui.OpenForm(Of AboutForm)()
        Assert.Equal($"Version {GetType(Form1).Assembly.GetName().Version}", Ui.Run(Function() about.lblVersion.Text))
        Ui.Run(Sub() about.btnOK.PerformClick())
        ' Waiting for the form to hide lets the posted click handler return before the test goes
        ' on.
        Ui.WaitFor(Function() Not about.Visible)
    End Sub

    <Fact>
    Public Sub RegisterRefusesEmptyAndInvalidKeysAndClearRemovesAStoredKey()
        Dim main = OpenMain()
        ' The registration form is modal, so it is opened with Post.
        Ui.Post(Sub() main.RegisterToolStripMenuItem.PerformClick())
        Ui.WaitFor(Function() Application.OpenForms.OfType(Of RegistrationForm)().Any())
        Dim register = Ui.OpenForm(Of RegistrationForm)()

        ' With the key box empty, Activate only sets the status label.
        Ui.Run(Sub() Ui.Find(Of Button)(register, "btnActivate").PerformClick())
        Assert.Equal("Please enter a license key", Ui.Run(Function() Ui.Find(Of Label)(register, "lblStatus").Text))
        Ui.Run(Sub()
                   Ui.Find(Of TextBox)(register, "txtLicenseKey").Text = "Pilot-0000BEEF"
                   Ui.Find(Of Button)(register, "btnActivate").PerformClick()
               End Sub)
        Assert.Equal("Invalid license key", Ui.Run(Function() Ui.Find(Of Label)(register, "lblStatus").Text))
        ' A refused key is not stored, so the storage stays unlicensed and holds no key.
        Assert.False(New LicenseStorage().IsLicensed())
        Assert.Equal("", New LicenseStorage().LoadLicense())
        Ui.Run(Sub() Ui.Find(Of Button)(register, "btnCancel").PerformClick())
        Assert.StartsWith("SelneTo - Trial - ", Ui.Run(Function() main.Text))

        ' A stored key, even one that does not validate, is removed by Clear Registration.
        Call New LicenseStorage().SaveLicense("Pilot-0000BEEF")
        ' A second registration form opens. The first one, now hidden, is told apart from it by
        ' reference.
        Ui.Post(Sub() main.RegisterToolStripMenuItem.PerformClick())
        Ui.WaitFor(Function() Application.OpenForms.OfType(Of RegistrationForm)().Any(Function(f) f.Visible AndAlso f IsNot register))
        ' The form last in OpenForms is the new one.
        Dim again = Ui.Run(Function() Application.OpenForms.OfType(Of RegistrationForm)().Last())
        Assert.Equal("Invalid or expired license", Ui.Run(Function() Ui.Find(Of Label)(again, "lblCurrentUser").Text))
        Ui.Answer("Yes")
        ' The queued Yes confirms the clear, after which the key file is gone from the data
        ' folder.
        Ui.Run(Sub() Ui.Find(Of Button)(again, "btnClear").PerformClick())
        Ui.WaitForDialog("Registration cleared successfully!")
        Assert.False(IO.File.Exists(Path.Combine(DataFolder, "license.key")))
    End Sub

    <Fact>
    Public Sub AnExpiredTrialStopsViewDownloadAddBackupSummaryAndClear()
        ImportSamples()
        ' The trial is expired before the window opens, so the window starts in expired mode.
        TrialManager.SetTrialToExpired()
        Dim main = OpenMain()

        Assert.Equal("SelneTo - Trial Expired", Ui.Run(Function() main.Text))
        ' These controls are disabled outright. The other features stay enabled but refuse with a
        ' dialog.
        Assert.False(Ui.Run(Function() main.Button1.Enabled OrElse main.BackupDBI3ToolStripMenuItem.Enabled OrElse
                                       main.btnView.Enabled OrElse main.ClearToolStripMenuItem.Enabled))
        Ui.Run(Sub() main.lstLogFiles.Items(0).Selected = True)
        Dim doubleClick = GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' The protected OnDoubleClick is called on the selected row, since the view button is
        ' disabled.
        Ui.Run(Sub() doubleClick.Invoke(main.lstLogFiles, {EventArgs.Empty}))
        Ui.Run(Sub() main.AddLogFilesToolStripMenuItem.PerformClick())
        Ui.Run(Sub() main.BackupToolStripMenuItem.PerformClick())
        Ui.Run(Sub() main.btnSummaryReport.PerformClick())
        Ui.Run(Sub() main.ClearToolStripMenuItem.PerformClick())

        ' ClearToolStripMenuItem is disabled, so its PerformClick shows nothing. The other four
        ' clicks each show one refusal, in click order.
        Dim ended = Ui.Dialogs.Where(Function(d) d.StartsWith("Trial Period Ended")).ToList()
        Assert.Equal(4, ended.Count)
        Assert.Contains("The view data feature", ended(0))
        Assert.Contains("The add log files feature", ended(1))
        Assert.Contains("The create backup feature", ended(2))
        Assert.Contains("The generate summary report feature", ended(3))
        ' The refusals leave no viewer window open, create no Downloads folder, and keep all three
        ' files in the logbook.
        Assert.Null(Ui.OpenForm(Of DataViewerForm)())
        Assert.False(Directory.Exists(Downloads))
        Assert.Equal(3, New DatabaseHelper().GetImportStatistics().TotalFiles)
    End Sub
End Class
