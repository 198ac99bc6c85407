Partial Class RegistrationForm
    Inherits System.Windows.Forms.Form

    Private txtLicenseKey As TextBox
    Private WithEvents btnActivate As Button
    Private WithEvents btnCancel As Button
    Private WithEvents btnClear As Button
    Private lblStatus As Label
    Friend WithEvents lblCurrentUserTitle As Label
    Friend WithEvents separator As Label
    Friend WithEvents lblLicense As Label
    Private lblCurrentUser As Label

    Private Sub InitializeComponent()
        Me.lblCurrentUserTitle = New Label()
        Me.lblCurrentUser = New Label()
        Me.separator = New Label()
        Me.lblLicense = New Label()
        Me.txtLicenseKey = New TextBox()
        Me.lblStatus = New Label()
        Me.btnActivate = New Button()
        Me.btnClear = New Button()
        Me.btnCancel = New Button()
        Me.SuspendLayout()
        
        Me.lblCurrentUserTitle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        Me.lblCurrentUserTitle.Location = New Point(20, 20)
        Me.lblCurrentUserTitle.Name = "lblCurrentUserTitle"
        Me.lblCurrentUserTitle.Size = New Size(120, 20)
        Me.lblCurrentUserTitle.TabIndex = 0
        Me.lblCurrentUserTitle.Text = "Current Registration:"
        Me.lblCurrentUser.ForeColor = Color.Gray
        Me.lblCurrentUser.Location = New Point(20, 45)
        Me.lblCurrentUser.Name = "lblCurrentUser"
        Me.lblCurrentUser.Size = New Size(400, 20)
        Me.lblCurrentUser.TabIndex = 1
        Me.lblCurrentUser.Text = "No license registered"
        Me.separator.ForeColor = Color.LightGray
        Me.separator.Location = New Point(20, 75)
        Me.separator.Name = "separator"
        Me.separator.Size = New Size(400, 15)
        Me.separator.TabIndex = 2
        Me.separator.Text = "────────────────────────────────────────────────────────────────"
        Me.lblLicense.Location = New Point(20, 100)
        Me.lblLicense.Name = "lblLicense"
        Me.lblLicense.Size = New Size(140, 20)
        Me.lblLicense.TabIndex = 3
        Me.lblLicense.Text = "Enter New License Key:"
        Me.txtLicenseKey.Font = New Font("Consolas", 10)
        Me.txtLicenseKey.Location = New Point(20, 125)
        Me.txtLicenseKey.Name = "txtLicenseKey"
        Me.txtLicenseKey.Size = New Size(400, 23)
        Me.txtLicenseKey.TabIndex = 4
        Me.lblStatus.ForeColor = Color.Red
        Me.lblStatus.Location = New Point(20, 160)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New Size(400, 20)
        Me.lblStatus.TabIndex = 5
        Me.btnActivate.Location = New Point(132, 190)
        Me.btnActivate.Name = "btnActivate"
        Me.btnActivate.Size = New Size(75, 30)
        Me.btnActivate.TabIndex = 6
        Me.btnActivate.Text = "Activate"
        Me.btnClear.Location = New Point(217, 190)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New Size(118, 30)
        Me.btnClear.TabIndex = 7
        Me.btnClear.Text = "Clear Registration"
        Me.btnCancel.Location = New Point(345, 190)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New Size(75, 30)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.AcceptButton = Me.btnActivate
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New Size(434, 241)
        Me.Controls.Add(Me.lblCurrentUserTitle)
        Me.Controls.Add(Me.lblCurrentUser)
        Me.Controls.Add(Me.separator)
        Me.Controls.Add(Me.lblLicense)
        Me.Controls.Add(Me.txtLicenseKey)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnActivate)
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RegistrationForm"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "License Registration"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
