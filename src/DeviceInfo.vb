''' <summary>
''' Holds a device's serial number, firmware version and file count.
''' </summary>
Public Class DeviceInfo
    Public Property SerialNumber As String
    Public Property FirmwareVersion As String
    Public Property FileCount As Integer
    Public ReadOnly Property DisplayText As String
        Get
            ' Rebuilt on each read, so it follows later property changes.
            Return $"{SerialNumber} - {FileCount} files"
        End Get
    End Property

End Class
