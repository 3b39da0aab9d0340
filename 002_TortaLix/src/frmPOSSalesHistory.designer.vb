<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPOSSalesHistory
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
        Me.components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Text = "frmPOSSalesHistory"
    End Sub

    ' Global Variables for Buttons and Controls
    Private gridHistory As System.Windows.Forms.DataGridView
    Private txtSearch As System.Windows.Forms.TextBox
    Private btnDelete As System.Windows.Forms.Button
    Private btnRefresh As System.Windows.Forms.Button
    Private dtpFrom As System.Windows.Forms.DateTimePicker
    Private dtpTo As System.Windows.Forms.DateTimePicker
    Private lblTotalSales As System.Windows.Forms.Label

End Class
