Imports MySql.Data.MySqlClient

Partial Public Class frmSupplier

    ' Properties
    Public IsDialogMode As Boolean = False
    ''' <summary>
    ''' Stays 0 unless a dialog-mode insert succeeds; a caller reads it after the form closes with
    ''' DialogResult.OK.
    ''' </summary>
    Public NewlyCreatedID As Integer = 0

    Dim pnlList, pnlEntry As Panel
    Dim txtSearch As TextBox
    Dim btnAdd, btnEdit, btnDelete, btnCancel As Button
    ''' <summary>
    ''' 0 means the entry panel holds a new supplier and SaveSupplier inserts; any other value is
    ''' the supp_id being edited and SaveSupplier updates that row.
    ''' </summary>
    Dim CurrentSuppID As Integer = 0

    Private Sub frmSupplier_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Removes every control that InitializeComponent placed, so the whole screen is rebuilt by
        ' SetupLayout, which reassigns txtName, btnSave, gridSuppliers and the other fields to new
        ' controls.
        Controls.Clear()
        modTheme.ApplyTheme(Me)
        SetupLayout()

        ' SetupLayout must already have run here, because pnlList and pnlEntry are created there;
        ' a caller sets IsDialogMode before showing the form, since it is read only once, at load.
        If IsDialogMode = True Then
            ' Hide the main background list
            pnlList.Visible = False

            ' Shrink the Form to fit the Popup
            Me.Text = "Add New Supplier"
            Me.Size = New Size(500, 600)
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.MaximizeBox = False

            ' Show the Entry Panel right away
            ShowEntry_New()

            ' Let the Entry Panel fill the popup
            pnlEntry.Location = New Point(0, 0)
            ' Docking to fill overrides the centred location computed in SetupLayout, so the entry
            ' panel takes the whole popup.
            pnlEntry.Dock = DockStyle.Fill
        Else
            ' NORMAL MODE
            Me.Text = "Supplier Management"
            Me.Size = New Size(1100, 700)
            ' An empty filter loads every supplier with no WHERE clause.
            LoadSuppliers("")
        End If
    End Sub

    Private Sub SetupLayout()
        Me.BackColor = Color.WhiteSmoke
        Me.StartPosition = FormStartPosition.CenterScreen

        ' 1. LIST PANEL
        pnlList = New Panel : pnlList.Dock = DockStyle.Fill : Controls.Add(pnlList)

        Dim pnlHead As Panel = New Panel : pnlHead.Dock = DockStyle.Top : pnlHead.Height = 60 : pnlHead.BackColor = Color.White : pnlList.Controls.Add(pnlHead)

        Dim lblTitle As Label = New Label() : lblTitle.Text = "SUPPLIERS" : lblTitle.Font = New Font("Segoe UI", 14, FontStyle.Bold) : lblTitle.ForeColor = Color.FromArgb(64, 64, 64) : lblTitle.Location = New Point(20, 15) : lblTitle.AutoSize = True : pnlHead.Controls.Add(lblTitle)

        Dim lblSearch As Label = New Label() : lblSearch.Text = "Search:" : lblSearch.Location = New Point(180, 20) : lblSearch.AutoSize = True : pnlHead.Controls.Add(lblSearch)
        ' Each keystroke re-queries the database with the box's current text.
        txtSearch = New TextBox() : txtSearch.Location = New Point(240, 18) : txtSearch.Width = 250 : txtSearch.Font = New Font("Segoe UI", 10) : AddHandler txtSearch.TextChanged, Sub() LoadSuppliers(txtSearch.Text)
        pnlHead.Controls.Add(txtSearch)

        ' Buttons sit 110 pixels apart (550, 660, 770), which leaves a 10-pixel gap between the
        ' 100-wide buttons.
        btnAdd = CreateButton("＋ NEW", Color.SeaGreen, 550, pnlHead) : AddHandler btnAdd.Click, AddressOf ShowEntry_New
        btnEdit = CreateButton("✎ EDIT", Color.Orange, 660, pnlHead) : AddHandler btnEdit.Click, AddressOf ShowEntry_Edit
        btnDelete = CreateButton("🗑 DELETE", Color.IndianRed, 770, pnlHead) : AddHandler btnDelete.Click, AddressOf DeleteSupplier

        ' GRID
        gridSuppliers = New DataGridView()
        gridSuppliers.Dock = DockStyle.Fill
        gridSuppliers.BackgroundColor = Color.WhiteSmoke : gridSuppliers.BorderStyle = BorderStyle.None
        gridSuppliers.ReadOnly = True : gridSuppliers.SelectionMode = DataGridViewSelectionMode.FullRowSelect : gridSuppliers.RowHeadersVisible = False : gridSuppliers.AllowUserToAddRows = False : gridSuppliers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridSuppliers.EnableHeadersVisualStyles = False : gridSuppliers.ColumnHeadersHeight = 40 : gridSuppliers.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60) : gridSuppliers.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        ' Bringing the grid to the front makes the header dock first, so the grid fills only the
        ' space below the 60-pixel header instead of running under it.
        pnlList.Controls.Add(gridSuppliers) : gridSuppliers.BringToFront()

        ' 2. ENTRY PANEL
        pnlEntry = New Panel
        ' Centres the panel on the form's size at this moment; for example a form 1100 wide gives
        ' x = (1100 - 450) \ 2 = 325. The panel is added straight to the form, not to pnlList, so
        ' it stays visible when pnlList is hidden.
        pnlEntry.Size = New Size(450, 550) : pnlEntry.Location = New Point((Me.Width - 450) \ 2, (Me.Height - 550) \ 2)
        pnlEntry.BackColor = Color.White : pnlEntry.BorderStyle = BorderStyle.FixedSingle : pnlEntry.Visible = False
        ' With no anchors, the panel keeps its relative position as the form resizes, so a centred
        ' panel stays centred.
        pnlEntry.Anchor = AnchorStyles.None
        Me.Controls.Add(pnlEntry)
        pnlEntry.BringToFront()

        Dim pnlEntHead As Panel = New Panel : pnlEntHead.Dock = DockStyle.Top : pnlEntHead.Height = 50 : pnlEntHead.BackColor = Color.FromArgb(0, 120, 215)
        Dim lblEntTitle As Label = New Label() : lblEntTitle.Text = "SUPPLIER DETAILS" : lblEntTitle.ForeColor = Color.White : lblEntTitle.Font = New Font("Segoe UI", 12, FontStyle.Bold) : lblEntTitle.Location = New Point(15, 15) : lblEntTitle.AutoSize = True : pnlEntHead.Controls.Add(lblEntTitle)
        pnlEntry.Controls.Add(pnlEntHead)

        Dim FieldFlow As FlowLayoutPanel : FieldFlow = New FlowLayoutPanel()
        FieldFlow.Dock = DockStyle.Fill : FieldFlow.FlowDirection = FlowDirection.TopDown : FieldFlow.Padding = New Padding(40, 20, 0, 0)
        ' As with the grid, bringing FieldFlow forward lets the blue header dock at the top first
        ' and the fields fill the rest.
        pnlEntry.Controls.Add(FieldFlow) : FieldFlow.BringToFront()

        ' HELPER: Fixed Input
        Dim AddField = Sub(lbl As String, ByRef txt As TextBox)
                           Dim lb As Label = New Label() : lb.Text = lbl : lb.AutoSize = True : lb.Font = New Font("Segoe UI", 9, FontStyle.Bold) : lb.Margin = New Padding(0, 10, 0, 0)
                           ' The txt argument is ByRef, so the field passed in ends up holding
                           ' this new TextBox; the 350 width plus the 40-pixel left padding fits
                           ' inside the 450-wide panel.
                           txt = New TextBox() : txt.Width = 350 : txt.Font = New Font("Segoe UI", 11) : txt.BackColor = Color.AliceBlue
                           FieldFlow.Controls.AddRange({lb, txt})
                       End Sub

        ' Field order here is the top-down order of the form, and the fields replace the controls
        ' cleared at load.
        AddField("Company Name:", txtName)
        AddField("Contact Person:", txtContact)
        AddField("Phone / Mobile:", txtPhone)
        AddField("TRN / Tax ID:", txtTRN)
        AddField("Address:", txtAddress)

        btnSave = New Button() : btnSave.Text = "SAVE" : btnSave.BackColor = Color.SeaGreen : btnSave.ForeColor = Color.White : btnSave.Size = New Size(165, 40)
        btnSave.FlatStyle = FlatStyle.Flat : btnSave.Margin = New Padding(0, 20, 0, 0)
        AddHandler btnSave.Click, AddressOf SaveSupplier

        btnCancel = New Button() : btnCancel.Text = "CANCEL" : btnCancel.BackColor = Color.Gray : btnCancel.ForeColor = Color.White : btnCancel.Size = New Size(165, 40)
        btnCancel.FlatStyle = FlatStyle.Flat : btnCancel.Margin = New Padding(20, 20, 0, 0)
        AddHandler btnCancel.Click, AddressOf CancelEntry

        ' Save (165) plus Cancel's 20-pixel left margin plus Cancel (165) adds up to 350, the same
        ' width as the text boxes.
        Dim p As FlowLayoutPanel : p = New FlowLayoutPanel() : p.AutoSize = True : p.Controls.AddRange(New Control() {btnSave, btnCancel})
        FieldFlow.Controls.Add(p)
    End Sub

    Function CreateButton(text As String, bg As Color, x As Integer, p As Panel) As Button
        ' The button is added to the given panel at y 12, which roughly centres a 35-high button
        ' in the 60-high header ((60 - 35) / 2 = 12.5).
        Dim btn As Button = New Button() : btn.Text = text : btn.BackColor = bg : btn.ForeColor = Color.White : btn.FlatStyle = FlatStyle.Flat : btn.Size = New Size(100, 35) : btn.Location = New Point(x, 12) : btn.Font = New Font("Segoe UI", 9, FontStyle.Bold) : p.Controls.Add(btn) : Return btn
    End Function

    Sub LoadSuppliers(filter As String)
        Try
            ' If ConnectDB returns False, nothing is queried and the grid keeps what it showed
            ' before; any exception below also leaves the grid as it was and shows its message.
            If modDatabase.ConnectDB = True Then
                Dim sql As String = "SELECT supp_id, company_name, contact_person, phone, trn, balance FROM suppliers"
                If filter <> "" Then sql += " WHERE company_name LIKE @f OR phone LIKE @f"

                Dim da As MySqlDataAdapter = New MySqlDataAdapter(sql, dbConn)
                ' The filter is wrapped in % on both sides, so "ab" matches any company name or
                ' phone containing "ab" anywhere.
                If filter <> "" Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filter & "%")
                Dim dt As DataTable = New DataTable() : da.Fill(dt)
                gridSuppliers.DataSource = dt
                ' The id column is only hidden, not removed, so ShowEntry_Edit and DeleteSupplier
                ' can still read supp_id from the selected row.
                gridSuppliers.Columns("supp_id").Visible = False
                gridSuppliers.Columns("company_name").HeaderText = "Company"
                gridSuppliers.Columns("contact_person").HeaderText = "Contact"
                ' N2 gives two decimals with group separators, e.g. 1234.5 shows as 1,234.50 under
                ' an English culture.
                gridSuppliers.Columns("balance").DefaultCellStyle.Format = "N2"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Sub ShowEntry_New()
        ' Resetting CurrentSuppID to 0 is what makes the next save an INSERT rather than an
        ' UPDATE.
        CurrentSuppID = 0 : txtName.Clear() : txtContact.Clear() : txtPhone.Clear() : txtTRN.Clear() : txtAddress.Clear()
        pnlEntry.Visible = True : pnlEntry.BringToFront() : txtName.Focus()
    End Sub

    Sub ShowEntry_Edit()
        If gridSuppliers.SelectedRows.Count = 0 Then MsgBox("Select a supplier to edit.") : Return
        Dim r As DataGridViewRow = gridSuppliers.SelectedRows(0) : CurrentSuppID = CInt(r.Cells("supp_id").Value)
        ' Address is not part of the grid's query, so it is fetched separately below.
        txtName.Text = r.Cells("company_name").Value.ToString() : txtContact.Text = r.Cells("contact_person").Value.ToString() : txtPhone.Text = r.Cells("phone").Value.ToString() : txtTRN.Text = r.Cells("trn").Value.ToString()

        txtAddress.Clear()
        Try
            ' If ConnectDB fails or the query throws, the entry panel is not opened.
            Dim cmd As MySqlCommand = New MySqlCommand("SELECT address FROM suppliers WHERE supp_id=" & CurrentSuppID, dbConn) : If (ConnectDB()) Then txtAddress.Text = cmd.ExecuteScalar().ToString() Else Return
        Catch ex As Exception
            MsgBox(ex.Message) : Return
        End Try
        pnlEntry.Visible = True : pnlEntry.BringToFront()
    End Sub

    Sub CancelEntry()
        ' In dialog mode, cancelling closes the form with DialogResult.Cancel and leaves
        ' NewlyCreatedID at 0.
        If (IsDialogMode) Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Else
            pnlEntry.Visible = False
        End If
    End Sub

    Sub SaveSupplier()
        ' Company name is the only field that must be filled; the others may be empty strings.
        If txtName.Text = "" Then MsgBox("Company Name required") : Return
        Try
            If (ConnectDB()) Then
                ' A new supplier always starts with balance 0; an update never touches balance.
                Dim sql As String = "" : If CurrentSuppID = 0 Then sql = "INSERT INTO suppliers (company_name, contact_person, phone, trn, address, balance) VALUES (@n, @c, @p, @t, @a, 0)" Else sql = "UPDATE suppliers SET company_name=@n, contact_person=@c, phone=@p, trn=@t, address=@a WHERE supp_id=" & CurrentSuppID
                Dim cmd As MySqlCommand = New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@n", txtName.Text) : cmd.Parameters.AddWithValue("@c", txtContact.Text) : cmd.Parameters.AddWithValue("@p", txtPhone.Text) : cmd.Parameters.AddWithValue("@t", txtTRN.Text) : cmd.Parameters.AddWithValue("@a", txtAddress.Text)
                cmd.ExecuteNonQuery()

                ' A dialog-mode insert returns before the message box, the activity log and the
                ' grid reload.
                If IsDialogMode And CurrentSuppID = 0 Then
                    ' LastInsertedId comes from the INSERT this command just ran.
                    NewlyCreatedID = CInt(cmd.LastInsertedId) ' Save the ID
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK ' Close Window
                    Me.Close()
                    Return
                End If
                ' The log action is chosen by CurrentSuppID: 0 logs SUPP_ADD and any other value
                ' logs SUPP_EDIT.
                MsgBox("Supplier Saved!") : modDatabase.LogActivity(If(CurrentSuppID = 0, "SUPP_ADD", "SUPP_EDIT"), "Supplier: " & txtName.Text & " (" & txtPhone.Text & ")")

                ' Reloading with the current search text keeps the list filtered the way the user
                ' left it.
                pnlEntry.Visible = False : LoadSuppliers(txtSearch.Text)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Sub DeleteSupplier()
        If gridSuppliers.SelectedRows.Count = 0 Then Return
        Dim sID As Integer = CInt(gridSuppliers.SelectedRows(0).Cells("supp_id").Value) : Dim sName As String = gridSuppliers.SelectedRows(0).Cells("company_name").Value.ToString()
        ' The balance is read from the grid as last loaded, not re-queried from the database.
        Dim bal As Decimal = Convert.ToDecimal(gridSuppliers.SelectedRows(0).Cells("balance").Value)
        ' Any non-zero balance stops the delete, whether positive or negative, e.g. -0.01 is
        ' refused.
        If bal <> 0 Then MsgBox("Cannot delete supplier with non-zero balance: " & bal, MsgBoxStyle.Critical) : Return

        If MsgBox("Delete Supplier: " & sName & "?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Try
                If (ConnectDB()) Then
                    Dim cmd As MySqlCommand = New MySqlCommand("DELETE FROM suppliers WHERE supp_id=" & sID, dbConn) : cmd.ExecuteNonQuery()
                    ' The list is reloaded with an empty filter and shows all suppliers, even
                    ' though txtSearch still holds its text.
                    modDatabase.LogActivity("SUPP_DELETE", "Deleted Supplier: " & sName & " (ID: " & sID & ")") : LoadSuppliers("")
                End If
            Catch ex As Exception
                ' Every exception from the delete shows this same message; the exception's own
                ' text is not shown.
                MsgBox("Cannot delete: Supplier likely has transaction history.")
            End Try
        End If
    End Sub
End Class
