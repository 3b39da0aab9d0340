' Finds a past sale by its invoice number, lists the quantities still returnable, and books a
' credit note for the lines the user picks. LoadInvoice fills the grid and sets the
' CurrentInvoiceID, CurrentCustID and CurrentPayType fields, which ProcessReturn needs.
' UpdateReturnTotal keeps the checkboxes, per-row refunds and the Return Total label consistent,
' and ProcessReturn and PrepareReturnPrintData read the total back from that label. ProcessReturn
' writes the return header, the detail lines, the stock increases and any customer credit in one
' transaction. After that it prepares the print data, optionally saves and shares the receipt,
' prints it and closes the form.
Imports MySql.Data.MySqlClient
Imports BelbeTor.modSecurity

Public Class frmSalesReturn

    ''' <summary>
    ''' The grid is built in code rather than the designer. Its columns come from SetupGrid, and its
    ''' rows come from LoadInvoice.
    ''' </summary>
    Private gridItems As DataGridView
    Private btnProcess As Button
    Private btnClose As Button
    Private btnFind As Button
    Private txtInvoiceNo As TextBox
    Private lblOriginalTotal As Label
    Private lblReturnTotal As Label

    ''' <summary>
    ''' Zero means no returnable invoice is loaded, and ProcessReturn stops at once in that case.
    ''' LoadInvoice resets it to zero before each search and sets it only after the header passes
    ''' its checks.
    ''' </summary>
    Dim CurrentInvoiceID As Integer = 0
    ''' <summary>
    ''' The customer and payment type are copied from the original header. They are reused for the
    ''' return header, the credit-balance update and the printed customer block.
    ''' </summary>
    Dim CurrentCustID As Integer = 0
    Dim CurrentPayType As String = ""
    ''' <summary>
    ''' The share button sets this flag, and ProcessReturn clears it after sharing.
    ''' </summary>
    Dim SendWhatsAppOnReturn As Boolean = False

    Private Sub frmSalesReturn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = New Size(900, 540)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.None
        SetupLayout()
        ' Theming runs after SetupLayout so that it reaches the controls created there.
        ApplyTheme(Me)
    End Sub

    ''' <summary>
    ''' Controls docked to the top that are added later sit above earlier ones. So the header panel
    ''' ends up at the very top, then the find panel, then the grid, with the footer docked to the
    ''' bottom.
    ''' </summary>
    Private Sub SetupLayout()
        ' --- 1. GRID ---
        gridItems = New DataGridView
        gridItems.Dock = DockStyle.Top
        gridItems.Height = 300
        gridItems.ReadOnly = False ' allow editing of Return Qty
        gridItems.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridItems.RowHeadersVisible = False
        gridItems.BackgroundColor = Color.White
        gridItems.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridItems.AllowUserToAddRows = False

        ' Add CellEndEdit to recalc total when Qty changes
        AddHandler gridItems.CellEndEdit, AddressOf UpdateReturnTotal

        ' Handle Checkbox Click
        AddHandler gridItems.CellContentClick, AddressOf Grid_CellContentClick
        ' The cell-click handler toggles a row when the user clicks anywhere except the checkbox
        ' or the quantity cell.
        AddHandler gridItems.CellClick, AddressOf Grid_CellClick

        Me.Controls.Add(gridItems)
        ' SetupGrid runs after the grid is created, so that the column names used by the handlers
        ' exist before any rows are loaded.
        SetupGrid()

        ' --- 2. PANEL FIND ---
        Dim pnlFind = New Panel
        pnlFind.Dock = DockStyle.Top
        pnlFind.Height = 80
        pnlFind.BackColor = Color.White
        Me.Controls.Add(pnlFind)

        Dim gp1 As New Label : gp1.Text = "SALES RETURN (CREDIT NOTE)" : gp1.Font = New Font("Segoe UI", 12, FontStyle.Bold) : gp1.Location = New Point(15, 10) : gp1.AutoSize = True : pnlFind.Controls.Add(gp1)

        Dim lblInv As New Label : lblInv.Text = "Invoice No:" : lblInv.Location = New Point(15, 45) : lblInv.AutoSize = True : pnlFind.Controls.Add(lblInv)
        txtInvoiceNo = New TextBox : txtInvoiceNo.Location = New Point(95, 42) : txtInvoiceNo.Width = 150 : txtInvoiceNo.Font = New Font("Segoe UI", 10) : pnlFind.Controls.Add(txtInvoiceNo)

        btnFind = New Button : btnFind.Text = "🔍 FIND" : btnFind.Location = New Point(255, 40) : btnFind.Size = New Size(80, 28) : btnFind.BackColor = Color.SteelBlue : btnFind.ForeColor = Color.White : btnFind.FlatStyle = FlatStyle.Flat
        ' An empty invoice box makes LoadInvoice open an invoice picker instead of searching.
        AddHandler btnFind.Click, Sub() LoadInvoice()
        pnlFind.Controls.Add(btnFind)

        ' --- Header Panel ---
        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(227, 230, 234)}
        Me.Controls.Add(pnlHeader)
        ' The form has no border, so the header and its title label are made draggable to let the
        ' user move the window.
        MakeDraggable(pnlHeader)

        Dim lblTitle As New Label With {.Text = "Sales Return (Credit Note)", .ForeColor = Color.Black, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlHeader.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnTitleClose As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnTitleClose.FlatAppearance.BorderSize = 0
        AddHandler btnTitleClose.Click, Sub() Me.Close()
        pnlHeader.Controls.Add(btnTitleClose)

        ' --- 3. FOOTER PANEL ---
        Dim pnlFooter As New Panel
        pnlFooter.Dock = DockStyle.Bottom
        pnlFooter.Height = 80
        pnlFooter.BackColor = Color.FromArgb(240, 240, 240)
        Me.Controls.Add(pnlFooter)

        lblOriginalTotal = New Label : lblOriginalTotal.Text = "Original Total: AED 0.00" : lblOriginalTotal.Font = New Font("Segoe UI", 11) : lblOriginalTotal.Location = New Point(15, 15) : lblOriginalTotal.AutoSize = True : pnlFooter.Controls.Add(lblOriginalTotal)
        lblReturnTotal = New Label : lblReturnTotal.Text = "Return Total: AED 0.00" : lblReturnTotal.Font = New Font("Segoe UI", 14, FontStyle.Bold) : lblReturnTotal.ForeColor = Color.IndianRed : lblReturnTotal.Location = New Point(15, 45) : lblReturnTotal.AutoSize = True : pnlFooter.Controls.Add(lblReturnTotal)

        btnProcess = New Button : btnProcess.Text = "♻ PROCESS RETURN" : btnProcess.Size = New Size(200, 50) : btnProcess.Location = New Point(430, 25) : btnProcess.BackColor = Color.IndianRed : btnProcess.ForeColor = Color.White : btnProcess.FlatStyle = FlatStyle.Flat : btnProcess.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        ' The plain process button leaves SendWhatsAppOnReturn as it is.
        AddHandler btnProcess.Click, AddressOf ProcessReturn
        pnlFooter.Controls.Add(btnProcess)

        Dim btnShare = New Button With {
            .Text = "♻ PROCESS && SHARE",
            .Size = New Size(220, 50),
            .Location = New Point(640, 25),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
        }
        ' ProcessReturn ignores its sender and event arguments, so the share path can pass Nothing
        ' for both once the flag is set.
        AddHandler btnShare.Click, Sub()
                                       SendWhatsAppOnReturn = True
                                       ProcessReturn(Nothing, Nothing)
                                   End Sub
        pnlFooter.Controls.Add(btnShare)
    End Sub

    ''' <summary>
    ''' The column order here must match the positional values in LoadInvoice's Rows.Add. For
    ''' example, the sixth value lands in colSoldQty and the seventh in colReturnQty.
    ''' </summary>
    Private Sub SetupGrid()
        gridItems.Columns.Clear()
        ' The hidden colID holds the product id, which ProcessReturn uses for the detail insert,
        ' the packaging lookup and the stock update.
        gridItems.Columns.Add("colID", "ID") : gridItems.Columns("colID").Visible = False

        ' Checkbox Column for Return
        Dim colSel = New DataGridViewCheckBoxColumn()
        colSel.Name = "colSelect"
        colSel.HeaderText = "Return?"
        colSel.Width = 70
        colSel.TrueValue = True
        colSel.FalseValue = False
        gridItems.Columns.Add(colSel)

        ' Marking the other columns read-only leaves only colSelect and colReturnQty editable,
        ' even though the grid itself allows editing.
        gridItems.Columns.Add("colName", "Item Name") : gridItems.Columns("colName").ReadOnly = True
        gridItems.Columns.Add("colUnit", "Unit") : gridItems.Columns("colUnit").ReadOnly = True
        gridItems.Columns.Add("colPrice", "Price") : gridItems.Columns("colPrice").ReadOnly = True
        gridItems.Columns.Add("colSoldQty", "Sold Qty") : gridItems.Columns("colSoldQty").ReadOnly = True
        ' The highlighted colReturnQty is the only free-text cell the user edits. Its CellEndEdit
        ' triggers UpdateReturnTotal, which clamps the value.
        gridItems.Columns.Add("colReturnQty", "Return Qty") : gridItems.Columns("colReturnQty").DefaultCellStyle.BackColor = Color.LightYellow : gridItems.Columns("colReturnQty").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        gridItems.Columns.Add("colTotal", "Refund Amt") : gridItems.Columns("colTotal").ReadOnly = True

        ' These hidden columns carry the Arabic name, cost and barcode, so the return detail rows
        ' and the printed receipt can use them without another query.
        gridItems.Columns.Add("colArabic", "Arabic Name") : gridItems.Columns("colArabic").Visible = False
        gridItems.Columns.Add("colCost", "Cost Price") : gridItems.Columns("colCost").Visible = False
        gridItems.Columns.Add("colBarcode", "Barcode") : gridItems.Columns("colBarcode").Visible = False
    End Sub

    ''' <summary>
    ''' While the checkbox cell is in edit mode its Value still holds the old state, which is why
    ''' the edit is committed before the value is read.
    ''' </summary>
    Private Sub Grid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso gridItems.Columns(e.ColumnIndex).Name = "colSelect" Then
            ' Commit edit to get value immediately
            gridItems.CommitEdit(DataGridViewDataErrorContexts.Commit)

            ' Logic: If checked, copy SoldQty to ReturnQty. If unchecked, ReturnQty = 0.
            Dim isChecked As Boolean = Convert.ToBoolean(gridItems.Rows(e.RowIndex).Cells("colSelect").Value)
            If isChecked Then
                ' Checking a row puts the full returnable quantity into Return Qty, because
                ' colSoldQty holds what is left to return rather than the original sale.
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = gridItems.Rows(e.RowIndex).Cells("colSoldQty").Value
            Else
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = "0"
            End If
            ' UpdateReturnTotal also re-syncs the checkbox from the quantity, so the checkbox and
            ' the quantity cannot disagree afterwards.
            UpdateReturnTotal()
        End If
    End Sub

    ''' <summary>
    ''' The checkbox column is excluded because CellContentClick already handles it and toggling
    ''' here too would undo it. The quantity column is excluded so that clicking to type does not
    ''' reset the value.
    ''' </summary>
    Private Sub Grid_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Support row-click to select/deselect
        If e.RowIndex >= 0 AndAlso gridItems.Columns(e.ColumnIndex).Name <> "colSelect" AndAlso gridItems.Columns(e.ColumnIndex).Name <> "colReturnQty" Then
            Dim isChecked As Boolean = Convert.ToBoolean(gridItems.Rows(e.RowIndex).Cells("colSelect").Value)
            gridItems.Rows(e.RowIndex).Cells("colSelect").Value = Not isChecked

            If Not isChecked Then
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = gridItems.Rows(e.RowIndex).Cells("colSoldQty").Value
            Else
                gridItems.Rows(e.RowIndex).Cells("colReturnQty").Value = "0"
            End If
            UpdateReturnTotal()
        End If
    End Sub

    ''' <summary>
    ''' The flow is: fill the number from a picker if the box is empty, read and check the header,
    ''' then load only the lines with quantity left to return.
    ''' </summary>
    Private Sub LoadInvoice()
        Dim cleanInvNo As String
        If txtInvoiceNo.Text.Trim() = "" Then
            ' In selection mode the report form returns the chosen invoice id. The id is turned
            ' back into an invoice number so the normal lookup below runs by number.
            Dim rptForm As New frmDailyReport()
            rptForm.IsSelectionMode = True
            If rptForm.ShowDialog() = DialogResult.OK Then
                Dim selectedId As Integer = rptForm.SelectedInvoiceID
                If selectedId > 0 Then
                    Try
                        If ConnectDB() Then
                            Dim cmd As New MySqlCommand("SELECT invoice_no FROM sales_header WHERE invoice_id=" & selectedId, dbConn)
                            Dim val = cmd.ExecuteScalar()
                            If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                                txtInvoiceNo.Text = val.ToString()
                            End If
                        End If
                    Catch ex As Exception
                    Finally
                        ' This lookup's connection is closed before the main lookup opens its own.
                        DisconnectDB()
                    End Try
                End If
            End If
        End If

        ' Returning here covers a cancelled picker, or an id that has no invoice number.
        If txtInvoiceNo.Text.Trim() = "" Then Return

        ' The cleaned number is used for the header lookup and for the returned-quantity subquery,
        ' and ProcessReturn stores it as return_ref. These must match, or earlier returns will not
        ' be subtracted.
        cleanInvNo = GetCleanInvoiceNo(txtInvoiceNo.Text)
        ' A new search drops the invoice loaded before, so a failed one leaves nothing to return.
        CurrentInvoiceID = 0
        gridItems.Rows.Clear()

        Try
            If ConnectDB() Then
                ' 1. Get Header
                Dim queryHead = "SELECT invoice_id, cust_id, payment_type, grand_total, is_return, remarks FROM sales_header WHERE invoice_no=@inv"
                Dim cmdHead As New MySqlCommand(queryHead, dbConn)
                cmdHead.Parameters.AddWithValue("@inv", cleanInvNo)
                Dim readerHead As MySqlDataReader = cmdHead.ExecuteReader()

                ' A return invoice cannot itself be returned, and a header whose remarks contain
                ' DELETED is refused. Both exits leave CurrentInvoiceID at zero.
                If readerHead.Read() Then
                    ' A. Check if it is already a return invoice itself
                    If readerHead("is_return").ToString() = "1" Then
                        Alert("This is already a Return Invoice.")
                        readerHead.Close() : DisconnectDB() : Return
                    End If

                    ' B. Check if deleted
                    If Not IsDBNull(readerHead("remarks")) AndAlso readerHead("remarks").ToString().Contains("DELETED") Then
                        Alert("This invoice was deleted and cannot be returned.")
                        readerHead.Close() : DisconnectDB() : Return
                    End If

                    ' The id is stored only after both checks pass, so ProcessReturn works only on
                    ' an ordinary, undeleted sale.
                    CurrentInvoiceID = CInt(readerHead("invoice_id")) ' Save for later usage
                    CurrentCustID = CInt(readerHead("cust_id"))
                    CurrentPayType = readerHead("payment_type").ToString()
                    ' The original grand total is shown for reference only. The refund is computed
                    ' from the grid rows.
                    Dim originalTotal As Decimal = Convert.ToDecimal(readerHead("grand_total"))
                    lblOriginalTotal.Text = "Original Total: AED " & originalTotal.ToString("N2")
                Else
                    Alert("Invoice Not Found.")
                    readerHead.Close() : DisconnectDB() : Return
                End If
                readerHead.Close()

                ' 2. Get Items - LEFT JOIN products to recover any items whose product link was lost
                Dim queryItems = "SELECT d.prod_id, p.item_name, d.arabic_name, d.unit_name, d.rate, d.qty, d.cost_price, p.barcode, COALESCE((SELECT SUM(ABS(rd.qty)) FROM sales_details rd JOIN sales_header rh ON rd.invoice_id = rh.invoice_id WHERE rh.is_return = 1 AND rh.return_ref = @inv AND rd.prod_id = d.prod_id), 0) AS returned_qty FROM sales_details d LEFT JOIN products p ON d.prod_id = p.prod_id WHERE d.invoice_id = @id"
                Dim cmdItems As New MySqlCommand(queryItems, dbConn)
                cmdItems.Parameters.AddWithValue("@inv", cleanInvNo)
                cmdItems.Parameters.AddWithValue("@id", CurrentInvoiceID)
                Dim readerItems As MySqlDataReader = cmdItems.ExecuteReader()

                gridItems.Rows.Clear()

                Dim itemsLoaded As Integer = 0

                While readerItems.Read()
                    Dim soldQty As Decimal = Convert.ToDecimal(readerItems("qty"))
                    Dim returnedQty As Decimal = Convert.ToDecimal(readerItems("returned_qty"))
                    ' For example, if 5 were sold and two earlier returns stored -2 and -1,
                    ' returned_qty is 3 and the remaining quantity is 2.
                    Dim remainingQty As Decimal = soldQty - returnedQty

                    ' Lines already fully returned are left out of the grid entirely.
                    If remainingQty > 0 Then
                        Dim aName As String = If(IsDBNull(readerItems("arabic_name")), "", readerItems("arabic_name"))
                        ' If the product row is missing, the LEFT JOIN yields a null name, and it
                        ' is shown as Unknown instead.
                        Dim itemName As String = If(IsDBNull(readerItems("item_name")), "Unknown", readerItems("item_name"))
                        Dim cost As Decimal = If(IsDBNull(readerItems("cost_price")), 0, readerItems("cost_price"))
                        Dim barcodeDB As String = If(IsDBNull(readerItems("barcode")), "", readerItems("barcode"))
                        Dim p As Decimal = readerItems("rate")
                        Dim total As Decimal = remainingQty * p

                        ' The remaining quantity fills both Sold Qty and Return Qty, and the
                        ' checkbox starts as True. So the whole returnable balance is preselected,
                        ' and later caps apply against what is left.
                        gridItems.Rows.Add(readerItems("prod_id"), True, itemName, readerItems("unit_name"), p, remainingQty, remainingQty, total.ToString("N2"), aName, cost, barcodeDB)
                        itemsLoaded += 1
                    End If
                End While
                readerItems.Close()

                ' CurrentInvoiceID stays set here. With an empty grid, however, ProcessReturn's
                ' total comes to zero and it stops with its "no items" alert.
                If itemsLoaded = 0 Then
                    Alert("ALL items from this invoice have already been returned previously!" & vbCrLf & "No further refunds can be processed for this receipt.")
                    lblOriginalTotal.Text = "Original Total: AED 0.00"
                    lblReturnTotal.Text = "Return Total: AED 0.00"
                    Return
                End If

                ' This recomputes the rows and the label from the freshly loaded grid.
                UpdateReturnTotal()
            End If
        Catch ex As Exception
            ' Any database or conversion error ends the load with a message. The Finally block
            ' then closes the connection.
            Alert("Error loading invoice: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' The optional parameters let the method serve as the CellEndEdit handler and also be called
    ''' directly with no arguments.
    ''' </summary>
    Private Sub UpdateReturnTotal(Optional sender As Object = Nothing, Optional e As DataGridViewCellEventArgs = Nothing)
        Dim tot As Decimal = 0
        For Each row As DataGridViewRow In gridItems.Rows
            ' All three cells are read through GetSafeDec because they may hold numbers, formatted
            ' strings or user text.
            Dim maxQty As Decimal = modHelpers.GetSafeDec(row.Cells("colSoldQty").Value)
            Dim retQty As Decimal = modHelpers.GetSafeDec(row.Cells("colReturnQty").Value)
            Dim p As Decimal = modHelpers.GetSafeDec(row.Cells("colPrice").Value)

            ' Validation: Cap at Sold Qty
            If retQty < 0 Then retQty = 0
            ' For example, with 2 remaining and 5 typed, the value is set back to 2 and the alert
            ' appears. The check runs on every recompute, one alert per offending row.
            If retQty > maxQty Then
                retQty = maxQty
                Alert("Return quantity cannot exceed sold quantity.")
            End If

            ' Sync Checkbox (If qty > 0, check it)
            If retQty > 0 Then row.Cells("colSelect").Value = True Else row.Cells("colSelect").Value = False

            ' The clamped value is written back, so the grid shows it and ProcessReturn and
            ' PrepareReturnPrintData read the corrected quantity.
            row.Cells("colReturnQty").Value = retQty
            ' For example, 2 × 10.50 gives 21.00 in Refund Amt.
            Dim rowTot As Decimal = retQty * p
            row.Cells("colTotal").Value = rowTot.ToString("N2")
            tot += rowTot
        Next
        ' The label text is the single source of the return total: ProcessReturn,
        ' PrepareReturnPrintData and the share step all parse it back.
        lblReturnTotal.Text = "Return Total: AED " & tot.ToString("N2")
    End Sub

    ''' <summary>
    ''' The order is: guard and permission, recompute and confirm, write everything in one
    ''' transaction, commit, then log, print, share and close.
    ''' </summary>
    Private Sub ProcessReturn(sender As Object, e As EventArgs)
        ' Security Check
        If CurrentInvoiceID = 0 Then Return
        ' HasPermissionOrPIN decides whether the user may continue. The name used here is the one
        ' shown for this action.
        If Not HasPermissionOrPIN("Process Sales Return", CanDeleteTransactions) Then Return

        ' Recomputing first makes the label reflect any quantity still being edited before it is
        ' parsed.
        UpdateReturnTotal()
        ' The parse depends on the label starting with exactly the prefix set in
        ' UpdateReturnTotal.
        Dim retTotal As Decimal = Decimal.Parse(lblReturnTotal.Text.Replace("Return Total: AED ", ""))

        If retTotal <= 0 Then
            Alert("No items selected to return.")
            Return
        End If

        If Not Confirm("Process Sales Return for AED " & retTotal.ToString("N2") & "?") Then Return

        ' The transaction is declared outside the Try block so the Catch can roll it back.
        Dim trans As MySqlTransaction = Nothing

        Try
            If ConnectDB() Then
                trans = dbConn.BeginTransaction()

                ' The total is split as if it includes VAT at 1.05 times the pre-VAT amount. For
                ' example, 105.00 gives 100.00 excluding VAT and 5.00 VAT.
                Dim retSub As Decimal = retTotal / 1.05
                Dim retVat As Decimal = retTotal - retSub

                ' 1. Create RETURN HEADER FIRST (to get unique ID-based invoice number)
                Dim rng = New Random()
                ' Next(1000, 9999) yields 1000 to 9998. This number exists only until the update
                ' below renames the header.
                Dim uniquePart As String = rng.Next(1000, 9999).ToString()
                Dim tempInv As String = "RET-" & Now.ToString("HHmmss") & uniquePart
                ' Header amounts are stored negative. The is_return = 1 and return_ref values are
                ' what LoadInvoice checks and sums on later searches.
                Dim insRet = "INSERT INTO sales_header (invoice_no, invoice_date, cust_id, user_id, payment_type, total_amount_excl_vat, total_vat_amount, grand_total, source, is_return, return_ref) VALUES (@inv, NOW(), @cust, @usr, @pay, @ex, @vt, @gt, 'DESKTOP', 1, @orig)"
                Dim cmdR As New MySqlCommand(insRet, dbConn, trans)
                cmdR.Parameters.AddWithValue("@inv", tempInv)
                cmdR.Parameters.AddWithValue("@cust", CurrentCustID)
                cmdR.Parameters.AddWithValue("@usr", CurrentUserID)
                cmdR.Parameters.AddWithValue("@pay", CurrentPayType)
                cmdR.Parameters.AddWithValue("@ex", -retSub)
                cmdR.Parameters.AddWithValue("@vt", -retVat)
                cmdR.Parameters.AddWithValue("@gt", -retTotal)
                ' The cleaned original number is stored as return_ref, matching the form
                ' LoadInvoice uses in its subquery.
                cmdR.Parameters.AddWithValue("@orig", GetCleanInvoiceNo(txtInvoiceNo.Text))
                cmdR.ExecuteNonQuery()

                Dim retID As Integer = CInt(cmdR.LastInsertedId)

                ' Set the final invoice number using the return's ID to guarantee uniqueness
                Dim finalInv As String = "RET-" & retID
                ' For example, a header id of 812 becomes RET-812. This number is used for the
                ' ledger reference, the log, the receipt and the file name.
                Dim updNum As New MySqlCommand("UPDATE sales_header SET invoice_no = @real WHERE invoice_id = @id", dbConn, trans)
                updNum.Parameters.AddWithValue("@real", finalInv)
                updNum.Parameters.AddWithValue("@id", retID)
                updNum.ExecuteNonQuery()

                ' 2. Add items to return invoice & update stock (return to inventory)
                For Each row As DataGridViewRow In gridItems.Rows
                    Dim retQty As Decimal = modHelpers.GetSafeDec(row.Cells("colReturnQty").Value)
                    ' Unchecked rows hold 0, so only rows with a quantity produce a detail line
                    ' and a stock change.
                    If retQty > 0 Then
                        Dim pid As Integer = CInt(row.Cells("colID").Value)
                        Dim rate As Decimal = CDec(row.Cells("colPrice").Value)
                        Dim unit As String = row.Cells("colUnit").Value.ToString()
                        Dim arab As String = row.Cells("colArabic").Value.ToString()
                        Dim cost As Decimal = modHelpers.GetSafeDec(row.Cells("colCost").Value)
                        ' Each row's amount is split with the same ratio as the header.
                        Dim totAmt As Decimal = modHelpers.GetSafeDec(row.Cells("colTotal").Value)
                        Dim rowSub As Decimal = totAmt / 1.05
                        Dim rowVat As Decimal = totAmt - rowSub

                        ' Sales Details (Negative Qty for Return invoice itself)
                        Dim insDet = "INSERT INTO sales_details (invoice_id, prod_id, unit_name, arabic_name, qty, rate, vat_amt, total_amt, cost_price) VALUES (@invID, @pid, @unit, @aname, @qty, @rate, @vamt, @tamt, @cost)"
                        Dim cmdD As New MySqlCommand(insDet, dbConn, trans)
                        cmdD.Parameters.AddWithValue("@invID", retID)
                        cmdD.Parameters.AddWithValue("@pid", pid)
                        cmdD.Parameters.AddWithValue("@unit", unit)
                        cmdD.Parameters.AddWithValue("@aname", arab)
                        ' The negative quantity marks the line as returned. LoadInvoice's ABS sum
                        ' relies on it to count earlier returns.
                        cmdD.Parameters.AddWithValue("@qty", -retQty)
                        cmdD.Parameters.AddWithValue("@rate", rate)
                        cmdD.Parameters.AddWithValue("@vamt", -rowVat)
                        cmdD.Parameters.AddWithValue("@tamt", -totAmt)
                        cmdD.Parameters.AddWithValue("@cost", cost)
                        cmdD.ExecuteNonQuery()

                        ' Calculate pack-multiplied quantity for correct stock update
                        ' Look up the multiplier for the unit being returned
                        Dim multiplier As Decimal = 1
                        ' If the unit is a pack, its multiplier converts the quantity to base
                        ' pieces. When no matching pack row exists, the multiplier stays at 1.
                        Dim cmdMulti As New MySqlCommand("SELECT qty_multiplier FROM product_packaging WHERE prod_id=@pid AND pack_name=@unit", dbConn, trans)
                        cmdMulti.Parameters.AddWithValue("@pid", pid)
                        cmdMulti.Parameters.AddWithValue("@unit", unit)
                        Dim resMulti = cmdMulti.ExecuteScalar()
                        If resMulti IsNot Nothing AndAlso Not IsDBNull(resMulti) Then
                            multiplier = Convert.ToDecimal(resMulti)
                        End If

                        ' For example, 2 packs with a multiplier of 12 add 24 to stock_qty.
                        Dim retQtyPieces As Decimal = retQty * multiplier

                        ' Update Stock (Add back using multiplied value)
                        Dim updStock As New MySqlCommand("UPDATE products SET stock_qty = stock_qty + @retPieces WHERE prod_id=@pid", dbConn, trans)
                        updStock.Parameters.AddWithValue("@retPieces", retQtyPieces)
                        updStock.Parameters.AddWithValue("@pid", pid)
                        updStock.ExecuteNonQuery()
                    End If
                Next

                ' 3. Credit Customer Wallet if CREDIT
                If CurrentPayType.ToUpper() = "CREDIT" Then
                    ' The balance is reduced before the ledger insert because the ledger's balance
                    ' subquery reads the updated current_balance. For example, 500 minus a 105
                    ' return records a credit of 105 and a balance of 395.
                    Dim updCr As New MySqlCommand("UPDATE customers SET current_balance = current_balance - @amt WHERE cust_id=@cid", dbConn, trans)
                    updCr.Parameters.AddWithValue("@amt", retTotal)
                    updCr.Parameters.AddWithValue("@cid", CurrentCustID)
                    updCr.ExecuteNonQuery()

                    ' The ledger entry takes its reference from the final RET number, not the
                    ' temporary one.
                    Dim insLedger = "INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) VALUES (@cust, NOW(), 'Return', @ref, 'Sales Return', 0, @credit, (SELECT current_balance FROM customers WHERE cust_id=@cust))"
                    Dim cmdL As New MySqlCommand(insLedger, dbConn, trans)
                    cmdL.Parameters.AddWithValue("@cust", CurrentCustID)
                    cmdL.Parameters.AddWithValue("@ref", finalInv)
                    cmdL.Parameters.AddWithValue("@credit", retTotal)
                    cmdL.ExecuteNonQuery()
                End If

                ' Commit Database Operations FIRST
                trans.Commit()
                trans = Nothing

                ' Logging happens after the commit, so it is not part of the transaction.
                LogActivity("SALES_RETURN", "Processed Return: " & finalInv & " for Orig Inv: " & txtInvoiceNo.Text & " Total: " & retTotal.ToString("N2"))

                ' 1. Disable the button so they don't click it again by accident
                btnProcess.Enabled = False
                ' 2. Prepare the printing variables
                PrepareReturnPrintData(finalInv)
                ' This flag is set once the print data is in place, before the share image and the
                ' printout are produced.
                IsReturnReceipt = True

                ' 3. Handle WhatsApp sharing if requested
                If SendWhatsAppOnReturn Then
                    ' Sharing runs before the physical print. It needs PrintCustomer and
                    ' PrintCustPhone, which PrepareReturnPrintData has just filled.
                    GenerateWhatsAppAndSaveLocalForReturn(finalInv)
                    SendWhatsAppOnReturn = False
                End If

                ' 4. Print the Return Receipt physically
                PrintReturnReceipt()

                ' 5. Confirm the return
                MsgBox("Sales Return Processed Successfully!", MsgBoxStyle.Information)
                ' This runs only after the committed changes and the receipt output.
                InvalidateCache()

                ' 6. Now we are safe to close the form!
                Me.Close()
            End If
        Catch ex As Exception
            ' After the commit trans is Nothing: the return stands, so nothing is rolled back and
            ' the button stays off.
            If trans IsNot Nothing Then trans.Rollback()
            Alert("Error Processing Return: " & ex.Message)
            btnProcess.Enabled = trans IsNot Nothing
            Me.Show()
        Finally
            ' The connection is closed on every path. The steps after the commit have already used
            ' it where they needed it.
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the shared print variables from this form's state: the grid, the Return Total label,
    ''' the invoice box and the customer id. It must therefore run while those still hold the
    ''' processed return.
    ''' </summary>
    Public Sub PrepareReturnPrintData(retInvNo As String)
        ResetPrintingVariables()
        PrintInvoiceNo = retInvNo
        PrintDate = Now.ToString("dd-MM-yyyy HH:mm")

        ' Load Customer Info
        Dim cName As String = "Walking Customer", cAddr As String = "", cPhone As String = "", cTrn As String = ""
        ' Customer ids of 1 or less keep the default walk-in name and empty contact details
        ' without querying.
        If CurrentCustID > 1 Then
            Try
                If ConnectDB() Then
                    Using cmd As New MySqlCommand("SELECT name, address, phone, trn FROM customers WHERE cust_id=" & CurrentCustID, dbConn)
                        Using r As MySqlDataReader = cmd.ExecuteReader()
                            If r.Read() Then
                                cName = r("name").ToString()
                                cAddr = If(IsDBNull(r("address")), "", r("address").ToString())
                                cPhone = If(IsDBNull(r("phone")), "", r("phone").ToString())
                                cTrn = If(IsDBNull(r("trn")), "", r("trn").ToString())
                            End If
                        End Using
                    End Using
                End If
            Catch
            End Try
        End If
        ' If the lookup fails or finds nothing, the defaults set above are printed.
        PrintCustomer = cName : PrintCustAddress = cAddr : PrintCustPhone = cPhone : PrintCustTRN = cTrn

        ' Get Totals safely fetching UI string
        Dim tTotal As Decimal = Decimal.Parse(lblReturnTotal.Text.Replace("Return Total: AED ", ""))
        Dim nSub As Decimal = tTotal / 1.05
        Dim nVat As Decimal = tTotal - nSub

        PrintTotal = "AED " & tTotal.ToString("N2")
        PrintSubTotal = "Sub: " & nSub.ToString("N2")
        PrintVAT = "VAT: " & nVat.ToString("N2")
        ' A return receipt shows no previous balance and no round-off.
        PrintOldBalance = "0.00"
        PrintRoundOff = "0.00"
        PrintPaymentMode = CurrentPayType
        PrintRemark = "SALES RETURN FOR INVOICE: " & txtInvoiceNo.Text

        ' Column names here follow what the receipt printer reads, not the grid's names. For
        ' example, the grid's colArabic feeds colArabicName.
        Dim dt As New DataTable()
        dt.Columns.Add("colName") : dt.Columns.Add("colArabicName") : dt.Columns.Add("colQty")
        dt.Columns.Add("colPrice") : dt.Columns.Add("colTotal") : dt.Columns.Add("colBarcode") : dt.Columns.Add("colMark")

        For Each r As DataGridViewRow In gridItems.Rows
            Dim retQty As Decimal = modHelpers.GetSafeDec(r.Cells("colReturnQty").Value)
            If retQty > 0 Then
                ' Quantities print as positive grid values, while the stored detail rows are
                ' negative. Each item is marked "NO".
                dt.Rows.Add(r.Cells("colName").Value, r.Cells("colArabic").Value, retQty, r.Cells("colPrice").Value, r.Cells("colTotal").Value, r.Cells("colBarcode").Value, "NO")
            End If
        Next
        PrintItems = dt
    End Sub

    ''' <summary>
    ''' Depends on PrepareReturnPrintData having set PrintCustomer and PrintCustPhone. Any error is
    ''' caught here, so ProcessReturn still goes on to print and close.
    ''' </summary>
    Private Sub GenerateWhatsAppAndSaveLocalForReturn(retInvNo As String)
        Try
            Dim custPhone = PrintCustPhone.Trim()
            Dim companyName = If(GlobalCompanyName = "", "Our Store", GlobalCompanyName).Replace("&", "%26")
            Dim totalAmt = lblReturnTotal.Text.Replace("Return Total: AED ", "")
            Dim msgText = "*SALES RETURN PROCESSED*%0A%0A"
            Dim localFilePath As String = ""
            Dim saveFolderPath As String = ""

            If My.Settings.SaveBillsLocally Then
                ' Characters that Windows does not allow in folder names are removed from the
                ' customer name, which gives each customer a subfolder.
                Dim safeFolderName As String = System.Text.RegularExpressions.Regex.Replace(PrintCustomer, "[\\/:*?""<>|]", "").Trim()
                ' An empty BillSaveFolder setting falls back to a fixed default base folder.
                Dim defaultBaseFolder As String = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder)
                saveFolderPath = System.IO.Path.Combine(defaultBaseFolder, safeFolderName)
                If Not System.IO.Directory.Exists(saveFolderPath) Then System.IO.Directory.CreateDirectory(saveFolderPath)
                ' Files are named after the return number, with any colons replaced by dashes.
                localFilePath = System.IO.Path.Combine(saveFolderPath, retInvNo.Replace(":", "-") & ".png")
            End If

            SaveReceiptAsPNG(localFilePath)

            If custPhone <> "" Then
                ' Only digits are kept. For example, 12-345-6789 becomes 123456789, which is nine
                ' digits without the prefix, so it becomes 971123456789.
                Dim cleanPhone = System.Text.RegularExpressions.Regex.Replace(custPhone, "[^0-9]", "")
                ' Numbers that already start with 971, or that are not exactly nine digits, are
                ' used unchanged.
                If Not cleanPhone.StartsWith("971") AndAlso cleanPhone.Length = 9 Then cleanPhone = "971" & cleanPhone
                Dim waUrl = "https://web.whatsapp.com/send?phone=" & cleanPhone & "&text=" & msgText

                ' Open Wait Form
                Dim waForm As New frmWhatsAppWait()
                ' The message text is already URL-encoded with %0A line breaks and is passed as-is
                ' to the wait form.
                waForm.TargetUrl = waUrl
                waForm.TargetPhone = cleanPhone
                waForm.TargetText = msgText
                ' ShowDialog blocks, so the physical print in ProcessReturn waits until this form
                ' is closed.
                waForm.ShowDialog()
            Else
                If My.Settings.SaveBillsLocally Then
                    MsgBox("Customer does not have a valid phone number recorded. Return Bill saved to folder: " & saveFolderPath, MsgBoxStyle.Information)
                Else
                    MsgBox("Customer does not have a valid phone number recorded.", MsgBoxStyle.Information)
                End If
            End If
        Catch ex As Exception
            ' The return is already committed at this point, so a sharing failure only shows a
            ' message.
            MsgBox("Error generating WhatsApp Share: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub
End Class
