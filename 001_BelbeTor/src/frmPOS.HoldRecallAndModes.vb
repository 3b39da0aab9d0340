Imports MySql.Data.MySqlClient

Partial Public Class frmPOS
    Inherits System.Windows.Forms.Form

    ' ===========================================================
    ' 📂 HOLD, RECALL, UNIT, REMARK, EDIT
    ' ===========================================================

    ' ===========================================================
    ' 1. HOLD BILL LOGIC (WITH PRODUCT ID)
    ' ===========================================================
    Private Sub btnHold_Click(sender As Object, e As EventArgs)
        ' An empty cart creates no hold at all.
        If gridCart.Rows.Count = 0 Then
            Alert("Cart is empty!", "") : Return
        End If
        ' InputBox returns an empty string on Cancel and on a blank entry. Both end the hold
        ' before anything is written.
        Dim note As String = InputBox("Enter a Name/Reference for this Hold:", "Hold Bill", "Customer")
        If note = "" Then Exit Sub

        Dim tx As MySqlTransaction = Nothing

        ' If ConnectDB fails, the method does nothing and shows no message.
        Try
            If ConnectDB() Then
                ' The header and every detail row share one transaction. A hold is therefore saved
                ' whole or not at all.
                tx = dbConn.BeginTransaction()

                ' 1. Insert Header
                Dim qHead As String = "INSERT INTO sales_hold_header (hold_date, cust_id, cust_name, total_amount, note) VALUES (NOW(), @cid, @cname, @tot, @note)"
                Dim cmdHead As New MySqlCommand(qHead, dbConn, tx)
                cmdHead.Parameters.AddWithValue("@cid", cmbCustomer.SelectedValue)
                cmdHead.Parameters.AddWithValue("@cname", cmbCustomer.Text)
                ' Decimal.Parse throws if the label holds anything besides a number after the
                ' prefix is removed. The catch below then rolls back.
                cmdHead.Parameters.AddWithValue("@tot", Decimal.Parse(lblGrandTotal.Text.Replace("AED ", "")))
                cmdHead.Parameters.AddWithValue("@note", note)
                cmdHead.ExecuteNonQuery()

                Dim holdID As Integer = cmdHead.LastInsertedId

                ' 2. Insert Details
                For Each row As DataGridViewRow In gridCart.Rows
                    ' The multiplier defaults to 1 when the column is missing or the cell is null.
                    ' A stored 0 is also turned into 1.
                    Dim safeMult As Decimal = 1
                    If gridCart.Columns.Contains("colMultiplier") AndAlso Not IsDBNull(row.Cells("colMultiplier").Value) Then
                        safeMult = GetSafeDec(row.Cells("colMultiplier").Value)
                        ' If 0, force 1 (Double check)
                        If safeMult = 0 Then safeMult = 1
                    End If

                    ' A missing Arabic name is stored as an empty string, not NULL.
                    Dim safeArabic As String = ""
                    If gridCart.Columns.Contains("colArabicName") AndAlso Not IsDBNull(row.Cells("colArabicName").Value) Then
                        safeArabic = row.Cells("colArabicName").Value.ToString()
                    End If

                    Dim qDet As String = "INSERT INTO sales_hold_details (hold_id, prod_id, item_name, arabic_name, unit, price, qty, total, multiplier) VALUES (@hid, @pid, @name, @aname, @unit, @price, @qty, @tot, @m)"
                    Dim cmdDet As New MySqlCommand(qDet, dbConn, tx)
                    cmdDet.Parameters.AddWithValue("@hid", holdID)
                    ' Cells are read by column name here, so this loop does not depend on column
                    ' order.
                    cmdDet.Parameters.AddWithValue("@pid", row.Cells("colID").Value)
                    cmdDet.Parameters.AddWithValue("@name", row.Cells("colName").Value)
                    cmdDet.Parameters.AddWithValue("@aname", safeArabic)
                    cmdDet.Parameters.AddWithValue("@unit", row.Cells("colUnit").Value)
                    cmdDet.Parameters.AddWithValue("@price", row.Cells("colPrice").Value)
                    cmdDet.Parameters.AddWithValue("@qty", row.Cells("colQty").Value)
                    cmdDet.Parameters.AddWithValue("@tot", row.Cells("colTotal").Value)
                    cmdDet.Parameters.AddWithValue("@m", safeMult)
                    cmdDet.ExecuteNonQuery()
                Next

                ' Commit happens only after every detail row is inserted. Any failure first leaves
                ' no partial hold.
                tx.Commit()
                Alert("Bill Held Successfully! Screen ready for next customer.", "")

                ' --- SMART RESET ---
                btnClear.PerformClick()
                txtBarcode.Focus()
            End If
        Catch ex As Exception
            ' tx is still Nothing when the failure happens before BeginTransaction, so there is
            ' nothing to roll back.
            If tx IsNot Nothing Then tx.Rollback()
            Alert("Error Holding Bill: " & ex.Message, "")
        Finally
            ' The connection is closed on every path, including a failed ConnectDB.
            DisconnectDB()
        End Try
    End Sub

    ' ===========================================================
    ' 2. RECALL BILL LOGIC (WITH PRODUCT ID)
    ' ===========================================================
    Private Sub btnRecall_Click(sender As Object, e As EventArgs) Handles btnRecall.Click
        ' Recalling would replace the grid of an invoice that is open for editing, so recall is
        ' refused while one is loaded.
        If CurrentEditingInvoiceID > 0 Then
            Alert("Please finish editing the current bill first.", "")
            Return
        End If

        ' A cart with rows is discarded only after confirmation. It is cleared the same way the
        ' delete and quick pay paths clear it.
        If gridCart.Rows.Count > 0 Then
            If Not Confirm("Current screen is not empty! Clear it first?", "") Then Return

            ' Reset logic
            ResetInputs()
            gridCart.Rows.Clear()
            CalculateTotals()
        End If

        Dim f As New frmHoldList()
        ' A hold is loaded only when the list form closes with OK.
        If f.ShowDialog() = DialogResult.OK Then
            LoadHeldBillToPOS(f.SelectedHoldID)
        End If

        txtBarcode.Focus()
        txtBarcode.SelectAll()
    End Sub

    ''' <summary>
    ''' Reads the hold header, selects its customer, and fills the grid from the detail rows. It
    ''' then deletes the header, so a held bill can be recalled once. The header read closes its
    ''' connection first, because GetCustomerBalance disconnects and reconnects on its own. If no
    ''' header matches, custID stays 0, and GetCustomerBalance then returns without changes.
    ''' </summary>
    Public Sub LoadHeldBillToPOS(holdID As Integer)
        Dim custID As Integer = 0
        Dim holdNote As String = ""

        Try
            If ConnectDB() Then
                ' 1. Get Header
                Dim cmdH As New MySqlCommand("SELECT * FROM sales_hold_header WHERE hold_id=@hid", dbConn)
                cmdH.Parameters.AddWithValue("@hid", holdID)
                Dim r As MySqlDataReader = cmdH.ExecuteReader()
                If r.Read Then
                    ' A NULL cust_id fails this conversion. The exception goes to the catch below,
                    ' and the hold stays in place.
                    custID = r("cust_id")
                    holdNote = r("note").ToString()
                End If
                r.Close()
                DisconnectDB()
            End If

            ' Set Customer
            cmbCustomer.SelectedValue = custID
            GetCustomerBalance(Nothing, Nothing)

            If ConnectDB() Then
                ' --- LEFT JOIN USE KIYA TAA KE BARCODE MIL JAYE ---
                Dim qItems As String = "SELECT d.*, p.barcode FROM sales_hold_details d LEFT JOIN products p ON d.prod_id = p.prod_id WHERE d.hold_id=@hid"
                Dim cmdI As New MySqlCommand(qItems, dbConn)
                cmdI.Parameters.AddWithValue("@hid", holdID)

                Dim r2 As MySqlDataReader = cmdI.ExecuteReader()

                ' The grid is cleared only once the reader is open. The cart then holds exactly
                ' the held rows.
                gridCart.Rows.Clear()
                Do While r2.Read()
                    ' Get Barcode Safe Way
                    Dim barVal As String = ""
                    If Not IsDBNull(r2("barcode")) Then barVal = r2("barcode").ToString()

                    ' --- SAHI MULTIPLIER NIKALO (VIP CODE) ---
                    Dim recMult As Decimal = 1
                    If Not IsDBNull(r2("multiplier")) Then
                        recMult = Convert.ToDecimal(r2("multiplier"))
                    End If

                    ' --- 1. ARABIC NAME NIKALO ---
                    Dim arabNm As String = ""
                    If Not IsDBNull(r2("arabic_name")) Then arabNm = r2("arabic_name").ToString()

                    ' --- 2. GRID MEIN DALO (FIXED POSITIONS & NAMES) ---
                    ' Index: 0=SNo, 1=ID, 2=Barcode, 3=Name, 4=ArabicName, 5=Unit, 6=Price, 7=Qty, 8=Total, 9=Multiplier
                    gridCart.Rows.Add("0", r2("prod_id"), barVal, r2("item_name"), arabNm, r2("unit"), r2("price"), r2("qty"), r2("total"), recMult)
                Loop
                r2.Close()

                ' 3. Delete Hold Record
                Dim cmdDel As New MySqlCommand("DELETE FROM sales_hold_header WHERE hold_id=@hid", dbConn)
                cmdDel.Parameters.AddWithValue("@hid", holdID)
                cmdDel.ExecuteNonQuery()

                ' Totals and serial numbers are rebuilt from the rows just loaded.
                UpdateSerialNumbers()
                CalculateTotals()
                LogActivity("RECALL_BILL", "Recalled Held Bill: " & holdNote & " (ID: " & holdID & ")")
                Alert("Recalled: " & holdNote, "")
            End If

            txtBarcode.Focus()

        Catch ex As Exception
            Alert("Error loading bill: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ' ===========================================================
    ' 4. DELETE BUTTON (SECURED)
    ' ===========================================================
    Private Sub DeleteInvoice_Click(sender As Object, e As EventArgs)
        ' 🔒 SECURITY CHECK: BOOLEAN FLAG (OR ADMIN) 🔒
        If CurrentUserRole <> "ADMIN" AndAlso Not CanDeleteTransactions Then
            Alert("Access Denied: You do not have permission to delete transactions.", "")
            txtBarcode.Focus() : Return
        End If

        ' A zero id means a new, unsaved bill, so there is no invoice to delete. The permission
        ' check above runs before this test.
        If CurrentEditingInvoiceID = 0 Then Return
        Dim reason = InputBox("Enter reason for deletion:", "Delete Invoice", "Mistake Entry")
        If reason = "" Then Exit Sub

        ' Stock, balance, ledger, header and details change inside one transaction. A failure at
        ' any step rolls all of them back.
        If Confirm("Are you sure? This will return stock and reverse customer balance.", "") = False Then Return

        Dim tx As MySqlTransaction = Nothing

        Try
            If ConnectDB() Then
                tx = dbConn.BeginTransaction()

                ' 1. Return Stock
                Dim cmd = New MySqlCommand("SELECT d.prod_id, d.qty * COALESCE(pk.qty_multiplier, 1) AS qty FROM sales_details d LEFT JOIN product_packaging pk ON d.prod_id = pk.prod_id AND d.unit_name = pk.pack_name WHERE d.invoice_id=@id", dbConn, tx)
                cmd.Parameters.AddWithValue("@id", CurrentEditingInvoiceID)
                ' MySQL cannot run another command on a connection while a reader is open. Product
                ' ids and quantities are buffered and the reader is closed first.
                Dim r As MySqlDataReader = cmd.ExecuteReader()
                Dim updates As New List(Of Object())
                While r.Read() : updates.Add(New Object() {r("qty"), r("prod_id")}) : End While
                r.Close()
                ' Each sold quantity is added back to stock. For example, rows (product 5, qty 2)
                ' and (product 9, qty 1.5) raise those stocks by 2 and 1.5. A product that appears
                ' twice is returned twice.
                For Each u In updates
                    Dim cmdU As New MySqlCommand("UPDATE products SET stock_qty = stock_qty + @qty WHERE prod_id=@pid", dbConn, tx)
                    cmdU.Parameters.AddWithValue("@qty", u(0))
                    cmdU.Parameters.AddWithValue("@pid", u(1))
                    cmdU.ExecuteNonQuery()
                    ' The same pieces go back into the purchase batches that were drawn down.
                    RestoreBatchStock(CInt(u(1)), Convert.ToDecimal(u(0)), tx)
                Next

                ' 2. Adjust Balance
                Dim billTotal As Decimal = Convert.ToDecimal(lblGrandTotal.Text.Replace("AED ", ""))

                ' Only the credit part the save posted (total less the bill's upfront cash and card
                ' payments) is reversed on the customer's account. Fully paid cash and card bills
                ' skip both the balance and the ledger. For example, a balance of 500 with a credit
                ' bill of 120 becomes 380.
                Dim cmdPaid As New MySqlCommand("SELECT COALESCE(SUM(credit), 0) FROM customer_ledger WHERE reference_no LIKE @refPay AND txn_type = 'Payment'", dbConn, tx)
                cmdPaid.Parameters.AddWithValue("@refPay", CurrentInvoiceNoToPrint & "-%")
                billTotal -= Convert.ToDecimal(cmdPaid.ExecuteScalar())
                If billTotal > 0 Then
                    Dim cmdB As New MySqlCommand("UPDATE customers SET current_balance = current_balance - @amt WHERE cust_id=@cid", dbConn, tx)
                    cmdB.Parameters.AddWithValue("@amt", billTotal)
                    cmdB.Parameters.AddWithValue("@cid", cmbCustomer.SelectedValue)
                    cmdB.ExecuteNonQuery()

                    ' Mark Ledger as Deleted
                    Dim cmdLed As New MySqlCommand("UPDATE customer_ledger SET description = CONCAT(description, ' [DELETED]'), debit=0, credit=0 WHERE reference_no = @ref OR reference_no LIKE @refPay", dbConn, tx)
                    cmdLed.Parameters.AddWithValue("@ref", CurrentInvoiceNoToPrint)
                    cmdLed.Parameters.AddWithValue("@refPay", CurrentInvoiceNoToPrint & "-%")
                    cmdLed.ExecuteNonQuery()
                End If

                ' The invoice header stays as a record with zero amounts. Its remarks become
                ' "DELETED: " plus the reason, for example "DELETED: Mistake Entry".
                Dim qArchive As String = "UPDATE sales_header SET total_amount_excl_vat=0, total_vat_amount=0, grand_total=0, remarks = @reason WHERE invoice_id = @id"
                Dim cmdArch As New MySqlCommand(qArchive, dbConn, tx)
                cmdArch.Parameters.AddWithValue("@reason", "DELETED: " & reason)
                cmdArch.Parameters.AddWithValue("@id", CurrentEditingInvoiceID)
                cmdArch.ExecuteNonQuery()

                ' Detail rows are removed only after their quantities have gone back into stock
                ' earlier in this transaction.
                Dim cmdDelDet As New MySqlCommand("DELETE FROM sales_details WHERE invoice_id=@id", dbConn, tx)
                cmdDelDet.Parameters.AddWithValue("@id", CurrentEditingInvoiceID)
                cmdDelDet.ExecuteNonQuery()

                tx.Commit()
                Alert("Invoice Deleted Successfully.", "")
                LogActivity("SALE_DELETE", "Deleted Invoice: " & CurrentInvoiceNoToPrint & " | Reason: " & reason)

                InvalidateCache()

                ' Close Buttons Roko
                ResetInputs()
                gridCart.Rows.Clear()
                CalculateTotals()

                ' Reset Customer
                If cmbCustomer.Items.Count > 0 Then cmbCustomer.SelectedIndex = 0
                lblCustBalance.Text = "Bal: 0.00"

                ' Reset Mode to Default
                SelectedPayMode = "CASH"
                UpdateModeVisuals()

                ' Force UI Reset
                If btnDeleteBill IsNot Nothing Then btnDeleteBill.Visible = False
                ' Setting the id to zero puts the screen back in new-bill mode, and the save
                ' button regains its quick-save caption and colour.
                CurrentEditingInvoiceID = 0
                btnSave.Text = "✅ QUICK SAVE (Space)"
                btnSave.BackColor = Color.SeaGreen

                ' Update Dashboard Stats Immediately
                If Application.OpenForms.OfType(Of frmMainDashboard).Any() Then
                    frmMainDashboard.LoadDashboardStats(Nothing, Nothing)
                End If

                txtBarcode.Focus()
                txtBarcode.SelectAll()
            End If
        Catch ex As Exception
            ' tx is Nothing when the failure happens before BeginTransaction.
            If tx IsNot Nothing Then tx.Rollback()
            Alert("Error: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Takes a payment against a customer's account. It needs a selected customer with an id above
    ''' 1, so walking customers (ids 0 and 1) and an empty selection are refused. A non-empty cart
    ''' is discarded first, after confirmation. No stock changes here.
    ''' </summary>
    Private Sub btnQuickPay_Click(sender As Object, e As EventArgs)
        ' --- SCREEN CLEAR CHECK FIRST ---
        If gridCart.Rows.Count > 0 Then
            If Not Confirm("Current screen is not empty! Clear it first?", "") Then Return
            ResetInputs()
            gridCart.Rows.Clear()
            CalculateTotals()
        End If
        ' -------------------------------------------
        ' CustID index 0 hai (In-active/Walking), Index 1 hai Walking.
        ' Hum check karenge ke user ne koi asli customer select kiya ho.
        If cmbCustomer.SelectedIndex = -1 OrElse Convert.ToInt32(cmbCustomer.SelectedValue) <= 1 Then
            Alert("Please select a valid Customer first.", "")
            txtBarcode.Focus()
            Return
        End If

        ' 1. Payment Form Kholo
        Dim f As New frmCustomerPayment()
        ' Form kholne se pehle customer ID pass karo
        f.PreSelectedCustID = Convert.ToInt32(cmbCustomer.SelectedValue)

        ' The balance label and the default mode are reloaded only when the payment form reports
        ' OK.
        If f.ShowDialog() = DialogResult.OK Then
            ' 2. Agar Payment save ho gayi, to POS mein Customer Balance refresh karo
            GetCustomerBalance(Nothing, Nothing)

            ' (Stock update karne ka koi zaroorat nahi kyunke Quick Pay sirf paise legi)
        End If

        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' The clicked button's caption becomes the pay mode. Captions must therefore read exactly
    ''' CASH, CARD or CREDIT to match UpdateModeVisuals. CREDIT is refused for customer ids of 1 or
    ''' less, and the mode then stays unchanged.
    ''' </summary>
    Private Sub Mode_Click(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)

        ' 1. SAFETY CHECK: CREDIT Mode (Agar customer registered nahi hai)
        If btn.Text = "CREDIT" AndAlso Convert.ToInt32(cmbCustomer.SelectedValue) <= 1 Then
            Alert("Credit is not allowed for Walking Customers. Please select a registered Customer.", "")

            ' Focus wapis barcode par bhej do
            txtBarcode.Focus()

            ' Function ko yahin rok do (Mode select nahi hoga)
            Return
        End If

        ' Agar check pass ho gaya, to Mode Select karo
        SelectedPayMode = btn.Text
        UpdateModeVisuals()
        txtBarcode.Focus()
    End Sub
    ''' <summary>
    ''' Resets all three mode buttons, then highlights the one matching SelectedPayMode. Other
    ''' charges are allowed only in CASH or CARD mode with a zero balance. For example, "Bal: AED
    ''' 250.00" parses to 250 and hides the button. "Bal: 0.00" shows it. "Bal: Error" fails to
    ''' parse, counts as 0, and shows it unless the mode is CREDIT.
    ''' </summary>
    Public Sub UpdateModeVisuals()
        ' Sabko Normal (Light Gray) karo
        btnModeCash.BackColor = Color.WhiteSmoke : btnModeCash.ForeColor = Color.Black
        btnModeCard.BackColor = Color.WhiteSmoke : btnModeCard.ForeColor = Color.Black
        btnModeCredit.BackColor = Color.WhiteSmoke : btnModeCredit.ForeColor = Color.Black

        Select Case SelectedPayMode
            Case "CASH"
                btnModeCash.BackColor = Color.SeaGreen : btnModeCash.ForeColor = Color.White
            Case "CARD"
                btnModeCard.BackColor = Color.DodgerBlue : btnModeCard.ForeColor = Color.White
            Case "CREDIT"
                btnModeCredit.BackColor = Color.DarkOrange : btnModeCredit.ForeColor = Color.White
        End Select

        ' --- HIDE OTHER CHARGES BASED ON CONDITION ---
        ' Condition 1: CREDIT mode
        ' Condition 2: Customer ka Advance Balance zero na ho

        If btnOtherCharges IsNot Nothing AndAlso lblCustBalance IsNot Nothing Then

            ' Abhi Advance Balance nikalo label se
            Dim advanceBal As Decimal = 0
            Decimal.TryParse(lblCustBalance.Text.Replace("Bal:", "").Replace("AED", "").Trim(), advanceBal)

            ' Agar CREDIT mode HAI ya ADVANCE BALANCE HAI (not 0), to hide kar do
            If SelectedPayMode = "CREDIT" OrElse advanceBal <> 0 Then
                btnOtherCharges.Visible = False

                ' Agar pehle charge lag chuka hai to reset kar do taaki total mein na jude
                If currentOtherCharges <> 0 Then
                    currentOtherCharges = 0
                    CalculateTotals() ' Grid ko dubara calculate karo bina charges ke
                End If
            Else
                ' Warna (Cash/Card + Advance Balance = 0) show kar do
                btnOtherCharges.Visible = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Column order here fixes the positional indices that recall relies on in Rows.Add. Must run
    ''' before any row is added.
    ''' </summary>
    Public Sub SetupGridColumns()
        ' --- 1. COLUMN ADDS ---
        gridCart.Columns.Add("colSNo", "S.No")
        gridCart.Columns.Add("colID", "ID")
        ' Hidden columns still hold values. Hold reads ID, Arabic Name and Multiplier from them.
        gridCart.Columns("colID").Visible = False
        gridCart.Columns.Add("colCode", "Code")
        gridCart.Columns.Add("colName", "Item Name")
        gridCart.Columns.Add("colArabicName", "Arabic Name")
        gridCart.Columns("colArabicName").Visible = False ' Screen se hide
        gridCart.Columns.Add("colUnit", "Unit")
        gridCart.Columns.Add("colPrice", "Price")
        gridCart.Columns.Add("colQty", "Qty")
        gridCart.Columns.Add("colTotal", "Total")
        gridCart.Columns.Add("colMultiplier", "Multiplier")
        gridCart.Columns("colMultiplier").Visible = False

        ' --- 3. EDIT PERMISSIONS ---
        gridCart.ReadOnly = False
        gridCart.Columns("colSNo").ReadOnly = True
        gridCart.Columns("colCode").ReadOnly = True
        gridCart.Columns("colName").ReadOnly = True
        gridCart.Columns("colUnit").ReadOnly = True
        gridCart.Columns("colTotal").ReadOnly = True
        gridCart.Columns("colQty").ReadOnly = False
        gridCart.Columns("colPrice").ReadOnly = False

        ' --- 4. COLORS ---
        ' Editable columns ka background pehchan ne ke liye
        gridCart.Columns("colQty").DefaultCellStyle.BackColor = Color.LightYellow
        gridCart.Columns("colPrice").DefaultCellStyle.BackColor = Color.LightYellow

        ' --- 5. COLUMN WIDTHS ---
        gridCart.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        gridCart.Columns("colSNo").Width = 40
        gridCart.Columns("colCode").Width = 140
        gridCart.Columns("colUnit").Width = 80
        gridCart.Columns("colPrice").Width = 110
        gridCart.Columns("colQty").Width = 80
        gridCart.Columns("colTotal").Width = 120

        ' --- The Name column fills the spare width ---
        gridCart.Columns("colName").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        ' --- ALIGNMENTS ---
        ' SNo, Unit, Qty -> CENTER
        gridCart.Columns("colSNo").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridCart.Columns("colSNo").DefaultCellStyle.Font = New Font("Segoe UI", 9)

        gridCart.Columns("colUnit").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridCart.Columns("colQty").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Price & Total -> RIGHT ALIGNED
        gridCart.Columns("colPrice").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        gridCart.Columns("colTotal").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    End Sub
    ''' <summary>
    ''' The customer list is reloaded before selecting, so a customer added from the lookup is in
    ''' the combo.
    ''' </summary>
    Private Sub btnCustSearch_Click(sender As Object, e As EventArgs)
        Dim f As New frmCustomerLookup()

        If f.ShowDialog() = DialogResult.OK Then
            LoadCustomers() ' List Refresh
            cmbCustomer.SelectedValue = f.SelectedCustID
            GetCustomerBalance(Nothing, Nothing)
        End If
        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' Sends a one-page print job that draws only a white blank string, so nothing visible prints.
    ''' With no UserPrinter set, the system default printer is used. Focus returns to the barcode
    ''' box even after an error.
    ''' </summary>
    Private Sub btncashdrawer_Click(sender As Object, e As EventArgs)
        Try
            Dim pd As New Printing.PrintDocument()

            ' --- 2 LINES ADD KI HAIN ---
            If UserPrinter <> "" Then
                pd.PrinterSettings.PrinterName = UserPrinter
            End If
            ' ---------------------------

            AddHandler pd.PrintPage, Sub(s, ev)
                                         ev.Graphics.DrawString(" ", New Font("Arial", 8), Brushes.White, 0, 0)
                                         ev.HasMorePages = False
                                     End Sub
            pd.Print()
        Catch ex As Exception
            Alert("Error opening cash drawer: " & ex.Message, "")
        Finally
            txtBarcode.Focus()
        End Try
    End Sub
    ''' <summary>
    ''' Opens quick purchase as a modal dialog, then returns focus to barcode entry.
    ''' </summary>
    Private Sub btnQuickPurch_Click(sender As Object, e As EventArgs)
        Dim f As New frmQuickPurchase
        f.ShowDialog()
        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' Reads the customer's balance and default payment, then sets the pay mode from it,
    ''' overwriting any mode picked before. Called directly with Nothing arguments as well as from
    ''' events. Id 0 returns without touching the label or mode. Any open connection is closed
    ''' before reconnecting. On error the label shows "Bal: Error" and the mode stays unchanged.
    ''' </summary>
    Public Sub GetCustomerBalance(sender As Object, e As EventArgs)
        Try
            Dim custID As Integer = Convert.ToInt32(cmbCustomer.SelectedValue)

            ' Agar selection empty hai to wapis nikal jao
            If custID = 0 Then Exit Sub
            DisconnectDB()
            ' --- DATABASE CONNECT (Read Only) ---
            If ConnectDB() Then
                Dim q As String = "SELECT current_balance, default_payment FROM customers WHERE cust_id=@cid"
                Dim cmd As New MySqlCommand(q, dbConn)
                cmd.Parameters.AddWithValue("@cid", custID)
                Dim r As MySqlDataReader = cmd.ExecuteReader()

                If r.Read Then
                    ' A NULL balance throws here and ends in the "Bal: Error" path.
                    Dim bal As Decimal = r.GetDecimal("current_balance")
                    lblCustBalance.Text = "Bal: AED " & bal.ToString("N2")

                    ' --- AUTO SET DEFAULT PAYMENT ---
                    SelectedPayMode = "CASH" ' Reset default fallback to CASH if not set
                    If Not IsDBNull(r("default_payment")) Then
                        ' Matching is by substring, and CARD is tested first. "Credit Card" gives
                        ' CARD, "credit" gives CREDIT, and anything else or NULL gives CASH.
                        Dim pMode As String = r("default_payment").ToString().ToUpper().Trim()
                        If pMode.Contains("CARD") Then
                            SelectedPayMode = "CARD"
                        ElseIf pMode.Contains("CREDIT") Then
                            SelectedPayMode = "CREDIT"
                        Else
                            SelectedPayMode = "CASH"
                        End If
                    End If

                    ' Buttons ka rang-o-roop update kar do
                    UpdateModeVisuals()
                    ' ----------------------------------------------------
                Else
                    ' An id with no customer row shows a zero balance and falls back to CASH.
                    lblCustBalance.Text = "Bal: 0.00"
                    SelectedPayMode = "CASH"
                    UpdateModeVisuals()
                End If
                r.Close()
            End If

        Catch ex As Exception
            ' Error hide kar do ya Label par show karo
            lblCustBalance.Text = "Bal: Error"
        Finally
            DisconnectDB()
        End Try
        txtBarcode.Focus()

    End Sub

    Private Sub txtBarcode_KeyDown(sender As Object, e As KeyEventArgs) Handles txtBarcode.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key stops Enter from reaching the text box as input.
            e.SuppressKeyPress = True
            Dim input As String = txtBarcode.Text.Trim()

            ' Every non-digit is removed, and the box is rewritten when anything was dropped. For
            ' example, "AB-123" becomes "123", and letters alone become empty.
            Dim numbersOnly As String = System.Text.RegularExpressions.Regex.Replace(input, "[^0-9]", "")
            If numbersOnly <> input Then
                txtBarcode.Text = numbersOnly
            End If

            ' An empty entry opens product lookup. A product is added only when the lookup returns
            ' an id above 0.
            If numbersOnly = "" Then
                Dim res = ShowProductLookup(Me, "")
                If res.Item1 > 0 Then ProcessProductByID(res.Item1, res.Item2)
            ElseIf (numbersOnly.Length = 13 Or numbersOnly.Length = 14) AndAlso (numbersOnly.StartsWith("20") Or numbersOnly.StartsWith("99")) Then
                HandleScaleBarcode(numbersOnly)
            Else
                LoadItemData(0, numbersOnly, True, "")
            End If
        End If

        If e.KeyCode = Keys.F1 Then txtBarcode.Focus() : txtBarcode.SelectAll()
    End Sub

    ''' <summary>
    ''' Clears the barcode, remark and other charges, and restores the two buttons' colours. It
    ''' leaves the grid alone, so callers clear rows and call CalculateTotals themselves. The
    ''' dashboard is refreshed if it is open.
    ''' </summary>
    Public Sub ResetInputs()
        txtBarcode.Clear()
        cmbCustomer.Enabled = True
        CurrentBillRemark = ""
        currentOtherCharges = 0
        If btnOtherCharges IsNot Nothing Then btnOtherCharges.BackColor = Color.DarkSlateBlue
        If btnAddRemark IsNot Nothing Then btnAddRemark.BackColor = Color.DarkOrchid
        If Application.OpenForms.OfType(Of frmMainDashboard).Any() Then frmMainDashboard.LoadDashboardStats(Nothing, Nothing)
        txtBarcode.Focus()
    End Sub
End Class
