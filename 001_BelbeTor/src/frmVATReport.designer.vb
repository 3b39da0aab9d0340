<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmVATReport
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

    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker
    Private btnLoad As Button
    Private btnExportDetailed As Button
    Private btnExportSimple As Button
    Private tabControl As TabControl
    Private gridSales As DataGridView
    Private gridPurchases As DataGridView
    Private lblSalesExcl As Label
    Private lblSalesVat As Label
    Private lblPurchExcl As Label
    Private lblPurchVat As Label
    Private lblNetPayable As Label
    Private lblNetStatus As Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        '
        'frmVATReport
        '
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(701, 461)
        Name = "frmVATReport"
        Text = "UAE VAT Return Report"
        ResumeLayout(False)
    End Sub
End Class
