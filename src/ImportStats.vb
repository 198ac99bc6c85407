''' <summary>
''' Holds totals of files, size and data lines for an import.
''' </summary>
Public Class ImportStats
    Public Property TotalFiles As Integer
    Public Property TotalSize As Long
    Public Property TotalDataLines As Integer
End Class
