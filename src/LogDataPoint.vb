''' <summary>
''' Holds one timestamped log record, with an Id, optional sensor and GPS readings, and its raw data
''' string.
''' </summary>
Public Class LogDataPoint
    Public Property Id As Long
    Public Property Timestamp As DateTime
    ''' <summary>
    ''' Every reading is nullable, so a field can be absent without a placeholder number.
    ''' </summary>
    Public Property Altitude As Double?
    Public Property Barometric As Double?
    Public Property RateOfClimb As Double?
    Public Property TopTS As Integer?
    Public Property TopT As Double?
    Public Property AmbientTemp As Double?
    Public Property AmbientHumidity As Double?
    Public Property GpsStatus As Integer?
    Public Property SpeedOverGround As Double?
    Public Property CourseOverGround As Double?
    Public Property Longitude As Double?
    Public Property Latitude As Double?
    Public Property MslAltitude As Double?
    ''' <summary>
    ''' Typed as a nullable Integer, not a DateTime.
    ''' </summary>
    Public Property GpsDate As Integer?
    Public Property BatteryVoltage As Double?
    Public Property BoardTemp As Double?

    Public Property RawData As String
End Class
