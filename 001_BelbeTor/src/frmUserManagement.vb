' Builds a full-screen staff account screen entirely in code, listing rows from the MySQL users
' table in a grid and editing them in a centered overlay panel. The grid is filled by LoadUsers,
' which reruns on every search keystroke and after each save or delete. The NEW and EDIT buttons
' fill the overlay's fields and permission check boxes, and the overlay's save button writes them
' back with an INSERT or UPDATE. SelectedUserID carries the mode between these steps. The account
' literally named admin is filtered out of the list and guarded against creation and deletion.
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing

Public Class frmUserManagement
    ''' <summary>
    ''' Zero means the overlay is creating a new user, and any other value is the user_id being
    ''' edited. ShowEntry_New and ShowEntry_Edit set it, and SaveUser reads it to pick INSERT or
    ''' UPDATE.
    ''' </summary>
    Dim SelectedUserID As Integer = 0

    ' UI CONTROLS
    Dim pnlList As Panel
    Dim pnlEntry As Panel
    Dim gridUsers As DataGridView
    Dim txtSearch As TextBox
    Dim btnAdd, btnEdit, btnDelete As Button

    ' ENTRY FIELDS
    Dim txtUsername, txtPassword As TextBox
    Dim cmbPrinter, cmbTemplate As ComboBox
    Dim chkReports, chkItems, chkDelete As CheckBox
    Dim chkSettings, chkDiscount As CheckBox
    Dim AddCheck As CheckBox
    Dim chkVanUser, chkMobEditPrice, chkMobDelBill, chkMobCollect As CheckBox
    Dim chkAccessSales, chkAccessPurchases, chkAccessInventory, chkAccessAccounts, chkAccessPayments, chkAccessVanSale As CheckBox
    Dim chkCanEditPrice, chkCanEditSales, chkCanEditPurch, chkCanDelTrans As CheckBox

    Dim btnSave, btnCancel As Button

    Private Sub frmUserManagement_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Controls placed by the designer are discarded, so everything the user sees comes from
        ' SetupLayout.
        Me.Controls.Clear()
        Me.Text = "User Management"
        Me.Size = New Size(800, 650)
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.WindowState = FormWindowState.Maximized

        Me.BackColor = Color.WhiteSmoke
        ApplyTheme(Me)

        SetupLayout()
        ' The grid and search box must exist before LoadUsers runs, because it reads txtSearch and
        ' binds gridUsers.
        LoadUsers()
    End Sub

    ''' <summary>
    ''' Builds two stacked surfaces: pnlList, which fills the form, and pnlEntry, a hidden
    ''' fixed-size overlay shown above it for add and edit.
    ''' </summary>
    Private Sub SetupLayout()
        ' 1. LIST PANEL
        pnlList = New Panel
        pnlList.Dock = DockStyle.Fill
        Me.Controls.Add(pnlList)

        Dim pnlTop As New Panel
        pnlTop.Dock = DockStyle.Top : pnlTop.Height = 60 : pnlTop.BackColor = Color.White
        pnlList.Controls.Add(pnlTop)

        Dim lblHead As New Label : lblHead.Text = "STAFF USERS" : lblHead.Font = New Font("Segoe UI", 14, FontStyle.Bold) : lblHead.ForeColor = Color.FromArgb(64, 64, 64) : lblHead.Location = New Point(10, 15) : lblHead.AutoSize = True : pnlTop.Controls.Add(lblHead)
        Dim lblSearch As New Label : lblSearch.Text = "Search User:" : lblSearch.Location = New Point(140, 20) : lblSearch.AutoSize = True : pnlTop.Controls.Add(lblSearch)
        ' TextChanged is wired to the parameterless LoadUsers through relaxed delegate conversion,
        ' so each typed or deleted character re-queries the database.
        txtSearch = New TextBox : txtSearch.Location = New Point(240, 18) : txtSearch.Width = 200 : txtSearch.Font = New Font("Segoe UI", 10) : AddHandler txtSearch.TextChanged, AddressOf LoadUsers : pnlTop.Controls.Add(txtSearch)

        ' Each button is 100 wide, so starting at x 470, 580 and 690 leaves a 10 pixel gap between
        ' them.
        btnAdd = CreateButton("＋ NEW", Color.SeaGreen, 470, pnlTop) : AddHandler btnAdd.Click, AddressOf ShowEntry_New
        btnEdit = CreateButton("✎ EDIT", Color.Orange, 580, pnlTop) : AddHandler btnEdit.Click, AddressOf ShowEntry_Edit
        btnDelete = CreateButton("🗑 DELETE", Color.IndianRed, 690, pnlTop) : AddHandler btnDelete.Click, AddressOf DeleteUser

        gridUsers = New DataGridView
        gridUsers.Dock = DockStyle.Fill
        gridUsers.BackgroundColor = Color.WhiteSmoke
        gridUsers.BorderStyle = BorderStyle.None
        gridUsers.ReadOnly = True
        gridUsers.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridUsers.RowHeadersVisible = False
        gridUsers.AllowUserToAddRows = False
        gridUsers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridUsers.EnableHeadersVisualStyles = False
        gridUsers.ColumnHeadersHeight = 40
        gridUsers.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridUsers.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridUsers.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        gridUsers.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 245, 250)
        ' Docked controls are laid out from the back of the z-order forward, so bringing the grid
        ' to the front makes it dock after pnlTop and fill only the space below the header.
        pnlList.Controls.Add(gridUsers) : gridUsers.BringToFront()

        ' 2. ENTRY PANEL
        pnlEntry = New Panel
        pnlEntry.Size = New Size(750, 620)
        ' Centers the overlay from the form's current size. For an 800x650 form this gives
        ' ((800-750)\2, (650-620)\2) = (25, 15). With Anchor set to None, the panel keeps that
        ' relative position when the form is resized.
        pnlEntry.Location = New Point((Me.Width - pnlEntry.Width) \ 2, (Me.Height - pnlEntry.Height) \ 2)
        pnlEntry.BackColor = Color.White : pnlEntry.BorderStyle = BorderStyle.FixedSingle : pnlEntry.Visible = False : pnlEntry.Anchor = AnchorStyles.None
        Me.Controls.Add(pnlEntry) : pnlEntry.BringToFront()

        Dim pnlTitle As New Panel : pnlTitle.Dock = DockStyle.Top : pnlTitle.Height = 50 : pnlTitle.BackColor = Color.FromArgb(0, 120, 215)
        Dim lblTitle As New Label : lblTitle.Text = "USER DETAILS" : lblTitle.ForeColor = Color.White : lblTitle.Font = New Font("Segoe UI", 12, FontStyle.Bold) : lblTitle.Location = New Point(15, 15) : lblTitle.AutoSize = True
        pnlTitle.Controls.Add(lblTitle) : pnlEntry.Controls.Add(pnlTitle)

        ' BASIC INFO
        Dim FieldsPanel As New Panel
        FieldsPanel.Dock = DockStyle.Top : FieldsPanel.Height = 280
        FieldsPanel.Padding = New System.Windows.Forms.Padding(30, 20, 30, 0)
        ' BringToFront here and on pnlPerms gives the dock order: the title bar and then this
        ' panel stack at the top, the footer takes the bottom, and the permissions panel fills
        ' what remains.
        pnlEntry.Controls.Add(FieldsPanel) : FieldsPanel.BringToFront()

        ' NextTop is captured by the lambda below and advances 65 per field. Labels land at y 20,
        ' 85, 150 and 215 and their controls 25 below, so the last control at 240 fits inside the
        ' 280-high panel.
        Dim NextTop As Integer = 20
        Dim AddLabeledField = Sub(lblText As String, ctrl As Control)
                                  Dim l As New Label With {.Text = lblText, .Location = New Point(30, NextTop), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
                                  FieldsPanel.Controls.Add(l)
                                  ctrl.Location = New Point(30, NextTop + 25) : ctrl.Width = 580 : ctrl.Font = New Font("Segoe UI", 11) : ctrl.BackColor = Color.AliceBlue
                                  FieldsPanel.Controls.Add(ctrl)
                                  NextTop += 65
                              End Sub

        txtUsername = New TextBox : AddLabeledField("Username:", txtUsername)
        txtPassword = New TextBox With {.UseSystemPasswordChar = True} : AddLabeledField("Password (Leave blank to keep current):", txtPassword)
        cmbPrinter = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ' Only printers installed on this machine are offered. Because the list is DropDownList, a
        ' stored printer name that is not installed cannot be selected later.
        For Each p As String In PrinterSettings.InstalledPrinters : cmbPrinter.Items.Add(p) : Next
        AddLabeledField("Assigned Printer:", cmbPrinter)
        cmbTemplate = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList} : cmbTemplate.Items.AddRange({"Thermal", "A4", "DotMatrix"}) : AddLabeledField("Print Template / Size:", cmbTemplate)

        ' PERMISSIONS (Table Layout for Zig-Zag look)
        Dim pnlPerms As New Panel : pnlPerms.Dock = DockStyle.Fill : pnlPerms.Padding = New System.Windows.Forms.Padding(30, 10, 30, 10)
        pnlEntry.Controls.Add(pnlPerms) : pnlPerms.BringToFront()

        Dim lblPerm As New Label : lblPerm.Text = "PERMISSIONS & ACCESS" : lblPerm.ForeColor = Color.Gray : lblPerm.Font = New Font("Segoe UI", 10, FontStyle.Bold) : lblPerm.Location = New Point(30, 10) : lblPerm.AutoSize = True
        pnlPerms.Controls.Add(lblPerm)

        Dim PermissionsTable As New TableLayoutPanel : PermissionsTable.ColumnCount = 2 : PermissionsTable.RowCount = 8
        PermissionsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50)) : PermissionsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        ' The top padding of 35 leaves room for the PERMISSIONS & ACCESS label, which sits in the
        ' same parent panel behind the table.
        PermissionsTable.Dock = DockStyle.Fill : PermissionsTable.AutoScroll = True : PermissionsTable.Padding = New System.Windows.Forms.Padding(10, 35, 10, 5) : pnlPerms.Controls.Add(PermissionsTable)

        ' The check box parameter is ByRef so that passing a form field stores the new CheckBox in
        ' that field. Without it, the fields stay Nothing and every later .Checked access fails.
        Dim AddCheckBox = Sub(lbl As String, ByRef chk As CheckBox, col As Integer, row As Integer)
                              chk = New CheckBox With {.Text = lbl, .AutoSize = True, .Font = New Font("Segoe UI", 10), .Margin = New System.Windows.Forms.Padding(5)}
                              PermissionsTable.Controls.Add(chk, col, row)
                          End Sub

        ' LEFT COLUMN (0)
        AddCheckBox("Can Do POS Sales", chkAccessSales, 0, 0)
        AddCheckBox("Can Do Purchases", chkAccessPurchases, 0, 1)
        AddCheckBox("Can Do Payments", chkAccessPayments, 0, 2)
        AddCheckBox("Cash Collection", chkMobCollect, 0, 3)
        AddCheckBox("Manage Inventory", chkAccessInventory, 0, 4)
        AddCheckBox("Manage Accounts", chkAccessAccounts, 0, 5)
        AddCheckBox("Edit Products (Master Data)", chkItems, 0, 6)
        AddCheckBox("Access Reports", chkReports, 0, 7)

        ' RIGHT COLUMN (1)
        AddCheckBox("Edit Price (POS Override)", chkCanEditPrice, 1, 0)
        AddCheckBox("Edit Sales Invoice", chkCanEditSales, 1, 1)
        AddCheckBox("Edit Purchase", chkCanEditPurch, 1, 2)
        AddCheckBox("Delete Transactions (History)", chkCanDelTrans, 1, 3)
        AddCheckBox("Give Discount", chkDiscount, 1, 4)
        AddCheckBox("Access System Settings", chkSettings, 1, 5)

        ' Hidden / Unsupported Features (Kept variables to avoid save errors)
        chkAccessVanSale = New CheckBox : chkMobEditPrice = New CheckBox : chkMobDelBill = New CheckBox : chkVanUser = New CheckBox : chkDelete = New CheckBox

        ' FOOTER
        Dim pnlFoot As New Panel
        ' pnlFoot is added last, so it is the first control docked and claims the bottom 80 pixels
        ' before the Fill panel is sized.
        pnlFoot.Dock = DockStyle.Bottom : pnlFoot.Height = 80 : pnlFoot.BackColor = Color.WhiteSmoke : pnlEntry.Controls.Add(pnlFoot)

        btnCancel = New Button : btnCancel.Text = "CANCEL" : btnCancel.BackColor = Color.Gray : btnCancel.ForeColor = Color.White : btnCancel.Size = New Size(150, 45) : btnCancel.FlatStyle = FlatStyle.Flat : btnCancel.Location = New Point(300, 15) : AddHandler btnCancel.Click, AddressOf CancelEntry
        btnSave = New Button : btnSave.Text = "SAVE USER" : btnSave.BackColor = Color.SeaGreen : btnSave.ForeColor = Color.White : btnSave.Size = New Size(150, 45) : btnSave.FlatStyle = FlatStyle.Flat : btnSave.Location = New Point(460, 15) : AddHandler btnSave.Click, AddressOf SaveUser
        pnlFoot.Controls.AddRange({btnSave, btnCancel})
    End Sub

    ''' <summary>
    ''' Creates a 100x35 white-on-colour flat button at the given x and a fixed y of 12, vertically
    ''' inside the 60-high header, and adds it to the given panel before returning it.
    ''' </summary>
    Public Function CreateButton(text As String, bg As Color, x As Integer, p As Panel) As Button
        Dim b As New Button : b.Text = text : b.BackColor = bg : b.ForeColor = Color.White : b.FlatStyle = FlatStyle.Flat : b.Size = New Size(100, 35) : b.Location = New Point(x, 12) : b.Font = New Font("Segoe UI", 9, FontStyle.Bold) : p.Controls.Add(b) : Return b
    End Function

    ''' <summary>
    ''' Rebuilds the grid from the users table. If ConnectDB returns False, the grid is left
    ''' unchanged, and any error is shown in a message box instead of propagating.
    ''' </summary>
    Public Sub LoadUsers()
        Try
            If ConnectDB() Then
                ' The account whose username is exactly admin never appears in the list, so it
                ' cannot be selected for edit or delete from here.
                Dim q As String = "SELECT * FROM users WHERE username <> 'admin'"
                If txtSearch.Text.Trim <> "" Then q &= " AND username LIKE @search"
                Dim dt As New DataTable : Dim da As New MySqlDataAdapter(q, dbConn)
                ' The search text is wrapped in wildcards so it matches anywhere in the name. For
                ' example, typing ab queries username LIKE '%ab%'.
                If txtSearch.Text.Trim <> "" Then da.SelectCommand.Parameters.AddWithValue("@search", "%" & txtSearch.Text.Trim & "%")
                da.Fill(dt)
                gridUsers.DataSource = dt

                ' CLEAN OUTPUT: Renaming, Hiding
                For Each c As DataGridViewColumn In gridUsers.Columns
                    Select Case c.Name.ToLower
                        ' S.No shows the database user_id, not a running row count, so gaps appear
                        ' after deletions.
                        Case "user_id" : c.HeaderText = "S.No" : c.Visible = True
                        Case "username" : c.HeaderText = "Staff Name" : c.Visible = True
                        Case "password_hash" : c.HeaderText = "Password" : c.Visible = False
                        Case "role" : c.HeaderText = "Role" : c.Visible = True
                        Case Else : c.Visible = False
                    End Select
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the overlay in create mode. The reset to 0 is what makes SaveUser choose INSERT.
    ''' </summary>
    Public Sub ShowEntry_New()
        SelectedUserID = 0
        txtUsername.Clear() : txtPassword.Clear()
        ' An index of -1 leaves both lists blank. SaveUser then sends an empty printer name and
        ' falls back to Thermal for the template.
        cmbPrinter.SelectedIndex = -1 : cmbTemplate.SelectedIndex = -1

        chkReports.Checked = False : chkItems.Checked = False : chkDelete.Checked = False : chkSettings.Checked = False : chkDiscount.Checked = False
        chkCanEditPrice.Checked = False : chkCanEditSales.Checked = False : chkCanEditPurch.Checked = False : chkCanDelTrans.Checked = False
        chkAccessSales.Checked = False : chkAccessPurchases.Checked = False : chkAccessPayments.Checked = False : chkMobCollect.Checked = False
        chkAccessInventory.Checked = False : chkAccessAccounts.Checked = False

        pnlEntry.Visible = True : pnlEntry.BringToFront()
    End Sub

    ''' <summary>
    ''' Copies the first selected grid row into the overlay and sets SelectedUserID, so the next
    ''' save becomes an UPDATE of that row.
    ''' </summary>
    Public Sub ShowEntry_Edit()
        If gridUsers.SelectedRows.Count = 0 Then MsgBox("Select a user to edit.") : Return
        Dim r As DataGridViewRow = gridUsers.SelectedRows(0)
        SelectedUserID = r.Cells("user_id").Value
        ' The password box is always cleared. Saving with it empty leaves the stored password_hash
        ' untouched.
        txtUsername.Text = r.Cells("username").Value.ToString() : txtPassword.Text = ""

        cmbPrinter.SelectedIndex = -1 : cmbTemplate.SelectedIndex = -1
        ' Setting Text on a DropDownList combo selects the matching item when one exists.
        ' Otherwise the selection stays at the -1 set just above.
        If Not IsDBNull(r.Cells("assigned_printer").Value) Then cmbPrinter.Text = r.Cells("assigned_printer").Value.ToString()
        If Not IsDBNull(r.Cells("print_template").Value) Then cmbTemplate.Text = r.Cells("print_template").Value.ToString()

        ' Load Best Guess Checkboxes
        chkReports.Checked = Convert.ToBoolean(r.Cells("can_access_reports").Value)
        chkItems.Checked = Convert.ToBoolean(r.Cells("can_edit_items").Value)
        chkSettings.Checked = Convert.ToBoolean(r.Cells("can_settings").Value)
        chkDiscount.Checked = Convert.ToBoolean(r.Cells("can_discount").Value)

        chkAccessSales.Checked = Convert.ToBoolean(r.Cells("can_open_sales").Value)
        chkAccessPurchases.Checked = Convert.ToBoolean(r.Cells("can_open_purchases").Value)
        chkAccessPayments.Checked = Convert.ToBoolean(r.Cells("can_open_payments").Value)
        chkMobCollect.Checked = Convert.ToBoolean(r.Cells("mobile_collection").Value)
        chkAccessInventory.Checked = Convert.ToBoolean(r.Cells("can_open_inventory").Value)
        chkAccessAccounts.Checked = Convert.ToBoolean(r.Cells("can_open_accounts").Value)

        chkCanEditPrice.Checked = Convert.ToBoolean(r.Cells("can_edit_price").Value)
        chkCanEditSales.Checked = Convert.ToBoolean(r.Cells("can_edit_sales").Value)
        chkCanEditPurch.Checked = Convert.ToBoolean(r.Cells("can_edit_purchases").Value)
        chkCanDelTrans.Checked = Convert.ToBoolean(r.Cells("can_delete_transactions").Value)

        pnlEntry.Visible = True : pnlEntry.BringToFront()
    End Sub

    ''' <summary>
    ''' Only hides the overlay. Field contents stay until the next ShowEntry call overwrites them.
    ''' </summary>
    Public Sub CancelEntry()
        pnlEntry.Visible = False
    End Sub

    ''' <summary>
    ''' Validates the name, builds an INSERT or UPDATE depending on SelectedUserID, binds every
    ''' field and check box as a parameter, then logs, hides the overlay and reloads the grid after
    ''' success.
    ''' </summary>
    Public Sub SaveUser(sender As Object, e As EventArgs)
        If txtUsername.Text = "" Then MsgBox("Username required") : Return

        ' GUARD CODE: Prevent User from naming a user "admin"
        If txtUsername.Text.Trim().ToLower() = "admin" Then
            MsgBox("System Reserved Name: You cannot create a user named 'admin'.", MsgBoxStyle.Exclamation)
            Return
        End If

        Try
            If ConnectDB() Then
                Dim q As String = ""
                ' Inserts always give the new row the role 'Staff'. Updates never touch role, so
                ' an existing role is kept.
                If SelectedUserID = 0 Then
                    ' INSERT
                    q = "INSERT INTO users (username, password_hash, role, assigned_printer, print_template, can_access_reports, can_edit_items, can_settings, " &
                    "can_discount, is_van_user, mobile_edit_price, mobile_delete_bill, mobile_collection," &
                    "can_open_sales,can_open_purchases,can_open_payments,can_open_inventory,can_open_accounts,can_open_vansale," &
                    "can_edit_price,can_edit_sales,can_edit_purchases,can_delete_transactions) " &
                    "VALUES (@u, @p, 'Staff', @pr, @tpl, @c1, @c2, @c4, @c5, @m1, @m2, @m3, @m4," &
                    "@sales,@purch,@pay,@inv,@acc,@vs," &
                    "@ep,@es,@epu,@dt)"
                Else
                    ' UPDATE
                    q = "UPDATE users SET username=@u, assigned_printer=@pr, print_template=@tpl, can_access_reports=@c1, can_edit_items=@c2, can_settings=@c4, can_discount=@c5, " &
                    "is_van_user=@m1, mobile_edit_price=@m2, mobile_delete_bill=@m3, mobile_collection=@m4," &
                    "can_open_sales=@sales, can_open_purchases=@purch, can_open_payments=@pay, can_open_inventory=@inv, can_open_accounts=@acc," &
                    "can_open_vansale=@vs, can_edit_price=@ep, can_edit_sales=@es, can_edit_purchases=@epu, can_delete_transactions=@dt "

                    ' The password clause must be appended before the WHERE text below, or the
                    ' statement would put SET columns after the condition.
                    If txtPassword.Text <> "" Then q &= ", password_hash=@p "
                    q &= "WHERE user_id=" & SelectedUserID
                End If

                Dim cmd As New MySqlCommand(q, dbConn)
                cmd.Parameters.AddWithValue("@u", txtUsername.Text)
                ' On update, @p is bound only when the clause above was added. On insert, it is
                ' always bound because the VALUES list always names it, even for an empty
                ' password.
                If txtPassword.Text <> "" Or SelectedUserID = 0 Then cmd.Parameters.AddWithValue("@p", txtPassword.Text)

                cmd.Parameters.AddWithValue("@pr", cmbPrinter.Text)
                ' A blank template falls back to Thermal, so the stored print_template is never
                ' empty.
                cmd.Parameters.AddWithValue("@tpl", If(cmbTemplate.Text = "", "Thermal", cmbTemplate.Text))

                ' Each check box becomes an integer 1 or 0 for its flag column. The parameter
                ' names are only matched by text to the placeholders in the query above.
                cmd.Parameters.AddWithValue("@c1", If(chkReports.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@c2", If(chkItems.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@c4", If(chkSettings.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@c5", If(chkDiscount.Checked, 1, 0))

                cmd.Parameters.AddWithValue("@m1", If(chkVanUser.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@m2", If(chkMobEditPrice.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@m3", If(chkMobDelBill.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@m4", If(chkMobCollect.Checked, 1, 0))

                cmd.Parameters.AddWithValue("@sales", If(chkAccessSales.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@purch", If(chkAccessPurchases.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@pay", If(chkAccessPayments.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@inv", If(chkAccessInventory.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@acc", If(chkAccessAccounts.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@vs", If(chkAccessVanSale.Checked, 1, 0))

                cmd.Parameters.AddWithValue("@ep", If(chkCanEditPrice.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@es", If(chkCanEditSales.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@epu", If(chkCanEditPurch.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@dt", If(chkCanDelTrans.Checked, 1, 0))

                cmd.ExecuteNonQuery()
                ' Logging and the success message run only after ExecuteNonQuery returns. A
                ' failing statement jumps to the catch block, so the overlay stays open with the
                ' entered values.
                LogActivity("USER_MANAGEMENT", "Saved User: " & txtUsername.Text)
                MsgBox("User Saved Successfully!", MsgBoxStyle.Information)
                pnlEntry.Visible = False : LoadUsers()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first selected user after confirmation. With no selection it returns silently,
    ''' unlike edit, which shows a message.
    ''' </summary>
    Public Sub DeleteUser(sender As Object, e As EventArgs)
        If gridUsers.SelectedRows.Count = 0 Then Return
        Dim id As Integer = gridUsers.SelectedRows(0).Cells("user_id").Value
        Dim name As String = gridUsers.SelectedRows(0).Cells("username").Value.ToString()

        ' This check runs on the selected row's name regardless of what the grid query filtered,
        ' and it compares case-insensitively.
        If name.ToLower = "admin" Then
            MsgBox("STOP: You cannot delete the Super Admin account.", MsgBoxStyle.Critical)
            Return
        End If

        ' Nothing is deleted unless the user answers Yes in the confirmation dialog.
        If MsgBox("Are you sure you want to delete user: " & name & "?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical) = MsgBoxResult.Yes Then
            Try
                If ConnectDB() Then
                    ' The grid is reloaded right after the delete so the removed row disappears
                    ' and the selection moves to the remaining rows.
                    Dim cmd As New MySqlCommand("DELETE FROM users WHERE user_id=" & id, dbConn) : cmd.ExecuteNonQuery() : LoadUsers()
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub
End Class
