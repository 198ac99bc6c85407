''' <summary>
''' Records a log file's path, size, line count, timestamps and source device.
''' </summary>
Public Class LogFileInfo
    Public Property FileName As String
    Public Property FilePath As String
    Public Property FileSize As Long
    ''' <summary>
    ''' Nullable, unlike ImportDate, so it can be left unset.
    ''' </summary>
    Public Property StartDateTime As DateTime?
    Public Property DataLineCount As Integer
    Public Property ImportDate As DateTime
    Public Property SerialNumber As String
    Public Property FirmwareVersion As String

End Class
