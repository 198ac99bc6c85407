<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AboutForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Friend WithEvents lblProductName As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents btnOK As Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblProductName = New Label()
        lblVersion = New Label()
        btnOK = New Button()
        SuspendLayout()
        ' 
        ' lblProductName
        ' 
        lblProductName.AutoSize = True
        lblProductName.Font = New Font("Segoe UI", 14F, FontStyle.Bold, GraphicsUnit.Point)
        lblProductName.Location = New Point(20, 20)
        lblProductName.Name = "lblProductName"
        lblProductName.Text = "SelneTo"
        ' 
        ' lblVersion
        ' 
        lblVersion.AutoSize = True
        lblVersion.Location = New Point(22, 60)
        lblVersion.Name = "lblVersion"
        lblVersion.Text = "Version"
        ' 
        ' btnOK
        ' 
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(200, 95)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(90, 30)
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' AboutForm
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(310, 140)
        Controls.Add(btnOK)
        Controls.Add(lblVersion)
        Controls.Add(lblProductName)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "AboutForm"
        StartPosition = FormStartPosition.CenterParent
        Text = "About SelneTo"
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
