''' <summary>
''' Collects totals, imported file records and error messages from a scan; HasErrors is True when
''' either ErrorMessage is non-empty or the Errors list holds anything.
''' </summary>
Public Class ScanResult

    Public Property TotalScanned As Integer = 0
    Public Property ImportedCount As Integer = 0
    Public Property SkippedCount As Integer = 0
    Public Property ImportedFiles As New List(Of LogFileInfo)
    Public Property Errors As New List(Of String)

    Public Property ErrorMessage As String = ""

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return Not String.IsNullOrEmpty(ErrorMessage) OrElse Errors.Count > 0
        End Get
    End Property

End Class
