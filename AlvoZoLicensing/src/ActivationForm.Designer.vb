Partial Public Class ActivationForm
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblTitle = New Label()
        lblStatus = New Label()
        grpKey = New GroupBox()
        lblKeyHelp = New Label()
        txtKey = New TextBox()
        btnActivate = New Button()
        grpOffline = New GroupBox()
        lblOfflineHelp = New Label()
        btnSaveRequest = New Button()
        lnkPortal = New LinkLabel()
        btnImport = New Button()
        grpTransfer = New GroupBox()
        lblTransferHelp = New Label()
        btnRelease = New Button()
        btnReleaseOffline = New Button()
        lblBusy = New Label()
        btnClose = New Button()
        grpKey.SuspendLayout()
        grpOffline.SuspendLayout()
        grpTransfer.SuspendLayout()
        SuspendLayout()
        ' 
        ' lblTitle
        ' 
        lblTitle.AutoSize = False
        lblTitle.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        lblTitle.Location = New Point(12, 10)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(536, 26)
        lblTitle.Text = "AlvoZo - License"
        ' 
        ' lblStatus
        ' 
        lblStatus.AutoSize = False
        lblStatus.BorderStyle = BorderStyle.FixedSingle
        lblStatus.Location = New Point(12, 42)
        lblStatus.Name = "lblStatus"
        lblStatus.Padding = New Padding(6)
        lblStatus.Size = New Size(536, 52)
        lblStatus.Text = "Status"
        ' 
        ' grpKey
        ' 
        grpKey.Controls.Add(lblKeyHelp)
        grpKey.Controls.Add(txtKey)
        grpKey.Controls.Add(btnActivate)
        grpKey.Location = New Point(12, 104)
        grpKey.Name = "grpKey"
        grpKey.Size = New Size(536, 92)
        grpKey.Text = "Activate with a license key"
        ' 
        ' lblKeyHelp
        ' 
        lblKeyHelp.AutoSize = False
        lblKeyHelp.Location = New Point(12, 20)
        lblKeyHelp.Name = "lblKeyHelp"
        lblKeyHelp.Size = New Size(510, 20)
        lblKeyHelp.Text = "Enter the license key from your purchase e-mail:"
        ' 
        ' txtKey
        ' 
        txtKey.CharacterCasing = CharacterCasing.Upper
        txtKey.Font = New Font("Consolas", 11F)
        txtKey.Location = New Point(12, 46)
        txtKey.Name = "txtKey"
        txtKey.Size = New Size(360, 25)
        txtKey.TabIndex = 0
        ' 
        ' btnActivate
        ' 
        btnActivate.Location = New Point(384, 44)
        btnActivate.Name = "btnActivate"
        btnActivate.Size = New Size(138, 29)
        btnActivate.TabIndex = 1
        btnActivate.Text = "Activate online"
        btnActivate.UseVisualStyleBackColor = True
        ' 
        ' grpOffline
        ' 
        grpOffline.Controls.Add(lblOfflineHelp)
        grpOffline.Controls.Add(btnSaveRequest)
        grpOffline.Controls.Add(lnkPortal)
        grpOffline.Controls.Add(btnImport)
        grpOffline.Location = New Point(12, 204)
        grpOffline.Name = "grpOffline"
        grpOffline.Size = New Size(536, 112)
        grpOffline.Text = "No internet on this computer?"
        ' 
        ' lblOfflineHelp
        ' 
        lblOfflineHelp.AutoSize = False
        lblOfflineHelp.Location = New Point(12, 20)
        lblOfflineHelp.Name = "lblOfflineHelp"
        lblOfflineHelp.Size = New Size(510, 20)
        lblOfflineHelp.Text = "Enter the provided key, then follow the three steps:"
        ' 
        ' btnSaveRequest
        ' 
        btnSaveRequest.Location = New Point(12, 44)
        btnSaveRequest.Name = "btnSaveRequest"
        btnSaveRequest.Size = New Size(200, 29)
        btnSaveRequest.TabIndex = 2
        btnSaveRequest.Text = "1. Save request file..."
        btnSaveRequest.UseVisualStyleBackColor = True
        ' 
        ' lnkPortal
        ' 
        lnkPortal.AutoSize = True
        lnkPortal.Location = New Point(222, 50)
        lnkPortal.Name = "lnkPortal"
        lnkPortal.Size = New Size(300, 20)
        lnkPortal.TabIndex = 3
        lnkPortal.TabStop = True
        lnkPortal.Text = "2. Upload it at licensing.alvozo.com/activate"
        ' 
        ' btnImport
        ' 
        btnImport.Location = New Point(12, 78)
        btnImport.Name = "btnImport"
        btnImport.Size = New Size(200, 29)
        btnImport.TabIndex = 4
        btnImport.Text = "3. Import license file..."
        btnImport.UseVisualStyleBackColor = True
        ' 
        ' grpTransfer
        ' 
        grpTransfer.Controls.Add(lblTransferHelp)
        grpTransfer.Controls.Add(btnRelease)
        grpTransfer.Controls.Add(btnReleaseOffline)
        grpTransfer.Location = New Point(12, 324)
        grpTransfer.Name = "grpTransfer"
        grpTransfer.Size = New Size(536, 80)
        grpTransfer.Text = "Move the license to another computer"
        ' 
        ' lblTransferHelp
        ' 
        lblTransferHelp.AutoSize = False
        lblTransferHelp.Location = New Point(12, 20)
        lblTransferHelp.Name = "lblTransferHelp"
        lblTransferHelp.Size = New Size(510, 20)
        lblTransferHelp.Text = "Type this PC's license key above, release it here, then activate it on the new PC."
        ' 
        ' btnRelease
        ' 
        btnRelease.Location = New Point(12, 44)
        btnRelease.Name = "btnRelease"
        btnRelease.Size = New Size(200, 29)
        btnRelease.TabIndex = 5
        btnRelease.Text = "Release (online)"
        btnRelease.UseVisualStyleBackColor = True
        ' 
        ' btnReleaseOffline
        ' 
        btnReleaseOffline.Location = New Point(222, 44)
        btnReleaseOffline.Name = "btnReleaseOffline"
        btnReleaseOffline.Size = New Size(200, 29)
        btnReleaseOffline.TabIndex = 6
        btnReleaseOffline.Text = "Release (offline)..."
        btnReleaseOffline.UseVisualStyleBackColor = True
        ' 
        ' lblBusy
        ' 
        lblBusy.AutoSize = False
        lblBusy.ForeColor = SystemColors.GrayText
        lblBusy.Location = New Point(12, 420)
        lblBusy.Name = "lblBusy"
        lblBusy.Size = New Size(380, 22)
        lblBusy.Text = ""
        ' 
        ' btnClose
        ' 
        btnClose.Location = New Point(408, 414)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(140, 31)
        btnClose.TabIndex = 7
        btnClose.Text = "Close"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' ActivationForm
        ' 
        AcceptButton = btnActivate
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(560, 456)
        Controls.Add(lblTitle)
        Controls.Add(lblStatus)
        Controls.Add(grpKey)
        Controls.Add(grpOffline)
        Controls.Add(grpTransfer)
        Controls.Add(lblBusy)
        Controls.Add(btnClose)
        Font = New Font("Segoe UI", 9F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "ActivationForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "License"
        grpKey.ResumeLayout(False)
        grpKey.PerformLayout()
        grpOffline.ResumeLayout(False)
        grpTransfer.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents lblTitle As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents grpKey As GroupBox
    Friend WithEvents lblKeyHelp As Label
    Friend WithEvents txtKey As TextBox
    Friend WithEvents btnActivate As Button
    Friend WithEvents grpOffline As GroupBox
    Friend WithEvents lblOfflineHelp As Label
    Friend WithEvents btnSaveRequest As Button
    Friend WithEvents lnkPortal As LinkLabel
    Friend WithEvents btnImport As Button
    Friend WithEvents grpTransfer As GroupBox
    Friend WithEvents lblTransferHelp As Label
    Friend WithEvents btnRelease As Button
    Friend WithEvents btnReleaseOffline As Button
    Friend WithEvents lblBusy As Label
    Friend WithEvents btnClose As Button

End Class
