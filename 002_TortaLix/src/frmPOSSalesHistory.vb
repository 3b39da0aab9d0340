''' <summary>
''' Runs a sales-history screen: it builds its controls in code, then fills a grid and a running
''' total from sales_header, filtered by date range and by a text search. Three actions work on the
''' selected grid row through its hidden invoice_id and its "Invoice No" cell. Printing fills the
''' shared Print* globals from the database and briefly switches the shared printer settings to A4
''' and the chosen printer. Voiding runs inside one transaction and then reloads the grid. Every
''' database method opens a connection with ConnectDB and closes it with DisconnectDB in Finally, so
''' no method keeps a connection open between calls.
''' </summary>
Public Class frmPOSSalesHistory

    ''' <summary>
    ''' The layout must be built before LoadData runs, because LoadData writes to the grid, pickers,
    ''' search box and label created there.
    ''' </summary>
    Private Sub frmPOSSalesHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetupLayout()
        ApplyTheme(Me)
        LoadData()
    End Sub

    Private Sub SetupLayout()
        Me.Text = "Sales History Management"
        Me.Size = New Size(1100, 700)
        Me.BackColor = Color.WhiteSmoke
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 140, .BackColor = Color.White}
        Me.Controls.Add(pnlTop)

        Dim lblTitle As New Label With {.Text = "SALES HISTORY", .Font = New Font("Segoe UI", 18, FontStyle.Bold), .ForeColor = Color.FromArgb(40, 44, 52), .AutoSize = True, .Location = New Point(20, 20)}
        pnlTop.Controls.Add(lblTitle)

        txtSearch = New TextBox With {.Location = New Point(250, 20), .Width = 200, .Font = New Font("Segoe UI", 12)}
        SetPlaceholder(txtSearch, "🔍 Search Invoice/Customer...")
        ' LoadData takes optional sender and e, so it can be wired straight to events and also
        ' called with no arguments. Each keystroke in the search box re-runs the query.
        AddHandler txtSearch.TextChanged, AddressOf LoadData
        pnlTop.Controls.Add(txtSearch)

        Dim btnPrint As New Button With {.Text = "🖨️ PRINT A4", .Location = New Point(470, 15), .Size = New Size(90, 45), .Font = New Font("Segoe UI", 10, FontStyle.Bold), .BackColor = Color.Teal, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        AddHandler btnPrint.Click, AddressOf PrintA4Receipt
        pnlTop.Controls.Add(btnPrint)

        btnDelete = New Button With {.Text = "❌ VOID SALE", .Location = New Point(570, 15), .Size = New Size(100, 45), .Font = New Font("Segoe UI", 10, FontStyle.Bold), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        AddHandler btnDelete.Click, AddressOf DeleteSale
        pnlTop.Controls.Add(btnDelete)

        btnRefresh = New Button With {.Text = "🔄 REFRESH", .Location = New Point(680, 15), .Size = New Size(90, 45), .Font = New Font("Segoe UI", 10, FontStyle.Bold), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        AddHandler btnRefresh.Click, AddressOf LoadData
        pnlTop.Controls.Add(btnRefresh)

        Dim lblD1 As New Label With {.Text = "From:", .Location = New Point(20, 80), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lblD1)
        ' The default range covers the last 30 days up to today. The value is set before the
        ' handler is attached, so setup does not fire an extra reload.
        dtpFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(80, 80), .Width = 140, .Value = DateTime.Now.AddDays(-30)}
        AddHandler dtpFrom.ValueChanged, AddressOf LoadData
        pnlTop.Controls.Add(dtpFrom)

        Dim lblD2 As New Label With {.Text = "To:", .Location = New Point(250, 80), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lblD2)
        dtpTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(300, 80), .Width = 140, .Value = DateTime.Now}
        AddHandler dtpTo.ValueChanged, AddressOf LoadData
        pnlTop.Controls.Add(dtpTo)

        lblTotalSales = New Label With {.Text = "Total Sales: AED 0.00", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 100, 0), .Location = New Point(460, 75), .AutoSize = True}
        pnlTop.Controls.Add(lblTotalSales)

        gridHistory = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        gridHistory.EnableHeadersVisualStyles = False
        gridHistory.ColumnHeadersHeight = 50
        gridHistory.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridHistory.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridHistory.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        gridHistory.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridHistory.RowTemplate.Height = 45
        gridHistory.DefaultCellStyle.Font = New Font("Segoe UI", 12)
        gridHistory.DefaultCellStyle.SelectionBackColor = Color.FromArgb(200, 230, 255)
        gridHistory.DefaultCellStyle.SelectionForeColor = Color.Black
        gridHistory.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridHistory.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        gridHistory.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        gridHistory.GridColor = Color.LightGray
        Me.Controls.Add(gridHistory)
        ' With docking, the control nearest the front is laid out last. Bringing the Fill grid to
        ' the front makes it take only the space below the Top panel instead of sliding under it.
        gridHistory.BringToFront()
    End Sub

    Private Sub LoadData(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                ' DATE() compares whole days, so every sale on both end dates is included. The
                ' aliases 'Invoice No' and invoice_id are read back by name in PrintA4Receipt and
                ' DeleteSale. Rows whose remarks are 'VAT_HIDDEN', which is what option 2 of a
                ' void writes, are left out of both the grid and the total.
                Dim sql As String = "SELECT h.invoice_id, IFNULL(h.invoice_no, 'N/A') as 'Invoice No', IFNULL(c.name, 'Walking Customer') as 'Customer', DATE_FORMAT(h.invoice_date, '%d-%m-%Y %H:%i') as 'Date', h.grand_total, h.payment_type as 'Mode' FROM sales_header h LEFT JOIN customers c ON h.cust_id = c.cust_id WHERE DATE(h.invoice_date) BETWEEN @d1 AND @d2 AND (IFNULL(h.invoice_no, '') LIKE @s OR IFNULL(c.name, '') LIKE @s) AND IFNULL(h.remarks, '') != 'VAT_HIDDEN' ORDER BY h.invoice_date DESC"
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)
                ' The pickers' time parts are dropped by this format, so only the calendar date
                ' reaches @d1 and @d2.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))
                ' The cleaned search text is wrapped in % on both sides, so it matches anywhere
                ' inside the invoice number or the customer name.
                cmd.Parameters.AddWithValue("@s", "%" & GetCleanInvoiceNo(txtSearch.Text) & "%")

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                gridHistory.DataSource = dt
                ' Column 0 is invoice_id. It is hidden from view, but its cells can still be read
                ' by name.
                gridHistory.Columns(0).Visible = False

                ' N2 shows two decimals with group separators; for example, 1234.5 displays as
                ' 1,234.50.
                If gridHistory.Columns.Contains("grand_total") Then gridHistory.Columns("grand_total").DefaultCellStyle.Format = "N2" : gridHistory.Columns("grand_total").HeaderText = "Amount (AED)"

                ' The total sums only the rows the current filters return. For example, rows of
                ' 100.00 and 250.50 show "Total Sales: AED 350.50". A null grand_total would throw
                ' in Convert.ToDecimal and be reported by the Catch below.
                Dim totalVal As Decimal = 0
                For Each row As DataRow In dt.Rows
                    totalVal += Convert.ToDecimal(row("grand_total"))
                Next
                lblTotalSales.Text = "Total Sales: AED " & totalVal.ToString("N2")
            End If
        Catch ex As Exception
            MsgBox("Error loading sales history: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub PrintA4Receipt(sender As Object, e As EventArgs)
        ' CurrentRow is Nothing when the grid is empty or nothing is selected.
        If gridHistory.CurrentRow Is Nothing Then MsgBox("Please select an invoice to print.", MsgBoxStyle.Exclamation) : Exit Sub

        Dim invID As Integer = Convert.ToInt32(gridHistory.CurrentRow.Cells("invoice_id").Value)
        Dim invNo As String = gridHistory.CurrentRow.Cells("Invoice No").Value.ToString()

        ' --- The printer is chosen in a print dialog ---
        Dim dlgPrint As New PrintDialog()
        If dlgPrint.ShowDialog() = DialogResult.OK Then
            ' The shared settings are saved here so the A4 choice applies only to this one print.
            Dim oldPaper As String = UserPaperType
            Dim oldPrinter As String = UserPrinter

            Try
                UserPaperType = "A4"
                UserPrinter = dlgPrint.PrinterSettings.PrinterName

                ' PreparePrintData throws when the invoice cannot be loaded, so the Catch here
                ' reports it and PrintReceipt is not reached.
                PreparePrintData(invID)
                PrintReceipt()

                MsgBox("Bill sent to " & UserPrinter & " successfully!", MsgBoxStyle.Information)
            Catch ex As Exception
                MsgBox("Print Error: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                ' Finally puts back the user's usual paper type and printer, even when printing
                ' throws.
                UserPaperType = oldPaper
                UserPrinter = oldPrinter
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows a borderless modal chooser and returns 0 for cancel, 1 for the full void or 2 for the
    ''' VAT-only removal. Each button stores its code in the form's Tag and closes the form.
    ''' </summary>
    Private Function GetDeleteAction() As Integer
        Dim frm As New Form With {.Width = 600, .Height = 350, .FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.CenterScreen, .BackColor = Color.FromArgb(40, 44, 52), .TopMost = True}

        Dim lblTitle As New Label With {.Text = "CHOOSE DELETION METHOD", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.White, .Dock = DockStyle.Top, .Height = 80, .TextAlign = ContentAlignment.MiddleCenter}
        frm.Controls.Add(lblTitle)

        Dim btnReturnStock As New Button With {.Text = "1. OFFICIAL VOID" & vbCrLf & "(Refunds Customer Credit)", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .BackColor = Color.IndianRed, .ForeColor = Color.White, .Size = New Size(500, 70), .Location = New Point(50, 90), .FlatStyle = FlatStyle.Flat}
        AddHandler btnReturnStock.Click, Sub()
                                             frm.Tag = 1
                                             frm.Close()
                                         End Sub
        frm.Controls.Add(btnReturnStock)

        Dim btnKeepStock As New Button With {.Text = "2. REMOVE FROM VAT ONLY" & vbCrLf & "(Stock stays deducted, Credit stays active)", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .BackColor = Color.DarkOrange, .ForeColor = Color.White, .Size = New Size(500, 70), .Location = New Point(50, 175), .FlatStyle = FlatStyle.Flat}
        AddHandler btnKeepStock.Click, Sub()
                                           frm.Tag = 2
                                           frm.Close()
                                       End Sub
        frm.Controls.Add(btnKeepStock)

        Dim btnCancel As New Button With {.Text = "CANCEL", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .BackColor = Color.Gray, .ForeColor = Color.White, .Size = New Size(500, 50), .Location = New Point(50, 260), .FlatStyle = FlatStyle.Flat}
        AddHandler btnCancel.Click, Sub()
                                        frm.Tag = 0
                                        frm.Close()
                                    End Sub
        frm.Controls.Add(btnCancel)

        ' Tag starts at 0, so closing the form any other way also reads as cancel.
        frm.Tag = 0
        ' ShowDialog blocks until one of the button handlers closes the form, so Tag is final when
        ' it is read below.
        frm.ShowDialog()
        Return Convert.ToInt32(frm.Tag)
    End Function

    Private Sub DeleteSale(sender As Object, e As EventArgs)
        ' The permission check runs first, so its prompt can appear even when no row is selected.
        If HasPermissionOrPIN("Delete/Void Sale", CanDeleteTransactions) AndAlso gridHistory.CurrentRow IsNot Nothing Then
            Dim deleteAction As Integer = GetDeleteAction()
            If deleteAction = 0 Then Exit Sub

            ' currentStep is updated before each stage, so the error message names the stage that
            ' failed.
            Dim currentStep As String = "1. Reading Grid Data"
            Dim trans As MySql.Data.MySqlClient.MySqlTransaction = Nothing

            Try
                Dim invID As Integer = Convert.ToInt32(gridHistory.CurrentRow.Cells("invoice_id").Value)
                Dim invNo As String = gridHistory.CurrentRow.Cells("Invoice No").Value.ToString()

                If ConnectDB() Then
                    ' Every read and write below goes through this transaction. Either all of them
                    ' commit, or the Catch rolls all of them back.
                    trans = dbConn.BeginTransaction()

                    currentStep = "2. Fetching Header Data"
                    Dim custID As Integer = 0
                    Dim credit As Decimal = 0
                    ' If no header row matches the ID, custID and credit stay 0, so no credit
                    ' reversal happens.
                    Dim cmd1 = New MySql.Data.MySqlClient.MySqlCommand("SELECT cust_id, credit_amt FROM sales_header WHERE invoice_id=" & invID, dbConn, trans)
                    Dim rd1 = cmd1.ExecuteReader()
                    If rd1.Read() Then
                        ' A null cust_id becomes 0, which the credit step treats as "no customer".
                        custID = If(IsDBNull(rd1("cust_id")), 0, Convert.ToInt32(rd1("cust_id")))
                        credit = Convert.ToDecimal(rd1("credit_amt"))
                    End If
                    rd1.Close()

                    If deleteAction = 1 Then
                        currentStep = "4. Reversing Credit & Ledger"
                        ' Only the credit part of a sale to a customer above 1 is reversed, as
                        ' the sale added only that part. For example, a balance of 500 with 120
                        ' on credit drops to 380. Ledger rows with the same
                        ' reference_no keep their text, gain " [VOIDED]" and have their debit and
                        ' credit set to zero.
                        If credit > 0 AndAlso custID > 1 Then
                            Dim cmdRevCred As New MySql.Data.MySqlClient.MySqlCommand("UPDATE customers SET current_balance = current_balance - @amt WHERE cust_id=@cid", dbConn, trans)
                            cmdRevCred.Parameters.AddWithValue("@amt", credit) : cmdRevCred.Parameters.AddWithValue("@cid", custID) : cmdRevCred.ExecuteNonQuery()

                            Dim cmdRevLedger As New MySql.Data.MySqlClient.MySqlCommand("UPDATE customer_ledger SET description = CONCAT(description, ' [VOIDED]'), debit=0, credit=0 WHERE reference_no = @ref", dbConn, trans)
                            cmdRevLedger.Parameters.AddWithValue("@ref", invNo) : cmdRevLedger.ExecuteNonQuery()
                        End If
                    End If

                    currentStep = "5. Removing Records"
                    If deleteAction = 1 Then
                        ' Details are deleted before the header, so no detail row is left pointing
                        ' at a removed invoice.
                        Dim cmdD1 = New MySql.Data.MySqlClient.MySqlCommand("DELETE FROM sales_details WHERE invoice_id=" & invID, dbConn, trans) : cmdD1.ExecuteNonQuery()
                        Dim cmdD2 = New MySql.Data.MySqlClient.MySqlCommand("DELETE FROM sales_header WHERE invoice_id=" & invID, dbConn, trans) : cmdD2.ExecuteNonQuery()
                    Else
                        ' The VAT-only path removes the item lines but keeps the header. For
                        ' example, grand_total 105 with VAT 5 and net 100 becomes VAT 0 and net
                        ' 105. The 'VAT_HIDDEN' remark is what LoadData filters out.
                        Dim cmdClearDet = New MySql.Data.MySqlClient.MySqlCommand("DELETE FROM sales_details WHERE invoice_id=" & invID, dbConn, trans) : cmdClearDet.ExecuteNonQuery()
                        Dim cmdHidden = New MySql.Data.MySqlClient.MySqlCommand("UPDATE sales_header SET total_vat_amount=0, total_amount_excl_vat=grand_total, remarks='VAT_HIDDEN' WHERE invoice_id=" & invID, dbConn, trans) : cmdHidden.ExecuteNonQuery()
                    End If

                    ' The commit comes before the messages and the log entry, so both are produced
                    ' only after the changes are stored.
                    trans.Commit()

                    If deleteAction = 1 Then
                        MsgBox("Official Void Successful!" & vbCrLf & "Credit refunded, and removed from Z-Report.", MsgBoxStyle.Information)
                        LogActivity("SALE_VOID", "OFFICIAL Void Inv: " & invNo & " | User: " & CurrentUserName)
                    Else
                        MsgBox("VAT Deletion Successful!" & vbCrLf & "*VAT reports. Z-Report and Cash Drawer remain perfectly balanced.", MsgBoxStyle.Information)
                        LogActivity("SALE_VOID", "VAT HIDE Inv: " & invNo & " | User: " & CurrentUserName)
                    End If

                    ' LoadData connects and disconnects by itself, so the grid and total reflect
                    ' the committed changes.
                    LoadData()
                End If
            Catch ex As Exception
                ' trans is Nothing when the failure happened before BeginTransaction, so there is
                ' nothing to roll back.
                If trans IsNot Nothing Then trans.Rollback()
                MsgBox("Crash at: " & currentStep & vbCrLf & vbCrLf & "Database Error: " & ex.Message, MsgBoxStyle.Critical, "Debug Info")
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub
End Class
