''' <summary>
''' Importing logs through LogFileScanner with DatabaseHelper, as the program joins them, and the
''' rules the import and the cleaning rest on.
''' </summary>
Public Class ImportTests
    Public Sub New()
        ResetState()
    End Sub

    <Fact>
    Public Sub ScanStoresTheLogsAndTheirPointsAndSkipsThemTheSecondTime()
        Dim db As New DatabaseHelper()
        Dim scanner As New LogFileScanner(db)
        Dim folder = CopyOfSampleLogs()

        Dim first = scanner.ScanFolder(folder, Nothing)

        Assert.Equal(4, first.ImportedCount)
        Assert.Empty(first.Errors)
        Dim files = db.GetAllImportedFiles()
        Assert.Equal(4, files.Count)
        Dim flight = files.Single(Function(f) f.FileName = "flight_2025-09-18.log")
        Assert.Equal("710549-SLIP0009", flight.SerialNumber)
        Assert.Equal(New DateTime(2025, 9, 18, 7, 5, 10), flight.StartDateTime.Value)
        Dim points = db.GetLogData(db.GetLogFileId(flight.FilePath).Value)
        Assert.Equal(90, points.Count)
        Assert.Equal(flight.DataLineCount, points.Count)
        Assert.Equal(120.0, points(0).Altitude.Value)
        Assert.Equal(46.5125, points(0).Latitude.Value, 4)
        Assert.Equal(flight.StartDateTime.Value.AddSeconds(2), points(1).Timestamp)

        ' A renamed copy has the same content hash, so it is a duplicate too.
        IO.File.Copy(Path.Combine(folder, "flight_2025-09-18.log"), Path.Combine(folder, "renamed.log"))
        Dim second = scanner.ScanFolder(folder, Nothing)

        Assert.Equal(0, second.ImportedCount)
        Assert.Equal(5, second.SkippedCount)
        Assert.Equal(4, db.GetAllImportedFiles().Count)
    End Sub

    <Fact>
    Public Sub ScanReportsAFileWithoutHeaderAndGoesOn()
        Dim db As New DatabaseHelper()
        Dim folder = CopyOfSampleLogs("flight_2025-09-20.log")
        IO.File.WriteAllText(Path.Combine(folder, "broken.log"), "not a DBI3 header" & vbLf & "ALT=1")

        Dim result = New LogFileScanner(db).ScanFolder(folder, Nothing)

        Assert.Equal(1, result.ImportedCount)
        Assert.Contains(result.Errors, Function(e) e.Contains("broken.log") AndAlso e.Contains("Invalid header format"))
    End Sub

    <Fact>
    Public Sub CleaningDropsPointsWithoutGpsOrAtAltitudeZeroAndLogsLeftEmpty()
        Dim db As New DatabaseHelper()
        Dim folder = CopyOfSampleLogs()
        IO.File.WriteAllText(Path.Combine(folder, "zero.log"),
            "SN=1-X FWVER=1 DATE=2025-01-01 TIME=10:00:00" & vbLf &
            "ALT=0 BAR=998.8 ROC=0.0 TOPTS=1 TOPT=40.0 AMBT=17.2 AMBHUM=55.0 GPSS=1 SOG=000.0 COG=70.0 LONG=726.460000E LAT=4630.750000N MSLALT=120.0 GPSDAT=180925 BATM=4.1 BRDT=35.2" & vbLf &
            "ALT=50 BAR=998.8 ROC=0.0 TOPTS=1 TOPT=40.0 AMBT=17.2 AMBHUM=55.0 GPSS=1 SOG=000.0 COG=70.0 LONG=726.460000E LAT=4630.750000N MSLALT=120.0 GPSDAT=180925 BATM=4.1 BRDT=35.2")
        Call New LogFileScanner(db).ScanFolder(folder, Nothing)
        Dim before = db.GetImportStatistics().TotalDataLines

        Dim removed = db.CleanInvalidData()

        Assert.Equal(1, removed.RemovedFiles)
        Assert.DoesNotContain(db.GetAllImportedFiles(), Function(f) f.FileName.StartsWith("nofix"))
        Dim zero = db.GetAllImportedFiles().Single(Function(f) f.FileName = "zero.log")
        Assert.Equal(1, zero.DataLineCount)
        Assert.Equal(before - removed.RemovedDataPoints, db.GetImportStatistics().TotalDataLines)
    End Sub
End Class
