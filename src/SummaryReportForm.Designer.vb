<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SummaryReportForm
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

    Friend WithEvents lblTitle As Label
    Friend WithEvents webView As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents btnClose As Button

    'Erforderlich für den Windows Form-Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblTitle = New Label()
        webView = New Microsoft.Web.WebView2.WinForms.WebView2()
        btnClose = New Button()
        SuspendLayout()
        ' 
        ' lblTitle
        ' 
        lblTitle.AutoSize = True
        lblTitle.Font = New Font("Segoe UI", 14F, FontStyle.Bold, GraphicsUnit.Point)
        lblTitle.Location = New Point(12, 9)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(200, 25)
        lblTitle.TabIndex = 0
        lblTitle.Text = "Flight Summary Report"
        ' 
        ' webView
        ' 
        webView.AllowExternalDrop = True
        webView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        webView.CreationProperties = Nothing
        webView.DefaultBackgroundColor = Color.White
        webView.Location = New Point(12, 40)
        webView.Name = "webView"
        webView.Size = New Size(760, 400)
        webView.TabIndex = 1
        webView.ZoomFactor = 1R
        ' 
        ' btnClose
        ' 
        btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnClose.Location = New Point(680, 450)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(90, 30)
        btnClose.TabIndex = 3
        btnClose.Text = "Close"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' SummaryReportForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(784, 492)
        Controls.Add(btnClose)
        Controls.Add(webView)
        Controls.Add(lblTitle)
        MinimumSize = New Size(600, 400)
        Name = "SummaryReportForm"
        StartPosition = FormStartPosition.CenterParent
        Text = "Flight Summary Report"
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
