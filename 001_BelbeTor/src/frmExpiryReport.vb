Imports MySql.Data.MySqlClient

''' <summary>
''' Builds the whole screen in code when it loads. Every change to the search text or the category,
''' and every click of Refresh, reruns one query that rebinds the batch grid. Each load opens the
''' shared connection through ConnectDB and closes it through DisconnectDB.
''' </summary>
Public Class frmExpiryReport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' TextChanged is wired straight to LoadExpiryData, so every keystroke reruns the full query.
    ''' </summary>
    Private txtSearch As TextBox
    ''' <summary>
    ''' Bound to the categories table plus a leading row whose value 0 means no category filter.
    ''' </summary>
    Private cmbCategory As ComboBox
    ''' <summary>
    ''' Columns are generated from each query result, so their names are the SQL aliases such as
    ''' DaysLeft and Relevance, not table column names.
    ''' </summary>
    Private gridExpiry As DataGridView
    Private lblTotalItems As Label
    Private btnRefresh As Button

    Private Sub frmExpiryReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Removes any controls created earlier so that only the layout built in SetupLayout
        ' exists.
        Me.Controls.Clear()
        ' SetupLayout must run first because it creates txtSearch and cmbCategory, which both
        ' loaders read. LoadCategories must fill the combo before the explicit load, so that the
        ' category value is defined.
        SetupLayout()
        modTheme.ApplyTheme(Me)
        ' The combo's SelectedIndexChanged is wired to LoadExpiryData, so binding and selecting
        ' here can already load the grid once before the next line loads it again.
        LoadCategories()
        LoadExpiryData()
    End Sub

    Private Sub SetupLayout()
        Me.Text = "Product Expiry Report"
        Me.Size = New Size(800, 650)
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        ' Maximized overrides the size and position set above while the window stays maximized.
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.WhiteSmoke

        ' --- 1. TOP PANEL (Filters) ---
        Dim pnlTop As New Panel() : pnlTop.Dock = DockStyle.Top : pnlTop.Height = 80 : pnlTop.BackColor = Color.White : Me.Controls.Add(pnlTop)

        ' Search Label
        Dim lblSearch As New Label() : lblSearch.Text = "Search Product:" : lblSearch.Location = New Point(20, 25) : lblSearch.AutoSize = True : lblSearch.Font = New Font("Segoe UI", 10, FontStyle.Bold) : pnlTop.Controls.Add(lblSearch)

        ' Search Textbox
        txtSearch = New TextBox() : txtSearch.Location = New Point(130, 22) : txtSearch.Width = 250 : txtSearch.Font = New Font("Segoe UI", 11) : pnlTop.Controls.Add(txtSearch)
        ' One handler serves this event, the combo and the button because LoadExpiryData takes an
        ' optional sender and e that match the EventHandler signature.
        AddHandler txtSearch.TextChanged, AddressOf LoadExpiryData

        ' Add Category Filter - Label
        Dim lblCat As New Label() : lblCat.Text = "Category:" : lblCat.Location = New Point(400, 25) : lblCat.AutoSize = True : lblCat.Font = New Font("Segoe UI", 10, FontStyle.Bold) : pnlTop.Controls.Add(lblCat)

        ' Add Category Filter - ComboBox
        cmbCategory = New ComboBox() : cmbCategory.Location = New Point(480, 22) : cmbCategory.Width = 180 : cmbCategory.DropDownStyle = ComboBoxStyle.DropDownList : cmbCategory.Font = New Font("Segoe UI", 11) : pnlTop.Controls.Add(cmbCategory)
        AddHandler cmbCategory.SelectedIndexChanged, AddressOf LoadExpiryData

        ' Refresh Button
        btnRefresh = New Button() : btnRefresh.Text = "🔄 Refresh" : btnRefresh.Location = New Point(680, 18) : btnRefresh.Size = New Size(100, 35) : btnRefresh.BackColor = modTheme.BlueColor : btnRefresh.ForeColor = Color.White : btnRefresh.FlatStyle = FlatStyle.Flat : pnlTop.Controls.Add(btnRefresh)
        AddHandler btnRefresh.Click, AddressOf LoadExpiryData

        ' =============================================================
        '   PANEL 2: BOTTOM (Stats & Grid)
        ' =============================================================
        Dim pnlBottom As New Panel() : pnlBottom.Dock = DockStyle.Bottom : pnlBottom.Height = 50 : pnlBottom.BackColor = Color.FromArgb(161, 166, 176) : Me.Controls.Add(pnlBottom)

        lblTotalItems = New Label() : lblTotalItems.Text = "Batches Listed: 0" : lblTotalItems.ForeColor = Color.White : lblTotalItems.Font = New Font("Segoe UI", 12, FontStyle.Bold) : lblTotalItems.AutoSize = True : lblTotalItems.Location = New Point(20, 15) : pnlBottom.Controls.Add(lblTotalItems)


        ' --- Item 3: GRID (Must be LAST to fill remaining space) ---
        gridExpiry = New DataGridView() : gridExpiry.Dock = DockStyle.Fill : gridExpiry.ReadOnly = True : gridExpiry.SelectionMode = DataGridViewSelectionMode.FullRowSelect : gridExpiry.RowHeadersVisible = False : gridExpiry.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill : gridExpiry.BackgroundColor = Color.WhiteSmoke : gridExpiry.BorderStyle = BorderStyle.None : gridExpiry.AllowUserToAddRows = False : gridExpiry.EnableHeadersVisualStyles = False
        gridExpiry.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridExpiry.ColumnHeadersDefaultCellStyle.ForeColor = Color.White

        ' Increased Height (40) so words aren't cut off
        gridExpiry.ColumnHeadersHeight = 40

        ' Formatting Event
        AddHandler gridExpiry.CellFormatting, AddressOf Grid_Formatting
        Me.Controls.Add(gridExpiry)
        ' Docked controls are laid out in reverse z-order. Bringing the Fill grid to the front
        ' makes it dock last, so it takes only the space left between the top and bottom panels.
        gridExpiry.BringToFront()
    End Sub

    ''' <summary>
    ''' After Fill the table already has the cat_id and cat_name columns, so a row built with NewRow
    ''' fits its schema.
    ''' </summary>
    Public Sub LoadCategories()
        Try
            If ConnectDB() Then
                Dim sql As String = "SELECT cat_id, cat_name FROM categories ORDER BY cat_name"
                Dim da As New MySqlDataAdapter(sql, dbConn)
                Dim dt As New DataTable()
                da.Fill(dt)

                Dim r As DataRow = dt.NewRow()
                r("cat_id") = 0
                r("cat_name") = "-- All Categories --"
                ' Inserted at index 0 so the all-categories choice is the default, with value 0.
                dt.Rows.InsertAt(r, 0)

                cmbCategory.DataSource = dt
                cmbCategory.DisplayMember = "cat_name"
                cmbCategory.ValueMember = "cat_id"
                cmbCategory.SelectedIndex = 0
            End If
        Catch ex As Exception
            MsgBox("Error loading categories: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' The optional parameters let this method be called directly from Load and also serve as the
    ''' handler for TextChanged, SelectedIndexChanged and Click.
    ''' </summary>
    Public Sub LoadExpiryData(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                Dim kStr As String = txtSearch.Text.Trim()
                ' Stays 0 when nothing is bound yet or the all-categories row is chosen, and 0
                ' adds no category condition below.
                Dim selectedCatId As Integer = 0
                If cmbCategory.SelectedValue IsNot Nothing Then selectedCatId = Convert.ToInt32(cmbCategory.SelectedValue)

                '   1. Setup Keywords
                Dim pureK As String = kStr
                ' The same text is prepared in three forms: exact, prefix and contains. For "milk"
                ' these are "milk", "milk%" and "%milk%".
                Dim startsK As String = kStr & "%"
                Dim innerK As String = "%" & kStr & "%"

                '   2. Construct SQL Query
                Dim sql As String = "SELECT p.item_name AS Product, " &
                                "c.cat_name AS Category, " &
                                "pd.expiry_date AS Expiry, " &
                                "DATEDIFF(pd.expiry_date, CURDATE()) AS DaysLeft, " &
                                "pd.rem_qty AS AvailQty, " &
                                "pd.qty AS PurchQty, " &
                                "s.company_name AS Supplier, " &
                                "ph.txn_date AS PurchDate, " &
                                "(CASE " &
                                "   WHEN p.barcode = @pureK THEN 1 " &
                                "   WHEN p.item_code = @pureK THEN 2 " &
                                "   WHEN p.item_name = @pureK THEN 3 " &
                                "   WHEN p.item_name LIKE @startsK THEN 4 " &
                                "   ELSE 9 END) AS Relevance " &
                                "FROM purchase_details pd " &
                                "JOIN products p ON pd.prod_id = p.prod_id " &
                                "LEFT JOIN categories c ON p.cat_id = c.cat_id " &
                                "JOIN purchase_header ph ON pd.purchase_id = ph.purchase_id " &
                                "JOIN suppliers s ON ph.supp_id = s.supp_id " &
                                "WHERE pd.expiry_date IS NOT NULL AND pd.rem_qty > 0 "

                ' The contains pattern is tested against name, barcode, item code and arabic_name.
                ' A row can pass on arabic_name alone, but its Relevance only looks at barcode,
                ' code and name, so such a row ranks 9.
                If Not String.IsNullOrEmpty(kStr) Then
                    sql &= " AND (p.item_name LIKE @innerK OR p.barcode LIKE @innerK OR p.item_code LIKE @innerK OR p.arabic_name LIKE @innerK) "
                End If

                If selectedCatId > 0 Then
                    sql &= " AND p.cat_id = @catId "
                End If

                ' With a search term, rows sort by Relevance and then by earliest expiry. An exact
                ' barcode scores 1, item code 2, name 3, a name starting with the term 4, and any
                ' other match 9. For "milk", a product named "milk powder" ranks 4 and "fresh
                ' milk" ranks 9.
                If Not String.IsNullOrEmpty(kStr) Then
                    sql &= " ORDER BY Relevance ASC, pd.expiry_date ASC"
                Else
                    ' Without a term, every batch with stock left and an expiry date is listed
                    ' soonest first, so expired batches with negative DaysLeft come at the top.
                    sql &= " ORDER BY pd.expiry_date ASC"
                End If

                '   3. Create Command
                Dim cmd As MySqlCommand = New MySqlCommand(sql, dbConn)
                ' All three keyword parameters are bound every time, because the Relevance CASE
                ' always refers to @pureK and @startsK even when no search condition is appended.
                cmd.Parameters.AddWithValue("@pureK", pureK)
                cmd.Parameters.AddWithValue("@startsK", startsK)
                cmd.Parameters.AddWithValue("@innerK", innerK)

                ' @catId is bound only when its condition was appended above, keeping the
                ' parameters in step with the SQL text.
                If selectedCatId > 0 Then
                    cmd.Parameters.AddWithValue("@catId", selectedCatId)
                End If

                Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                Dim dt As DataTable = New DataTable()
                da.Fill(dt)

                ' Rebinding replaces the previous rows and regenerates the columns, so the headers
                ' and styles below must be reapplied on every reload.
                gridExpiry.DataSource = dt

                '   4. FORMATTING

                ' Check the Grid's column count, not the DataTable.
                If gridExpiry.Columns.Count > 0 Then

                    ' Column widths & headers
                    SetHeader("Product", "Product Name", 180)
                    ' SetHeader skips any alias that is not present, so removing a column from the
                    ' query does not break this block.
                    SetHeader("Category", "Category", 100)
                    SetHeader("Expiry", "Expiry Date", 90)
                    SetHeader("DaysLeft", "Days", 60)
                    SetHeader("AvailQty", "Avail", 70)
                    SetHeader("PurchQty", "Bought", 70)
                    SetHeader("Supplier", "Supplier", 120)
                    SetHeader("PurchDate", "Date", 80)

                    ' Formatting specific columns
                    If gridExpiry.Columns.Contains("AvailQty") Then
                        gridExpiry.Columns("AvailQty").DefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
                        gridExpiry.Columns("AvailQty").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    End If

                    If gridExpiry.Columns.Contains("Expiry") Then
                        ' Shows day, abbreviated month name and four-digit year, provided the cell
                        ' holds a date value rather than text.
                        gridExpiry.Columns("Expiry").DefaultCellStyle.Format = "dd-MMM-yyyy"
                    End If

                    If gridExpiry.Columns.Contains("PurchDate") Then
                        gridExpiry.Columns("PurchDate").DefaultCellStyle.Format = "dd-MMM-yyyy"
                    End If

                    If gridExpiry.Columns.Contains("DaysLeft") Then
                        gridExpiry.Columns("DaysLeft").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        gridExpiry.Columns("DaysLeft").DefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
                    End If

                    ' Relevance is only needed for ORDER BY, so it stays in the table but is
                    ' hidden from view.
                    If gridExpiry.Columns.Contains("Relevance") Then gridExpiry.Columns("Relevance").Visible = False
                End If

                ' Counts rows, which are purchase batches rather than products: two open batches
                ' of one product count as 2.
                lblTotalItems.Text = "Batches Listed: " & dt.Rows.Count
            End If
        Catch ex As Exception
            gridExpiry.DataSource = Nothing
            lblTotalItems.Text = "Batches Listed: 0"
            MsgBox("Error loading expiry data: " & ex.Message)
        Finally
            ' Runs after success or failure alike, so the shared connection is closed before the
            ' next keystroke starts another load.
            DisconnectDB()
        End Try
    End Sub

    Public Sub SetHeader(colName As String, newText As String, width As Integer)
        If gridExpiry.Columns.Contains(colName) Then
            gridExpiry.Columns(colName).HeaderText = newText
            gridExpiry.Columns(colName).Width = width
        End If
    End Sub

    ''' <summary>
    ''' Raised for each cell being formatted. It reads DaysLeft from the cell's row, so whichever
    ''' cell triggers it, the whole row gets the same colours.
    ''' </summary>
    Private Sub Grid_Formatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Check if we have a valid row and the DaysLeft column exists
        If e.RowIndex >= 0 AndAlso gridExpiry.Columns.Contains("DaysLeft") Then

            Try
                Dim row As DataGridViewRow = gridExpiry.Rows(e.RowIndex)
                ' DaysLeft is DATEDIFF(expiry, today): a batch that expired yesterday gives -1,
                ' one expiring today gives 0, and one expiring in 30 days gives 30.
                Dim dVal = row.Cells("DaysLeft").Value

                ' Only process if value is NOT NULL and NOT DBNull
                If dVal IsNot Nothing AndAlso Not IsDBNull(dVal) Then

                    ' Convert safely
                    Dim days As Integer = Convert.ToInt32(dVal)

                    ' Below 0 is expired and 0 to 30 is soon-expiring; anything above 30 keeps the
                    ' default colours. A batch 31 days from expiry is not highlighted, while one
                    ' at exactly 30 is.
                    If days < 0 Then
                        ' EXPIRED: Red background
                        row.DefaultCellStyle.BackColor = Color.MistyRose
                        row.DefaultCellStyle.ForeColor = Color.DarkRed
                        ' Selection colours are changed only for expired rows. A selected expired
                        ' row stays dark red, while a selected soon-expiring row uses the grid's
                        ' default selection colours.
                        row.DefaultCellStyle.SelectionBackColor = Color.DarkRed
                        row.DefaultCellStyle.SelectionForeColor = Color.White

                    ElseIf days <= 30 Then
                        ' WARNING: Orange background
                        row.DefaultCellStyle.BackColor = Color.AntiqueWhite
                        row.DefaultCellStyle.ForeColor = Color.DarkOrange
                    End If

                End If
            Catch
                ' Silently ignore row formatting errors
            End Try
        End If
    End Sub
End Class
