''' <summary>
''' Importing logs through LogFileScanner with DatabaseHelper, as the program joins them, and the
''' rules the import and the cleaning rest on.
''' </summary>
Public Class ImportTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so ResetState runs before each
    ''' test.
    ''' </summary>
    Public Sub New()
        ResetState()
    End Sub

    <Fact>
    Public Sub ScanStoresTheLogsAndTheirPointsAndSkipsThemTheSecondTime()
        Dim db As New DatabaseHelper()
        Dim scanner As New LogFileScanner(db)
        Dim folder = CopyOfSampleLogs()

        ' Where a comma is the decimal mark, the logs' dot-decimal readings are read all the same.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim first = scanner.ScanFolder(folder, Nothing)
        ' The original culture is put back before the assertions, so the rest of this test and any
        ' later test on the thread run as before.
        Threading.Thread.CurrentThread.CurrentCulture = culture

        ' Every sample log is imported on the first scan, with no error.
        Assert.Equal(4, first.ImportedCount)
        Assert.Empty(first.Errors)
        Dim files = db.GetAllImportedFiles()
        Assert.Equal(4, files.Count)
        Dim flight = files.Single(Function(f) f.FileName = "flight_2025-09-18.log")
        Assert.Equal("710549-SLIP0009", flight.SerialNumber)
        ' The start time comes from the header's DATE and TIME, read for this log as 07:05:10 on
        ' 18 September 2025.
        Assert.Equal(New DateTime(2025, 9, 18, 7, 5, 10), flight.StartDateTime.Value)
        Dim points = db.GetLogData(db.GetLogFileId(flight.FilePath).Value)
        Assert.Equal(90, points.Count)
        ' The line count kept on the file's record must equal the number of points stored for it.
        Assert.Equal(flight.DataLineCount, points.Count)
        Assert.Equal(120.0, points(0).Altitude.Value)
        Assert.Equal(46.5125, points(0).Latitude.Value, 4)
        ' The second point is expected two seconds after the header's start time.
        Assert.Equal(flight.StartDateTime.Value.AddSeconds(2), points(1).Timestamp)
        Assert.Equal(998.8, points(0).Barometric.Value)
        ' A log without fix: its X coordinates stay NULL, and the humidity of these lines is read.
        Dim nofix = db.GetLogData(db.GetLogFileId(files.Single(Function(f) f.FileName.StartsWith("nofix")).FilePath).Value)
        Assert.Null(nofix(0).Latitude)
        Assert.Equal(60.0, nofix(0).AmbientHumidity.Value)

        ' A renamed copy has the same content hash, so it is a duplicate too.
        IO.File.Copy(Path.Combine(folder, "flight_2025-09-18.log"), Path.Combine(folder, "renamed.log"))
        Dim second = scanner.ScanFolder(folder, Nothing)

        ' On the second scan nothing is imported. The 5 skipped files are the 4 logs already
        ' stored plus the renamed copy.
        Assert.Equal(0, second.ImportedCount)
        Assert.Equal(5, second.SkippedCount)
        Assert.Equal(4, db.GetAllImportedFiles().Count)
    End Sub

    <Fact>
    Public Sub ScanReportsAFileWithoutHeaderAndGoesOn()
        Dim db As New DatabaseHelper()
        Dim folder = CopyOfSampleLogs("flight_2025-09-20.log")
        ' The first line is not a header, and the second line is a data line.
        IO.File.WriteAllText(Path.Combine(folder, "broken.log"), "not a DBI3 header" & vbLf & "ALT=1")

        Dim result = New LogFileScanner(db).ScanFolder(folder, Nothing)

        ' The one valid log is still imported, so an error in one file does not stop the scan.
        Assert.Equal(1, result.ImportedCount)
        Assert.Contains(result.Errors, Function(e) e.Contains("broken.log") AndAlso e.Contains("Invalid header format"))
    End Sub

    <Fact>
    Public Sub CleaningDropsPointsWithoutGpsOrAtAltitudeZeroAndLogsLeftEmpty()
        Dim db As New DatabaseHelper()
        Dim folder = CopyOfSampleLogs()
        ' zero.log holds three data lines: one at ALT=0, one at ALT=50 and one whose ALT is not a
        ' number.
        IO.File.WriteAllText(Path.Combine(folder, "zero.log"),
            "SN=1-X FWVER=1 DATE=2025-01-01 TIME=10:00:00" & vbLf &
            "ALT=0 BAR=998.8 ROC=0.0 TOPTS=1 TOPT=40.0 AMBT=17.2 AMBHUM=55.0 GPSS=1 SOG=000.0 COG=70.0 LONG=726.460000E LAT=4630.750000N MSLALT=120.0 GPSDAT=180925 BATM=4.1 BRDT=35.2" & vbLf &
            "ALT=50 BAR=998.8 ROC=0.0 TOPTS=1 TOPT=40.0 AMBT=17.2 AMBHUM=55.0 GPSS=1 SOG=000.0 COG=70.0 LONG=726.460000E LAT=4630.750000N MSLALT=120.0 GPSDAT=180925 BATM=4.1 BRDT=35.2" & vbLf &
            "ALT=X BAR=998.8 ROC=0.0 TOPTS=1 TOPT=40.0 AMBT=17.2 AMBHUM=55.0 GPSS=1 SOG=000.0 COG=70.0 LONG=726.460000E LAT=4630.750000N MSLALT=120.0 GPSDAT=180925 BATM=4.1 BRDT=35.2")
        Call New LogFileScanner(db).ScanFolder(folder, Nothing)
        Dim before = db.GetImportStatistics().TotalDataLines

        Dim removed = db.CleanInvalidData()

        ' Only one whole log is dropped. It is the log without fix, which is left with no points.
        Assert.Equal(1, removed.RemovedFiles)
        Assert.DoesNotContain(db.GetAllImportedFiles(), Function(f) f.FileName.StartsWith("nofix"))
        Dim zero = db.GetAllImportedFiles().Single(Function(f) f.FileName = "zero.log")
        ' The point logged without altitude is kept: a missing altitude is not an altitude of 0.
        Assert.Equal(2, zero.DataLineCount)
        ' The statistics total falls by exactly the count of points that CleanInvalidData reports.
        Assert.Equal(before - removed.RemovedDataPoints, db.GetImportStatistics().TotalDataLines)
    End Sub

    <Fact>
    Public Sub AnOlderLogbookWhosePointsHaveNoIdOpensWithItsPoints()
        Dim dbPath = Path.Combine(DataFolder, "Logbook.db")
        Using connection As New System.Data.SQLite.SQLiteConnection($"Data Source={dbPath};Version=3;")
            connection.Open()
            ' An older logbook is built at DataFolder's Logbook.db before DatabaseHelper is
            ' constructed. Its LogData table has no Id column.
            Using cmd As New System.Data.SQLite.SQLiteCommand(
                "CREATE TABLE LogFiles (Id INTEGER PRIMARY KEY AUTOINCREMENT, FileName TEXT NOT NULL, FilePath TEXT NOT NULL, FileSize INTEGER NOT NULL, FileHash TEXT NOT NULL, StartDateTime DATETIME, DataLineCount INTEGER DEFAULT 0, ImportDate DATETIME DEFAULT CURRENT_TIMESTAMP, UNIQUE(FileHash));" &
                "CREATE TABLE LogData (LogFileId INTEGER NOT NULL, LineNumber INTEGER NOT NULL, Timestamp DATETIME NOT NULL, Altitude REAL, RawData TEXT);" &
                "INSERT INTO LogFiles (FileName, FilePath, FileSize, FileHash, DataLineCount) VALUES ('old.log', '/old.log', 10, 'h', 1);" &
                "INSERT INTO LogData (LogFileId, LineNumber, Timestamp, Altitude) VALUES (1, 1, '2024-05-01 08:00:00', 321.5);", connection)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Dim db As New DatabaseHelper()

        Dim point = db.GetLogData(1).Single()
        ' The point read back has a positive Id, although the table was created without one.
        Assert.True(point.Id > 0)
        Assert.Equal(321.5, point.Altitude.Value)
        ' The sample logs still import into this older logbook after it has been opened.
        Assert.Equal(4, New LogFileScanner(db).ScanFolder(CopyOfSampleLogs(), Nothing).ImportedCount)
    End Sub
End Class
