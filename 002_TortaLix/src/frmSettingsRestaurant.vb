Imports MySql.Data.MySqlClient

''' <summary>
''' Builds its entire interface in code when the form loads and then fills four grids from the
''' database. Every database action follows the same sequence: ConnectDB, run the statement on the
''' shared dbConn, reload the affected grid, and call DisconnectDB in Finally. Each Load method
''' opens and closes the connection itself, so a reload inside an action's Try runs its own connect
''' and disconnect before the action's Finally calls DisconnectDB again.
''' </summary>
Public Class frmSettingsRestaurant

    Private pnlCard As Panel
    Private tabMain As TabControl

    ' Kitchen Tab
    Private tpKitchen As TabPage
    ''' <summary>
    ''' Bound in LoadKitchens. Its hidden kitchen_id column is the key that EditKitchen and
    ''' DeleteKitchen read from the selected row.
    ''' </summary>
    Private gridKitchens As DataGridView
    Private btnAddKitchen As Button
    Private btnEditKitchen As Button
    Private btnDeleteKitchen As Button
    Private btnTestPrint As Button

    ' Table Tab
    Private tpTables As TabPage
    Private gridTables As DataGridView
    Private btnAddTable As Button
    Private btnEditTable As Button
    Private btnDeleteTable As Button
    ''' <summary>
    ''' Bound to table_groups plus a leading all-locations row whose value is 0. Its value filters
    ''' the tables grid and also supplies the group for tables added by AddTable and BulkTable.
    ''' </summary>
    Private cmbGroups As ComboBox
    Private btnAddGroup As Button

    ' Delivery Tab
    Private tpDelivery As TabPage
    Private gridDelivery As DataGridView
    Private btnAddDelivery As Button
    Private btnEditDelivery As Button
    Private btnDeleteDelivery As Button

    ' Platform Tab
    Private tpPlatforms As TabPage
    Private gridPlatforms As DataGridView
    Private btnAddPlatform As Button
    Private btnDeletePlatform As Button

    ''' <summary>
    ''' SetupLayout must run first because it creates every grid and the combo box that the Load
    ''' methods bind to. LoadTableGroups runs before LoadTables so the combo already holds the
    ''' all-locations row, which makes the first table load unfiltered.
    ''' </summary>
    Private Sub frmSettingsRestaurant_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Restaurant Configuration"
        Me.BackColor = Color.WhiteSmoke
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.WindowState = FormWindowState.Normal
        Me.Size = New Size(900, 700)

        SetupLayout()
        ' Called after SetupLayout so the theming pass receives the controls that were just built.
        ApplyTheme(Me)

        LoadKitchens()
        LoadTableGroups()
        LoadTables()
        LoadDeliveryBoys()
        LoadPlatforms()
    End Sub

    Private Sub SetupLayout()
        Me.AutoScroll = True

        pnlCard = New Panel() With {.Size = New Size(850, 650), .BackColor = Color.White}
        Me.Controls.Add(pnlCard)
        ' Centres the card in the client area using integer division. For example, a client width
        ' of 884 gives x = (884 - 850) \ 2 = 17.
        pnlCard.Location = New Point((Me.ClientSize.Width - pnlCard.Width) \ 2, (Me.ClientSize.Height - pnlCard.Height) \ 2)

        Dim pnlHeader As New Panel() With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.FromArgb(244, 249, 255)}
        pnlCard.Controls.Add(pnlHeader)
        Dim lblTitle As New Label() With {.Text = "Restaurant Management", .ForeColor = Color.Black,
                                          .Font = New Font("Segoe UI", 16, FontStyle.Bold), .AutoSize = True, .Location = New Point(20, 20)}
        pnlHeader.Controls.Add(lblTitle)
        ' X is pnlCard.Width - 70 = 780, so the 50-wide button ends 20 pixels from the card's
        ' right edge.
        Dim btnClose As New Button() With {.Text = "✖", .Size = New Size(50, 50), .Location = New Point(pnlCard.Width - 70, 10),
                                           .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 14, FontStyle.Bold)
                                           }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlHeader.Controls.Add(btnClose)

        tabMain = New TabControl() With {.Dock = DockStyle.Fill, .ItemSize = New Size(200, 50),
                                         .SizeMode = TabSizeMode.Fixed, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlCard.Controls.Add(tabMain)
        ' Docking lays out controls from the back of the z-order to the front. The header was
        ' added first, so without this call the Fill tab control would be docked before the header
        ' and sit underneath it. Bringing it to the front makes it fill only the space left below
        ' the 70-pixel header.
        tabMain.BringToFront()
        tpKitchen = New TabPage(" Kitchen Printers ") With {.BackColor = Color.White}
        tabMain.TabPages.Add(tpKitchen)
        SetupKitchenTab()

        tpTables = New TabPage(" Dining Tables ") With {.BackColor = Color.White}
        tabMain.TabPages.Add(tpTables)
        SetupTableTab()

        tpDelivery = New TabPage(" Delivery Boys ") With {.BackColor = Color.White}
        tabMain.TabPages.Add(tpDelivery)
        SetupDeliveryTab()

        tpPlatforms = New TabPage(" Online Platforms ") With {.BackColor = Color.White}
        tabMain.TabPages.Add(tpPlatforms)
        SetupPlatformTab()


    End Sub

    Private Sub SetupKitchenTab()
        Dim pnl As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(20)}
        tpKitchen.Controls.Add(pnl)

        ' ReadOnly with FullRowSelect means a selection is always a whole record. The edit, delete
        ' and test-print handlers read its cells by column name through SelectedRows(0).
        gridKitchens = New DataGridView With {.Dock = DockStyle.Top, .Height = 400, .BackgroundColor = Color.WhiteSmoke,
                                              .ReadOnly = True, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                              .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        pnl.Controls.Add(gridKitchens)

        Dim btnPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 100, .Padding = New Padding(0, 20, 0, 0)}
        pnl.Controls.Add(btnPanel)

        btnAddKitchen = New Button With {.Text = "➕ Add Printer Location", .Size = New Size(200, 50), .BackColor = Color.SeaGreen,
                                         .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnEditKitchen = New Button With {.Text = "✏ Edit", .Size = New Size(100, 50), .BackColor = Color.Orange,
                                          .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnDeleteKitchen = New Button With {.Text = "🗑 Delete", .Size = New Size(100, 50), .BackColor = Color.IndianRed,
                                            .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnTestPrint = New Button With {.Text = "🖨 Test Print", .Size = New Size(130, 50), .BackColor = Color.DodgerBlue,
                                        .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

        btnPanel.Controls.AddRange({btnAddKitchen, btnEditKitchen, btnDeleteKitchen, btnTestPrint})

        AddHandler btnAddKitchen.Click, Sub() AddKitchen()
        AddHandler btnEditKitchen.Click, Sub() EditKitchen()
        AddHandler btnDeleteKitchen.Click, Sub() DeleteKitchen()
        AddHandler btnTestPrint.Click, Sub() TestPrintKitchen()
    End Sub

    Private Sub SetupTableTab()
        Dim pnl As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(20)}
        tpTables.Controls.Add(pnl)

        Dim pnlFilter As New Panel With {.Dock = DockStyle.Top, .Height = 60}
        pnl.Controls.Add(pnlFilter)

        Dim lblGroup As New Label With {.Text = "Location/Group:", .Location = New Point(0, 15), .AutoSize = True}

        ' DropDownList restricts the choice to bound groups, so SelectedValue is always a group_id
        ' or the sentinel 0 once the combo is bound.
        cmbGroups = New ComboBox With {.Location = New Point(110, 12), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList}
        btnAddGroup = New Button With {.Text = "➕ New Group", .Location = New Point(320, 10), .Size = New Size(120, 32)}
        pnlFilter.Controls.AddRange({lblGroup, cmbGroups, btnAddGroup})

        gridTables = New DataGridView With {.Dock = DockStyle.Top, .Height = 350, .BackgroundColor = Color.WhiteSmoke,
                                            .ReadOnly = True, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        pnl.Controls.Add(gridTables)

        Dim btnPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 100, .Padding = New Padding(0, 20, 0, 0)}
        pnl.Controls.Add(btnPanel)

        btnAddTable = New Button With {.Text = "➕ Add Single Table", .Size = New Size(180, 50), .BackColor = Color.SeaGreen,
                                       .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnBulkTable As New Button With {.Text = "📦 Bulk Add", .Size = New Size(150, 50), .BackColor = Color.DodgerBlue,
                                             .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnDeleteTable = New Button With {.Text = "🗑 Delete", .Size = New Size(120, 50), .BackColor = Color.IndianRed,
                                          .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

        btnPanel.Controls.AddRange({btnAddTable, btnBulkTable, btnDeleteTable})

        AddHandler btnAddGroup.Click, Sub() AddGroup()
        AddHandler btnAddTable.Click, Sub() AddTable()
        AddHandler btnBulkTable.Click, Sub() BulkTable()
        AddHandler btnDeleteTable.Click, Sub() DeleteTable()
        ' Any selection change re-queries the tables grid. This includes the changes caused when
        ' LoadTableGroups rebinds the combo, so a reload of the groups also reloads the tables.
        AddHandler cmbGroups.SelectedIndexChanged, Sub() LoadTables()
    End Sub

    Private Sub SetupDeliveryTab()
        Dim pnl As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(20)}
        tpDelivery.Controls.Add(pnl)

        gridDelivery = New DataGridView With {.Dock = DockStyle.Top, .Height = 400, .BackgroundColor = Color.WhiteSmoke,
                                              .ReadOnly = True, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                              .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        pnl.Controls.Add(gridDelivery)

        Dim btnPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 100, .Padding = New Padding(0, 20, 0, 0)}
        pnl.Controls.Add(btnPanel)

        btnAddDelivery = New Button With {.Text = "➕ Add Delivery Boy", .Size = New Size(200, 50), .BackColor = Color.SeaGreen,
                                          .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnDeleteDelivery = New Button With {.Text = "🗑 Delete", .Size = New Size(120, 50), .BackColor = Color.IndianRed,
                                             .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

        btnPanel.Controls.AddRange({btnAddDelivery, btnDeleteDelivery})

        AddHandler btnAddDelivery.Click, Sub() AddDeliveryBoy()
        AddHandler btnDeleteDelivery.Click, Sub() DeleteDeliveryBoy()
    End Sub

    Private Sub LoadKitchens()
        Try
            If ConnectDB() Then
                ' The aliases Name, Printer and IP are the exact column names that EditKitchen and
                ' TestPrintKitchen look up, so renaming an alias breaks those lookups. The
                ' is_active=1 filter hides stations that DeleteKitchen has deactivated.
                Dim da As MySqlDataAdapter = New MySqlDataAdapter("SELECT kitchen_id, location_name AS Name, printer_name AS Printer, ip_address AS IP FROM kitchen_locations WHERE is_active=1", dbConn)
                Dim dt As DataTable = New DataTable()
                da.Fill(dt)
                gridKitchens.DataSource = dt
                ' The key column is only hidden, not removed, so its cell value is still readable
                ' from the selected row.
                If gridKitchens.Columns.Contains("kitchen_id") Then gridKitchens.Columns("kitchen_id").Visible = False
            End If
        Catch ex As Exception
            modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub


    Private Sub LoadTableGroups()
        Try
            If ConnectDB() Then
                Dim da As New MySqlDataAdapter("SELECT group_id, group_name FROM table_groups", dbConn)
                Dim dt As New DataTable()
                da.Fill(dt)
                ' A sentinel row with group_id 0 is inserted at index 0. LoadTables treats the
                ' value 0 as no filter, and AddTable and BulkTable reject index 0 so a table is
                ' never stored under it.
                Dim newRow As DataRow = dt.NewRow()
                newRow("group_id") = 0
                newRow("group_name") = "- All Locations -"
                dt.Rows.InsertAt(newRow, 0)
                cmbGroups.DataSource = dt
                cmbGroups.DisplayMember = "group_name"
                cmbGroups.ValueMember = "group_id"
            End If
        Catch ex As Exception
            modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the query from the current combo value and rebinds the grid. It runs at form load,
    ''' after every table change, and on every combo selection change.
    ''' </summary>
    Private Sub LoadTables()
        Try
            If ConnectDB() Then
                ' The LEFT JOIN keeps tables whose group_id matches no group row; those tables
                ' show an empty Location.
                Dim sel As String = "SELECT t.table_id, t.table_name AS 'Table Name', g.group_name AS 'Location', t.status AS 'Status' " &
                                "FROM dining_tables t LEFT JOIN table_groups g ON t.group_id = g.group_id "

                ' The filter applies only for a positive group id. For example, selecting a group
                ' with id 3 appends " WHERE t.group_id = 3", while the all-locations row (0) or no
                ' selection leaves the query unfiltered.
                If cmbGroups.SelectedValue IsNot Nothing AndAlso Convert.ToInt32(cmbGroups.SelectedValue) > 0 Then
                    sel &= " WHERE t.group_id = " & cmbGroups.SelectedValue
                End If

                Dim da As New MySqlDataAdapter(sel, dbConn)
                Dim dt As New DataTable()
                da.Fill(dt)
                gridTables.DataSource = dt
                If gridTables.Columns.Contains("table_id") Then gridTables.Columns("table_id").Visible = False
            End If
        Catch
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub LoadDeliveryBoys()
        Try
            If ConnectDB() Then
                ' The Name and Phone aliases become the grid headers, and db_id is the key read by
                ' DeleteDeliveryBoy. Deactivated drivers are excluded by is_active=1.
                Dim da As MySqlDataAdapter = New MySqlDataAdapter("SELECT db_id, name AS Name, phone AS Phone FROM delivery_boys WHERE is_active=1", dbConn)

                Dim dt As DataTable = New DataTable()
                da.Fill(dt)
                gridDelivery.DataSource = dt
                If gridDelivery.Columns.Contains("db_id") Then gridDelivery.Columns("db_id").Visible = False
            End If
        Catch
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub AddKitchen()
        ' An empty reply ends the method before any database work. The name is not trimmed, so a
        ' reply of only spaces is stored.
        Dim name As String = modTheme.InputBox("Enter Kitchen/Station Name (e.g. Bar, Hot Kitchen):", "New Station", "", -1, -1)
        If name = "" Then Exit Sub

        ' استخدام اللستة بدلاً من الكتابة
        Dim printer As String = GetPrinterSelection("")
        ' The printer picker opens with no preselected printer. If it returns an empty string, the
        ' station is not created, so every new station has a printer name.
        If printer = "" Then Exit Sub

        ' The IP address is optional and unchecked; an empty reply is stored as an empty string.
        Dim ip As String = modTheme.InputBox("Enter IP Address (Optional):", "IP Setup", "", -1, -1)

        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO kitchen_locations (location_name, printer_name, ip_address) VALUES (@n, @p, @ip)", dbConn)
                cmd.Parameters.AddWithValue("@n", name)
                cmd.Parameters.AddWithValue("@p", printer)
                cmd.Parameters.AddWithValue("@ip", ip)
                cmd.ExecuteNonQuery()
                ' The reload happens inside the Try, so a reload error is reported through the
                ' same message box as an insert error.
                LoadKitchens()
            End If
        Catch ex As Exception
            modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub EditKitchen()
        If gridKitchens.SelectedRows.Count = 0 Then Exit Sub

        ' The id is kept as the raw cell Object and bound as a parameter, so it goes to the UPDATE
        ' with the type the adapter loaded.
        Dim id As Object = gridKitchens.SelectedRows(0).Cells("kitchen_id").Value
        Dim curName As String = gridKitchens.SelectedRows(0).Cells("Name").Value.ToString()
        Dim curPrinter As String = gridKitchens.SelectedRows(0).Cells("Printer").Value.ToString()
        ' ip_address can be NULL in the table, so a NULL becomes an empty default for the prompt.
        Dim curIP As String = If(IsDBNull(gridKitchens.SelectedRows(0).Cells("IP").Value), "", gridKitchens.SelectedRows(0).Cells("IP").Value.ToString())

        ' Pre-filling each prompt with the current value lets the user confirm an unchanged field
        ' just by accepting it. Clearing the name or cancelling the printer picker aborts the
        ' whole edit.
        Dim name As String = modTheme.InputBox("Enter Kitchen/Station Name:", "Edit Station", curName, -1, -1)
        If name = "" Then Exit Sub

        ' استخدام اللستة بدلاً من الكتابة
        Dim printer As String = GetPrinterSelection(curPrinter)
        If printer = "" Then Exit Sub

        Dim ip As String = modTheme.InputBox("Enter IP Address (Optional):", "Edit IP", curIP, -1, -1)

        Try
            If ConnectDB() Then
                ' All three fields are rewritten together, keyed by the hidden id. A cleared IP is
                ' saved as an empty string rather than NULL.
                Dim cmd As New MySqlCommand("UPDATE kitchen_locations SET location_name=@n, printer_name=@p, ip_address=@ip WHERE kitchen_id=@id", dbConn)
                cmd.Parameters.AddWithValue("@n", name)
                cmd.Parameters.AddWithValue("@p", printer)
                cmd.Parameters.AddWithValue("@ip", ip)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
                LoadKitchens()
            End If
        Catch ex As Exception
            modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub TestPrintKitchen()
        If gridKitchens.SelectedRows.Count = 0 Then Exit Sub
        ' Reads the printer from the Printer alias set in LoadKitchens. A NULL printer_name
        ' converts to an empty string and is caught by the check below.
        Dim printer As String = gridKitchens.SelectedRows(0).Cells("Printer").Value.ToString()
        If printer = "" Then

            modTheme.MsgBox("No printer name assigned to this location.", MsgBoxStyle.ApplicationModal, Nothing)

            Exit Sub
        End If

        ' Uses no database connection; only the printer name stored for the station is passed on.
        modPrinting.PrintTestPage(printer)
    End Sub

    Private Sub DeleteKitchen()
        If gridKitchens.SelectedRows.Count = 0 Then Exit Sub
        Dim id As Object = gridKitchens.SelectedRows(0).Cells("kitchen_id").Value
        If Confirm("Delete this kitchen station?", "") Then
            Try
                If ConnectDB() Then
                    ' This is a soft delete. The row stays in kitchen_locations with is_active=0
                    ' and drops out of the grid because LoadKitchens selects only active rows.
                    ExecuteSQL("UPDATE kitchen_locations SET is_active=0 WHERE kitchen_id=" & id)
                    LoadKitchens()
                End If
            Catch ex As Exception
                modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

    Private Sub AddGroup()
        Dim name As String = modTheme.InputBox("Enter Section Name (e.g. Indoor, Garden, VIP):", "New Section", "", -1, -1)
        If name = "" Then Exit Sub
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO table_groups (group_name) VALUES (@n)", dbConn)
                cmd.Parameters.AddWithValue("@n", name)
                cmd.ExecuteNonQuery()
                ' Rebinding the combo fires its selection-change handler, so the tables grid is
                ' re-queried as part of this reload.
                LoadTableGroups()
            End If
        Catch ex As Exception
            modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub AddTable()
        ' Index 0 is the all-locations sentinel and -1 means nothing is selected. Both are
        ' rejected because a table needs a real group_id.
        If cmbGroups.SelectedIndex <= 0 Then
            modTheme.MsgBox("Please select a location/group first.", MsgBoxStyle.ApplicationModal, Nothing)
            Exit Sub
        End If
        Dim name As String = modTheme.InputBox("Enter Table Number/Name:", "New Table", "", -1, -1)
        If name = "" Then Exit Sub
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO dining_tables (table_name, group_id) VALUES (@n, @g)", dbConn)
                cmd.Parameters.AddWithValue("@n", name)
                ' SelectedValue holds the group_id because ValueMember is group_id, so the new
                ' table goes into the group shown in the combo.
                cmd.Parameters.AddWithValue("@g", cmbGroups.SelectedValue)
                cmd.ExecuteNonQuery()
                LoadTables()
            End If
        Catch ex As Exception
            modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub BulkTable()
        If cmbGroups.SelectedIndex <= 0 Then
            modTheme.MsgBox("Please select a location/group first.", MsgBoxStyle.ApplicationModal, Nothing)
            Exit Sub
        End If
        ' Proposes 10 as the count and names the chosen group in the prompt so the user can see
        ' where the tables will go.
        Dim input As String = modTheme.InputBox("How many tables to add to " & cmbGroups.Text & "?", "Bulk Add", "10", -1, -1)
        ' A non-numeric reply or an empty one adds nothing and reloads nothing.
        If IsNumeric(input) Then
            Try
                Dim count As Integer = CInt(input)
                If ConnectDB() Then
                    ' Creates tables named "1" through count in the selected group. For example, a
                    ' reply of 3 inserts "1", "2" and "3". Running it again adds another "1" to
                    ' "3" beside them, and 0 or a negative count runs no inserts but still reloads
                    ' the grid.
                    For i As Integer = 1 To count
                        Dim tname As String = i.ToString()
                        ExecuteSQL("INSERT INTO dining_tables (table_name, group_id) VALUES ('" & tname & "', " & cmbGroups.SelectedValue & ")")
                    Next
                    ' The grid is reloaded once, after the whole loop, not after each insert.
                    LoadTables()
                End If
            Catch ex As Exception
                modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

    Private Sub DeleteTable()
        If gridTables.SelectedRows.Count = 0 Then Exit Sub
        Dim id As Object = gridTables.SelectedRows(0).Cells("table_id").Value
        If Confirm("Delete this table?", "") Then
            Try
                If ConnectDB() Then
                    ' This is a hard delete. Unlike kitchens and drivers, the row is removed from
                    ' dining_tables.
                    ExecuteSQL("DELETE FROM dining_tables WHERE table_id=" & id)
                    LoadTables()
                End If
            Catch ex As Exception
                modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

    Private Sub AddDeliveryBoy()
        Dim name As String = modTheme.InputBox("Enter Delivery Boy Name:", "New Driver", "", -1, -1)
        If name = "" Then Exit Sub
        ' The phone number is optional; an empty reply is still inserted.
        Dim phone As String = modTheme.InputBox("Enter Phone Number:", "Driver Contact", "", -1, -1)
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO delivery_boys (name, phone) VALUES (@n, @p)", dbConn)
                cmd.Parameters.AddWithValue("@n", name)
                cmd.Parameters.AddWithValue("@p", phone)
                cmd.ExecuteNonQuery()
                LoadDeliveryBoys()
            End If
        Catch ex As Exception
            modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub DeleteDeliveryBoy()
        If gridDelivery.SelectedRows.Count = 0 Then Exit Sub
        ' The key comes from the hidden db_id column, whose name is set by the alias-free select
        ' in LoadDeliveryBoys.
        Dim id As Object = gridDelivery.SelectedRows(0).Cells("db_id").Value

        If Confirm("Delete this delivery boy?", "") Then
            Try
                If ConnectDB() Then
                    ' Soft Delete للدليفرز
                    ExecuteSQL("UPDATE delivery_boys SET is_active=0 WHERE db_id=" & id)

                    ' The driver disappears from the grid because LoadDeliveryBoys selects only
                    ' rows with is_active=1.
                    LoadDeliveryBoys()
                End If
            Catch ex As Exception
                modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

    Private Sub SetupPlatformTab()
        Dim pnl As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(20)}
        tpPlatforms.Controls.Add(pnl)

        gridPlatforms = New DataGridView With {.Dock = DockStyle.Top, .Height = 400, .BackgroundColor = Color.WhiteSmoke, .ReadOnly = True, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        pnl.Controls.Add(gridPlatforms)
        Dim btnPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 100, .Padding = New Padding(0, 20, 0, 0)}
        pnl.Controls.Add(btnPanel)

        btnAddPlatform = New Button With {.Text = "🌐 Add Platform", .Size = New Size(200, 50), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnDeletePlatform = New Button With {.Text = "🗑 Delete", .Size = New Size(120, 50), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnPanel.Controls.AddRange({btnAddPlatform, btnDeletePlatform})

        AddHandler btnAddPlatform.Click, Sub() AddPlatform()
        AddHandler btnDeletePlatform.Click, Sub() DeletePlatform()
    End Sub

    Private Sub LoadPlatforms()
        Try
            If ConnectDB() Then
                ' There is no active flag here: every platform row is listed, sorted by name. The
                ' 'Platform Name' alias is the cell name that DeletePlatform reads.
                Dim da As New MySqlDataAdapter("SELECT platform_id, platform_name AS 'Platform Name' FROM online_platforms ORDER BY platform_name", dbConn)
                Dim dt As New DataTable()
                da.Fill(dt)
                gridPlatforms.DataSource = dt
                If gridPlatforms.Columns.Contains("platform_id") Then gridPlatforms.Columns("platform_id").Visible = False
            End If
        Catch
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub AddPlatform()
        Dim name As String = modTheme.InputBox("Enter Online Platform Name (e.g. Talabat, Deliveroo, Jahez):", "New Online Platform", "", -1, -1)
        ' This is the only add handler that trims. A reply of only spaces aborts, and the stored
        ' name has no surrounding whitespace.
        If name.Trim() = "" Then Exit Sub
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO online_platforms (platform_name) VALUES (@n)", dbConn)
                cmd.Parameters.AddWithValue("@n", name.Trim())
                cmd.ExecuteNonQuery()
                LoadPlatforms()
            End If
        Catch ex As Exception
            modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub DeletePlatform()
        If gridPlatforms.SelectedRows.Count = 0 Then Exit Sub
        Dim id As Object = gridPlatforms.SelectedRows(0).Cells("platform_id").Value
        ' The name is read only to show it in the confirmation prompt.
        Dim name As String = gridPlatforms.SelectedRows(0).Cells("Platform Name").Value.ToString()
        If Confirm("Delete online platform '" & name & "'?", "") Then
            Try
                If ConnectDB() Then
                    ' This is a hard delete; the row is removed from online_platforms.
                    ExecuteSQL("DELETE FROM online_platforms WHERE platform_id=" & id)
                    LoadPlatforms()
                End If
            Catch ex As Exception
                modTheme.MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs a statement on the shared dbConn without opening it, so callers must call it only after
    ''' ConnectDB returned True. Every caller in this form does so inside its If ConnectDB() block.
    ''' </summary>
    Private Sub ExecuteSQL(ByVal sql As String)
        Dim cmd As MySqlCommand = New MySqlCommand(sql, dbConn)
        cmd.ExecuteNonQuery()
    End Sub

End Class
