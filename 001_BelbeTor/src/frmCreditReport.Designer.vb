<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCreditReport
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
        gridCredit = New DataGridView()
        lblTotalDue = New Label()
        btnRefresh = New Button()
        CType(gridCredit, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' gridCredit
        ' 
        gridCredit.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        gridCredit.Location = New Point(45, 30)
        gridCredit.Name = "gridCredit"
        gridCredit.Size = New Size(719, 303)
        gridCredit.TabIndex = 0
        ' 
        ' lblTotalDue
        ' 
        lblTotalDue.AutoSize = True
        lblTotalDue.Font = New Font("Segoe UI", 14.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblTotalDue.Location = New Point(45, 367)
        lblTotalDue.Name = "lblTotalDue"
        lblTotalDue.Size = New Size(70, 25)
        lblTotalDue.TabIndex = 1
        lblTotalDue.Text = "Label1"
        ' 
        ' btnRefresh
        ' 
        btnRefresh.Location = New Point(689, 367)
        btnRefresh.Name = "btnRefresh"
        btnRefresh.Size = New Size(75, 23)
        btnRefresh.TabIndex = 2
        btnRefresh.Text = "REFRESH"
        btnRefresh.UseVisualStyleBackColor = True
        ' 
        ' frmCreditReport
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Controls.Add(btnRefresh)
        Controls.Add(lblTotalDue)
        Controls.Add(gridCredit)
        Name = "frmCreditReport"
        Text = "frmCreditReport"
        CType(gridCredit, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents gridCredit As DataGridView
    Friend WithEvents lblTotalDue As Label
    Friend WithEvents btnRefresh As Button
End Class
