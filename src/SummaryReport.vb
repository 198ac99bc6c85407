''' <summary>
''' Units are as noted on each record; the source file properties start as Nothing and pair with the
''' matching Max figure.
''' </summary>
Public Class SummaryReport
    ' Total logs and total log hours
    Public Property TotalLogs As Integer = 0
    Public Property TotalHours As Double = 0.0 ' Hours with decimals

    ' Flight Records
    Public Property MaxAltitude As Double = 0.0 ' Meters
    Public Property MaxRateOfClimb As Double = 0.0 ' Meters/second
    Public Property MaxDescentRate As Double = 0.0 ' Meters/second
    Public Property MaxSpeedOverGround As Double = 0.0 ' Km/h
    Public Property MaxTopT As Double = 0.0 ' Degrees Celsius
    Public Property MaxFlightDuration As Double = 0.0 ' Hours with decimal

    ' Source files for each record (foreign key to LogFiles table)
    Public Property MaxAltitudeFile As LogFileInfo = Nothing
    Public Property MaxRateOfClimbFile As LogFileInfo = Nothing
    Public Property MaxDescentRateFile As LogFileInfo = Nothing
    Public Property MaxSpeedOverGroundFile As LogFileInfo = Nothing
    Public Property MaxTopTFile As LogFileInfo = Nothing
    Public Property MaxFlightDurationFile As LogFileInfo = Nothing

    ' Error handling
    Public Property ErrorMessage As String = ""
    ''' <summary>
    ''' An ErrorMessage of Nothing or empty means no error; any other text, even whitespace, counts
    ''' as one.
    ''' </summary>
    Public ReadOnly Property HasError As Boolean
        Get
            Return Not String.IsNullOrEmpty(ErrorMessage)
        End Get
    End Property
End Class
