Imports MySql.Data.MySqlClient

''' <summary>
''' Builds its whole interface in code when the form loads, with a list view of three tabbed grids
''' and a hidden entry panel for adding or editing one van at a time.
''' </summary>
Public Class frmVanManagement

    ''' <summary>
    ''' pnlList fills the form, and pnlEntry floats above it as an overlay that is shown and hidden
    ''' in place of a separate dialog.
    ''' </summary>
    Private pnlList As Panel
    Private pnlEntry As Panel

    Private tcMain As TabControl
    Private gridVans As DataGridView
    Private gridBalances As DataGridView
    Private gridCollections As DataGridView

    Private txtVanName, txtPlateNumber As TextBox
    Private cmbDriver, cmbRoute As ComboBox
    ''' <summary>
    ''' WithEvents is required for the Handles clauses below, so each button created in SetupLayout
    ''' is wired to its handler when it is assigned.
    ''' </summary>
    Private WithEvents btnSave, btnCancel, btnAdd, btnEdit, btnDelete, btnManageRoutes, btnRefresh As Button

    ''' <summary>
    ''' Zero means the entry panel is creating a new van, and a nonzero value is the van_id being
    ''' edited; btnAdd and btnEdit set it, and btnSave reads it.
    ''' </summary>
    Dim SelectedVanID As Integer = 0

    Private Sub frmVanManagement_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Clearing removes whatever the designer placed, so the controls built by SetupLayout are
        ' the only ones on the form.
        Me.Controls.Clear()
        Me.Text = "Van Management"
        Me.Size = New Size(1000, 700)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke
        ' SetupLayout must run before StyleGrid, because the three grids are created there and
        ' would be Nothing before it.
        SetupLayout()
        ApplyTheme(Me)
        StyleGrid(gridVans)
        StyleGrid(gridBalances)
        StyleGrid(gridCollections)
        LoadVans()
    End Sub

    Private Sub SetupLayout()
        pnlList = New Panel() : pnlList.Dock = DockStyle.Fill : Me.Controls.Add(pnlList)

        Dim topBar As New Panel() With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.White} : pnlList.Controls.Add(topBar)
        Dim lblTitle As New Label With {.Text = "VAN & ROUTE HUB", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.FromArgb(64, 64, 64), .Location = New Point(20, 20), .AutoSize = True} : topBar.Controls.Add(lblTitle)

        btnAdd = New Button With {.Text = "➕ NEW VAN", .Location = New Point(250, 18), .Size = New Size(120, 35), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat} : topBar.Controls.Add(btnAdd)
        btnEdit = New Button With {.Text = "✏️ EDIT VAN", .Location = New Point(380, 18), .Size = New Size(120, 35), .BackColor = Color.Orange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat} : topBar.Controls.Add(btnEdit)
        btnDelete = New Button With {.Text = "🗑 DELETE", .Location = New Point(510, 18), .Size = New Size(100, 35), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat} : topBar.Controls.Add(btnDelete)
        btnManageRoutes = New Button With {.Text = "🗺️ MANAGE ROUTES", .Location = New Point(620, 18), .Size = New Size(160, 35), .BackColor = Color.MediumPurple, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat} : topBar.Controls.Add(btnManageRoutes)
        btnRefresh = New Button With {.Text = "↻ REFRESH", .Location = New Point(790, 18), .Size = New Size(120, 35), .BackColor = Color.White, .ForeColor = Color.FromArgb(0, 120, 215), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)} : topBar.Controls.Add(btnRefresh)

        tcMain = New TabControl() With {.Dock = DockStyle.Fill, .Padding = New Point(15, 8), .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlList.Controls.Add(tcMain)
        ' Docking is laid out from the back of the z-order, so bringing the Fill tab control to
        ' the front makes it fill only the space left under the 70-pixel top bar instead of
        ' sliding beneath it.
        tcMain.BringToFront()

        Dim tabVans As New TabPage("🚐 Managed Vans") : gridVans = New DataGridView() : tabVans.Controls.Add(gridVans) : tcMain.TabPages.Add(tabVans)
        Dim tabBalances As New TabPage("💰 Route Balances (To Collect)") : gridBalances = New DataGridView() : tabBalances.Controls.Add(gridBalances) : tcMain.TabPages.Add(tabBalances)
        Dim tabCollections As New TabPage("🧾 Van Collection History") : gridCollections = New DataGridView() : tabCollections.Controls.Add(gridCollections) : tcMain.TabPages.Add(tabCollections)

        Dim maxPanelWidth As Integer = 500
        Dim maxPanelHeight As Integer = 500
        pnlEntry = New Panel()
        pnlEntry.Size = New Size(maxPanelWidth, maxPanelHeight)
        ' Centres the panel using the form size set in Load: (1000-500)\2 = 250 across and
        ' (700-500)\2 = 100 down, with integer division.
        pnlEntry.Location = New Point((Me.Width - maxPanelWidth) \ 2, (Me.Height - maxPanelHeight) \ 2)
        pnlEntry.BackColor = Color.White : pnlEntry.BorderStyle = BorderStyle.FixedSingle : pnlEntry.Visible = False : pnlEntry.Anchor = AnchorStyles.None : Me.Controls.Add(pnlEntry)
        ' Keeps the entry panel above pnlList, which was added to the form first.
        pnlEntry.BringToFront()

        Dim entryHeader As New Panel() With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.FromArgb(0, 120, 215)} : pnlEntry.Controls.Add(entryHeader)
        Dim lblHead As New Label With {.Text = "VAN DETAILS", .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(15, 15), .AutoSize = True} : entryHeader.Controls.Add(lblHead)

        Dim flowForm As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(40, 20, 0, 0)} : pnlEntry.Controls.Add(flowForm)
        ' Same docking order as the tab control, so the field list starts below the blue header
        ' instead of under it.
        flowForm.BringToFront()
        ' Each call appends a bold caption and then its control to the top-down flow, so the
        ' fields stack in the order AddField is called.
        Dim AddField As Action(Of String, Control) = Sub(lblText, ctrl)
                                                         Dim lbl As New Label With {.Text = lblText, .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Margin = New Padding(0, 15, 0, 5)}
                                                         flowForm.Controls.Add(lbl)
                                                         ctrl.Width = 400 : ctrl.Font = New Font("Segoe UI", 11) : ctrl.BackColor = Color.AliceBlue
                                                         flowForm.Controls.Add(ctrl)
                                                     End Sub

        txtVanName = New TextBox() : AddField("Van Name (e.g. Dubai Route 1):", txtVanName)
        txtPlateNumber = New TextBox() : AddField("Plate Number:", txtPlateNumber)
        ' DropDownList blocks typed text, so SelectedValue is always a row from the bound table.
        cmbDriver = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList} : AddField("Assign Driver (Mobile Users Only):", cmbDriver)
        cmbRoute = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList} : AddField("Assign Route/Territory:", cmbRoute)

        btnSave = New Button() With {.Text = "💾 SAVE VAN", .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Size = New Size(190, 45), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0, 30, 0, 0)}
        btnCancel = New Button() With {.Text = "✖ CANCEL", .BackColor = Color.Gray, .ForeColor = Color.White, .Size = New Size(190, 45), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(10, 30, 0, 0)}

        Dim flowBtns As New FlowLayoutPanel() With {.AutoSize = True}
        flowBtns.Controls.AddRange({btnSave, btnCancel})
        flowForm.Controls.Add(flowBtns)
    End Sub

    ''' <summary>
    ''' Read-only, full-row selection makes SelectedRows(0) the whole van row, from which btnEdit
    ''' and btnDelete read the hidden van_id cell.
    ''' </summary>
    Private Sub StyleGrid(grid As DataGridView)
        grid.Dock = DockStyle.Fill : grid.BackgroundColor = Color.WhiteSmoke : grid.BorderStyle = BorderStyle.None : grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect : grid.RowHeadersVisible = False : grid.AllowUserToAddRows = False : grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.EnableHeadersVisualStyles = False : grid.ColumnHeadersHeight = 40 : grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60) : grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White : grid.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 245, 250)
    End Sub

    ''' <summary>
    ''' Rebinds both combo boxes from the database on every call, so routes added elsewhere appear
    ''' after LoadVans runs again.
    ''' </summary>
    Sub LoadDropdowns()
        Try
            If ConnectDB() = True Then
                Dim dt As New DataTable()
                Dim da As New MySqlDataAdapter("SELECT user_id, username FROM users WHERE is_van_user=1", dbConn)
                da.Fill(dt)
                ' Column 0 is user_id, so this inserted first row has id 0, which the rest of the
                ' form treats as no driver. btnAdd selects it by index 0, and btnEdit maps a NULL
                ' driver to it.
                Dim defRow = dt.NewRow() : defRow(0) = 0 : defRow(1) = "-- Unassigned --" : dt.Rows.InsertAt(defRow, 0)
                cmbDriver.DataSource = dt : cmbDriver.DisplayMember = "username" : cmbDriver.ValueMember = "user_id"

                Dim dtRoutes As New DataTable()
                Dim daRoutes As New MySqlDataAdapter("SELECT route_id, route_name FROM routes", dbConn)
                daRoutes.Fill(dtRoutes)
                Dim defRoute = dtRoutes.NewRow() : defRoute(0) = 0 : defRoute(1) = "-- Unassigned --" : dtRoutes.Rows.InsertAt(defRoute, 0)
                cmbRoute.DataSource = dtRoutes : cmbRoute.DisplayMember = "route_name" : cmbRoute.ValueMember = "route_id"
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    Sub LoadVans()
        ' Dropdowns are refreshed first, so every reload after a save, delete or route edit also
        ' picks up changed users and routes.
        LoadDropdowns()
        Try
            If ConnectDB() = True Then

                ' LEFT JOINs keep vans that have no driver or route, and show them as
                ' 'Unassigned'. Only rows with is_active=1 are listed, so deactivated vans
                ' disappear from this grid.
                Dim sqlVans As String = "SELECT v.van_id, v.van_name AS 'Van Name', v.plate_number AS 'Plate No', COALESCE(u.username, 'Unassigned') AS 'Assigned Driver', COALESCE(r.route_name, 'Unassigned') AS 'Assigned Route' FROM vans v LEFT JOIN users u ON v.driver_id = u.user_id LEFT JOIN routes r ON v.route_id = r.route_id WHERE v.is_active=1 ORDER BY v.van_id"
                Dim dtVans As New DataTable : Dim daVans As New MySqlDataAdapter(sqlVans, dbConn) : daVans.Fill(dtVans)
                gridVans.DataSource = dtVans
                ' The id stays in the table and is only hidden, because the edit and delete
                ' handlers read it from the selected row.
                gridVans.Columns("van_id").Visible = False 'Hide ID column

                ' The LEFT JOIN keeps routes that have no customers, and for them COUNT of the
                ' NULL cust_id gives 0 and COALESCE gives a total of 0. For example, two shops
                ' owing 120.50 and 79.50 show as 2 and 200.00. Customers without a route appear in
                ' no row, and the highest totals come first.
                Dim sqlBals As String = "SELECT r.route_name AS 'Territory / Route', COUNT(c.cust_id) AS 'Shops Count', COALESCE(SUM(c.current_balance), 0) AS 'Total Outstanding (AED)' FROM routes r LEFT JOIN customers c ON r.route_id = c.route_id GROUP BY r.route_id ORDER BY COALESCE(SUM(c.current_balance), 0) DESC"
                Dim dtBals As New DataTable : Dim daBals As New MySqlDataAdapter(sqlBals, dbConn) : daBals.Fill(dtBals)
                gridBalances.DataSource = dtBals
                ' These column lookups depend on the exact alias text in the query. If a lookup
                ' finds nothing, the resulting error lands in the Catch, which shows it, and the later grids
                ' are not filled.
                gridBalances.Columns("Total Outstanding (AED)").DefaultCellStyle.Format = "N2"
                gridBalances.Columns("Total Outstanding (AED)").DefaultCellStyle.ForeColor = Color.Red

                ' Inner joins leave out collections whose van or customer row is missing. Vans are
                ' not filtered by is_active, so the collections of deactivated vans still appear,
                ' newest first.
                Dim sqlColls As String = "SELECT col.pay_date AS 'Date', v.van_name AS 'Van', c.name AS 'Customer', col.amount AS 'Amount Collected', col.pay_mode AS 'Mode' FROM sales_collections col JOIN vans v ON col.van_id = v.van_id JOIN customers c ON col.cust_id = c.cust_id ORDER BY col.pay_date DESC"
                Dim dtColls As New DataTable : Dim daColls As New MySqlDataAdapter(sqlColls, dbConn) : daColls.Fill(dtColls)
                gridCollections.DataSource = dtColls
                gridCollections.Columns("Amount Collected").DefaultCellStyle.Format = "N2"
                gridCollections.Columns("Amount Collected").DefaultCellStyle.ForeColor = Color.Green

            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        LoadVans()
    End Sub

    Private Sub btnManageRoutes_Click(sender As Object, e As EventArgs) Handles btnManageRoutes.Click
        Dim frm As New frmRouteManagement()
        ' ShowDialog blocks until the route screen closes, so the reload below sees any routes
        ' changed there.
        frm.ShowDialog()
        LoadVans()
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        SelectedVanID = 0
        txtVanName.Clear() : txtPlateNumber.Clear()
        ' Index 0 is the '-- Unassigned --' row that LoadDropdowns inserted at the top of each
        ' list.
        If cmbDriver.Items.Count > 0 Then cmbDriver.SelectedIndex = 0
        If cmbRoute.Items.Count > 0 Then cmbRoute.SelectedIndex = 0
        pnlEntry.Visible = True
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        If gridVans.SelectedRows.Count = 0 Then
            MsgBox("Select a van to edit.", vbExclamation) : Exit Sub
        End If
        SelectedVanID = CInt(gridVans.SelectedRows(0).Cells("van_id").Value)
        Try
            If ConnectDB() = True Then
                ' Reads the van again from the database instead of from the grid, because the grid
                ' holds display names rather than the driver_id and route_id that the combo boxes
                ' bind to.
                Dim cmd As New MySqlCommand("SELECT * FROM vans WHERE van_id=@id", dbConn)
                cmd.Parameters.AddWithValue("@id", SelectedVanID)
                Dim dr As MySqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then
                    txtVanName.Text = dr("van_name").ToString()
                    txtPlateNumber.Text = dr("plate_number").ToString()
                    ' A NULL driver or route becomes 0, so the combo box selects the inserted
                    ' unassigned row.
                    cmbDriver.SelectedValue = If(IsDBNull(dr("driver_id")), 0, dr("driver_id"))
                    cmbRoute.SelectedValue = If(IsDBNull(dr("route_id")), 0, dr("route_id"))
                End If
                ' The reader is closed before anything else runs, because a MySQL connection
                ' allows only one open reader at a time and later commands share dbConn.
                dr.Close()
                pnlEntry.Visible = True
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Trimming rejects a name made only of spaces; the plate number may be left blank.
        If txtVanName.Text.Trim() = "" Then
            MsgBox("Van name required!") : Exit Sub
        End If
        Try
            If ConnectDB() = True Then
                Dim cmd As New MySqlCommand() : cmd.Connection = dbConn
                Dim logAction As String = "" : Dim logDesc As String = ""
                If SelectedVanID = 0 Then
                    cmd.CommandText = "INSERT INTO vans (van_name, plate_number, driver_id, route_id) VALUES (@v, @p, @d, @r)"
                    logAction = "VAN_ADD" : logDesc = "Created new van: " & txtVanName.Text
                Else
                    cmd.CommandText = "UPDATE vans SET van_name=@v, plate_number=@p, driver_id=@d, route_id=@r WHERE van_id=@id"
                    ' Only the UPDATE adds @id. The parameters are bound by name, so it does not
                    ' matter that @id is added before the others.
                    cmd.Parameters.AddWithValue("@id", SelectedVanID)
                    logAction = "VAN_EDIT" : logDesc = "Updated van details: " & txtVanName.Text
                End If
                cmd.Parameters.AddWithValue("@v", txtVanName.Text)
                cmd.Parameters.AddWithValue("@p", txtPlateNumber.Text)
                ' A driver id of 0 is stored as NULL. The If operator returns Object here, so
                ' DBNull and the bound value can share one branch.
                cmd.Parameters.AddWithValue("@d", If(Convert.ToInt32(cmbDriver.SelectedValue) = 0, DBNull.Value, cmbDriver.SelectedValue))
                ' The route id is passed as an integer, so the unassigned choice is sent as 0
                ' rather than NULL.
                cmd.Parameters.AddWithValue("@r", Convert.ToInt32(cmbRoute.SelectedValue))
                cmd.ExecuteNonQuery()

                ' The log entry is written only after ExecuteNonQuery succeeds, using the action
                ' name chosen for the insert or the update above.
                LogActivity(logAction, logDesc & "User " & CurrentUserName)
                ' Hiding the panel and calling LoadVans refreshes all three tabs and both
                ' dropdowns after the save.
                MsgBox("Van Saved Successfully!", vbInformation) : pnlEntry.Visible = False : LoadVans()
            End If
        Catch ex As Exception
            ' On error the entry panel stays open with its values, so the user can correct them
            ' and save again.
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ' With no row selected, delete returns without a message, unlike edit.
        If gridVans.SelectedRows.Count = 0 Then Exit Sub
        Dim delID As Integer = Convert.ToInt32(gridVans.SelectedRows(0).Cells("van_id").Value)
        ' The display name comes from the 'Van Name' alias in LoadVans and is used both in the
        ' prompt and in the log entry.
        Dim vName As String = gridVans.SelectedRows(0).Cells("Van Name").Value.ToString()
        If MsgBox("Are you sure you want to delete Van: " & vName & "?", vbYesNo + vbCritical) = vbYes Then
            Try
                If ConnectDB() = True Then
                    Dim cmd As New MySqlCommand("DELETE FROM vans WHERE van_id=@id", dbConn)
                    cmd.Parameters.AddWithValue("@id", delID)
                    ' This is a hard delete. When other tables still reference the van, the
                    ' database rejects it and control moves to the Catch below.
                    cmd.ExecuteNonQuery()
                    LogActivity("VAN_DELETE", "Deleted Van: " & vName)
                    LoadVans()
                End If
            Catch ex As Exception
                ' Every exception from the delete attempt leads to this offer. Setting is_active=0
                ' keeps the row for its references but removes it from the vans grid, whose query
                ' filters on is_active=1.
                If MsgBox("Cannot completely delete this van because it is linked to past sales or inventory." & vbCrLf & vbCrLf & "Would you like to DEACTIVATE it instead? (It will be hidden from the mobile app)", vbYesNo + vbCritical + vbQuestion, "Foreign Key Conflict") = vbYes Then
                    Try
                        If ConnectDB() = True Then
                            Dim cmd As New MySqlCommand("UPDATE vans SET is_active=0 WHERE van_id=@id", dbConn)
                            cmd.Parameters.AddWithValue("@id", delID)
                            cmd.ExecuteNonQuery()
                            LogActivity("VAN_DEACTIVATE", "Deactivated Van: " & vName)
                            LoadVans()
                        End If
                    Catch ex2 As Exception
                        MsgBox("Error: " & ex2.Message)
                    End Try
                End If
            End Try
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Cancel only hides the panel. The fields and SelectedVanID stay as they were until btnAdd
        ' or btnEdit resets them, and those buttons are the only way to show the panel again.
        pnlEntry.Visible = False
    End Sub

End Class
