''' <summary>
''' Help > About: the program's name and version.
''' </summary>
Public Class AboutForm

    Public Sub New()
        InitializeComponent()
        lblVersion.Text = $"Version {GetType(AboutForm).Assembly.GetName().Version}"
    End Sub

End Class
