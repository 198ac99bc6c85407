''' <summary>
''' Testing form that rewrites the stored trial start date through TrialManager and shows the result
''' in a status label. Each button handler calls one TrialManager test method, shows a message box,
''' and then calls UpdateStatus. UpdateStatus reads the status text, remaining days and expiry date
''' back and combines them into the label text. InitializeComponent has to run before UpdateStatus
''' because UpdateStatus writes to lblStatus.
''' </summary>
Public Class TrialTestForm

    Public Sub New()
        InitializeComponent()
        UpdateStatus()
    End Sub

    Private Sub BtnResetTrial_Click(sender As Object, e As EventArgs)
        Try
            TrialManager.ResetTrialToCurrentDate()
            MessageBox.Show("Trial reset to current date. Restart the main application to see changes.", "Trial Reset", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateStatus()
        Catch ex As Exception
            MessageBox.Show($"Error resetting trial: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnExpireIn1Day_Click(sender As Object, e As EventArgs)
        Try
            ' SetTrialToExpireInDays(1) stores a start date of now plus 1 day minus 60 days, so
            ' the saved date is 59 days before today.
            TrialManager.SetTrialToExpireInDays(1)
            MessageBox.Show("Trial set to expire in 1 day. Restart the main application to see changes.", "Trial Set", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateStatus()
        Catch ex As Exception
            MessageBox.Show($"Error setting trial: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnExpireIn7Days_Click(sender As Object, e As EventArgs)
        Try
            TrialManager.SetTrialToExpireInDays(7)
            MessageBox.Show("Trial set to expire in 7 days. Restart the main application to see changes.", "Trial Set", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateStatus()
        Catch ex As Exception
            MessageBox.Show($"Error setting trial: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnExpireNow_Click(sender As Object, e As EventArgs)
        Try
            ' SetTrialToExpired passes -1, so the start date lands 61 days back and the expiry
            ' falls yesterday. GetDaysRemaining clamps the negative count to 0, so the status
            ' reads "Trial Expired".
            TrialManager.SetTrialToExpired()
            MessageBox.Show("Trial set to expired. Restart the main application to see changes.", "Trial Expired", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateStatus()
        Catch ex As Exception
            MessageBox.Show($"Error setting trial: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnShowStatus_Click(sender As Object, e As EventArgs)
        UpdateStatus()
    End Sub

    Private Sub UpdateStatus()
        Try
            Dim status As String = TrialManager.GetTrialStatusText()
            ' GetTrialStatusText checks LicenseStorage first, so a licensed install shows
            ' "Licensed", while the days and expiry lines still come from the stored start date.
            Dim daysRemaining As Integer? = TrialManager.GetDaysRemaining()
            Dim expiryDate As DateTime? = TrialManager.GetTrialExpiryDate()

            Dim statusText As String = $"Current Status: {status}" & vbCrLf
            ' Both values are Nothing when no start date is found in the registry or the settings,
            ' or when it fails to parse; the matching lines are then left out of the label.
            If daysRemaining.HasValue Then
                statusText += $"Days Remaining: {daysRemaining.Value}" & vbCrLf
            End If
            If expiryDate.HasValue Then
                statusText += $"Expiry Date: {expiryDate.Value:yyyy-MM-dd}"
            End If

            lblStatus.Text = statusText
        Catch ex As Exception
            lblStatus.Text = $"Error getting status: {ex.Message}"
        End Try
    End Sub
End Class
