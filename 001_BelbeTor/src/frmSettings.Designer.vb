<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSettings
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' frmSettings
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Name = "frmSettings"
        Text = "frmSettings"
        ResumeLayout(False)
    End Sub

    Private WithEvents chkSaveBillsLocally As CheckBox
    Private WithEvents chkCounterMode As CheckBox
    Private WithEvents chkUseFifoPricing As CheckBox
    Private txtBackupPath, txtBillPath As TextBox
    Private btnBrowsePath, btnBrowseBillPath As Button
    Private WithEvents btnSave As Button
    Private WithEvents btnCancel As Button
    Private WithEvents btnBackup As Button
    Private lblBarcodePrinter As Label, cmbBarcodePrinter As ComboBox
    Private lblDefaultPrinter As Label, cmbDefaultPrinter As ComboBox
    Private picLogo As PictureBox, btnSelectLogo As Button, btnClearLogo As Button
    Private lblBackup As Label
    Private pnlCard As Panel
    Private txtCompanyName, txtCompanyNameArabic, txtTRN, txtAddress, txtAddressArabic, txtFooter As TextBox
    Private txtSmtpHost, txtSmtpPort, txtSmtpUser, txtSmtpPass As TextBox
    Private txtOwnerEmails As TextBox
    Private chkSmtpSSL As CheckBox
    Private btnTestEmail As Button
    Private txtAdminPIN As TextBox
End Class
