<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPurchase
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' frmPurchase
        ' 
        Me.AutoScaleDimensions = New SizeF(7F, 15F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New Size(800, 450)
        Me.Name = "frmPurchase"
        Me.Text = "frmPurchase"
        ResumeLayout(False)
    End Sub

    Private WithEvents btnQuickPurchase As Button
    Private cmbUnit As ComboBox
    Private txtSupplier As TextBox
    Private btnSuppSearch As Button
    Private txtInvoiceNo As TextBox
    Private dtpDate As DateTimePicker
    Private cmbPaymentType As ComboBox
    Private txtBarcode As TextBox
    Private txtItemName As TextBox
    Private txtQty As TextBox
    Private txtCostSingle As TextBox
    Private txtSalePrice As TextBox
    Private txtTotal As TextBox
    Private dtpExpiry As DateTimePicker
    Private btnAdd As Button
    Private btnEdit As Button
    Private btnRemove As Button
    Private btnClearEntry As Button
    Private chkUpdateAllPrices As CheckBox
    Private gridItems As DataGridView
    Private lblTotalExcl As Label
    Private lblTotalVAT As Label
    Private lblGrandTotal As Label
    Private lblFilePath As Label
    Private btnSave As Button
    Private btnAttach As Button
    Private btnClear As Button
End Class
