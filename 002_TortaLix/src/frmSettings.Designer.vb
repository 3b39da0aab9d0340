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
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Name = "frmSettings"
        Text = "frmSettings"
        ResumeLayout(False)
    End Sub

    ' --- UI CONTROLS ---
    Private txtBackupPath As TextBox
    Private btnBrowsePath As Button
    Private txtBillPath As TextBox
    Private btnBrowseBillPath As Button
    Private WithEvents chkSaveBillsLocally As CheckBox
    Private WithEvents chkCounterMode As CheckBox
    Private WithEvents chkUseFifoPricing As CheckBox
    Private lblBackup As Label
    Private pnlCard As Panel
    Private WithEvents txtCompanyName As TextBox
    Private txtCompanyNameArabic As TextBox
    Private txtTRN As TextBox
    Private txtAddress As TextBox
    Private txtAddressArabic As TextBox
    Private txtFooter As TextBox
    Private WithEvents btnSave As Button
    Private WithEvents btnCancel As Button
    Private WithEvents btnBackup As Button
    Private lblBarcodePrinter As Label
    Private cmbBarcodePrinter As ComboBox
    Private lblDefaultPrinter As Label
    Private cmbDefaultPrinter As ComboBox
    Private picLogo As PictureBox
    Private btnSelectLogo As Button
    Private btnClearLogo As Button
    Private txtSmtpHost As TextBox
    Private txtSmtpPort As TextBox
    Private txtSmtpUser As TextBox
    Private txtSmtpPass As TextBox
    Private txtOwnerEmails As TextBox
    Private chkSmtpSSL As CheckBox
    Private btnTestEmail As Button
    Private txtAdminPIN As TextBox
    Private txtVATRate As TextBox
    Private chkEnableShift As CheckBox
    Private chkEnablePurchaseDocs As CheckBox
    Private txtPurchaseDocsFolder As TextBox
    Private btnBrowsePurchaseDocsFolder As Button
End Class
