''' <summary>
''' Carries removed and remaining point counts, a file-removed flag and error text.
''' </summary>
Public Class CleanSingleFileResult
    Public Property RemovedDataPoints As Integer = 0
    Public Property RemainingDataPoints As Integer = 0
    Public Property RemovedFile As Boolean = False
    Public Property ErrorMessage As String = ""
End Class
