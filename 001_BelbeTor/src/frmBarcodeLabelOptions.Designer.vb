Partial Class frmBarcodeLabelOptions
    Inherits Form
    Private dtpProduction As DateTimePicker
    Private dtpExpiry As DateTimePicker
    Private chkProduction As CheckBox
    Private chkExpiry As CheckBox
    Private chkPrice As CheckBox
    Private btnOK As Button, btnCancel As Button

    Private Sub InitializeComponent()
        Me.Text = "Barcode Label Options"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(400, 300)
        Me.BackColor = Color.WhiteSmoke
        Dim y = 30
        chkProduction = New CheckBox With {.Text = "Include Production Date", .Location = New Point(30, y), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        dtpProduction = New DateTimePicker With {.Location = New Point(230, y - 3), .Format = DateTimePickerFormat.Short, .Width = 120, .Enabled = False}
        Me.Controls.Add(chkProduction) : Me.Controls.Add(dtpProduction) : y += 40
        chkExpiry = New CheckBox With {.Text = "Include Expiry Date", .Location = New Point(30, y), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        dtpExpiry = New DateTimePicker With {.Location = New Point(230, y - 3), .Format = DateTimePickerFormat.Short, .Width = 120, .Enabled = False}
        Me.Controls.Add(chkExpiry) : Me.Controls.Add(dtpExpiry) : y += 40
        chkPrice = New CheckBox With {.Text = "Include Price & VAT text", .Location = New Point(30, y), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Checked = True}
        Me.Controls.Add(chkPrice) : y += 60
        btnCancel = New Button With {.Text = "Cancel", .Location = New Point(180, y), .Size = New Size(90, 35), .FlatStyle = FlatStyle.Flat}
        btnOK = New Button With {.Text = "Print Now", .Location = New Point(280, y), .Size = New Size(90, 35), .FlatStyle = FlatStyle.Flat, .BackColor = Color.SeaGreen, .ForeColor = Color.White}
        Me.Controls.Add(btnCancel) : Me.Controls.Add(btnOK)
        AddHandler chkProduction.CheckedChanged, Sub() dtpProduction.Enabled = chkProduction.Checked
        AddHandler chkExpiry.CheckedChanged, Sub() dtpExpiry.Enabled = chkExpiry.Checked
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnCancel.Click, Sub() Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
