' Stores imported log files and their per-line readings in a local SQLite database: one LogFiles
' row per imported file and many LogData rows that point back to it through LogFileId. The
' constructor builds the database path, creates the file and both tables if they are missing, and
' brings older table layouts up to the current columns before any other method runs. The class
' keeps only the path and connection string between calls, and every public method opens and
' disposes its own connection. An import normally goes through IsFileAlreadyImported on the
' content hash, then InsertLogFile for the new Id, then InsertLogDataBatch with that Id. The
' delete and clean methods keep LogFiles.DataLineCount in step with LogData by recounting rows or
' setting the count directly, and most multi-statement changes run in one transaction that rolls
' back and rethrows on failure.
Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' Holds no open connection or cached data, so separate instances all work on the same database
''' file.
''' </summary>
Public Class DatabaseHelper
    ''' <summary>
    ''' Built once in the constructor from dbPath; Version=3 asks for the SQLite 3 file format.
    ''' Every method passes it to a fresh SQLiteConnection.
    ''' </summary>
    Private ReadOnly connectionString As String
    ''' <summary>
    ''' Kept apart from the connection string because InitializeDatabase checks whether this file
    ''' exists before it opens a connection.
    ''' </summary>
    Private ReadOnly dbPath As String

    ''' <summary>
    ''' Keeps the logbook in the user's roaming AppData under SelneTo\Logbook.db. The steps run in
    ''' order: folder, then file and tables, then the LogData Id check. That check reads LogData's
    ''' schema, so the table must already exist.
    ''' </summary>
    Public Sub New()
        ' Store database in AppData to avoid permission issues
        Dim appDataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SelneTo")
        ' The folder must exist before SQLiteConnection.CreateFile writes the database file inside
        ' it.
        If Not Directory.Exists(appDataFolder) Then
            Directory.CreateDirectory(appDataFolder)
        End If
        ' The whole logbook lives in this single file, so every instance and every method reads
        ' and writes the same data.
        dbPath = Path.Combine(appDataFolder, "Logbook.db")
        connectionString = $"Data Source={dbPath};Version=3;"
        InitializeDatabase()
        EnsureLogDataIdColumnExists()
    End Sub

    ''' <summary>
    ''' Can run more than once: both CREATE TABLE statements use IF NOT EXISTS, so existing tables
    ''' and rows are left alone. EnsureLogDataIdColumnExists calls it again after renaming LogData,
    ''' and only the missing LogData table is then created.
    ''' </summary>
    Private Sub InitializeDatabase()
        ' CreateFile runs only when the file is absent, so an existing logbook is never replaced
        ' by an empty file.
        If Not File.Exists(dbPath) Then
            SQLiteConnection.CreateFile(dbPath)
        End If

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            
            ' Create LogFiles table to track imported files
            Dim createLogFilesSql = "
                CREATE TABLE IF NOT EXISTS LogFiles (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    FileName TEXT NOT NULL,
                    FilePath TEXT NOT NULL,
                    FileSize INTEGER NOT NULL,
                    FileHash TEXT NOT NULL,
                    SerialNumber TEXT,
                    FirmwareVersion TEXT,
                    StartDateTime DATETIME,
                    DataLineCount INTEGER DEFAULT 0,
                    ImportDate DATETIME DEFAULT CURRENT_TIMESTAMP,
                    UNIQUE(FileHash)
                )"
            ' UNIQUE(FileHash) makes a second insert of the same hash fail, which is why callers
            ' check IsFileAlreadyImported before calling InsertLogFile.
            Using cmd As New SQLiteCommand(createLogFilesSql, connection)
                cmd.ExecuteNonQuery()
            End Using

            ' Create LogData table with Id column
            Dim createLogDataSql = "
                CREATE TABLE IF NOT EXISTS LogData (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    LogFileId INTEGER NOT NULL,
                    LineNumber INTEGER NOT NULL,
                    Timestamp DATETIME NOT NULL,
                    Altitude REAL,
                    Barometric REAL,
                    RateOfClimb REAL,
                    TopTS INTEGER,
                    TopT REAL,
                    AmbientTemp REAL,
                    AmbientHumidity REAL,
                    GpsStatus INTEGER,
                    SpeedOverGround REAL,
                    CourseOverGround REAL,
                    Longitude REAL,
                    Latitude REAL,
                    MslAltitude REAL,
                    GpsDate INTEGER,
                    BatteryVoltage REAL,
                    BoardTemp REAL,
                    RawData TEXT,
                    FOREIGN KEY(LogFileId) REFERENCES LogFiles(Id)
                )"
            ' The FOREIGN KEY line only declares the link; the delete methods below remove a
            ' file's LogData rows themselves rather than depending on the database to do it.
            Using cmd As New SQLiteCommand(createLogDataSql, connection)
                cmd.ExecuteNonQuery()
            End Using

            ' Migration: Add missing columns to existing LogFiles table
            MigrateDatabase(connection)
        End Using
    End Sub

    ''' <summary>
    ''' Adds the SerialNumber and FirmwareVersion columns to a LogFiles table that was created
    ''' without them. Any exception is caught and dropped, so the constructor carries on even if a
    ''' column could not be added.
    ''' </summary>
    Private Sub MigrateDatabase(connection As SQLiteConnection)
        Try
            ' Check and add missing columns to LogFiles table
            Dim pragmaSql = "PRAGMA table_info(LogFiles)"
            Using cmd As New SQLiteCommand(pragmaSql, connection)
                Using reader As SQLiteDataReader = cmd.ExecuteReader()
                    Dim hasSerialNumber As Boolean = False
                    Dim hasFirmwareVersion As Boolean = False
                    
                    While reader.Read()
                        Dim columnName As String = reader("name").ToString()
                        If columnName = "SerialNumber" Then hasSerialNumber = True
                        If columnName = "FirmwareVersion" Then hasFirmwareVersion = True
                    End While
                    
                    ' Add missing columns
                    If Not hasSerialNumber Then
                        ' ADD COLUMN with no default leaves the column NULL in every existing row,
                        ' which later reads turn into "" in GetAllImportedFiles.
                        Using addColumnCmd As New SQLiteCommand("ALTER TABLE LogFiles ADD COLUMN SerialNumber TEXT", connection)
                            addColumnCmd.ExecuteNonQuery()
                        End Using
                    End If
                    
                    If Not hasFirmwareVersion Then
                        Using addColumnCmd As New SQLiteCommand("ALTER TABLE LogFiles ADD COLUMN FirmwareVersion TEXT", connection)
                            addColumnCmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            End Using
            
        Catch ex As Exception
            ' Migration errors shouldn't prevent the application from starting
        End Try
    End Sub

    ''' <summary>
    ''' COUNT(*) always yields one row, so ExecuteScalar never returns Nothing here. Because
    ''' FileHash is UNIQUE the count is 0 or 1, giving False or True.
    ''' </summary>
    Public Function IsFileAlreadyImported(fileHash As String) As Boolean
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Dim sql = "SELECT COUNT(*) FROM LogFiles WHERE FileHash = @FileHash"
            Using cmd As New SQLiteCommand(sql, connection)
                cmd.Parameters.AddWithValue("@FileHash", fileHash)
                Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Sends two statements in one command: the INSERT returns no rows, so ExecuteScalar returns
    ''' the value of the following SELECT. Because it runs on the same connection,
    ''' last_insert_rowid() is this row's rowid, which equals Id since Id is an INTEGER PRIMARY KEY.
    ''' A hash that is already stored makes the UNIQUE constraint throw. ImportDate is not passed,
    ''' so it takes the column default CURRENT_TIMESTAMP, which SQLite gives in UTC.
    ''' </summary>
    Public Function InsertLogFile(fileName As String, filePath As String, fileSize As Long,
                                  fileHash As String, startDateTime As DateTime?,
                                  dataLineCount As Integer, serialNumber As String, firmwareVersion As String) As Long
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Dim sql = "
                INSERT INTO LogFiles (FileName, FilePath, FileSize, FileHash, StartDateTime, DataLineCount, SerialNumber, FirmwareVersion) 
                VALUES (@FileName, @FilePath, @FileSize, @FileHash, @StartDateTime, @DataLineCount, @SerialNumber, @FirmwareVersion);
                SELECT last_insert_rowid();"

            Using cmd As New SQLiteCommand(sql, connection)
                cmd.Parameters.AddWithValue("@FileName", fileName)
                cmd.Parameters.AddWithValue("@FilePath", filePath)
                cmd.Parameters.AddWithValue("@FileSize", fileSize)
                cmd.Parameters.AddWithValue("@FileHash", fileHash)
                ' A start time with no value is stored as NULL, and GetAllImportedFiles reads NULL
                ' back as Nothing.
                cmd.Parameters.AddWithValue("@StartDateTime", If(startDateTime.HasValue, startDateTime.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@DataLineCount", dataLineCount)
                ' Nothing and "" are both stored as NULL here, and the device queries also filter
                ' out '' so that older rows with an empty serial are left out too.
                cmd.Parameters.AddWithValue("@SerialNumber", If(Not String.IsNullOrEmpty(serialNumber), serialNumber, DBNull.Value))
                cmd.Parameters.AddWithValue("@FirmwareVersion", If(Not String.IsNullOrEmpty(firmwareVersion), firmwareVersion, DBNull.Value))

                ' The returned Id is the LogFileId that InsertLogDataBatch, InsertLogData and the
                ' delete methods expect.
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inserts one row on its own connection with no transaction. The caller supplies lineNumber
    ''' and timestamp; the Timestamp held in data is not used here, unlike InsertLogDataBatch, which
    ''' takes each point's own Timestamp and numbers lines by position.
    ''' </summary>
    Public Sub InsertLogData(logFileId As Long, lineNumber As Integer, timestamp As DateTime, data As LogDataPoint)
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Dim sql = "
                INSERT INTO LogData (LogFileId, LineNumber, Timestamp, Altitude, Barometric, RateOfClimb, 
                                   TopTS, TopT, AmbientTemp, AmbientHumidity, GpsStatus, SpeedOverGround, 
                                   CourseOverGround, Longitude, Latitude, MslAltitude, GpsDate, 
                                   BatteryVoltage, BoardTemp, RawData) 
                VALUES (@LogFileId, @LineNumber, @Timestamp, @Altitude, @Barometric, @RateOfClimb,
                       @TopTS, @TopT, @AmbientTemp, @AmbientHumidity, @GpsStatus, @SpeedOverGround,
                       @CourseOverGround, @Longitude, @Latitude, @MslAltitude, @GpsDate,
                       @BatteryVoltage, @BoardTemp, @RawData)"

            Using cmd As New SQLiteCommand(sql, connection)
                cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                cmd.Parameters.AddWithValue("@LineNumber", lineNumber)
                cmd.Parameters.AddWithValue("@Timestamp", timestamp)
                ' Each nullable reading becomes NULL when it has no value, so GetLogData can give
                ' it back as Nothing.
                cmd.Parameters.AddWithValue("@Altitude", If(data.Altitude.HasValue, data.Altitude.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@Barometric", If(data.Barometric.HasValue, data.Barometric.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@RateOfClimb", If(data.RateOfClimb.HasValue, data.RateOfClimb.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@TopTS", If(data.TopTS.HasValue, data.TopTS.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@TopT", If(data.TopT.HasValue, data.TopT.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@AmbientTemp", If(data.AmbientTemp.HasValue, data.AmbientTemp.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@AmbientHumidity", If(data.AmbientHumidity.HasValue, data.AmbientHumidity.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@GpsStatus", If(data.GpsStatus.HasValue, data.GpsStatus.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@SpeedOverGround", If(data.SpeedOverGround.HasValue, data.SpeedOverGround.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@CourseOverGround", If(data.CourseOverGround.HasValue, data.CourseOverGround.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@Longitude", If(data.Longitude.HasValue, data.Longitude.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@Latitude", If(data.Latitude.HasValue, data.Latitude.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@MslAltitude", If(data.MslAltitude.HasValue, data.MslAltitude.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@GpsDate", If(data.GpsDate.HasValue, data.GpsDate.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@BatteryVoltage", If(data.BatteryVoltage.HasValue, data.BatteryVoltage.Value, DBNull.Value))
                cmd.Parameters.AddWithValue("@BoardTemp", If(data.BoardTemp.HasValue, data.BoardTemp.Value, DBNull.Value))
                ' RawData is passed as it is, so a Nothing value becomes NULL in the column.
                cmd.Parameters.AddWithValue("@RawData", data.RawData)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the whole list in one transaction with one command whose parameters are declared
    ''' once with fixed types, and only their values change for each point. So either every point is
    ''' stored or, on any failure, none are and the exception is rethrown. An empty list inserts
    ''' nothing and commits an empty transaction. DataLineCount is not touched here.
    ''' </summary>
    Public Sub InsertLogDataBatch(logFileId As Long, dataPoints As List(Of LogDataPoint))
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                Try
                    Dim sql = "
                        INSERT INTO LogData (LogFileId, LineNumber, Timestamp, Altitude, Barometric, RateOfClimb, 
                                           TopTS, TopT, AmbientTemp, AmbientHumidity, GpsStatus, SpeedOverGround, 
                                           CourseOverGround, Longitude, Latitude, MslAltitude, GpsDate, 
                                           BatteryVoltage, BoardTemp, RawData) 
                        VALUES (@LogFileId, @LineNumber, @Timestamp, @Altitude, @Barometric, @RateOfClimb,
                               @TopTS, @TopT, @AmbientTemp, @AmbientHumidity, @GpsStatus, @SpeedOverGround,
                               @CourseOverGround, @Longitude, @Latitude, @MslAltitude, @GpsDate,
                               @BatteryVoltage, @BoardTemp, @RawData)"

                    Using cmd As New SQLiteCommand(sql, connection, transaction)
                        ' The declared DbTypes set how each value is bound: GpsDate, GpsStatus and
                        ' TopTS go in as 32-bit integers, and the readings as doubles.
                        cmd.Parameters.Add("@LogFileId", System.Data.DbType.Int64)
                        cmd.Parameters.Add("@LineNumber", System.Data.DbType.Int32)
                        cmd.Parameters.Add("@Timestamp", System.Data.DbType.DateTime)
                        cmd.Parameters.Add("@Altitude", System.Data.DbType.Double)
                        cmd.Parameters.Add("@Barometric", System.Data.DbType.Double)
                        cmd.Parameters.Add("@RateOfClimb", System.Data.DbType.Double)
                        cmd.Parameters.Add("@TopTS", System.Data.DbType.Int32)
                        cmd.Parameters.Add("@TopT", System.Data.DbType.Double)
                        cmd.Parameters.Add("@AmbientTemp", System.Data.DbType.Double)
                        cmd.Parameters.Add("@AmbientHumidity", System.Data.DbType.Double)
                        cmd.Parameters.Add("@GpsStatus", System.Data.DbType.Int32)
                        cmd.Parameters.Add("@SpeedOverGround", System.Data.DbType.Double)
                        cmd.Parameters.Add("@CourseOverGround", System.Data.DbType.Double)
                        cmd.Parameters.Add("@Longitude", System.Data.DbType.Double)
                        cmd.Parameters.Add("@Latitude", System.Data.DbType.Double)
                        cmd.Parameters.Add("@MslAltitude", System.Data.DbType.Double)
                        cmd.Parameters.Add("@GpsDate", System.Data.DbType.Int32)
                        cmd.Parameters.Add("@BatteryVoltage", System.Data.DbType.Double)
                        cmd.Parameters.Add("@BoardTemp", System.Data.DbType.Double)
                        cmd.Parameters.Add("@RawData", System.Data.DbType.String)
                        For i = 0 To dataPoints.Count - 1
                            Dim d = dataPoints(i)
                            ' The same logFileId is bound on every pass, so all rows of the batch
                            ' belong to one file.
                            cmd.Parameters("@LogFileId").Value = logFileId
                            cmd.Parameters("@LineNumber").Value = i + 1
                            cmd.Parameters("@Timestamp").Value = d.Timestamp
                            cmd.Parameters("@Altitude").Value = If(d.Altitude.HasValue, d.Altitude.Value, DBNull.Value)
                            cmd.Parameters("@Barometric").Value = If(d.Barometric.HasValue, d.Barometric.Value, DBNull.Value)
                            cmd.Parameters("@RateOfClimb").Value = If(d.RateOfClimb.HasValue, d.RateOfClimb.Value, DBNull.Value)
                            cmd.Parameters("@TopTS").Value = If(d.TopTS.HasValue, d.TopTS.Value, DBNull.Value)
                            cmd.Parameters("@TopT").Value = If(d.TopT.HasValue, d.TopT.Value, DBNull.Value)
                            cmd.Parameters("@AmbientTemp").Value = If(d.AmbientTemp.HasValue, d.AmbientTemp.Value, DBNull.Value)
                            cmd.Parameters("@AmbientHumidity").Value = If(d.AmbientHumidity.HasValue, d.AmbientHumidity.Value, DBNull.Value)
                            cmd.Parameters("@GpsStatus").Value = If(d.GpsStatus.HasValue, d.GpsStatus.Value, DBNull.Value)
                            cmd.Parameters("@SpeedOverGround").Value = If(d.SpeedOverGround.HasValue, d.SpeedOverGround.Value, DBNull.Value)
                            cmd.Parameters("@CourseOverGround").Value = If(d.CourseOverGround.HasValue, d.CourseOverGround.Value, DBNull.Value)
                            cmd.Parameters("@Longitude").Value = If(d.Longitude.HasValue, d.Longitude.Value, DBNull.Value)
                            cmd.Parameters("@Latitude").Value = If(d.Latitude.HasValue, d.Latitude.Value, DBNull.Value)
                            cmd.Parameters("@MslAltitude").Value = If(d.MslAltitude.HasValue, d.MslAltitude.Value, DBNull.Value)
                            cmd.Parameters("@GpsDate").Value = If(d.GpsDate.HasValue, d.GpsDate.Value, DBNull.Value)
                            cmd.Parameters("@BatteryVoltage").Value = If(d.BatteryVoltage.HasValue, d.BatteryVoltage.Value, DBNull.Value)
                            cmd.Parameters("@BoardTemp").Value = If(d.BoardTemp.HasValue, d.BoardTemp.Value, DBNull.Value)
                            cmd.Parameters("@RawData").Value = d.RawData
                            cmd.ExecuteNonQuery()
                        Next
                        ' Commit runs only after every row has gone in, inside the Using that
                        ' still holds the command.
                        transaction.Commit()
                    End Using
                Catch ex As Exception
                    ' Rolling back undoes the rows already inserted in this batch before the
                    ' exception goes on to the caller.
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns one LogFileInfo per LogFiles row, optionally only one device's rows, sorted
    ''' ascending by a column chosen from a fixed list. The list is empty when nothing matches. Id
    ''' is not selected, so a caller that needs it looks it up with GetLogFileId(FilePath).
    ''' </summary>
    Public Function GetAllImportedFiles(Optional sortBy As String = "StartDateTime", Optional deviceFilter As String = Nothing) As List(Of LogFileInfo)
        Dim files As New List(Of LogFileInfo)

        ' Left empty when there is no device filter, so the FROM clause ends with the table name.
        Dim filterClause As String = ""
        ' Nothing or "" means every file is listed. A real serial keeps only rows whose
        ' SerialNumber equals it exactly, so files stored with a NULL serial never match a filter.
        If Not String.IsNullOrEmpty(deviceFilter) Then
            filterClause = " WHERE SerialNumber = @DeviceFilter"
        End If

        ' filterClause is either empty or the fixed WHERE text, so the only value taken from
        ' outside reaches SQL as @DeviceFilter.
        Dim sql = $"
                SELECT FileName, FilePath, FileSize, StartDateTime, DataLineCount, ImportDate, SerialNumber, FirmwareVersion
                FROM LogFiles{filterClause}"

        ' Safely handle sort column
        Select Case sortBy.ToLower()
            ' Only the fixed column names below are concatenated into the SQL; the device filter
            ' goes in as a parameter. Matching ignores case, and any unknown key falls back to
            ' StartDateTime. The key "datalines" sorts by DataLineCount.
            Case "filename"
                sql &= " ORDER BY FileName"
            Case "filesize"
                sql &= " ORDER BY FileSize"
            Case "datalines"
                sql &= " ORDER BY DataLineCount"
            Case "importdate"
                sql &= " ORDER BY ImportDate"
            Case "firmwareversion"
                sql &= " ORDER BY FirmwareVersion"
            Case Else
                ' This default covers "startdatetime" and any key not listed above. NULL start
                ' times sort before all dates in SQLite's ascending order.
                sql &= " ORDER BY StartDateTime" ' Default sort
        End Select

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using cmd As New SQLiteCommand(sql, connection)
                ' The parameter is added only under the same condition that wrote @DeviceFilter
                ' into the SQL, so the two always agree.
                If Not String.IsNullOrEmpty(deviceFilter) Then
                    cmd.Parameters.AddWithValue("@DeviceFilter", deviceFilter)
                End If

                Using reader As SQLiteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' A NULL StartDateTime becomes Nothing, and a NULL serial or firmware
                        ' becomes "". ImportDate is read without a NULL check because the column
                        ' default fills it on every insert.
                        Dim fileInfo As New LogFileInfo With {
                            .FileName = reader("FileName").ToString(),
                            .FilePath = reader("FilePath").ToString(),
                            .FileSize = Convert.ToInt64(reader("FileSize")),
                            .StartDateTime = If(reader("StartDateTime") Is DBNull.Value, CType(Nothing, DateTime?), Convert.ToDateTime(reader("StartDateTime"))),
                            .DataLineCount = Convert.ToInt32(reader("DataLineCount")),
                            .ImportDate = Convert.ToDateTime(reader("ImportDate")),
                            .SerialNumber = If(reader("SerialNumber") Is DBNull.Value, "", reader("SerialNumber").ToString()),
                            .FirmwareVersion = If(reader("FirmwareVersion") Is DBNull.Value, "", reader("FirmwareVersion").ToString())
                        }
                        files.Add(fileInfo)
                    End While
                End Using
            End Using
        End Using

        Return files
    End Function

    ''' <summary>
    ''' With no GROUP BY the aggregate query always returns exactly one row. On an empty table COUNT
    ''' gives 0 but both SUMs give NULL, which the DBNull checks turn into 0. For example, two files
    ''' of 1000 and 2500 bytes with 40 and 60 lines give TotalFiles 2, TotalSize 3500 and
    ''' TotalDataLines 100.
    ''' </summary>
    Public Function GetImportStatistics() As ImportStats
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Dim sql = "SELECT COUNT(*) as TotalFiles, SUM(FileSize) as TotalSize, SUM(DataLineCount) as TotalDataLines FROM LogFiles"

            Using cmd As New SQLiteCommand(sql, connection)
                Using reader As SQLiteDataReader = cmd.ExecuteReader()
                    If reader.Read() Then
                        Return New ImportStats With {
                            .TotalFiles = Convert.ToInt32(reader("TotalFiles")),
                            .TotalSize = If(reader("TotalSize") Is DBNull.Value, 0, Convert.ToInt64(reader("TotalSize"))),
                            .TotalDataLines = If(reader("TotalDataLines") Is DBNull.Value, 0, Convert.ToInt32(reader("TotalDataLines")))
                        }
                    End If
                End Using
            End Using
        End Using

        ' Reached only if the single aggregate row is not returned, and it gives the same all-zero
        ' totals as an empty table.
        Return New ImportStats With {.TotalFiles = 0, .TotalSize = 0, .TotalDataLines = 0}
    End Function

#Region "Database Modification Methods"

    ''' <summary>
    ''' Retrieves all log data records for a specific log file ID
    ''' </summary>
    Public Function GetLogData(logFileId As Long) As List(Of LogDataPoint)
        ' Rows come back ordered by Timestamp, not LineNumber, and LineNumber is not read. Each
        ' NULL reading becomes Nothing, and Id is filled so DeleteDataPointsByIds and
        ' DeleteDataPointById can target exact rows. An unknown logFileId gives an empty list,
        ' never Nothing.
        Dim logData As New List(Of LogDataPoint)

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using cmd As New SQLiteCommand("SELECT Id, Timestamp, Altitude, Barometric, RateOfClimb, TopTS, TopT, AmbientTemp, AmbientHumidity, GpsStatus, SpeedOverGround, CourseOverGround, Longitude, Latitude, MslAltitude, GpsDate, BatteryVoltage, BoardTemp, RawData FROM LogData WHERE LogFileId = @LogFileId ORDER BY Timestamp", connection)
                cmd.Parameters.AddWithValue("@LogFileId", logFileId)

                Using reader As SQLiteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim dataPoint As New LogDataPoint With {
                            .Id = Convert.ToInt64(reader("Id")),
                            .Timestamp = Convert.ToDateTime(reader("Timestamp")),
                            .Altitude = If(reader("Altitude") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("Altitude"))),
                            .Barometric = If(reader("Barometric") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("Barometric"))),
                            .RateOfClimb = If(reader("RateOfClimb") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("RateOfClimb"))),
                            .TopTS = If(reader("TopTS") Is DBNull.Value, CType(Nothing, Integer?), Convert.ToInt32(reader("TopTS"))),
                            .TopT = If(reader("TopT") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("TopT"))),
                            .AmbientTemp = If(reader("AmbientTemp") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("AmbientTemp"))),
                            .AmbientHumidity = If(reader("AmbientHumidity") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("AmbientHumidity"))),
                            .GpsStatus = If(reader("GpsStatus") Is DBNull.Value, CType(Nothing, Integer?), Convert.ToInt32(reader("GpsStatus"))),
                            .SpeedOverGround = If(reader("SpeedOverGround") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("SpeedOverGround"))),
                            .CourseOverGround = If(reader("CourseOverGround") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("CourseOverGround"))),
                            .Longitude = If(reader("Longitude") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("Longitude"))),
                            .Latitude = If(reader("Latitude") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("Latitude"))),
                            .MslAltitude = If(reader("MslAltitude") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("MslAltitude"))),
                            .GpsDate = If(reader("GpsDate") Is DBNull.Value, CType(Nothing, Integer?), Convert.ToInt32(reader("GpsDate"))),
                            .BatteryVoltage = If(reader("BatteryVoltage") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("BatteryVoltage"))),
                            .BoardTemp = If(reader("BoardTemp") Is DBNull.Value, CType(Nothing, Double?), Convert.ToDouble(reader("BoardTemp"))),
                            .RawData = If(reader("RawData") Is DBNull.Value, Nothing, reader("RawData").ToString())
                        }
                        logData.Add(dataPoint)
                    End While
                End Using
            End Using
        End Using

        Return logData
    End Function

    ''' <summary>
    ''' Gets the database ID for a log file by its file path
    ''' </summary>
    Public Function GetLogFileId(filePath As String) As Long?
        ' FilePath has no UNIQUE constraint, so if several rows share a path, ExecuteScalar
        ' returns the Id of whichever row SQLite yields first.
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Dim sql = "SELECT Id FROM LogFiles WHERE FilePath = @FilePath"
            Using cmd As New SQLiteCommand(sql, connection)
                cmd.Parameters.AddWithValue("@FilePath", filePath)
                Dim result = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row matches, and the method then returns a
                ' Long? without a value.
                Return If(result IsNot Nothing, Convert.ToInt64(result), CType(Nothing, Long?))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Gets the file name for a log file by its database ID
    ''' </summary>
    Public Function GetFileName(logFileId As Long) As String
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Dim sql = "SELECT FileName FROM LogFiles WHERE Id = @LogFileId"
            Using cmd As New SQLiteCommand(sql, connection)
                cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                Dim result = cmd.ExecuteScalar()
                ' An Id with no LogFiles row gives the fixed text "Unknown File" instead of
                ' Nothing.
                Return If(result IsNot Nothing, result.ToString(), "Unknown File")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Clears all data from the database tables
    ''' </summary>
    Public Sub ClearDatabase()
        ' Empties both tables in one transaction: both become empty, or on failure neither changes
        ' and the exception is rethrown. LogData goes first so no data row is ever left pointing
        ' at a removed file. DELETE does not reset the AUTOINCREMENT counters, so new Ids carry on
        ' from the old highest values.
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                Try
                    ' Delete all data from LogData table first
                    Using cmd As New SQLiteCommand("DELETE FROM LogData", connection, transaction)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Delete all data from LogFiles table
                    Using cmd As New SQLiteCommand("DELETE FROM LogFiles", connection, transaction)
                        cmd.ExecuteNonQuery()
                    End Using

                    transaction.Commit()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Cleans invalid entries from database including rows with null coordinates or altitude = 0
    ''' </summary>
    Public Function CleanInvalidData() As (RemovedDataPoints As Integer, RemovedFiles As Integer)
        ' Cleans every file in three ordered steps inside one transaction: delete bad rows,
        ' recount each file's rows, then delete files whose count is 0. The recount must come
        ' before the file delete, since that delete keys on DataLineCount. A file that already had
        ' no rows is also removed. For example, a file with 10 rows, 3 of them with Latitude 0,
        ' loses 3 rows and keeps DataLineCount 7.
        Dim removedDataPoints As Integer = 0
        Dim removedFiles As Integer = 0

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                Try
                    ' Remove data points with null/zero coordinates or altitude = 0
                    Using cmd As New SQLiteCommand("DELETE FROM LogData WHERE (Latitude IS NULL OR Longitude IS NULL OR Latitude = 0 OR Longitude = 0 OR Altitude = 0)", connection, transaction)
                        removedDataPoints = cmd.ExecuteNonQuery()
                    End Using

                    ' Update LogFiles DataLineCount to match actual data points
                    Using cmd As New SQLiteCommand("
                        UPDATE LogFiles 
                        SET DataLineCount = (
                            SELECT COUNT(*) 
                            FROM LogData 
                            WHERE LogData.LogFileId = LogFiles.Id
                        )", connection, transaction)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Remove log files with no valid data points
                    Using cmd As New SQLiteCommand("DELETE FROM LogFiles WHERE DataLineCount = 0", connection, transaction)
                        ' Both returned counts come from ExecuteNonQuery, which gives the number
                        ' of rows each DELETE removed.
                        removedFiles = cmd.ExecuteNonQuery()
                    End Using

                    transaction.Commit()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        Return (removedDataPoints, removedFiles)
    End Function

    ''' <summary>
    ''' Enhanced function to delete all data points before a specific timestamp for a log file
    ''' This includes any that might not have been properly cleaned due to invalid data
    ''' </summary>
    Public Function DeleteDataPointsBeforeTimestamp(logFileId As Long, cutoffTimestamp As DateTime) As Integer
        ' The comparison is strict, so a point stamped exactly at the cutoff is kept. The deletion
        ' and the recount of this one file's DataLineCount commit together, and the number of
        ' deleted rows is returned.
        Dim deletedCount As Integer = 0

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                Try
                    ' Delete all data points before the cutoff timestamp for this log file
                    Using cmd As New SQLiteCommand("DELETE FROM LogData WHERE LogFileId = @LogFileId AND Timestamp < @CutoffTimestamp", connection, transaction)
                        cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                        ' Stored as UTC text, read back as local time: see DeleteDataPointByTimestamp.
                        cmd.Parameters.AddWithValue("@CutoffTimestamp", cutoffTimestamp.ToUniversalTime())
                        deletedCount = cmd.ExecuteNonQuery()
                    End Using

                    ' Update LogFiles DataLineCount to match actual data points
                    Using cmd As New SQLiteCommand("
                        UPDATE LogFiles 
                        SET DataLineCount = (
                            SELECT COUNT(*) 
                            FROM LogData 
                            WHERE LogData.LogFileId = LogFiles.Id
                        )
                        WHERE Id = @LogFileId", connection, transaction)
                        cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                        ' The subquery recounts only the row picked by WHERE Id, so other files'
                        ' counts are not touched.
                        cmd.ExecuteNonQuery()
                    End Using

                    transaction.Commit()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        Return deletedCount
    End Function

    ''' <summary>
    ''' Deletes datapoints by their IDs for a log file. Recomputes DataLineCount.
    ''' </summary>
    Public Function DeleteDataPointsByIds(logFileId As Long, ids As IList(Of Long)) As Integer
        ' A Nothing or empty list returns 0 at once, without opening the database.
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        Dim deletedCount As Integer = 0

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                Try
                    ' Delete in chunks to respect SQLite parameter limits
                    Dim index As Integer = 0
                    While index < ids.Count
                        ' At most 800 ids per command, plus @LogFileId, keeps each DELETE at 801
                        ' parameters, under SQLite's lowest default limit of 999. For example,
                        ' 2000 ids run as chunks of 800, 800 and 400.
                        Dim chunkSize As Integer = Math.Min(800, ids.Count - index)
                        Dim paramNames As New List(Of String)(chunkSize)
                        For i = 0 To chunkSize - 1
                            ' The names @p0 to @p(chunkSize-1) are rebuilt for each chunk; each
                            ' chunk uses a new command, so the reused names never clash.
                            paramNames.Add("@p" & i)
                        Next
                        Dim inClause As String = String.Join(",", paramNames)
                        ' LogFileId in the WHERE clause means an Id that belongs to another file
                        ' is not deleted.
                        Using cmd As New SQLiteCommand($"DELETE FROM LogData WHERE LogFileId = @LogFileId AND Id IN ({inClause})", connection, transaction)
                            cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                            For i = 0 To chunkSize - 1
                                cmd.Parameters.AddWithValue("@p" & i, ids(index + i))
                            Next
                            ' This adds up rows actually removed, so ids that are unknown,
                            ' repeated or from another file make the total smaller than ids.Count.
                            deletedCount += cmd.ExecuteNonQuery()
                        End Using
                        index += chunkSize
                    End While

                    ' Recompute DataLineCount
                    Using cmd As New SQLiteCommand("
                        UPDATE LogFiles 
                        SET DataLineCount = (
                            SELECT COUNT(*) 
                            FROM LogData 
                            WHERE LogData.LogFileId = LogFiles.Id
                        )
                        WHERE Id = @LogFileId", connection, transaction)
                        cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                        cmd.ExecuteNonQuery()
                    End Using

                    transaction.Commit()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        Return deletedCount
    End Function

    ''' <summary>
    ''' Gets list of available devices based on serial numbers and firmware versions
    ''' </summary>
    Public Function GetAvailableDevices() As List(Of DeviceInfo)
        ' Gives one DeviceInfo per distinct non-empty serial number, ordered by serial.
        ' GROUP_CONCAT(DISTINCT ...) joins the distinct non-NULL firmware values with commas in no
        ' set order: files on "1.2", "1.2" and "1.3" give something like "1.2,1.3" with FileCount
        ' 3. Files without a serial are left out.
        Dim devices As New List(Of DeviceInfo)

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()

            Dim sql = "
                SELECT 
                    SerialNumber,
                    GROUP_CONCAT(DISTINCT FirmwareVersion) as FirmwareVersions,
                    COUNT(*) as FileCount
                FROM LogFiles 
                WHERE SerialNumber IS NOT NULL AND SerialNumber != ''
                GROUP BY SerialNumber
                ORDER BY SerialNumber"

            Using cmd As New SQLiteCommand(sql, connection)
                Using reader As SQLiteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' When every file of a serial has a NULL firmware, GROUP_CONCAT returns
                        ' NULL and the text "Unknown" is used instead.
                        Dim firmwareVersion As String = If(reader("FirmwareVersions") Is DBNull.Value, "Unknown", reader("FirmwareVersions").ToString())
                        Dim device As New DeviceInfo With {
                            .SerialNumber = reader("SerialNumber").ToString(),
                            .FirmwareVersion = firmwareVersion,
                            .FileCount = Convert.ToInt32(reader("FileCount"))
                        }
                        devices.Add(device)
                    End While
                End Using
            End Using
        End Using

        Return devices
    End Function

    ''' <summary>
    ''' Gets the most recently imported device serial number based on ImportDate
    ''' </summary>
    Public Function GetMostRecentlyImportedDevice() As String
        ' Takes the serial of the LogFiles row with the latest ImportDate, skipping rows with no
        ' serial. If two rows share that ImportDate, SQLite picks which one comes first.
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()

            Dim sql = "
                SELECT SerialNumber
                FROM LogFiles 
                WHERE SerialNumber IS NOT NULL AND SerialNumber != ''
                ORDER BY ImportDate DESC
                LIMIT 1"

            Using cmd As New SQLiteCommand(sql, connection)
                Dim result = cmd.ExecuteScalar()
                ' Nothing covers the case of no matching row, and DBNull covers a NULL value, so
                ' both return Nothing.
                If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                    Return result.ToString()
                Else
                    Return Nothing
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Deletes a datapoint by timestamp for a log file
    ''' </summary>
    Public Function DeleteDataPointByTimestamp(logFileId As Long, timestamp As DateTime) As Integer
        ' Removes every row of the file whose stored Timestamp equals the given time exactly.
        ' Several rows with the same stamp all go, and no match returns 0. DataLineCount is not
        ' recomputed here.
        Dim deletedCount As Integer = 0

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()

            ' Read through the timestamps stored for this log file
            Using cmd As New SQLiteCommand("SELECT Timestamp FROM LogData WHERE LogFileId = @LogFileId", connection)
                cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                Using reader As SQLiteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                    End While
                End Using
            End Using

            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                Try
                    ' Try exact match
                    Using cmd As New SQLiteCommand("DELETE FROM LogData WHERE LogFileId = @LogFileId AND Timestamp = @TimestampLike", connection, transaction)
                        cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                        ' Points are stored as UTC text and read back as local time, so the time is
                        ' turned back to UTC to match the stored text.
                        cmd.Parameters.AddWithValue("@TimestampLike", timestamp.ToUniversalTime())
                        deletedCount = cmd.ExecuteNonQuery()
                    End Using

                    transaction.Commit()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        Return deletedCount
    End Function

    ''' <summary>
    ''' Deletes a datapoint by its timestamp time (HH:mm:ss) for a log file
    ''' This is useful when you only have the time portion of the timestamp
    ''' </summary>
    Public Function DeleteDataPointByTimeString(logFileId As Long, timeString As String) As Integer
        ' strftime('%H:%M:%S') takes the time of day from the stored text, so every row of the
        ' file at that time goes, whatever its date. The given string is not converted, so it must
        ' be in the same time as the stored text and zero-padded: "09:05:03" matches, but
        ' "9:05:03" does not. DataLineCount is not recomputed.
        Dim deletedCount As Integer = 0

        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                Try
                    Using cmd As New SQLiteCommand("DELETE FROM LogData WHERE LogFileId = @LogFileId AND strftime('%H:%M:%S', Timestamp) = @TimeString", connection, transaction)
                        cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                        cmd.Parameters.AddWithValue("@TimeString", timeString)
                        deletedCount = cmd.ExecuteNonQuery()
                    End Using

                    transaction.Commit()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        Return deletedCount
    End Function

    ''' <summary>
    ''' Rebuilds LogData when it has no Id column, keeping its rows. It reads the column list,
    ''' renames the table, lets InitializeDatabase create the new LogData, then copies the old
    ''' columns across and drops the renamed table.
    ''' </summary>
    Private Sub EnsureLogDataIdColumnExists()
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using checkCmd As New SQLiteCommand("PRAGMA table_info(LogData);", connection)
                Using reader As SQLiteDataReader = checkCmd.ExecuteReader()
                    Dim hasId As Boolean = False
                    Dim columns As New List(Of String)
                    While reader.Read()
                        ' The match ignores case, and the loop stops at the first hit. So columns
                        ' holds every name only when no Id column exists, which is the only case
                        ' in which it is used.
                        If reader("name").ToString().ToLower() = "id" Then
                            hasId = True
                            Exit While
                        End If
                        columns.Add(reader("name").ToString())
                    End While
                    If Not hasId Then
                        ' SQLite cannot add a primary key column, so the table is renamed, made
                        ' anew with the Id column by InitializeDatabase and refilled from the old.
                        Using alterCmd As New SQLiteCommand("ALTER TABLE LogData RENAME TO LogDataWithoutId;", connection)
                            alterCmd.ExecuteNonQuery()
                        End Using
                        ' LogData no longer exists after the rename, so the IF NOT EXISTS in
                        ' InitializeDatabase creates it anew with Id, while LogFiles is left as it
                        ' is.
                        InitializeDatabase()
                        Dim columnList As String = String.Join(", ", columns)
                        ' Only columns of the old table are copied, and each copied row gets a new
                        ' AUTOINCREMENT Id. Columns of the new table that the old one lacked get
                        ' NULL, so any NOT NULL column must be among the copied ones. The DROP
                        ' runs in the same command after the copy.
                        Using copyCmd As New SQLiteCommand($"INSERT INTO LogData ({columnList}) SELECT {columnList} FROM LogDataWithoutId; DROP TABLE LogDataWithoutId;", connection)
                            copyCmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes one row by its Id, across all files, in its own transaction and returns 0 or 1.
    ''' Unlike DeleteDataPointsByIds, it leaves DataLineCount unchanged; UpdateLogFileDataLineCount
    ''' can set that count.
    ''' </summary>
    Public Function DeleteDataPointById(id As Long) As Integer
        Dim deletedCount As Integer = 0
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                Try
                    Using cmd As New SQLiteCommand("DELETE FROM LogData WHERE Id = @Id", connection, transaction)
                        cmd.Parameters.AddWithValue("@Id", id)
                        deletedCount = cmd.ExecuteNonQuery()
                    End Using
                    transaction.Commit()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
        Return deletedCount
    End Function

    ''' <summary>
    ''' Completely deletes a log file and all its associated data points
    ''' </summary>
    Public Function DeleteLogFileAndData(logFileId As Long) As Boolean
        ' Deletes the file's data rows and then its LogFiles row in one transaction. It returns
        ' True only when a LogFiles row was removed, so an unknown Id gives False. Every exception
        ' is caught and turned into False rather than rethrown.
        Try
            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                Using transaction As SQLiteTransaction = connection.BeginTransaction()
                    Try
                        ' First delete all data points for this log file
                        Using cmd As New SQLiteCommand("DELETE FROM LogData WHERE LogFileId = @LogFileId", connection, transaction)
                            cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                            cmd.ExecuteNonQuery()
                        End Using

                        ' Then delete the log file record
                        Dim rowsAffected As Integer = 0
                        Using cmd As New SQLiteCommand("DELETE FROM LogFiles WHERE Id = @LogFileId", connection, transaction)
                            cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                            rowsAffected = cmd.ExecuteNonQuery()
                        End Using

                        transaction.Commit()
                        Return rowsAffected > 0
                    Catch ex As Exception
                        transaction.Rollback()
                        ' The rollback restores any data rows already deleted in this transaction.
                        Return False
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all existing data points for a log file and re-imports from the original source file
    ''' </summary>
    Public Function ReloadLogFileFromOriginal(logFileId As Long) As Boolean
        ' Works in phases: read the stored path and name, make sure the source file still exists,
        ' clear the file's rows and set its count to 0 in one transaction, then re-import through
        ' LogFileScanner. It returns False if the record or the source file is missing or if any
        ' step throws. If the import itself fails after the clearing step has committed, the rows
        ' stay deleted and the count stays 0.
        Try
            ' First, get the original file information before deleting anything
            Dim logFileInfo As LogFileInfo = Nothing
            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                Using cmd As New SQLiteCommand("SELECT FilePath, FileName FROM LogFiles WHERE Id = @LogFileId", connection)
                    cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                    Using reader As SQLiteDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            logFileInfo = New LogFileInfo With {
                                .FilePath = reader("FilePath").ToString(),
                                .FileName = reader("FileName").ToString()
                            }
                        End If
                    End Using
                End Using
            End Using

            ' Check if we found the log file record
            If logFileInfo Is Nothing Then
                ' Checking before any delete means an unknown Id changes nothing.
                Return False
            End If

            ' Check if the original file still exists
            If Not File.Exists(logFileInfo.FilePath) Then
                ' Checking the source on disk before deleting means a file that has moved or been
                ' removed keeps its stored rows.
                Return False
            End If

            ' Delete all existing data points for this log file
            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                Using transaction As SQLiteTransaction = connection.BeginTransaction()
                    Try
                        ' Delete all data points for this log file
                        Using cmd As New SQLiteCommand("DELETE FROM LogData WHERE LogFileId = @LogFileId", connection, transaction)
                            cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                            cmd.ExecuteNonQuery()
                        End Using

                        ' Reset the DataLineCount to 0
                        Using cmd As New SQLiteCommand("UPDATE LogFiles SET DataLineCount = 0 WHERE Id = @LogFileId", connection, transaction)
                            cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                            cmd.ExecuteNonQuery()
                        End Using

                        ' The clear is committed before the scanner starts, so the scanner's own
                        ' inserts go into an already emptied file.
                        transaction.Commit()
                    Catch
                        transaction.Rollback()
                        Throw
                    End Try
                End Using
            End Using

            ' Now re-import the file from the original source
            Dim scanner As New LogFileScanner(Me)
            ' The scanner gets this helper and the existing logFileId, and the result's Success
            ' value becomes this method's return value.
            Dim importResult = scanner.ImportSingleFile(logFileInfo.FilePath, logFileId, False)

            Return importResult.Success

        Catch ex As Exception
            ' Return false if anything fails
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the DataLineCount field for a specific log file
    ''' </summary>
    Public Sub UpdateLogFileDataLineCount(logFileId As Long, dataLineCount As Integer)
        ' Sets the count to the given value without checking it against LogData. It runs as one
        ' statement with no transaction, and an unknown Id updates nothing.
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using cmd As New SQLiteCommand("UPDATE LogFiles SET DataLineCount = @DataLineCount WHERE Id = @LogFileId", connection)
                cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                cmd.Parameters.AddWithValue("@DataLineCount", dataLineCount)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Cleans a single log file by removing invalid data points 
    ''' If all data points are removed, deletes the entire log file
    ''' </summary>
    Public Function CleanSingleLogFile(logFileId As Long) As CleanSingleFileResult
        ' Reads the file's points into memory, filters them in code, then either deletes the whole
        ' file or replaces its rows with the kept ones. Its rules differ from CleanInvalidData:
        ' points with NULL coordinates are kept, and coordinates outside ±90/±180 are rejected.
        ' Errors are reported in ErrorMessage rather than thrown.
        Dim result As New CleanSingleFileResult()

        Try
            ' Get all data points for this log file
            Dim allDataPoints = GetLogData(logFileId)

            ' GetLogData returns an empty list for an unknown Id or a file with no rows, and in
            ' both cases the result reports nothing removed and the file is kept.
            If allDataPoints Is Nothing OrElse allDataPoints.Count = 0 Then
                ' File has no data points
                result.RemovedDataPoints = 0
                result.RemovedFile = False
                result.RemainingDataPoints = 0
                Return result
            End If

            ' Count original data points
            Dim originalCount = allDataPoints.Count
            
            ' Filter out invalid data points
            Dim validDataPoints As New List(Of LogDataPoint)()
            
            For Each dataPoint In allDataPoints
                Dim isValid As Boolean = True
                
                ' Check for invalid coordinates (0 or out of range)
                If dataPoint.Latitude.HasValue AndAlso dataPoint.Longitude.HasValue AndAlso
                   (dataPoint.Latitude.Value = 0 OrElse dataPoint.Longitude.Value = 0 OrElse
                   dataPoint.Latitude.Value < -90 OrElse dataPoint.Latitude.Value > 90 OrElse
                   dataPoint.Longitude.Value < -180 OrElse dataPoint.Longitude.Value > 180) Then
                    isValid = False
                End If
                
                ' Check for invalid altitude (0 - not negative as valid negative altitudes exist)
                If dataPoint.Altitude.HasValue AndAlso dataPoint.Altitude.Value = 0 Then
                    isValid = False
                End If
                
                If isValid Then
                    validDataPoints.Add(dataPoint)
                End If
            Next

            ' For example, 10 points with 4 rejected give RemovedDataPoints 4 and
            ' RemainingDataPoints 6.
            Dim removedCount = originalCount - validDataPoints.Count
            result.RemovedDataPoints = removedCount
            result.RemainingDataPoints = validDataPoints.Count

            If validDataPoints.Count = 0 Then
                ' All data points were invalid - remove the entire file
                result.RemovedFile = True
                result.RemovedDataPoints = originalCount
                result.RemainingDataPoints = 0
                
                ' Delete the log file and all its data
                DeleteLogFileAndData(logFileId)
            Else
                ' Some valid data remains - update the file
                result.RemovedFile = False
                
                ' Delete all existing data for this log file
                Using connection As New SQLiteConnection(connectionString)
                    connection.Open()
                    Using transaction As SQLiteTransaction = connection.BeginTransaction()
                        Try
                            ' Delete all data points for this log file
                            Using cmd As New SQLiteCommand("DELETE FROM LogData WHERE LogFileId = @LogFileId", connection, transaction)
                                cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                                cmd.ExecuteNonQuery()
                            End Using

                            ' Update the DataLineCount 
                            Using cmd As New SQLiteCommand("UPDATE LogFiles SET DataLineCount = @DataLineCount WHERE Id = @LogFileId", connection, transaction)
                                cmd.Parameters.AddWithValue("@LogFileId", logFileId)
                                cmd.Parameters.AddWithValue("@DataLineCount", validDataPoints.Count)
                                cmd.ExecuteNonQuery()
                            End Using

                            transaction.Commit()
                        Catch
                            transaction.Rollback()
                            Throw
                        End Try
                    End Using
                End Using

                ' Re-insert valid data points
                InsertLogDataBatch(logFileId, validDataPoints)
            End If

        Catch ex As Exception
            ' Fields set before the failure keep their values, so a caller should check
            ' ErrorMessage before trusting the counts.
            result.ErrorMessage = $"Error cleaning log file: {ex.Message}"
        End Try

        Return result
    End Function

#End Region

#Region "License Related Methods"

    ''' <summary>
    ''' Creates a new LicenseStorage on every call and returns its IsLicensed result.
    ''' </summary>
    Private Function IsLicensed() As Boolean
        Dim licenseStorage As New LicenseStorage()
        Return licenseStorage.IsLicensed()
    End Function

#End Region

End Class
