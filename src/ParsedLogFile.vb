''' <summary>
''' Carries one file's parse outcome; IsValid starts False and DataPoints starts empty, so early
''' failures return usable defaults.
''' </summary>
Public Class ParsedLogFile
    Public Property SerialNumber As String = ""
    Public Property FirmwareVersion As String = ""
    Public Property StartDateTime As DateTime?
    Public Property DataPoints As New List(Of LogDataPoint)
    Public Property DataLineCount As Integer = 0
    Public Property IsValid As Boolean = False
    Public Property ErrorMessage As String = ""
End Class
