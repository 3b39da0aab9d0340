<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomerLedger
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
        cmbCustomer = New ComboBox()
        btnShow = New Button()
        gridLedger = New DataGridView()
        lblBalance = New Label()
        CType(gridLedger, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' cmbCustomer
        ' 
        cmbCustomer.FormattingEnabled = True
        cmbCustomer.Location = New Point(34, 24)
        cmbCustomer.Name = "cmbCustomer"
        cmbCustomer.Size = New Size(121, 23)
        cmbCustomer.TabIndex = 0
        ' 
        ' btnShow
        ' 
        btnShow.Location = New Point(185, 23)
        btnShow.Name = "btnShow"
        btnShow.Size = New Size(172, 24)
        btnShow.TabIndex = 1
        btnShow.Text = "Show Statement"
        btnShow.UseVisualStyleBackColor = True
        ' 
        ' gridLedger
        ' 
        gridLedger.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        gridLedger.Location = New Point(39, 71)
        gridLedger.Name = "gridLedger"
        gridLedger.Size = New Size(676, 338)
        gridLedger.TabIndex = 2
        ' 
        ' lblBalance
        ' 
        lblBalance.AutoSize = True
        lblBalance.Location = New Point(467, 30)
        lblBalance.Name = "lblBalance"
        lblBalance.Size = New Size(118, 15)
        lblBalance.TabIndex = 3
        lblBalance.Text = "Current Balance: 0.00"
        ' 
        ' frmCustomerLedger
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Controls.Add(lblBalance)
        Controls.Add(gridLedger)
        Controls.Add(btnShow)
        Controls.Add(cmbCustomer)
        Name = "frmCustomerLedger"
        Text = "frmCustomerLedger"
        CType(gridLedger, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents cmbCustomer As ComboBox
    Friend WithEvents btnShow As Button
    Friend WithEvents gridLedger As DataGridView
    Friend WithEvents lblBalance As Label
End Class
