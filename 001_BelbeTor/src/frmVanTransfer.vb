Imports MySql.Data.MySqlClient

''' <summary>
''' Builds all of its controls in code at load time rather than in the designer, keeps one scanned
''' item at a time in TempProdID and TempMult until it is added to the grid, and writes the whole
''' grid to the database in a single transaction on confirmation.
''' </summary>
Public Class frmVanTransfer

    ' UI Components
    Dim cmbVan As ComboBox
    Dim rbToVan As RadioButton
    Dim rbToWarehouse As RadioButton
    Dim txtBarcode, txtItemName, txtQty As TextBox
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach the Click handlers as soon as SetupLayout
    ''' assigns these fields, so the buttons must be created through these fields and not through
    ''' local variables.
    ''' </summary>
    Dim WithEvents btnAdd, btnSave, btnClear As Button
    Dim gridTransfer As DataGridView

    ' Temp Variables
    Dim TempProdID As Integer = 0
    ''' <summary>
    ''' Pieces per scanned unit: 1 for a product barcode, the packaging's qty_multiplier for a pack
    ''' barcode. TempProdID = 0 means no item is loaded, which btnAdd_Click treats as nothing to
    ''' add.
    ''' </summary>
    Dim TempMult As Decimal = 1

    Private Sub frmVanTransfer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Van Stock Transfer Manager"
        Me.Size = New Size(900, 650)
        Me.BackColor = Color.WhiteSmoke

        ' SetupLayout must run first, because LoadVans binds to cmbVan and cmbVan is created
        ' there.
        SetupLayout()
        ApplyTheme(Me)
        LoadVans()
    End Sub

    ' --- LAYOUT SETUP ---
    Private Sub SetupLayout()
        ' 1. TOP PANEL (Van & Direction)
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.White}
        ' Docked controls are laid out starting from the back of the z-order, so the Add and
        ' BringToFront calls in this method decide the vertical stacking.
        Me.Controls.Add(pnlTop)

        Dim lblVan As New Label With {.Text = "Select Van:", .Location = New Point(20, 25), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        cmbVan = New ComboBox With {.Location = New Point(110, 23), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 11)}

        Dim grpDir As New GroupBox With {.Text = "Transfer Direction", .Location = New Point(350, 10), .Size = New Size(350, 50)}
        rbToVan = New RadioButton With {.Text = "Warehouse ➔ Van (Load)", .Location = New Point(15, 20), .AutoSize = True, .Checked = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.SeaGreen}
        rbToWarehouse = New RadioButton With {.Text = "Van ➔ Warehouse (Return)", .Location = New Point(180, 20), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.IndianRed}

        grpDir.Controls.AddRange({rbToVan, rbToWarehouse})
        pnlTop.Controls.AddRange({lblVan, cmbVan, grpDir})

        ' 2. ITEM INPUT PANEL
        Dim pnlInput As New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.FromArgb(240, 240, 240)}
        Me.Controls.Add(pnlInput)
        ' Bringing this panel to the front makes it lay out after pnlTop, so it sits directly
        ' below the van bar and not above it.
        pnlInput.BringToFront()

        Dim lblBC As New Label With {.Text = "Scan Barcode:", .Location = New Point(20, 10), .AutoSize = True}
        txtBarcode = New TextBox With {.Location = New Point(20, 30), .Width = 150, .Font = New Font("Segoe UI", 11)}
        ' Both handlers are subscribed to the same KeyDown event and run in this order on every
        ' key press, so one Enter with text in the box triggers two lookups. When both lookups
        ' find a row, the values set by txtBarcode_KeyDown are the ones left in place.
        AddHandler txtBarcode.KeyDown, AddressOf HandleBarcodeScan
        AddHandler txtBarcode.KeyDown, AddressOf txtBarcode_KeyDown

        Dim lblName As New Label With {.Text = "Item Name:", .Location = New Point(190, 10), .AutoSize = True}
        txtItemName = New TextBox With {.Location = New Point(190, 30), .Width = 300, .Font = New Font("Segoe UI", 11), .ReadOnly = True}

        Dim lblQ As New Label With {.Text = "Qty (Packages):", .Location = New Point(510, 10), .AutoSize = True}
        txtQty = New TextBox With {.Location = New Point(510, 30), .Width = 100, .Font = New Font("Segoe UI", 11), .Text = "1"}

        btnAdd = New Button With {.Text = "+ ADD TO LIST", .Location = New Point(630, 28), .Size = New Size(140, 32), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

        pnlInput.Controls.AddRange({lblBC, txtBarcode, lblName, txtItemName, lblQ, txtQty, btnAdd})

        ' 3. GRID
        gridTransfer = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White}
        ' Columns are later read by name (colID, colQty, colMult, colActual), but Rows.Add in
        ' btnAdd_Click fills them by position, so this order must stay in step with that call.
        gridTransfer.Columns.Add("colID", "Prod ID")
        gridTransfer.Columns(0).Visible = False
        gridTransfer.Columns.Add("colName", "Item Description")
        gridTransfer.Columns(1).Width = 350
        gridTransfer.Columns.Add("colQty", "Scan Qty")
        gridTransfer.Columns(2).Width = 100
        gridTransfer.Columns.Add("colMult", "Multiplier")
        ' Hidden, but still needed: the multiplier is part of the key that btnAdd_Click uses to
        ' merge rows.
        gridTransfer.Columns(3).Visible = False
        gridTransfer.Columns.Add("colActual", "Actual Pieces Moved")
        gridTransfer.Columns(4).Width = 150

        Me.Controls.Add(gridTransfer)
        ' Bringing the grid to the front makes it lay out last, so its Fill dock takes only the
        ' space left between the top panels and the footer.
        gridTransfer.BringToFront()

        ' 4. FOOTER
        Dim pnlFoot As New Panel With {.Dock = DockStyle.Bottom, .Height = 80, .BackColor = Color.WhiteSmoke}
        Me.Controls.Add(pnlFoot)

        btnSave = New Button With {.Text = "CONFIRM TRANSFER", .Location = New Point(20, 15), .Size = New Size(250, 50), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnClear = New Button With {.Text = "CLEAR LIST", .Location = New Point(290, 15), .Size = New Size(150, 50), .BackColor = Color.IndianRed, .ForeColor = Color.White, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}

        pnlFoot.Controls.AddRange({btnSave, btnClear})
    End Sub

    ' --- DATA LOADING ---
    Private Sub LoadVans()
        Try
            If ConnectDB() Then
                ' Only active vans are listed. van_id is bound as ValueMember, and btnSave_Click
                ' reads it back through SelectedValue.
                Dim da As New MySqlDataAdapter("SELECT van_id, van_name FROM vans WHERE is_active=1", dbConn)
                Dim dt As New DataTable()
                da.Fill(dt)
                cmbVan.DataSource = dt
                cmbVan.DisplayMember = "van_name"
                cmbVan.ValueMember = "van_id"
            End If
        Catch ex As Exception
            MsgBox("Error loading vans: " & ex.Message)
        End Try
    End Sub

    ' --- FLOW 1: SCANNER INPUT ---
    Private Sub HandleBarcodeScan(sender As Object, e As KeyEventArgs)
        ' Only reacts when there is text. An empty Enter is left for txtBarcode_KeyDown, which
        ' opens the product lookup.
        If e.KeyCode = Keys.Enter AndAlso txtBarcode.Text.Trim() <> "" Then
            ' SuppressKeyPress keeps the Enter key from reaching the TextBox itself.
            e.Handled = True : e.SuppressKeyPress = True
            Try
                If ConnectDB() Then
                    ' Checks product barcodes and package barcodes
                    Dim q As String = "SELECT p.prod_id, p.item_name, 1 AS multiplier FROM products p WHERE p.barcode=@b " & _
                                      "UNION " & _
                                      "SELECT p.prod_id, p.item_name, pk.qty_multiplier AS multiplier FROM product_packaging pk JOIN products p ON pk.prod_id = p.prod_id WHERE pk.pack_barcode=@b"
                    Dim cmd As New MySqlCommand(q, dbConn)
                    ' Sanitize Input: Remove all non-numeric characters (spaces, tabs, returns)
                    Dim rawBarcode As String = txtBarcode.Text.Trim()
                    ' A worked example: " 123-45" becomes "12345". The cleaned value is used both
                    ' in the query and in the box.
                    Dim cleanBarcode As String = System.Text.RegularExpressions.Regex.Replace(rawBarcode, "[^0-9]", "") ' Keep ONLY digits

                    ' Update UI to show the cleaned value
                    If cleanBarcode <> rawBarcode Then txtBarcode.Text = cleanBarcode

                    cmd.Parameters.AddWithValue("@b", cleanBarcode)

                    Dim dr = cmd.ExecuteReader()
                    ' Only the first row is used, so a code that matches in both the products
                    ' table and the packaging table yields a single item.
                    If dr.Read() Then
                        TempProdID = CInt(dr("prod_id"))
                        txtItemName.Text = dr("item_name").ToString()
                        TempMult = Convert.ToDecimal(dr("multiplier"))
                        txtQty.Focus() : txtQty.SelectAll()
                    Else
                        MsgBox("Item not found!") : txtBarcode.SelectAll()
                    End If
                    ' The reader is closed so that other commands can use the same shared
                    ' connection afterwards.
                    dr.Close()
                End If
            Catch
            End Try
        End If
    End Sub

    Private Sub txtBarcode_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.Handled = True : e.SuppressKeyPress = True

            ' SCENARIO 1: EMPTY SCAN -> OPEN PRODUCT LOOKUP
            If txtBarcode.Text.Trim() = "" Then
                ' Opens the lookup with a blank search string. Only a positive Item1 is treated as
                ' a chosen product ID.
                Dim res = ShowProductLookup(Me, "")
                If res.Item1 > 0 Then
                    ' Found product ID, fetch its barcode to display in searchbox and load data
                    FetchProductData(res.Item1.ToString(), True)
                End If
                Return
            End If

            ' SCENARIO 2: SCAN BARCODE / SEARCH
            Dim rawBarcode As String = txtBarcode.Text.Trim()
            Dim cleanBarcode As String = System.Text.RegularExpressions.Regex.Replace(rawBarcode, "[^0-9]", "")
            If cleanBarcode <> rawBarcode Then txtBarcode.Text = cleanBarcode

            ' Runs after HandleBarcodeScan on the same Enter press, with the same cleaned value.
            FetchProductData(cleanBarcode, False)
        End If
    End Sub

    ' Supports both Prod ID (from lookup) and Barcode (from scanner)
    Private Sub FetchProductData(searchValue As String, isID As Boolean)
        Try
            If ConnectDB() Then
                Dim q As String = ""
                If isID Then
                    ' SCENARIO A: LOOKUP SEARCH (ID GIVEN)
                    q = "SELECT prod_id, item_name, barcode, 1 AS multiplier FROM products WHERE prod_id = @search"
                Else
                    ' SCENARIO B: SCANNER SEARCH (BARCODE GIVEN)
                    q = "SELECT prod_id, item_name, barcode, 1 AS multiplier FROM products WHERE barcode = @search"
                End If
                Dim cmd As New MySqlCommand(q, dbConn)
                ' One parameter name serves both query forms, so only the WHERE column changes
                ' between them.
                cmd.Parameters.AddWithValue("@search", searchValue)

                Dim dr = cmd.ExecuteReader()
                If dr.Read() Then
                    Me.TempProdID = Convert.ToInt32(dr("prod_id"))
                    Me.txtItemName.Text = dr("item_name").ToString()
                    ' Only the lookup path writes the product's barcode into the box. In the scan
                    ' path the box already shows what was scanned.
                    If isID Then
                        Me.txtBarcode.Text = dr("barcode").ToString()
                    End If
                    ' A match on the products table always means single pieces.
                    Me.TempMult = 1
                    ' The reader must be closed before the packaging query runs, because
                    ' Connector/NET allows only one open reader per connection.
                    dr.Close()
                    Me.txtQty.Focus()
                Else
                    dr.Close()
                    ' The packaging fallback is used only for scans, since an ID from the lookup
                    ' is a prod_id and never a pack barcode.
                    If Not isID Then
                        ' Search by package barcode (pack_barcode)
                        Dim qP As String = "SELECT p.prod_id, p.item_name, pk.pack_barcode, pk.qty_multiplier FROM product_packaging pk JOIN products p ON pk.prod_id = p.prod_id WHERE pk.pack_barcode = @search"
                        Dim cmdP As New MySqlCommand(qP, dbConn)
                        cmdP.Parameters.AddWithValue("@search", searchValue)

                        Dim drP = cmdP.ExecuteReader()
                        If drP.Read() Then
                            Me.TempProdID = Convert.ToInt32(drP("prod_id"))
                            ' The pack size is added to the display name, and btnAdd_Click copies
                            ' this text into the grid row.
                            Me.txtItemName.Text = drP("item_name").ToString() & " (Pack of " & drP("qty_multiplier").ToString() & ")"
                            Me.TempMult = Convert.ToDecimal(drP("qty_multiplier"))
                            drP.Close()
                            Me.txtQty.Focus()
                        Else
                            drP.Close()
                            MsgBox("Item Not Found!", vbExclamation)
                            ' Clears the box so the next scan starts fresh. The lookup path leaves
                            ' it as it was.
                            Me.txtBarcode.Clear()
                            Me.txtBarcode.Focus()
                        End If
                    Else
                        MsgBox("Item Not Found!", vbExclamation)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Unlike HandleBarcodeScan, which ignores its errors, errors here are reported to the
            ' user.
            MsgBox("Error loading item: " & ex.Message)
        End Try
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' Nothing happens unless an item is loaded and the quantity is positive. Or evaluates both
        ' sides, so GetSafeDec runs even when no item is loaded.
        If TempProdID = 0 Or GetSafeDec(txtQty.Text) <= 0 Then Exit Sub

        Dim q As Decimal = GetSafeDec(txtQty.Text)
        ' A worked example: 3 packs with a multiplier of 12 gives 36 actual pieces.
        Dim actual As Decimal = q * TempMult

        ' Check Duplicates
        For Each r As DataGridViewRow In gridTransfer.Rows
            ' Rows are merged only when both the product and the multiplier match. A pack of 12
            ' added with quantity 2 and then 3 becomes one row of 5 packs and 60 pieces, while
            ' single pieces of the same product stay on their own row.
            If Convert.ToInt32(r.Cells("colID").Value) = TempProdID AndAlso Convert.ToDecimal(r.Cells("colMult").Value) = TempMult Then
                Dim totalPackages As Decimal = Convert.ToDecimal(r.Cells("colQty").Value) + q
                r.Cells("colQty").Value = totalPackages
                r.Cells("colActual").Value = totalPackages * TempMult
                ResetEntry() : Return
            End If
        Next

        gridTransfer.Rows.Add(TempProdID, txtItemName.Text, q, TempMult, actual)
        ResetEntry()
    End Sub

    Private Sub ResetEntry()
        ' Resetting TempProdID blocks another Add until a new item is scanned or looked up.
        TempProdID = 0 : TempMult = 1
        txtItemName.Clear() : txtQty.Text = "1" : txtBarcode.Clear()
        txtBarcode.Focus()
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        ' Only the list is emptied. An item that is scanned but not yet added stays in the input
        ' boxes.
        gridTransfer.Rows.Clear()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If cmbVan.SelectedIndex = -1 Then MsgBox("Select a Van first!") : Return
        If gridTransfer.Rows.Count = 0 Then MsgBox("List is empty!") : Return

        ' These exact strings are stored in van_transfers.direction and also chosen between in the
        ' save loop below, so both places must use the same literals.
        Dim mode = If(rbToVan.Checked, "LOAD", "RETURN")
        ' The count shown here is the number of grid rows, not the number of pieces.
        If MsgBox("Are you sure to " & mode & " " & gridTransfer.Rows.Count & " items To " & cmbVan.Text & " Van Stock", vbQuestion + vbYesNo) = vbNo Then Return

        Try
            If ConnectDB() Then
                ' Every command below is given this transaction, so the header, the detail rows
                ' and all stock changes are committed together or rolled back together.
                Dim trans As MySqlTransaction = dbConn.BeginTransaction()
                Dim vanID As Integer = cmbVan.SelectedValue
                Try
                    ' Master Row
                    Dim totalPieces As Decimal = 0
                    For Each row As DataGridViewRow In gridTransfer.Rows
                        ' The header's total_qty is the sum of the pieces column, so for example
                        ' rows of 36 and 5 store 41.
                        totalPieces += GetSafeDec(row.Cells("colActual").Value)
                    Next

                    Dim sqlM As New MySqlCommand("INSERT INTO van_transfers (transfer_date, van_id, direction, total_qty, user_id) VALUES (NOW(), @v, @d, @tq, @uid)", dbConn, trans)
                    sqlM.Parameters.AddWithValue("@v", vanID)
                    sqlM.Parameters.AddWithValue("@d", mode)
                    sqlM.Parameters.AddWithValue("@tq", totalPieces)
                    sqlM.Parameters.AddWithValue("@uid", CurrentUserID)
                    sqlM.ExecuteNonQuery()
                    Dim tID As Integer = Convert.ToInt32(sqlM.LastInsertedId)

                    ' Details & Inventory Updates
                    For Each row As DataGridViewRow In gridTransfer.Rows
                        Dim pid As Integer = Convert.ToInt32(row.Cells("colID").Value)
                        ' Pieces and not packages are what get recorded and moved in stock, which
                        ' is why colActual is read here and not colQty.
                        Dim qtyPieces As Decimal = Convert.ToDecimal(row.Cells("colActual").Value) ' Final pieces moved

                        ' Detail record
                        Dim sqlD As New MySqlCommand("INSERT INTO van_transfer_items (transfer_id, prod_id, qty) VALUES (@tid, @pid, @qty)", dbConn, trans)
                        sqlD.Parameters.AddWithValue("@tid", tID) : sqlD.Parameters.AddWithValue("@pid", pid) : sqlD.Parameters.AddWithValue("@qty", qtyPieces)
                        sqlD.ExecuteNonQuery()

                        If mode = "LOAD" Then
                            ' Load: Decrease WH Stock, Increase Van Inv
                            Dim u As New MySqlCommand("UPDATE products SET stock_qty = stock_qty - @q WHERE prod_id=@p", dbConn, trans)
                            u.Parameters.AddWithValue("@q", qtyPieces) : u.Parameters.AddWithValue("@p", pid)
                            u.ExecuteNonQuery()

                            ' When the insert collides with a unique key, the existing
                            ' van_inventory row has the pieces added to it instead of a new row
                            ' being created.
                            Dim vi As New MySqlCommand("INSERT INTO van_inventory (van_id, prod_id, qty) VALUES (@v, @p, @q) ON DUPLICATE KEY UPDATE qty = qty + @q", dbConn, trans)
                            vi.Parameters.AddWithValue("@v", vanID) : vi.Parameters.AddWithValue("@p", pid) : vi.Parameters.AddWithValue("@q", qtyPieces)
                            vi.ExecuteNonQuery()
                        Else
                            ' Return: Decrease Van Inv, Increase WH Stock
                            Dim vRem As New MySqlCommand("UPDATE van_inventory SET qty = qty - @q WHERE van_id=@v AND prod_id=@p AND qty >= @q", dbConn, trans)
                            vRem.Parameters.AddWithValue("@v", vanID) : vRem.Parameters.AddWithValue("@p", pid) : vRem.Parameters.AddWithValue("@q", qtyPieces)
                            If vRem.ExecuteNonQuery() = 0 Then Throw New Exception("Not enough van stock for " & row.Cells("colName").Value.ToString())

                            Dim wIns As New MySqlCommand("UPDATE products SET stock_qty = stock_qty + @q WHERE prod_id=@p", dbConn, trans)
                            wIns.Parameters.AddWithValue("@q", qtyPieces) : wIns.Parameters.AddWithValue("@p", pid)
                            wIns.ExecuteNonQuery()
                        End If
                    Next

                    ' The activity log is written only after the commit succeeds, so only
                    ' completed transfers are logged.
                    trans.Commit()
                    LogActivity("VAN_TRANSFER", "Transfer #" & tID & " Completed. Mode: " & mode & " | Van ID: " & vanID & " | Total Items: " & totalPieces)
                    MsgBox("Transfer Completed Successfully!", vbInformation)
                    gridTransfer.Rows.Clear() : txtBarcode.Focus()
                Catch ex As Exception
                    ' Any failure in the header, detail or stock commands undoes the whole
                    ' transfer, and the grid is kept so the user can retry.
                    trans.Rollback() : MsgBox("Failed to save: " & ex.Message)
                End Try
            End If
        Catch ex As Exception
            MsgBox("Failed to save: " & ex.Message)
        End Try
    End Sub

End Class
