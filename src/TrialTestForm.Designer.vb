Partial Class TrialTestForm
    Inherits Form

    Private btnResetTrial As Button
    Private btnExpireIn1Day As Button
    Private btnExpireIn7Days As Button
    Private btnExpireNow As Button
    Private btnShowStatus As Button
    Private lblStatus As Label

    Private Sub InitializeComponent()
        Me.Text = "Trial Testing Tool"
        Me.Size = New Size(400, 300)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' Button: Reset Trial
        btnResetTrial = New Button()
        btnResetTrial.Text = "Reset Trial (45 days remaining)"
        btnResetTrial.Location = New Point(20, 20)
        btnResetTrial.Size = New Size(200, 30)
        AddHandler btnResetTrial.Click, AddressOf BtnResetTrial_Click

        ' Button: Expire in 1 Day
        btnExpireIn1Day = New Button()
        btnExpireIn1Day.Text = "Expire in 1 Day"
        btnExpireIn1Day.Location = New Point(20, 60)
        btnExpireIn1Day.Size = New Size(200, 30)
        AddHandler btnExpireIn1Day.Click, AddressOf BtnExpireIn1Day_Click

        ' Button: Expire in 7 Days
        btnExpireIn7Days = New Button()
        btnExpireIn7Days.Text = "Expire in 7 Days"
        btnExpireIn7Days.Location = New Point(20, 100)
        btnExpireIn7Days.Size = New Size(200, 30)
        AddHandler btnExpireIn7Days.Click, AddressOf BtnExpireIn7Days_Click

        ' Button: Expire Now
        btnExpireNow = New Button()
        btnExpireNow.Text = "Expire Now"
        btnExpireNow.Location = New Point(20, 140)
        btnExpireNow.Size = New Size(200, 30)
        AddHandler btnExpireNow.Click, AddressOf BtnExpireNow_Click

        ' Button: Show Status
        btnShowStatus = New Button()
        btnShowStatus.Text = "Refresh Status"
        btnShowStatus.Location = New Point(20, 180)
        btnShowStatus.Size = New Size(200, 30)
        AddHandler btnShowStatus.Click, AddressOf BtnShowStatus_Click

        ' Label: Status Display
        lblStatus = New Label()
        lblStatus.Location = New Point(20, 220)
        lblStatus.Size = New Size(350, 60)
        lblStatus.AutoSize = False

        ' Add controls to form
        Me.Controls.Add(btnResetTrial)
        Me.Controls.Add(btnExpireIn1Day)
        Me.Controls.Add(btnExpireIn7Days)
        Me.Controls.Add(btnExpireNow)
        Me.Controls.Add(btnShowStatus)
        Me.Controls.Add(lblStatus)
    End Sub
End Class
