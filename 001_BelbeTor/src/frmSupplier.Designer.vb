<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSupplier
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
        Label1 = New System.Windows.Forms.Label()
        txtName = New System.Windows.Forms.TextBox()
        Label2 = New System.Windows.Forms.Label()
        txtContact = New System.Windows.Forms.TextBox()
        Label3 = New System.Windows.Forms.Label()
        txtPhone = New System.Windows.Forms.TextBox()
        Label4 = New System.Windows.Forms.Label()
        txtTRN = New System.Windows.Forms.TextBox()
        Label5 = New System.Windows.Forms.Label()
        txtAddress = New System.Windows.Forms.TextBox()
        btnSave = New System.Windows.Forms.Button()
        btnClear = New System.Windows.Forms.Button()
        gridSuppliers = New System.Windows.Forms.DataGridView()
        CType(gridSuppliers, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(12, 34)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(97, 15)
        Label1.TabIndex = 0
        Label1.Text = "Company Name:"
        ' 
        ' txtName
        ' 
        txtName.Location = New System.Drawing.Point(115, 31)
        txtName.Name = "txtName"
        txtName.Size = New System.Drawing.Size(185, 23)
        txtName.TabIndex = 1
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(306, 34)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(91, 15)
        Label2.TabIndex = 0
        Label2.Text = "Contact Person:"
        ' 
        ' txtContact
        ' 
        txtContact.Location = New System.Drawing.Point(403, 31)
        txtContact.Name = "txtContact"
        txtContact.Size = New System.Drawing.Size(138, 23)
        txtContact.TabIndex = 1
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New System.Drawing.Point(565, 34)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(44, 15)
        Label3.TabIndex = 0
        Label3.Text = "Phone:"
        ' 
        ' txtPhone
        ' 
        txtPhone.Location = New System.Drawing.Point(615, 31)
        txtPhone.Name = "txtPhone"
        txtPhone.Size = New System.Drawing.Size(138, 23)
        txtPhone.TabIndex = 1
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New System.Drawing.Point(18, 81)
        Label4.Name = "Label4"
        Label4.Size = New System.Drawing.Size(81, 15)
        Label4.TabIndex = 0
        Label4.Text = "TRN No (VAT):"
        ' 
        ' txtTRN
        ' 
        txtTRN.Location = New System.Drawing.Point(115, 78)
        txtTRN.Name = "txtTRN"
        txtTRN.Size = New System.Drawing.Size(112, 23)
        txtTRN.TabIndex = 1
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New System.Drawing.Point(248, 81)
        Label5.Name = "Label5"
        Label5.Size = New System.Drawing.Size(52, 15)
        Label5.TabIndex = 0
        Label5.Text = "Address:"
        ' 
        ' txtAddress
        ' 
        txtAddress.Location = New System.Drawing.Point(306, 73)
        txtAddress.Multiline = True
        txtAddress.Name = "txtAddress"
        txtAddress.Size = New System.Drawing.Size(235, 41)
        txtAddress.TabIndex = 1
        ' 
        ' btnSave
        ' 
        btnSave.Location = New System.Drawing.Point(678, 73)
        btnSave.Name = "btnSave"
        btnSave.Size = New System.Drawing.Size(75, 41)
        btnSave.TabIndex = 2
        btnSave.Text = "SAVE"
        btnSave.UseVisualStyleBackColor = True
        ' 
        ' btnClear
        ' 
        btnClear.Location = New System.Drawing.Point(574, 73)
        btnClear.Name = "btnClear"
        btnClear.Size = New System.Drawing.Size(75, 41)
        btnClear.TabIndex = 2
        btnClear.Text = "CLEAR"
        btnClear.UseVisualStyleBackColor = True
        ' 
        ' gridSuppliers
        ' 
        gridSuppliers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        gridSuppliers.Location = New System.Drawing.Point(18, 140)
        gridSuppliers.Name = "gridSuppliers"
        gridSuppliers.Size = New System.Drawing.Size(735, 278)
        gridSuppliers.TabIndex = 3
        ' 
        ' frmSupplier
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(7F, 15F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(784, 461)
        Controls.Add(gridSuppliers)
        Controls.Add(btnClear)
        Controls.Add(btnSave)
        Controls.Add(txtPhone)
        Controls.Add(txtTRN)
        Controls.Add(txtContact)
        Controls.Add(txtAddress)
        Controls.Add(txtName)
        Controls.Add(Label5)
        Controls.Add(Label4)
        Controls.Add(Label3)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Name = "frmSupplier"
        Text = "CLEAR"
        CType(gridSuppliers, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtContact As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtPhone As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtTRN As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents gridSuppliers As DataGridView
End Class
