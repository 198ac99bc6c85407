' Reads a device log made of one header line followed by data lines and turns it into a
' ParsedLogFile. ParseLogFile checks the header for serial, firmware, date and time. It then hands
' each non-blank data line to the strict regex path in ParseDataLine, or to the key/value fallback
' in ParseLegacyDataLine when the regex fails. Both paths share helpers that turn absent or
' unparseable fields into Nothing instead of throwing. Timestamps are not read from the data lines
' but derived from the header time in two-second steps.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class LogFileParser
    ''' <summary>
    ''' Both patterns are built once and reused for every line this instance parses; Match finds the
    ''' fields anywhere in a line, so text around them is tolerated.
    ''' </summary>
    Private ReadOnly headerPattern As Regex
    Private ReadOnly dataPattern As Regex

    ''' <summary>
    ''' Captures are read by position elsewhere: header groups 1 to 4 are serial, firmware, date and
    ''' time, and data groups 1 to 16 follow the order ALT through BRDT, so reordering captures here
    ''' must be mirrored in ParseLogFile and ParseDataLine.
    ''' </summary>
    Public Sub New()
        ' Header pattern: SN=710549-SLIP0009 FWVER=1.0.5.1394577 DATE=2025-09-18 TIME=15:07:45
        headerPattern = New Regex("SN=([^\s]+)\s+FWVER=([^\s]+)\s+DATE=(\d{4}-\d{2}-\d{2})\s+TIME=(\d{2}:\d{2}:\d{2})")

        ' Data pattern: ALT=-20 BAR=846.5 ROC=0.0 TOPTS=0 TOPT=-345.8 AMBT=26.5 AMBHUM=48.9 GPSS=1 SOG=000.2 COG=57.4 LONG=4916.434866 LAT=12333.590415 MSLALT=33.0 GPSDAT=280925 BATM=4.2 BRDT=47.9
        dataPattern = New Regex("ALT=([-\d.]+)\s+BAR=([-\d.]+)\s+ROC=([-\d.]+)\s+TOPTS=(\d+)\s+TOPT=([-\d.]+)\s+AMBT=([-\d.]+)\s+AMBHUM=([-\d.]+)\s+GPSS=(\d+)\s+SOG=([-\d.]+)\s+COG=([-\d.]+)\s+LONG=([-\d.]+(?:X|[EW])?)\s+LAT=([-\d.]+(?:X|[NS])?)\s+MSLALT=([-\d.]+)\s+GPSDAT=(\d+)\s+BATM=([-\d.]+)\s+BRDT=([-\d.]+)")
    End Sub

    ''' <summary>
    ''' Never throws: any exception, such as an unreadable path, is reported through ErrorMessage
    ''' with IsValid left False. On success ErrorMessage holds the diagnostics text, so callers must
    ''' test IsValid, not an empty ErrorMessage.
    ''' </summary>
    Public Function ParseLogFile(filePath As String) As ParsedLogFile
        Dim result As New ParsedLogFile()

        Try
            Dim lines = File.ReadAllLines(filePath)
            If lines.Length = 0 Then
                result.ErrorMessage = "File is empty"
                Return result
            End If

            ' Parse header
            Dim headerMatch = headerPattern.Match(lines(0))
            If Not headerMatch.Success Then
                result.ErrorMessage = "Invalid header format"
                Return result
            End If

            ' Extract header info
            result.SerialNumber = headerMatch.Groups(1).Value
            result.FirmwareVersion = headerMatch.Groups(2).Value
            Dim dateStr = headerMatch.Groups(3).Value
            Dim timeStr = headerMatch.Groups(4).Value

            ' Parse start date/time and mark as UTC
            Dim startDateTime As DateTime
            If DateTime.TryParse($"{dateStr} {timeStr}", startDateTime) Then
                ' SpecifyKind only labels the parsed clock time as UTC; no offset is applied.
                result.StartDateTime = DateTime.SpecifyKind(startDateTime, DateTimeKind.Utc)
            Else
                result.ErrorMessage = "Invalid date/time format in header"
                Return result
            End If

            ' Parse data lines (skip header)
            result.DataPoints = New List(Of LogDataPoint)(lines.Length - 1)
            ' Counts data points emitted, not lines read: blank lines skip the increment via
            ' Continue For. Example: with start 12:00:00, the third non-blank data line has
            ' timeIncrement 2 and gets 12:00:04.
            Dim timeIncrement As Integer = 0 ' Start with 0 for the first data point
            Dim totalLines As Integer = lines.Length
            Dim nonBlankLines As Integer = 0
            Dim matchedDataLines As Integer = 0
            Dim unmatchedLines As New List(Of String)

            For i As Integer = 1 To lines.Length - 1
                Dim line = lines(i)
                If String.IsNullOrWhiteSpace(line) Then Continue For
                nonBlankLines += 1
                Dim dataMatch = dataPattern.Match(line)
                If dataMatch.Success Then
                    matchedDataLines += 1
                    ' Calculate timestamp for this data point (first point gets start time, subsequent ones get 2-second increments)
                    Dim dataPoint As LogDataPoint = ParseDataLine(dataMatch, line)
                    Dim pointTimestamp As DateTime = result.StartDateTime.Value.AddSeconds(timeIncrement * 2)
                    dataPoint.Timestamp = pointTimestamp

                    ' Add to the list
                    result.DataPoints.Add(dataPoint)
                Else
                    ' Legacy format: fallback to key-value pair parsing
                    Dim legacyDataPoint As LogDataPoint = ParseLegacyDataLine(line)
                    ' A line matching neither format still becomes a point here, with only RawData
                    ' filled and every field Nothing, and it still takes a two-second slot.
                    legacyDataPoint.Timestamp = result.StartDateTime.Value.AddSeconds(timeIncrement * 2)
                    result.DataPoints.Add(legacyDataPoint)
                End If
                timeIncrement += 1
            Next

            ' Diagnostics
            Dim diag = $"Total lines: {totalLines}, Processed non-blank lines: {nonBlankLines}, " &
                       $"Matched data lines: {matchedDataLines}, Data points added: {result.DataPoints.Count}"
            If unmatchedLines.Count > 0 Then
                diag &= $", Unmatched lines: {unmatchedLines.Count}"
                If unmatchedLines.Count <= 5 Then
                    diag &= vbCrLf & "Unmatched lines:" & vbCrLf & String.Join(vbCrLf, unmatchedLines)
                Else
                    diag &= vbCrLf & "First 5 unmatched lines:" & vbCrLf & String.Join(vbCrLf, unmatchedLines.Take(5))
                End If
            End If
            result.ErrorMessage = diag ' Always include diagnostics for now
            ' DataLineCount therefore includes fallback and unparsed lines; the regex-matched
            ' count appears only in the diagnostics text.
            result.DataLineCount = result.DataPoints.Count
            result.IsValid = True

        Catch ex As Exception
            result.ErrorMessage = $"Error parsing file: {ex.Message}"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Each helper returns Nothing for a value it cannot parse, so one bad field leaves the others
    ''' intact; Timestamp is left for the caller to set.
    ''' </summary>
    Private Function ParseDataLine(match As Match, rawLine As String) As LogDataPoint
        Dim dataPoint As New LogDataPoint() With {
            .RawData = rawLine
        }

        Try
            ' Extract values with additional error checking
            dataPoint.Altitude = ParseDouble(match.Groups(1).Value)
            dataPoint.Barometric = ParseDouble(match.Groups(2).Value)
            dataPoint.RateOfClimb = ParseDouble(match.Groups(3).Value)
            dataPoint.TopTS = ParseInteger(match.Groups(4).Value)
            dataPoint.TopT = ParseDouble(match.Groups(5).Value)
            dataPoint.AmbientTemp = ParseDouble(match.Groups(6).Value)
            dataPoint.AmbientHumidity = ParseDouble(match.Groups(7).Value)
            dataPoint.GpsStatus = ParseInteger(match.Groups(8).Value)
            dataPoint.SpeedOverGround = ParseSOG(match.Groups(9).Value)
            dataPoint.CourseOverGround = ParseDouble(match.Groups(10).Value)
            dataPoint.Longitude = ParseCoordinate(match.Groups(11).Value)
            dataPoint.Latitude = ParseCoordinate(match.Groups(12).Value)
            dataPoint.MslAltitude = ParseDouble(match.Groups(13).Value)
            dataPoint.GpsDate = ParseInteger(match.Groups(14).Value)
            dataPoint.BatteryVoltage = ParseDouble(match.Groups(15).Value)
            dataPoint.BoardTemp = ParseDouble(match.Groups(16).Value)

        Catch ex As Exception
            ' If parsing fails, store the raw data
            dataPoint.RawData = rawLine
        End Try

        Return dataPoint
    End Function

    ''' <summary>
    ''' InvariantCulture makes the dot the decimal separator on any machine locale, so "12.5" gives
    ''' 12.5. The regex groups cannot contain X, so the "X" check matters only for values from the
    ''' fallback parser.
    ''' </summary>
    Private Function ParseDouble(value As String) As Double?
        If String.IsNullOrEmpty(value) OrElse value = "X" Then
            Return Nothing
        End If

        Dim result As Double
        If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            Return result
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same rules as ParseDouble; Double.TryParse accepts leading zeros, so "003.4" gives 3.4.
    ''' </summary>
    Private Function ParseSOG(value As String) As Double?
        ' Handle SOG values that might have leading zeros - just parse as double
        If String.IsNullOrEmpty(value) OrElse value = "X" Then
            Return Nothing
        End If

        Dim result As Double
        If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            Return result
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the current culture, unlike the double helpers. Leading zeros are dropped, so "010125"
    ''' becomes 10125.
    ''' </summary>
    Private Function ParseInteger(value As String) As Integer?
        If String.IsNullOrEmpty(value) OrElse value = "X" Then
            Return Nothing
        End If

        Dim result As Integer
        If Integer.TryParse(value, result) Then
            Return result
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The X check runs before the direction strip. Example: "4930.5W" strips to 4930.5 with
    ''' direction W, converts to 49.508333 and returns -49.508333; with no letter the result stays
    ''' positive.
    ''' </summary>
    Private Function ParseCoordinate(value As String) As Double?
        If String.IsNullOrEmpty(value) Then Return Nothing

        ' Handle special case where coordinate ends with 'X'
        If value.EndsWith("X") Then
            Return Nothing ' Invalid/missing coordinate data
        End If

        ' Handle coordinate parsing
        ' Remove any trailing direction letters for parsing
        Dim direction As String = ""
        Dim coordValue As String = value
        If value.EndsWith("E") OrElse value.EndsWith("W") OrElse value.EndsWith("N") OrElse value.EndsWith("S") Then
            direction = value.Substring(value.Length - 1, 1)
            coordValue = value.Substring(0, value.Length - 1)
        End If
        Dim result As Double
        If Double.TryParse(coordValue, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            ' Convert from DDMM.MMMMMM format to DD.DDDDDD format
            Dim decimalValue As Double = ConvertDdmmToDecimal(result)
            ' Apply direction sign
            If direction = "S" OrElse direction = "W" Then
                decimalValue = -decimalValue
            End If
            Return decimalValue
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Hundreds and above are whole degrees, the remainder is minutes: 4930.5 gives 49 + 30.5/60 =
    ''' 49.508333. The sign comes from the direction letter in ParseCoordinate.
    ''' </summary>
    Private Function ConvertDdmmToDecimal(ddmmValue As Double) As Double
        ' Convert from DDMM.MMMMMM format to DD.DDDDDD format
        Dim degrees As Integer = CInt(Math.Floor(ddmmValue / 100))
        Dim minutes As Double = ddmmValue - (degrees * 100)
        Return degrees + (minutes / 60.0)
    End Function

    ''' <summary>
    ''' Splits on spaces only, so tab-separated pairs stay joined. Parts with more than one '=' and
    ''' unknown keys are ignored, and a repeated key overwrites the earlier value.
    ''' </summary>
    Private Function ParseLegacyDataLine(line As String) As LogDataPoint
        ' Fallback for legacy format: parse KEY=VALUE pairs
        Dim dataPoint As New LogDataPoint() With {.RawData = line}
        Dim parts As String() = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
        For Each part In parts
            If part.Contains("=") Then
                Dim kv = part.Split("="c)
                If kv.Length = 2 Then
                    Dim key = kv(0).Trim()
                    Dim value = kv(1).Trim()
                    Select Case key
                        Case "ALT" : dataPoint.Altitude = ParseDouble(value)
                        Case "BAR" : dataPoint.Barometric = ParseDouble(value)
                        Case "ROC" : dataPoint.RateOfClimb = ParseDouble(value)
                        Case "TOPTS" : dataPoint.TopTS = ParseInteger(value)
                        Case "TOPT" : dataPoint.TopT = ParseDouble(value)
                        Case "AMBT" : dataPoint.AmbientTemp = ParseDouble(value)
                        Case "AMBHUM" : dataPoint.AmbientHumidity = ParseDouble(value)
                        Case "GPSS" : dataPoint.GpsStatus = ParseInteger(value)
                        Case "SOG" : dataPoint.SpeedOverGround = ParseSOG(value)
                        Case "COG" : dataPoint.CourseOverGround = ParseDouble(value)
                        Case "LONG" : dataPoint.Longitude = ParseCoordinate(value)
                        Case "LAT" : dataPoint.Latitude = ParseCoordinate(value)
                        Case "MSLALT" : dataPoint.MslAltitude = ParseDouble(value)
                        Case "GPSDAT" : dataPoint.GpsDate = ParseInteger(value)
                        Case "BATM" : dataPoint.BatteryVoltage = ParseDouble(value)
                        Case "BRDT" : dataPoint.BoardTemp = ParseDouble(value)
                    End Select
                End If
            End If
        Next
        Return dataPoint
    End Function
End Class
