Imports System.IO

Public Class RegistrationForm

    Public Sub New()
        InitializeComponent()
        ' Must follow InitializeComponent, since it writes to the labels and the Clear button that
        ' call creates.
        LoadCurrentUserInfo()
    End Sub

    ''' <summary>
    ''' Reads the stored key and sets the status label and Clear button: gray with Clear disabled
    ''' when nothing is stored, green with the name before the first dash when the key validates,
    ''' red otherwise. Clear stays enabled for a stored but invalid key so it can still be removed,
    ''' and is disabled if reading throws.
    ''' </summary>
    Private Sub LoadCurrentUserInfo()
        Try
            Dim storage As New LicenseStorage()
            Dim currentLicense As String = storage.LoadLicense()

            If String.IsNullOrEmpty(currentLicense) Then
                lblCurrentUser.Text = "No license registered"
                lblCurrentUser.ForeColor = Color.Gray
                btnClear.Enabled = False
            Else
                Dim licenseManager As New SimpleLicenseManager()
                
                If licenseManager.ValidateLicenseKey(currentLicense) Then
                    ' For "Sales-00A1B2C3" the label shows "Registered to: Sales".
                    Dim parts As String() = currentLicense.Split("-")
                    If parts.Length >= 1 Then
                        Dim customerName As String = parts(0)
                        lblCurrentUser.Text = $"Registered to: {customerName}"
                        lblCurrentUser.ForeColor = Color.Green
                        btnClear.Enabled = True
                    Else
                        lblCurrentUser.Text = "Invalid license format"
                        lblCurrentUser.ForeColor = Color.Red
                        btnClear.Enabled = True
                    End If
                Else
                    lblCurrentUser.Text = "Invalid or expired license"
                    lblCurrentUser.ForeColor = Color.Red
                    btnClear.Enabled = True
                End If
            End If
        Catch ex As Exception
            lblCurrentUser.Text = "Error loading license info"
            lblCurrentUser.ForeColor = Color.Red
            btnClear.Enabled = False
        End Try
    End Sub

    Private Sub BtnActivate_Click(sender As Object, e As EventArgs) Handles btnActivate.Click
        ' Trimming before saving keeps the stored text identical to what LoadLicense returns.
        Dim licenseKey As String = txtLicenseKey.Text.Trim()

        If String.IsNullOrEmpty(licenseKey) Then
            lblStatus.Text = "Please enter a license key"
            Return
        End If

        Try
            Dim manager As New SimpleLicenseManager()
            ' Only a key whose hash checks out is saved; an invalid one leaves any existing stored
            ' key untouched.
            If manager.ValidateLicenseKey(licenseKey) Then
                Dim storage As New LicenseStorage()
                storage.SaveLicense(licenseKey)
                MessageBox.Show("License activated successfully!", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Setting DialogResult to OK makes ShowDialog return OK to whoever opened the
                ' form.
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                lblStatus.Text = "Invalid license key"
            End If
        Catch ex As Exception
            ' Save failures arrive here wrapped by LicenseStorage, so ex.Message is its generic
            ' text rather than the file error.
            lblStatus.Text = $"Error activating license: {ex.Message}"
        End Try
    End Sub

    Private Sub BtnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        Dim result As DialogResult = MessageBox.Show(
            "Are you sure you want to clear the current registration? This action cannot be undone.",
            "Clear Registration",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning)

        If result = DialogResult.Yes Then
            Try
                Dim storage As New LicenseStorage()
                Dim currentLicense As String = storage.LoadLicense()
                
                ' The stored key is read only to choose between clearing and the "nothing to
                ' clear" message.
                If Not String.IsNullOrEmpty(currentLicense) Then
                    Try
                        ' Rebuilds LicenseStorage's file path by hand; it must stay in step with
                        ' the constructor there.
                        Dim licensePath As String = Path.Combine(
                            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SelneTo"),
                            "license.key")
                        
                        ' A failed delete is swallowed, so the success message below still
                        ' appears.
                        If File.Exists(licensePath) Then
                            File.Delete(licensePath)
                        End If
                    Catch deleteEx As Exception
                    End Try
                    
                    MessageBox.Show("Registration cleared successfully!", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Refreshes the label and Clear button before the form closes with OK.
                    LoadCurrentUserInfo()
                    txtLicenseKey.Clear()
                    lblStatus.Text = ""
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                Else
                    MessageBox.Show("No registration to clear.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                MessageBox.Show($"Error clearing registration: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Cancel closes without touching the stored key.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
