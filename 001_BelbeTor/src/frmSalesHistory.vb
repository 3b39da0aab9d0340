Partial Public Class frmSalesHistory

    ''' <summary>
    ''' Order matters here: SetupLayout creates the combos, pickers and grids that LoadInvoices
    ''' reads, so LoadInvoices must run after it.
    ''' </summary>
    Private Sub frmSalesHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Controls.Clear()

        Me.Text = "Live Van Sales History"
        ' Overrides the 800x450 client size set in InitializeComponent; the FixedDialog border set
        ' there still applies.
        Me.Size = New Size(1000, 700)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke

        ' ApplyTheme runs before SetupLayout, so at this point Me has no child controls.
        ApplyTheme(Me)
        SetupLayout()
        LoadInvoices()
    End Sub

    Private Sub SetupLayout()
        ' 1. TOP PANEL
        Dim topPanel As New Panel With {.Dock = DockStyle.Top, .Height = 150, .BackColor = Color.FromArgb(0, 120, 215)}
        Me.Controls.Add(topPanel)

        Dim lblTitle As New Label With {.Text = "VAN SALES LEDGER", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.White, .Location = New Point(20, 15), .AutoSize = True}
        topPanel.Controls.Add(lblTitle)

        Dim btnRefresh As New Button With {.Text = "↻ REFRESH", .BackColor = Color.White, .ForeColor = Color.FromArgb(0, 120, 215), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Size = New Size(100, 35), .Location = New Point(250, 13)}
        ' LoadInvoices takes an optional sender and e, so the same method can act as this click
        ' handler and also be called directly.
        AddHandler btnRefresh.Click, AddressOf LoadInvoices
        topPanel.Controls.Add(btnRefresh)

        lblTotalRevenue = New Label With {.Text = "Total Revenue: 0.00 AED", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.Gold, .AutoSize = True, .Location = New Point(400, 18)}
        topPanel.Controls.Add(lblTotalRevenue)

        ' FILTER CONTROLS
        Dim lblRt As New Label With {.Text = "Route:", .ForeColor = Color.White, .Location = New Point(20, 65), .AutoSize = True}
        topPanel.Controls.Add(lblRt)
        ' DropDownList limits the choices to bound rows, so SelectedValue is always a database id
        ' or the 0 sentinel added in LoadDropdowns.
        cmbRouteFilter = New ComboBox With {.Location = New Point(75, 63), .Width = 180, .DropDownStyle = ComboBoxStyle.DropDownList}
        topPanel.Controls.Add(cmbRouteFilter)

        Dim lblVn As New Label With {.Text = "Van:", .ForeColor = Color.White, .Location = New Point(275, 65), .AutoSize = True}
        topPanel.Controls.Add(lblVn)
        cmbVanFilter = New ComboBox With {.Location = New Point(320, 63), .Width = 180, .DropDownStyle = ComboBoxStyle.DropDownList}
        topPanel.Controls.Add(cmbVanFilter)

        Dim lblDrv As New Label With {.Text = "Driver:", .ForeColor = Color.White, .Location = New Point(520, 65), .AutoSize = True}
        topPanel.Controls.Add(lblDrv)
        cmbDriverFilter = New ComboBox With {.Location = New Point(575, 63), .Width = 180, .DropDownStyle = ComboBoxStyle.DropDownList}
        topPanel.Controls.Add(cmbDriverFilter)

        Dim lblF As New Label With {.Text = "From Date:", .ForeColor = Color.White, .Location = New Point(20, 105), .AutoSize = True}
        topPanel.Controls.Add(lblF)
        ' Both pickers start at today's date, so the first load lists only today's invoices.
        dtpFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(105, 103), .Width = 150, .Value = Now.Date}
        topPanel.Controls.Add(dtpFrom)

        Dim lblT As New Label With {.Text = "To Date:", .ForeColor = Color.White, .Location = New Point(275, 105), .AutoSize = True}
        topPanel.Controls.Add(lblT)
        dtpTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(345, 103), .Width = 150, .Value = Now.Date}
        topPanel.Controls.Add(dtpTo)

        ' 2. SPLIT CONTAINER
        splitContainer = New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal, .SplitterDistance = 350}
        Me.Controls.Add(splitContainer)
        ' Brought to the front so it docks last and fills only the area under the 150-pixel top
        ' panel.
        splitContainer.BringToFront()

        gridInvoices = CreateGrid()
        splitContainer.Panel1.Controls.Add(gridInvoices)

        gridItems = CreateGrid()
        splitContainer.Panel2.Controls.Add(gridItems)

        ' The lambda adapts the parameterless LoadInvoiceItems to the SelectionChanged event
        ' signature.
        AddHandler gridInvoices.SelectionChanged, Sub() LoadInvoiceItems()
        ' Each date change reloads the invoice list at once, using the current values of all
        ' filters.
        AddHandler dtpFrom.ValueChanged, AddressOf LoadInvoices
        AddHandler dtpTo.ValueChanged, AddressOf LoadInvoices

        ' Called last, after every filter control exists; it is what attaches the combo change
        ' handlers.
        LoadDropdowns()
    End Sub

    ''' <summary>
    ''' Both grids share this style. EnableHeadersVisualStyles is False because otherwise the header
    ''' BackColor set below is not drawn.
    ''' </summary>
    Private Function CreateGrid() As DataGridView
        Dim grid As New DataGridView With {
            .Dock = DockStyle.Fill, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None,
            .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False,
            .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .EnableHeadersVisualStyles = False, .ColumnHeadersHeight = 40
        }
        grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grid.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 245, 250)
        Return grid
    End Function

    Private Sub LoadDropdowns()
        Try
            If ConnectDB() Then
                ' Setting DataSource raises SelectedIndexChanged, so the reload handlers are
                ' detached during binding. Removing them first also stops a repeat call from
                ' attaching them twice; on the first call the removal does nothing.
                RemoveHandler cmbRouteFilter.SelectedIndexChanged, AddressOf LoadInvoices
                RemoveHandler cmbVanFilter.SelectedIndexChanged, AddressOf LoadInvoices
                RemoveHandler cmbDriverFilter.SelectedIndexChanged, AddressOf LoadInvoices

                Dim dtRoutes As New DataTable
                Dim daRoutes As New MySql.Data.MySqlClient.MySqlDataAdapter("SELECT route_id, route_name FROM routes", dbConn)
                daRoutes.Fill(dtRoutes)
                ' A row with id 0 goes at index 0, so "All Routes" is the default selection;
                ' LoadInvoices adds a condition only for ids above 0, so this row means no filter.
                Dim rAll As DataRow = dtRoutes.NewRow() : rAll(0) = 0 : rAll(1) = "All Routes" : dtRoutes.Rows.InsertAt(rAll, 0)
                cmbRouteFilter.DataSource = dtRoutes : cmbRouteFilter.DisplayMember = "route_name" : cmbRouteFilter.ValueMember = "route_id"

                Dim dtVans As New DataTable
                Dim daVans As New MySql.Data.MySqlClient.MySqlDataAdapter("SELECT van_id, van_name FROM vans", dbConn)
                daVans.Fill(dtVans)
                Dim vAll As DataRow = dtVans.NewRow() : vAll(0) = 0 : vAll(1) = "All Vans" : dtVans.Rows.InsertAt(vAll, 0)
                cmbVanFilter.DataSource = dtVans : cmbVanFilter.DisplayMember = "van_name" : cmbVanFilter.ValueMember = "van_id"

                Dim dtDrvs As New DataTable
                ' Only users with is_van_user=1 appear as drivers.
                Dim daDrvs As New MySql.Data.MySqlClient.MySqlDataAdapter("SELECT user_id, username FROM users WHERE is_van_user=1", dbConn)
                daDrvs.Fill(dtDrvs)
                Dim dAll As DataRow = dtDrvs.NewRow() : dAll(0) = 0 : dAll(1) = "All Drivers" : dtDrvs.Rows.InsertAt(dAll, 0)
                cmbDriverFilter.DataSource = dtDrvs : cmbDriverFilter.DisplayMember = "username" : cmbDriverFilter.ValueMember = "user_id"

                ' Handlers are re-attached only after all three combos are bound, so later filter
                ' changes reload the list. If a query throws, they stay detached.
                AddHandler cmbRouteFilter.SelectedIndexChanged, AddressOf LoadInvoices
                AddHandler cmbVanFilter.SelectedIndexChanged, AddressOf LoadInvoices
                AddHandler cmbDriverFilter.SelectedIndexChanged, AddressOf LoadInvoices
            End If
        Catch ex As Exception
            MsgBox("Error loading filters: " & ex.Message)
        End Try
    End Sub

    Private Sub LoadInvoices(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                Dim rId As Integer = 0, vId As Integer = 0, dId As Integer = 0
                ' A Nothing SelectedValue, as during binding or with an empty list, or a
                ' non-integer value leaves the id at 0, meaning no filter.
                If cmbRouteFilter.SelectedValue IsNot Nothing Then Integer.TryParse(cmbRouteFilter.SelectedValue.ToString(), rId)
                If cmbVanFilter.SelectedValue IsNot Nothing Then Integer.TryParse(cmbVanFilter.SelectedValue.ToString(), vId)
                If cmbDriverFilter.SelectedValue IsNot Nothing Then Integer.TryParse(cmbDriverFilter.SelectedValue.ToString(), dId)

                ' The range covers whole days: choosing the same day in both pickers gives
                ' 00:00:00 to 23:59:59 for BETWEEN. A From date later than the To date returns no
                ' rows.
                Dim fromDt As String = dtpFrom.Value.ToString("yyyy-MM-dd 00:00:00")
                Dim toDt As String = dtpTo.Value.ToString("yyyy-MM-dd 23:59:59")

                Dim sql = "SELECT i.invoice_id as 'Bill #', i.invoice_date as 'Date & Time', v.van_name as 'Van Route', u.username as 'Driver', c.name as 'Customer', i.total_amount as 'Total (AED)' FROM sales_invoices i LEFT JOIN vans v ON i.van_id = v.van_id LEFT JOIN users u ON i.user_id = u.user_id LEFT JOIN customers c ON i.cust_id = c.cust_id WHERE i.invoice_date BETWEEN @fromDt AND @toDt "
                ' The route filter goes through the van join (v.route_id), so it matches invoices
                ' whose van belongs to that route. Invoices with no matching van row are excluded
                ' whenever a route is chosen.
                If rId > 0 Then sql &= " AND v.route_id = @rId"
                If vId > 0 Then sql &= " AND i.van_id = @vId"
                If dId > 0 Then sql &= " AND i.user_id = @dId"
                sql &= " ORDER BY i.invoice_date DESC"

                Dim dt As New DataTable
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(sql, dbConn)
                da.SelectCommand.Parameters.AddWithValue("@fromDt", fromDt)
                da.SelectCommand.Parameters.AddWithValue("@toDt", toDt)
                ' All five parameters are bound every time; the SQL text refers only to those
                ' whose condition was appended above.
                da.SelectCommand.Parameters.AddWithValue("@rId", rId)
                da.SelectCommand.Parameters.AddWithValue("@vId", vId)
                da.SelectCommand.Parameters.AddWithValue("@dId", dId)
                da.Fill(dt)
                gridInvoices.DataSource = dt

                Dim sum As Double = 0.0
                For Each r As DataRow In dt.Rows
                    sum += Convert.ToDouble(r("Total (AED)"))
                Next
                lblTotalRevenue.Text = "Total Revenue: " & sum.ToString("N2") & " AED"
            End If
        Catch ex As Exception
            MsgBox("Error loading invoices: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the first selected invoice. With no selection it clears the item grid and returns
    ''' early.
    ''' </summary>
    Private Sub LoadInvoiceItems()
        If gridInvoices.SelectedRows.Count = 0 Then
            gridItems.DataSource = Nothing
            Exit Sub
        End If
        ' Reads the invoice id through the 'Bill #' alias set in LoadInvoices, so the two must
        ' stay in step.
        Dim invId As Integer = Convert.ToInt32(gridInvoices.SelectedRows(0).Cells("Bill #").Value)

        Try
            If ConnectDB() Then
                ' The LEFT JOIN keeps line items whose product row is missing; they show a blank
                ' name and barcode.
                Dim sql = "SELECT p.item_name as 'Product Name', p.barcode as 'Barcode', s.qty as 'Qty', s.price as 'Unit Price', s.total as 'Total' FROM sales_invoice_items s LEFT JOIN products p ON s.prod_id = p.prod_id WHERE s.invoice_id = @invId"
                Dim dtItems As New DataTable
                Dim daItems As New MySql.Data.MySqlClient.MySqlDataAdapter(sql, dbConn)
                daItems.SelectCommand.Parameters.AddWithValue("@invId", invId)
                daItems.Fill(dtItems)
                gridItems.DataSource = dtItems
            End If
        Catch ex As Exception
            gridItems.DataSource = Nothing
            MsgBox("Error loading invoice items: " & ex.Message)
        End Try
    End Sub
End Class
