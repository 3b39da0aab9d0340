Imports MySql.Data.MySqlClient

Public Class frmPurchaseHistory

    ''' <summary>
    ''' Sets the caption and size, then builds the controls, applies the theme and fills the grid.
    ''' SetupLayout must run before LoadData, because LoadData reads txtSearch, dtpFrom, dtpTo and
    ''' lblTotalValue, and those exist only after SetupLayout has created them.
    ''' </summary>
    Private Sub frmPurchaseHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Purchase History Management"
        Me.Size = New Size(1000, 600)

        SetupLayout()
        modTheme.ApplyTheme(Me)
        LoadData()
    End Sub

    ''' <summary>
    ''' Builds every control in code and stores them in the fields declared in the designer file, so
    ''' LoadData and the void logic can reach them. btnEdit stays a local because no other method
    ''' reads it.
    ''' </summary>
    Private Sub SetupLayout()
        Me.Text = "Purchase History Management"
        Me.BackColor = Color.WhiteSmoke

        ' --- Top Panel ---
        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 110, .BackColor = Color.White}
        Me.Controls.Add(pnlHead)

        Dim lblTitle As New Label With {.Text = "PURCHASE HISTORY", .Font = New Font("Segoe UI", 18, FontStyle.Bold), .ForeColor = Color.FromArgb(40, 44, 52), .AutoSize = True, .Location = New Point(20, 15)}
        pnlHead.Controls.Add(lblTitle)

        ' --- FILTERS ---
        txtSearch = New TextBox With {.Location = New Point(280, 18), .Width = 180, .Font = New Font("Segoe UI", 14)}
        SetPlaceholder(txtSearch, "🔍 Search...")
        ' Each keystroke reruns the whole query, so the grid and the total always match the
        ' current search text.
        AddHandler txtSearch.TextChanged, AddressOf LoadData
        pnlHead.Controls.Add(txtSearch)

        Dim lblFrom As New Label With {.Text = "From:", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Location = New Point(20, 65), .AutoSize = True}
        pnlHead.Controls.Add(lblFrom)

        ' The start date defaults to the first day of the current month. dtpTo keeps the picker's
        ' default of today, so the first load shows month-to-date purchases.
        dtpFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(75, 63), .Width = 120, .Font = New Font("Segoe UI", 11), .Value = New Date(Now.Year, Now.Month, 1)}
        AddHandler dtpFrom.ValueChanged, AddressOf LoadData
        pnlHead.Controls.Add(dtpFrom)

        Dim lblTo As New Label With {.Text = "To:", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Location = New Point(210, 65), .AutoSize = True}
        pnlHead.Controls.Add(lblTo)

        dtpTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(245, 63), .Width = 120, .Font = New Font("Segoe UI", 11)}
        AddHandler dtpTo.ValueChanged, AddressOf LoadData
        pnlHead.Controls.Add(dtpTo)

        Dim lblTotalLabel As New Label With {.Text = "TOTAL VALUE (AED):", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.DimGray, .Location = New Point(400, 65), .AutoSize = True}
        pnlHead.Controls.Add(lblTotalLabel)

        lblTotalValue = New Label With {.Text = "0.00", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.DarkBlue, .Location = New Point(560, 62), .AutoSize = True}
        pnlHead.Controls.Add(lblTotalValue)

        ' --- BUTTONS ---
        btnDelete = New Button With {
            .Text = "❌ Delete",
            .Location = New Point(580, 15),
            .Size = New Size(80, 42),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        ' Delete goes through DeletePurchase, which checks permission and asks for confirmation
        ' before anything is removed.
        AddHandler btnDelete.Click, AddressOf DeletePurchase
        pnlHead.Controls.Add(btnDelete)

        Dim btnEdit As New Button With {
            .Text = "✏️ EDIT ",
            .Location = New Point(490, 15),
            .Size = New Size(80, 42),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .BackColor = Color.DarkOrange,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .Visible = True
        }
        AddHandler btnEdit.Click, AddressOf EditPurchase
        pnlHead.Controls.Add(btnEdit)

        ' --- REFRESH ---
        btnRefresh = New Button With {
            .Text = "🔄 REFRESH",
            .Location = New Point(670, 15),
            .Size = New Size(100, 42),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .BackColor = Color.FromArgb(0, 120, 215),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        ' Refresh reruns the same query with the current filters, which picks up changes made
        ' outside this screen.
        AddHandler btnRefresh.Click, AddressOf LoadData
        pnlHead.Controls.Add(btnRefresh)

        ' --- GRID ---
        gridHistory = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.WhiteSmoke,
            .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 50
        }

        gridHistory.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridHistory.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridHistory.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        gridHistory.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        gridHistory.RowTemplate.Height = 35
        gridHistory.DefaultCellStyle.Font = New Font("Segoe UI", 12)
        gridHistory.DefaultCellStyle.SelectionBackColor = Color.FromArgb(200, 230, 255)
        gridHistory.DefaultCellStyle.SelectionForeColor = Color.Black
        gridHistory.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridHistory.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        gridHistory.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        gridHistory.GridColor = Color.LightGray

        ' The grid is added after the header panel and brought to the front, so its Fill docking
        ' takes the space left below the Top-docked panel instead of sliding underneath it.
        Me.Controls.Add(gridHistory)
        gridHistory.BringToFront()
    End Sub

    ''' <summary>
    ''' The optional parameters let one method serve as the TextChanged, ValueChanged and Click
    ''' handler and also be called with no arguments. When ConnectDB returns False, nothing is
    ''' loaded and no message appears, but the Finally block still calls DisconnectDB.
    ''' </summary>
    Public Sub LoadData(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                ' The LEFT JOIN keeps purchases whose supplier row is missing and shows them as
                ' 'Unknown'. Only Active, Completed or NULL statuses are listed. The search text
                ' matches either the invoice number or the supplier name. The newest transaction
                ' date comes first.
                Dim sql As String = "SELECT h.purchase_id, IFNULL(s.company_name, 'Unknown') as 'company_name', IFNULL(h.supp_inv_no, 'N/A') as 'supp_inv_no', DATE_FORMAT(h.txn_date, '%d-%m-%Y') as 'Date', h.grand_total, h.status, IFNULL(h.remarks, '') as remarks " &
                                    "FROM purchase_header h LEFT JOIN suppliers s ON h.supp_id = s.supp_id " &
                                    "WHERE (h.status = 'Active' OR h.status = 'Completed' OR h.status IS NULL) AND (IFNULL(h.supp_inv_no, '') LIKE @s OR IFNULL(s.company_name, '') LIKE @s) AND (DATE(h.txn_date) BETWEEN @d1 AND @d2) ORDER BY h.txn_date DESC"

                Dim cmd As New MySqlCommand(sql, dbConn)
                ' Typing abc binds %abc%. Empty text binds %%, which matches every row, because
                ' IFNULL turns missing invoice numbers and names into empty strings rather than
                ' NULL.
                cmd.Parameters.AddWithValue("@s", "%" & txtSearch.Text & "%")
                ' Dates are sent as yyyy-MM-dd with no time part and compared against
                ' DATE(txn_date), so both ends of BETWEEN are inclusive. For example, a range
                ' ending on the 31st still includes a purchase made late that evening.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                gridHistory.DataSource = dt

                ' The label total sums grand_total over exactly the rows shown. Rows of 100.50 and
                ' 250 give 350.50, and an empty result gives 0.00.
                Dim totalValue As Decimal = 0
                For Each row As DataRow In dt.Rows
                    totalValue += Convert.ToDecimal(row("grand_total"))
                Next
                lblTotalValue.Text = totalValue.ToString("N2")

                ' Each column is checked with Contains before it is styled. purchase_id is hidden
                ' but stays in the row cells, where EditPurchase and ReverseStockAndDelete read it
                ' from the selected row.
                If gridHistory.Columns.Contains("purchase_id") Then gridHistory.Columns("purchase_id").Visible = False
                If gridHistory.Columns.Contains("grand_total") Then
                    gridHistory.Columns("grand_total").DefaultCellStyle.Format = "N2"
                    gridHistory.Columns("grand_total").HeaderText = "Amount (AED)"
                End If

                If gridHistory.Columns.Contains("company_name") Then gridHistory.Columns("company_name").HeaderText = "Supplier"
                If gridHistory.Columns.Contains("supp_inv_no") Then gridHistory.Columns("supp_inv_no").HeaderText = "Invoice No"
                If gridHistory.Columns.Contains("status") Then gridHistory.Columns("status").HeaderText = "Status"
            End If
        Catch ex As Exception
            MsgBox("Error loading history: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ' --- Universal Edit Triggers ---
    Private Sub EditPurchase(sender As Object, e As EventArgs)
        ' Role Graph Security
        If Not HasPermissionOrPIN("Edit Purchase", modSettings.CanEditPurchases) Then Return

        ' With no row selected the method returns silently. The remarks column, which LoadData
        ' turns into an empty string when NULL, decides which editor opens.
        If gridHistory.SelectedRows.Count = 0 Then Return
        Dim origin As String = gridHistory.SelectedRows(0).Cells("remarks").Value.ToString()
        Dim PID As Integer = Convert.ToInt32(gridHistory.SelectedRows(0).Cells("purchase_id").Value)

        ' This is an exact, case-sensitive match. Any other remark, including an empty one, opens
        ' the standard purchase form.
        If origin = "QUICK PURCHASE" Then
            Dim f As New frmQuickPurchase() With {.EditPurchaseID = PID, .WindowState = FormWindowState.Maximized, .StartPosition = FormStartPosition.CenterScreen}
            ' The grid reloads only when the editor returns OK, so a cancelled edit leaves the
            ' current view as it is.
            If f.ShowDialog() = DialogResult.OK Then LoadData()
        Else
            Dim f As New frmPurchase() With {.EditPurchaseID = PID, .WindowState = FormWindowState.Maximized, .StartPosition = FormStartPosition.CenterScreen}
            If f.ShowDialog() = DialogResult.OK Then LoadData()
        End If
    End Sub

    ' --- VOID LOGIC WITH LEDGER RECALCULATION ---
    Public Sub DeletePurchase(sender As Object, e As EventArgs)
        ' Role Graph Security
        If Not HasPermissionOrPIN("Delete/Void Purchase", modSettings.CanDeleteTransactions) Then Return

        ' The permission check runs before the selection check, so a user without a row selected
        ' may still be asked for a PIN first.
        If gridHistory.SelectedRows.Count = 0 Then Return
        Dim pid As Integer = CInt(gridHistory.SelectedRows(0).Cells("purchase_id").Value)

        If MsgBox("Are you sure you want to VOID this purchase?" & vbNewLine & vbNewLine &
                  "This will completely remove it from VAT Reports and perfectly reverse any stock or credit balances.",
                  MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Confirm Void") = MsgBoxResult.Yes Then

            ' Stock, balance and deletion work starts only after the user answers Yes. Answering
            ' No leaves the database untouched.
            ReverseStockAndDelete(pid)
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole void inside one transaction on the shared dbConn: read the header, optionally
    ''' reverse the credit balance and ledger, subtract the purchased quantities from stock, then
    ''' delete the detail rows and the header.
    ''' </summary>
    Private Sub ReverseStockAndDelete(pid As Integer)
        Try
            If ConnectDB() Then
                ' Every command below is given tran, so the balance, ledger, stock and delete
                ' changes are committed together or rolled back together.
                Dim tran As MySqlTransaction = dbConn.BeginTransaction()
                Try
                    ' 1. Get Header Info to Ledger Reverse and Cancel
                    Dim cmdH As New MySqlCommand("SELECT supp_id, grand_total, payment_type, supp_inv_no FROM purchase_header WHERE purchase_id=" & pid, dbConn, tran)
                    ' Each reader is closed before the next command runs, because a MySQL
                    ' connection allows only one open reader at a time.
                    Dim rdrH As MySqlDataReader = cmdH.ExecuteReader()
                    ' These defaults apply when no header row is found. pType stays empty, so the
                    ' credit step is skipped, and the item and delete statements then touch no
                    ' rows before the commit.
                    Dim suppId As Integer = 0
                    Dim gTotal As Decimal = 0
                    Dim pType As String = ""
                    Dim suppInv As String = ""
                    If rdrH.Read() Then
                        suppId = Convert.ToInt32(rdrH("supp_id"))
                        gTotal = Convert.ToDecimal(rdrH("grand_total"))
                        ' The payment type is upper-cased, so credit, Credit and CREDIT all take
                        ' the credit branch.
                        pType = rdrH("payment_type").ToString().ToUpper()
                        suppInv = rdrH("supp_inv_no").ToString()
                    End If
                    rdrH.Close()

                    ' 2. VOID / REVERSE Supplier Balance & Ledger (If it was a credit purchase)
                    If pType = "CREDIT" And suppId > 0 Then
                        If MsgBox("This was a CREDIT purchase." & vbNewLine &
                                  "Do you want to REVERSE the supplier's balance?" & vbNewLine & vbNewLine &
                                  "YES = Decrease the balance and add a 'Void' entry to the ledger." & vbNewLine &
                                  "NO = Leave the balance and ledger exactly as it is.",
                                  MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Credit Ledger Action") = MsgBoxResult.Yes Then

                            ' A. Direct bypass reversal
                            Dim cmdBal As New MySqlCommand("UPDATE suppliers SET balance = balance - @gt WHERE supp_id=@sid", dbConn, tran)
                            cmdBal.Parameters.AddWithValue("@gt", gTotal)
                            cmdBal.Parameters.AddWithValue("@sid", suppId)
                            cmdBal.ExecuteNonQuery()

                            ' B. Inject into Ledger
                            Dim sqlLedger As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance) " &
                                                      "VALUES (@sid, NOW(), CONCAT('Voided Purchase Reversal ', @inv), @gt, 0, " &
                                                      "(SELECT balance FROM suppliers WHERE supp_id=@sid))"
                            Dim cmdLedger As New MySqlCommand(sqlLedger, dbConn, tran)
                            cmdLedger.Parameters.AddWithValue("@sid", suppId)
                            ' The description ends with the supplier invoice number and a
                            ' suffix, so INV-12 becomes INV-12-VOID.
                            cmdLedger.Parameters.AddWithValue("@inv", suppInv & "-VOID")
                            cmdLedger.Parameters.AddWithValue("@gt", gTotal)
                            cmdLedger.ExecuteNonQuery()
                        End If
                    End If

                    ' 3. Get Items to revert stock
                    Dim sqlItems As String = "SELECT d.prod_id, d.qty, p.item_name FROM purchase_details d JOIN products p ON d.prod_id = p.prod_id WHERE d.purchase_id=" & pid
                    Dim cmdItems As New MySqlCommand(sqlItems, dbConn, tran)
                    Dim rdr As MySqlDataReader = cmdItems.ExecuteReader()

                    ' Rows are copied into a list first, because the reader must be closed before
                    ' the UPDATE commands can run on the same connection.
                    Dim itemsToRevert As New List(Of KeyValuePair(Of Integer, Decimal))
                    While rdr.Read()
                        Dim itemName As String = rdr("item_name").ToString()
                        ' Lines whose product is named General Items are skipped and their stock
                        ' is never changed. Every other product's quantity is queued for reversal.
                        If itemName <> "General Items" Then
                            itemsToRevert.Add(New KeyValuePair(Of Integer, Decimal)(Convert.ToInt32(rdr("prod_id")), Convert.ToDecimal(rdr("qty"))))
                        End If
                    End While
                    rdr.Close()

                    ' 4. Revert Inventory Qty
                    For Each item In itemsToRevert
                        ' The purchased quantity is removed from stock. A line of 5 against a
                        ' stock_qty of 20 leaves 15.
                        Dim sqlStock As String = "UPDATE products SET stock_qty = stock_qty - @qty WHERE prod_id = @pid"
                        Dim cmdStock As New MySqlCommand(sqlStock, dbConn, tran)
                        cmdStock.Parameters.AddWithValue("@qty", item.Value)
                        cmdStock.Parameters.AddWithValue("@pid", item.Key)
                        cmdStock.ExecuteNonQuery()
                    Next

                    ' 5. Delete Header & Detail rows explicitly (COMPLETE DELETION)
                    Dim cmd As New MySqlCommand("DELETE FROM purchase_details WHERE purchase_id=" & pid, dbConn, tran)
                    cmd.ExecuteNonQuery()

                    Dim cmdDelHead As New MySqlCommand("DELETE FROM purchase_header WHERE purchase_id=" & pid, dbConn, tran)
                    cmdDelHead.ExecuteNonQuery()

                    ' The commit happens only after every step has succeeded. The success message
                    ' and the reload come after it, so they never report uncommitted work.
                    tran.Commit()
                    MsgBox("Purchase Voided Successfully!" & vbNewLine & "Data has been completely removed from VAT reports.", MsgBoxStyle.Information)

                    ' LoadData opens and closes the connection itself, and the outer Finally block
                    ' then calls DisconnectDB again.
                    LoadData()
                Catch ex As Exception
                    ' Rollback undoes any balance, ledger, stock or delete changes already made in
                    ' this transaction, and the grid is not reloaded.
                    tran.Rollback()
                    MsgBox("Error voiding transaction: " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception
            ' This outer handler catches failures outside the inner Try, such as an error from
            ' ConnectDB or BeginTransaction.
            MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

End Class
