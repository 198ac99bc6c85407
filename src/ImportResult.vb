''' <summary>
''' Holds an import outcome; its defaults mean failure, zero lines, no message.
''' </summary>
Public Class ImportResult

    Public Property Success As Boolean = False
    Public Property LogFileId As Long = 0
    Public Property DataLineCount As Integer = 0
    Public Property ErrorMessage As String = ""

End Class
