Imports MySql.Data.MySqlClient

Public Class frmStockReport

    Private Sub frmStockReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Clears whatever the designer placed on the form, so only the controls built by
        ' SetupLayout remain. It must run before SetupLayout, or the new controls would be removed
        ' too.
        Me.Controls.Clear()
        SetupLayout()
        ApplyTheme(Me)

        ' This is the first fill of the grid. Later reloads come from the search box, the
        ' low-stock checkbox and the Refresh button.
        LoadStock()
    End Sub

    Private Sub SetupLayout()
        Me.Text = "Inventory & Stock Level Report"
        Me.Size = New Size(1000, 700) ' Wider
        Me.BackColor = Color.WhiteSmoke

        ' 1. Top Panel
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Me.Controls.Add(pnlTop)

        ' Search
        Dim lblS As New Label With {.Text = "Search Item:", .Location = New Point(20, 25), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lblS)

        txtSearch = New TextBox With {.Location = New Point(120, 22), .Width = 300, .Font = New Font("Segoe UI", 11)}
        ' Every keystroke reruns the full query, so the grid filters as the user types.
        AddHandler txtSearch.TextChanged, AddressOf LoadStock
        pnlTop.Controls.Add(txtSearch)

        ' Low Stock Checkbox
        chkLowStock = New CheckBox With {.Text = "⚠️ Show Low Stock Only", .Location = New Point(450, 22), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.Red}
        AddHandler chkLowStock.CheckedChanged, AddressOf LoadStock
        pnlTop.Controls.Add(chkLowStock)

        btnRefresh = New Button With {.Text = "🔄 Refresh", .Location = New Point(650, 18), .Size = New Size(100, 35), .BackColor = BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnRefresh.Click, AddressOf LoadStock
        pnlTop.Controls.Add(btnRefresh)

        ' 2. Stats Panel
        Dim pnlStats As New Panel With {.Dock = DockStyle.Bottom, .Height = 60, .BackColor = Color.FromArgb(161, 166, 176)}
        Me.Controls.Add(pnlStats)

        ' The x positions 20, 300 and 600 spread the three labels across the bottom bar. LoadStock
        ' replaces their text after every successful load.
        lblTotalItems = CreateStatLabel("Total Items: 0", 20, pnlStats)
        lblStockValue = CreateStatLabel("Total Value: 0.00", 300, pnlStats)
        lblLowStock = CreateStatLabel("Low Stock Items: 0", 600, pnlStats)
        lblLowStock.ForeColor = Color.OrangeRed ' Highlight

        ' 3. Grid (Will fill remaining space)
        gridStock = New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.WhiteSmoke,
            .BorderStyle = BorderStyle.None,
            .AllowUserToAddRows = False,
            .EnableHeadersVisualStyles = False
        }
        gridStock.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridStock.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridStock.ColumnHeadersHeight = 40

        ' Colours each row from its Qty value while cells are formatted (see Grid_Formatting).
        AddHandler gridStock.CellFormatting, AddressOf Grid_Formatting

        Me.Controls.Add(gridStock)
        ' Docked controls are laid out from the back of the z-order forward. Bringing the Fill
        ' grid to the front makes it take only the space left between the top and bottom panels.
        gridStock.BringToFront() ' Ensure it fills context correctly

    End Sub

    ''' <summary>
    ''' Adds a bold white label at (x, 18) to panel p and returns it, so the caller can keep a
    ''' reference for later updates.
    ''' </summary>
    Public Function CreateStatLabel(txt As String, x As Integer, p As Panel) As Label
        Dim l As New Label With {
            .Text = txt,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(x, 18)
        }
        p.Controls.Add(l)
        Return l
    End Function

    ''' <summary>
    ''' The optional sender and e parameters let this one method be attached directly as the
    ''' TextChanged, CheckedChanged and Click handler, and also be called with no arguments from
    ''' Load.
    ''' </summary>
    Public Sub LoadStock(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            ' When ConnectDB returns False, nothing is queried and the grid and labels keep their
            ' previous contents. The Finally block still calls DisconnectDB.
            If ConnectDB() Then
                Dim raw = txtSearch.Text.Trim()
                Dim pureK = raw
                ' The same trimmed text is bound three ways: exact (pureK) for ranking, prefix
                ' (startsK) for name ranking, and contains (innerK) for the WHERE filter. With
                ' empty text, innerK becomes "%%", which matches any non-null value, so the whole
                ' product list is shown.
                Dim startsK = raw & "%"
                Dim innerK = "%" & raw & "%"

                ' Relevance ranks each row: exact barcode 1, exact item code 2, exact packaging
                ' barcode 3, exact name 4, name starting with the text 5, else 9. Searching "MILK"
                ' scores "MILK" 4, "MILK POWDER" 5 and "SOY MILK" 9. CostInc adds VAT to the
                ' purchase price, using 5 percent when vat_percent is null, so 4.00 becomes 4.20.
                ' TotalVal is quantity times purchase price without VAT.
                Dim q As String = "SELECT p.item_code, p.item_name, c.cat_name, u.unit_name, COALESCE(p.stock_qty, 0) AS Qty, " &
                                  "(COALESCE(p.purchase_price, 0) * (1 + COALESCE(p.vat_percent, 5.0) / 100)) AS CostInc, " &
                                  "COALESCE(p.sale_price, 0) AS SaleInc, " &
                                  "(COALESCE(p.stock_qty, 0) * COALESCE(p.purchase_price, 0)) AS TotalVal, " &
                                  "(CASE " &
                                  "   WHEN p.barcode = @pureK THEN 1 " &
                                  "   WHEN p.item_code = @pureK THEN 2 " &
                                  "   WHEN EXISTS (SELECT 1 FROM product_packaging pp WHERE pp.prod_id = p.prod_id AND pp.pack_barcode = @pureK) THEN 3 " &
                                  "   WHEN p.item_name = @pureK THEN 4 " &
                                  "   WHEN p.item_name LIKE @startsK THEN 5 " &
                                  "   ELSE 9 END) AS Relevance " &
                                  "FROM products p LEFT JOIN categories c ON p.cat_id = c.cat_id LEFT JOIN units u ON p.unit_id = u.unit_id " &
                                  "WHERE (p.item_name LIKE @innerK OR p.item_code LIKE @innerK OR p.barcode LIKE @innerK OR p.arabic_name LIKE @innerK " &
                                  "OR EXISTS (SELECT 1 FROM product_packaging pp WHERE pp.prod_id = p.prod_id AND pp.pack_barcode LIKE @innerK)) "

                If chkLowStock.Checked Then
                    ' Appended after the closing parenthesis of the search group, so it is ANDed
                    ' with the whole search condition. The threshold of 5 is the same one used for
                    ' the alert count and the row colouring.
                    q &= " AND COALESCE(p.stock_qty, 0) <= 5 "
                End If

                ' Relevance ordering is used only when there is search text. Otherwise rows run
                ' from lowest stock upward, then by name.
                If Not String.IsNullOrEmpty(raw) Then
                    q &= " ORDER BY Relevance ASC, p.stock_qty ASC, p.item_name ASC"
                Else
                    q &= " ORDER BY p.stock_qty ASC, p.item_name ASC"
                End If

                ' The search text reaches the query only through these parameters, and the single
                ' @innerK value serves every LIKE.
                Dim cmd As New MySqlCommand(q, dbConn)
                cmd.Parameters.AddWithValue("@pureK", pureK)
                cmd.Parameters.AddWithValue("@startsK", startsK)
                cmd.Parameters.AddWithValue("@innerK", innerK)

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Binding a new DataTable regenerates the columns, so the header names, widths and
                ' formats below are reapplied after every load.
                gridStock.DataSource = dt

                If gridStock.Columns.Count > 0 Then
                    SetHeader("item_code", "Code", 80)
                    SetHeader("item_name", "Product Name", 250)
                    SetHeader("cat_name", "Category", 120)
                    SetHeader("unit_name", "Unit", 60)
                    SetHeader("Qty", "Available Qty", 100)
                    If gridStock.Columns.Contains("Qty") Then
                        gridStock.Columns("Qty").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                        gridStock.Columns("Qty").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    End If
                    SetHeader("CostInc", "Cost (Inc VAT)", 100)
                    If gridStock.Columns.Contains("CostInc") Then gridStock.Columns("CostInc").DefaultCellStyle.Format = "N2"
                    SetHeader("SaleInc", "Sale (Inc VAT)", 100)
                    If gridStock.Columns.Contains("SaleInc") Then gridStock.Columns("SaleInc").DefaultCellStyle.Format = "N2"
                    SetHeader("TotalVal", "Asset Value", 120)
                    If gridStock.Columns.Contains("TotalVal") Then
                        gridStock.Columns("TotalVal").DefaultCellStyle.Format = "N2"
                        gridStock.Columns("TotalVal").DefaultCellStyle.ForeColor = Color.SeaGreen
                    End If
                    ' Relevance must stay in the select list for ORDER BY to use it, but it is not
                    ' shown.
                    If gridStock.Columns.Contains("Relevance") Then gridStock.Columns("Relevance").Visible = False
                End If

                ' Calculate Stats
                Dim totalVal As Decimal = 0
                Dim lowCount As Integer = 0
                ' Totals are computed from the DataTable rather than the grid, so they cover
                ' exactly the returned rows, including the low-stock filter when it is on.
                For Each row As DataRow In dt.Rows
                    ' Null values count as 0. For example, rows of 10 × 4.00 and 3 × 2.50 give
                    ' 47.50.
                    totalVal += If(IsDBNull(row("TotalVal")), 0, Convert.ToDecimal(row("TotalVal")))
                    Dim q_stock As Decimal = If(IsDBNull(row("Qty")), 0, Convert.ToDecimal(row("Qty")))
                    ' Zero and negative quantities count as low stock too. These are the same rows
                    ' that Grid_Formatting paints red or orange.
                    If q_stock <= 5 Then lowCount += 1
                Next

                lblTotalItems.Text = "Total Items: " & dt.Rows.Count
                ' "N2" gives two decimals with group separators under the current culture, e.g.
                ' 12345.5 shows as 12,345.50.
                lblStockValue.Text = "Stock Value: AED " & totalVal.ToString("N2")
                lblLowStock.Text = "Low Stock Alerts: " & lowCount

            End If
        Catch ex As Exception
            ' Any failure in the query, binding or totals is reported in a message box, and the
            ' form stays open.
            MsgBox("Error loading stock: " & ex.Message)
        Finally
            ' Runs on every path, including when ConnectDB returned False or the query threw.
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the grid unchanged when the column is absent, so calls for columns the query did not
    ''' return do nothing.
    ''' </summary>
    Public Sub SetHeader(colName As String, newText As String, width As Integer)
        If gridStock.Columns.Contains(colName) Then
            gridStock.Columns(colName).HeaderText = newText
            gridStock.Columns(colName).Width = width
        End If
    End Sub

    ''' <summary>
    ''' Runs for each cell as it is formatted, so a row's style is set once per visible cell. Each
    ''' call reads the row's Qty cell, not the cell being formatted.
    ''' </summary>
    Private Sub Grid_Formatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Bounds check
        If e.RowIndex >= 0 AndAlso e.RowIndex < gridStock.Rows.Count Then
            If gridStock.Columns.Contains("Qty") Then
                Try
                    Dim qVal = gridStock.Rows(e.RowIndex).Cells("Qty").Value
                    ' Null and DBNull quantities leave the row's style untouched.
                    If qVal IsNot Nothing AndAlso Not IsDBNull(qVal) Then
                        Dim q As Decimal = Convert.ToDecimal(qVal)
                        ' There are three bands: 0 or below gets a red background and text, above
                        ' 0 up to 5 gets orange text, and anything higher is set to black
                        ' explicitly.
                        If q <= 0 Then
                            ' HIGH VISIBILITY RED FOR OUT OF STOCK
                            gridStock.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.MistyRose
                            gridStock.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Color.DarkRed

                            ' Selection Color for Out of Stock (just in case they click it)
                            gridStock.Rows(e.RowIndex).DefaultCellStyle.SelectionBackColor = Color.DarkRed
                            ' These selection colours keep a selected out-of-stock row red instead
                            ' of using the grid's default highlight.
                            gridStock.Rows(e.RowIndex).DefaultCellStyle.SelectionForeColor = Color.White
                        ElseIf q <= 5 Then
                            ' LOW STOCK WARNING
                            gridStock.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Color.OrangeRed
                            ' Keep default back color to be safe with theme
                        Else
                            ' REVERT TO BLACK FOR NORMAL ITEMS
                            gridStock.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Color.Black
                        End If
                    End If
                Catch
                    ' Ignore casting errors during scrolling/sorting
                End Try
            End If
        End If
    End Sub

End Class
