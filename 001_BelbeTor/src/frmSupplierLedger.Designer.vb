<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSupplierLedger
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


#Disable Warning IDE1006 ' Naming Styles
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
#Enable Warning IDE1006 ' Naming Styles
        components = New System.ComponentModel.Container()
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(800, 450)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Text = "frmSupplierLedger"
    End Sub
    Private cmbSupplier As ComboBox
    Private gridLedger As DataGridView
    Private btnShow As Button
    Private btnPrint As Button
    Private btnShare As Button
    Private btnSearch As Button
    Private btnRepair As Button
    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker
    Private lblBalanceDisplay As Label
    Private lblTotalPurchase As Label
End Class
