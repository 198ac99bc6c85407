' Finds device log files, skips those already recorded, parses the rest with a shared
' LogFileParser and stores each file record and its points through DatabaseHelper. ScanFolder
' walks a whole folder tree and collects per-file outcomes, while ImportSingleFile handles one
' path and can attach data to an existing record. Both identify a file by the hash from
' GenerateFastFileHash, which IsFileAlreadyImported uses to detect duplicates. Changing the hash
' scheme therefore makes earlier imports look new.
Imports System.IO
Imports System.Security.Cryptography

Public Class LogFileScanner
    Private ReadOnly dbHelper As DatabaseHelper
    Private ReadOnly parser As LogFileParser

    Public Sub New(databaseHelper As DatabaseHelper)
        dbHelper = databaseHelper
        parser = New LogFileParser()
    End Sub

    ''' <summary>
    ''' Searches subfolders too. The callback gets a message plus the 1-based position and total,
    ''' for example 3 and 10 for the third of ten files, before that file is processed. A failure on
    ''' one file goes into Errors and the loop moves on. A failure while listing the folder ends the
    ''' scan, setting ErrorMessage and leaving TotalScanned at its default.
    ''' </summary>
    Public Function ScanFolder(folderPath As String, progressCallback As Action(Of String, Integer, Integer)) As ScanResult
        Dim result As New ScanResult()

        If Not Directory.Exists(folderPath) Then
            result.ErrorMessage = "Selected folder does not exist."
            Return result
        End If

        Try
            ' Get all .log files
            Dim logFiles = Directory.GetFiles(folderPath, "*.log", SearchOption.AllDirectories)
            Dim totalFiles = logFiles.Length
            Dim processedCount = 0

            For Each filePath In logFiles
                processedCount += 1

                ' Update progress
                If progressCallback IsNot Nothing Then
                    progressCallback($"Processing {processedCount} of {totalFiles}: {Path.GetFileName(filePath)}", processedCount, totalFiles)
                End If

                Try
                    ' Get file info
                    Dim fileInfo As New FileInfo(filePath)
                    ' The hash comes first, so an already-imported file is counted in SkippedCount
                    ' without being parsed.
                    Dim fileHash As String = GenerateFastFileHash(filePath)

                    ' Check if file already imported
                    If Not dbHelper.IsFileAlreadyImported(fileHash) Then
                        ' Parse the log file
                        Dim parsedFile As ParsedLogFile = parser.ParseLogFile(filePath)

                        If parsedFile.IsValid Then
                            ' Insert log file record
                            Dim logFileId As Long = dbHelper.InsertLogFile(
                                fileInfo.Name,
                                filePath,
                                fileInfo.Length,
                                fileHash,
                                parsedFile.StartDateTime,
                                parsedFile.DataLineCount,
                                parsedFile.SerialNumber,
                                parsedFile.FirmwareVersion
                            )

                            ' Insert log data; if that fails, the file record goes too, so a
                            ' later scan imports the file again
                            Try
                                dbHelper.InsertLogDataBatch(logFileId, parsedFile.DataPoints)
                            Catch
                                dbHelper.DeleteLogFileAndData(logFileId)
                                ' Rethrowing after the cleanup sends the original exception to the
                                ' per-file catch below, which records it in Errors.
                                Throw
                            End Try

                            ' Add to imported files list
                            result.ImportedFiles.Add(New LogFileInfo() With {
                                .FileName = fileInfo.Name,
                                .FilePath = filePath,
                                .FileSize = fileInfo.Length,
                                .StartDateTime = parsedFile.StartDateTime,
                                .DataLineCount = parsedFile.DataLineCount,
                                .ImportDate = DateTime.Now,
                                .SerialNumber = parsedFile.SerialNumber,
                                .FirmwareVersion = parsedFile.FirmwareVersion
                            })

                            result.ImportedCount += 1
                        Else
                            ' Add error
                            result.Errors.Add($"Failed to parse {Path.GetFileName(filePath)}: {parsedFile.ErrorMessage}")
                        End If
                    Else
                        ' File already imported
                        result.SkippedCount += 1
                    End If

                Catch ex As Exception
                    result.Errors.Add($"Error processing {Path.GetFileName(filePath)}: {ex.Message}")
                End Try
            Next

            ' Counts every file found, including skipped and failed ones.
            result.TotalScanned = logFiles.Length

        Catch ex As Exception
            result.ErrorMessage = $"Error scanning folder: {ex.Message}"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Failures come back in ErrorMessage, not as exceptions, and Success is set only at the end.
    ''' With existingLogFileId, the duplicate-hash check and record insert are skipped: that
    ''' record's line count is updated and the new points are added under it.
    ''' </summary>
    Public Function ImportSingleFile(filePath As String, Optional existingLogFileId As Long? = Nothing, Optional skipCleaning As Boolean = False) As ImportResult
        Dim result As New ImportResult()

        Try
            If Not File.Exists(filePath) Then
                result.ErrorMessage = "File does not exist."
                Return result
            End If

            Dim fileInfo As New FileInfo(filePath)
            Dim fileHash As String = GenerateFastFileHash(filePath)

            ' Parse the log file
            Dim parsedFile As ParsedLogFile = parser.ParseLogFile(filePath)

            If Not parsedFile.IsValid Then
                result.ErrorMessage = $"Failed to parse file: {parsedFile.ErrorMessage}"
                Return result
            End If
            Dim logFileId As Long

            If existingLogFileId.HasValue Then
                logFileId = existingLogFileId.Value
                ' Update DataLineCount for the existing LogFile
                dbHelper.UpdateLogFileDataLineCount(logFileId, parsedFile.DataLineCount)
            Else
                ' Check if file already imported
                If dbHelper.IsFileAlreadyImported(fileHash) Then
                    result.ErrorMessage = "File is already imported."
                    Return result
                End If

                ' Insert log file record with parsed data
                logFileId = dbHelper.InsertLogFile(
                    fileInfo.Name,
                    filePath,
                    fileInfo.Length,
                    fileHash,
                    parsedFile.StartDateTime,
                    parsedFile.DataLineCount,
                        parsedFile.SerialNumber,
                        parsedFile.FirmwareVersion
                    )
            End If

            ' Insert log data
            dbHelper.InsertLogDataBatch(logFileId, parsedFile.DataPoints)

            result.Success = True
            result.LogFileId = logFileId
            result.DataLineCount = parsedFile.DataLineCount

        Catch ex As Exception
            result.ErrorMessage = $"Error importing file: {ex.Message}"
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Files under 1 MiB (1,048,576 bytes) get a full MD5. Larger files hash 2,056 bytes: the
    ''' 8-byte length plus the first and last 1,024 bytes, so edits confined to the middle leave the
    ''' value unchanged. Either way the result is 32 lowercase hex characters. Any error falls back
    ''' to a full hash; if that also fails, the exception reaches the caller.
    ''' </summary>
    Private Function GenerateFastFileHash(filePath As String) As String
        Try
            Dim fileInfo As New FileInfo(filePath)
            Dim fileSize As Long = fileInfo.Length

            ' For small files (< 1MB), read the entire file for accuracy
            If fileSize < 1024 * 1024 Then
                Return GenerateFileHash(filePath)
            End If

            ' For larger files, use a sampling approach for speed
            ' Read first 1KB, last 1KB, and file size as a simple hash
            Using fileStream As FileStream = File.OpenRead(filePath)
                Dim sampleData(2047) As Byte ' 2KB total (1KB + 1KB)

                ' Read first 1KB
                fileStream.Read(sampleData, 0, 1024)

                ' Read last 1KB
                fileStream.Seek(-1024, SeekOrigin.End)
                ' The 1 MiB threshold keeps the file long enough that Seek stays in range and the
                ' two samples do not overlap.
                fileStream.Read(sampleData, 1024, 1024)

                ' Create MD5 hash from sample data + file size
                Using md5 As MD5 = MD5.Create()
                    Dim sizeBytes() As Byte = BitConverter.GetBytes(fileSize)
                    Dim combinedData(sizeBytes.Length + sampleData.Length - 1) As Byte

                    Array.Copy(sizeBytes, 0, combinedData, 0, sizeBytes.Length)
                    Array.Copy(sampleData, 0, combinedData, sizeBytes.Length, sampleData.Length)
                    Dim hashBytes As Byte() = md5.ComputeHash(combinedData)
                    Return BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant()
                End Using
            End Using

        Catch
            ' Fallback to full hash if anything goes wrong
            Return GenerateFileHash(filePath)
        End Try
    End Function
    ''' <summary>
    ''' MD5 reads the stream through rather than loading the file into memory, and the digest is
    ''' formatted like the sampled hash.
    ''' </summary>
    Private Function GenerateFileHash(filePath As String) As String
        Using md5 As MD5 = MD5.Create()
            Using fileStream As FileStream = File.OpenRead(filePath)
                Dim hashBytes As Byte() = md5.ComputeHash(fileStream)
                Return BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

End Class
