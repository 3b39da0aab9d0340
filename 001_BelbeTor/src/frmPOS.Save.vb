Imports System.Drawing
Imports System.Linq
Imports MySql.Data.MySqlClient
Imports System.Data

Partial Public Class frmPOS
    Inherits System.Windows.Forms.Form

    ' --- GLOBAL VARS ---

#Region "Save & Update Logic"

    ''' <summary>
    ''' Saves the cart as one database transaction. It writes or rewrites the header, restores the
    ''' old bill's stock when editing, writes the lines and deducts stock, checks the credit limit,
    ''' and writes ledger rows. It commits, then prints and resets the screen. Any exception rolls
    ''' everything back.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click

        ' An empty cart saves nothing. The checks below also exit before the Try, so the Finally
        ' reset of tendered amounts does not run on these paths.
        If gridCart.Rows.Count = 0 Then Return

        ' Clear any previous A4 print data before starting a new transaction.
        ResetPrintingVariables()

        ' Check for zero price items, but skip if this is an auto-save from A4 print.
        If sender IsNot Nothing AndAlso Not CheckZeroPriceWarning() Then Exit Sub


        ' Used only as the activity-log title after commit.
        Dim ActionTitle As String = If(CurrentEditingInvoiceID > 0, "Update Bill", "Confirm Payment")

        ' Only real customer ids are checked. CheckCustomerActive opens the connection itself, and
        ' a lookup error counts as inactive, so the sale is blocked.
        If cmbCustomer.SelectedValue > 0 Then
            If Not CheckCustomerActive(CInt(cmbCustomer.SelectedValue)) Then
                Alert("STOP: This transaction cannot be processed." & vbCrLf & _
                      "Reason: This customer account has been DEACTIVATED.", "")
                Exit Sub
            End If
        End If
        ' Declared outside the Try so the Catch block can roll back whatever the transaction has
        ' done so far.
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing

        Try
            ' A failed connection exits inside the Try, so the Finally block still resets the
            ' payment values and disconnects.
            If Not ConnectDB() Then Exit Sub

            Tran = dbConn.BeginTransaction()

            ' --- SYNC & CALC ---
            gridCart.EndEdit()
            ' Totals are recalculated after EndEdit commits any cell being typed in. They are then
            ' read back from the label texts, so the stored figures match what the cashier sees.
            CalculateTotals()

            Dim GrandTotal As Decimal = GetSafeDec(lblGrandTotal.Text)
            Dim SubTotal As Decimal = GetSafeDec(lblSubTotal.Text.Replace("Sub: ", ""))
            Dim VatTotal As Decimal = GetSafeDec(lblVAT.Text.Replace("VAT: ", ""))
            Dim RoundOff As Decimal = GetSafeDec(lblRoundOff.Text.Replace("Round Off: ", ""))

            ' --- PAYMENT CALC ---
            Dim PaidCash As Decimal = 0
            Dim PaidCard As Decimal = 0
            Dim PaidCredit As Decimal = 0

            ' Example: cash 100 with change 20, card 30, grand total 150 gives PaidCash 80,
            ' PaidCard 30 and PaidCredit 40. The unpaid remainder becomes credit and never goes
            ' below zero.
            If FinalCashTendered > 0 OrElse FinalCardTendered > 0 Then
                ' Case 1: Split Payment (Manual or Auto)
                PaidCash = FinalCashTendered - FinalChangeAmount
                If PaidCash < 0 Then PaidCash = 0
                PaidCard = FinalCardTendered

                PaidCredit = GrandTotal - (PaidCash + PaidCard)
                If PaidCredit < 0 Then PaidCredit = 0
            Else
                ' Case 2: Single Payment (Cash, Card, or Credit button clicked directly)
                If SelectedPayMode = "CASH" Then PaidCash = GrandTotal
                ' Only one of these three lines can match. Any other mode value leaves all three
                ' amounts at zero.
                If SelectedPayMode = "CARD" Then PaidCard = GrandTotal
                If SelectedPayMode = "CREDIT" Then PaidCredit = GrandTotal
            End If

            ' DETERMINE FINAL MODE (For DB)
            Dim FinalPayMode As String = SelectedPayMode

            ' Check for Partial Credit vs Full Credit
            If PaidCredit > 0 Then
                ' Credit mixed with cash or card is stored as "SPLIT/CREDIT", and the jump skips
                ' the fallback below, which would otherwise overwrite it.
                If PaidCash > 0 OrElse PaidCard > 0 Then
                    FinalPayMode = "SPLIT/CREDIT"
                    GoTo SkipPayModeLogic
                End If
            End If

            ' --- STANDARD PAYMODE LOGIC (Fallback) ---
            If PaidCredit = GrandTotal Then
                ' The tests run in order. If credit equals the grand total the mode is CREDIT, and
                ' this also matches when the total and every paid amount are zero. If both cash
                ' and card were paid it is SPLIT. If the card alone covers the total it is CARD.
                ' Anything else is CASH.
                FinalPayMode = "CREDIT"
            ElseIf PaidCash > 0 AndAlso PaidCard > 0 Then
                FinalPayMode = "SPLIT"
            ElseIf PaidCard >= GrandTotal Then
                FinalPayMode = "CARD"
            Else
                FinalPayMode = "CASH"
            End If

' Both payment paths meet here with FinalPayMode settled.
SkipPayModeLogic:

            ' --- ========================================================
            ' --- SECTION 1: UPDATE OR INSERT HEADER AND RESTORE STOCK ---
            ' --- ========================================================
            Dim InvoiceIDNew As Integer = 0
            Dim NewInvoiceNo As String = ""

            If CurrentEditingInvoiceID > 0 Then
                ' --- EDIT MODE ---
                InvoiceIDNew = CurrentEditingInvoiceID
                ' An edited bill keeps its invoice number and its original date.
                NewInvoiceNo = CurrentInvoiceNoToPrint

                ' 1. RESTORE STOCK OF ORIGINAL ITEMS
                Dim cmdGetOld As String = "SELECT d.prod_id, d.qty, COALESCE(pk.qty_multiplier, 1) AS multiplier FROM sales_details d LEFT JOIN product_packaging pk ON d.prod_id = pk.prod_id AND d.unit_name = pk.pack_name WHERE d.invoice_id = @invID"

                ' Lists the old bill's lines with the pieces per unit. When no packaging row
                ' matches the line's unit name, COALESCE makes the multiplier 1.
                Dim cmd As MySqlCommand = New MySqlCommand(cmdGetOld, dbConn, Tran)
                cmd.Parameters.AddWithValue("@invID", InvoiceIDNew)
                Dim rdr As MySqlDataReader = cmd.ExecuteReader()
                ' The updates are collected as text and run only after the reader is closed. One
                ' MySqlConnection cannot run another command while a reader is still open on it.
                Dim StockRestoreQueries As New List(Of String)
                Dim RestoreItems As New List(Of KeyValuePair(Of Integer, Decimal))

                While rdr.Read()
                    Dim qty As Decimal = Convert.ToDecimal(rdr("qty"))
                    Dim multiplier As Decimal = Convert.ToDecimal(rdr("multiplier"))

                    ' Calculate actual stock to add back (e.g., 1 box * 10 pieces/box = 10 pieces)
                    Dim actualPiecesToRestore As Decimal = qty * multiplier
                    Dim pid As Integer = CInt(rdr("prod_id"))

                    ' Restore base stock qty using actualPiecesToRestore
                    StockRestoreQueries.Add("UPDATE products SET stock_qty = stock_qty + " & actualPiecesToRestore & " WHERE prod_id = " & pid)
                    ' Kept in pairs so the batch pass below can put the same piece count back into
                    ' purchase batches.
                    RestoreItems.Add(New KeyValuePair(Of Integer, Decimal)(pid, actualPiecesToRestore))
                End While
                rdr.Close()

                For Each item In RestoreItems
                    RestoreBatchStock(item.Key, item.Value, Tran)
                Next

                ' Execute Base Stock Updates
                For Each q In StockRestoreQueries
                    ' Base stock on products is restored after all batch updates, still inside the
                    ' same transaction.
                    Dim cmdUpd As New MySqlCommand(q, dbConn, Tran)
                    cmdUpd.ExecuteNonQuery()
                Next


                ' 2. REMOVE CUSTOMER DEBT OF ORIGINAL BILL IF IT WAS CREDIT
                Dim checkCmd As New MySqlCommand("SELECT grand_total - (SELECT COALESCE(SUM(credit), 0) FROM customer_ledger WHERE reference_no LIKE CONCAT(invoice_no, '-%') AND txn_type = 'Payment') AS grand_total, cust_id, payment_type FROM sales_header WHERE invoice_id=@invID", dbConn, Tran)
                checkCmd.Parameters.AddWithValue("@invID", InvoiceIDNew)
                Dim checkRdr As MySqlDataReader = checkCmd.ExecuteReader()
                ' These defaults apply when no header row exists. The pay type then stays "CASH"
                ' and no debt is reversed.
                Dim oldAmount As Decimal = 0
                Dim oldCust As Integer = 0
                Dim oldPayType As String = "CASH"

                If checkRdr.Read() Then
                    oldAmount = Convert.ToDecimal(checkRdr("grand_total"))
                    oldCust = Convert.ToInt32(checkRdr("cust_id"))
                    oldPayType = checkRdr("payment_type").ToString().ToUpper()
                End If
                checkRdr.Close()

                ' Only when the stored type, upper-cased, is "CREDIT" or "SPLIT/CREDIT" is the old
                ' credit part (grand total less the bill's upfront payments) taken off that
                ' customer's balance. This happens before the credit-limit check below reads the
                ' balance.
                If oldPayType.EndsWith("CREDIT") Then
                    Dim revCmd As New MySqlCommand("UPDATE customers SET current_balance = current_balance - @amt WHERE cust_id=@cid", dbConn, Tran)
                    revCmd.Parameters.AddWithValue("@amt", oldAmount)
                    revCmd.Parameters.AddWithValue("@cid", oldCust)
                    revCmd.ExecuteNonQuery()
                End If

                ' 3. DELETE OLD DETAILS
                Dim delDetCmd As New MySqlCommand("DELETE FROM sales_details WHERE invoice_id=@invID", dbConn, Tran)
                delDetCmd.Parameters.AddWithValue("@invID", InvoiceIDNew)
                ' All old lines are removed here. The details loop below inserts the cart again as
                ' the bill's new lines.
                delDetCmd.ExecuteNonQuery()

                ' 4. UPDATE HEADER
                Dim updHeadSql As String = "UPDATE sales_header SET cust_id=@cust, user_id=@usr, payment_type=@pay, total_amount_excl_vat=@ex, total_vat_amount=@vt, grand_total=@gt, remarks=@rem, round_off=@rnd, Other_Charges=@other WHERE invoice_id=@invID"
                ' Overwrites customer, user, mode and totals in place. invoice_no and invoice_date
                ' are not in the SET list, so they stay unchanged.
                Dim updCmd As New MySqlCommand(updHeadSql, dbConn, Tran)

                updCmd.Parameters.AddWithValue("@cust", cmbCustomer.SelectedValue)
                updCmd.Parameters.AddWithValue("@usr", CurrentUserID)
                updCmd.Parameters.AddWithValue("@pay", FinalPayMode)
                updCmd.Parameters.AddWithValue("@ex", SubTotal)
                updCmd.Parameters.AddWithValue("@vt", VatTotal)
                updCmd.Parameters.AddWithValue("@gt", GrandTotal)
                updCmd.Parameters.AddWithValue("@rem", If(String.IsNullOrEmpty(CurrentBillRemark), "", CurrentBillRemark))
                updCmd.Parameters.AddWithValue("@rnd", RoundOff)
                updCmd.Parameters.AddWithValue("@other", currentOtherCharges)
                updCmd.Parameters.AddWithValue("@invID", InvoiceIDNew)

                updCmd.ExecuteNonQuery()

                ' INVOICE NO REMAINS SAME IN EDIT MODE
            Else
                ' --- NEW SALE MODE ---
                Dim Prefix As String = "TMP-"
                ' A placeholder number lets the header be inserted before its id is known. It is
                ' "TMP-" plus six time digits plus a random number from 1000 to 9998, and it is
                ' replaced right after the insert.
                Dim TempInvoiceNo As String = Prefix & Now.ToString("HHmmss") & New Random().Next(1000, 9999).ToString()

                Dim SqlHead As String = "INSERT INTO sales_header (invoice_no, invoice_date, cust_id, user_id, payment_type, total_amount_excl_vat, total_vat_amount, grand_total, remarks, round_off, Other_Charges) VALUES (@inv, NOW(), @cust, @usr, @pay, @ex, @vt, @gt, @rem, @rnd, @other)"
                Dim cmdHead As New MySqlCommand(SqlHead, dbConn, Tran)

                cmdHead.Parameters.AddWithValue("@inv", TempInvoiceNo)
                cmdHead.Parameters.AddWithValue("@cust", cmbCustomer.SelectedValue)
                cmdHead.Parameters.AddWithValue("@usr", CurrentUserID)
                cmdHead.Parameters.AddWithValue("@pay", FinalPayMode)
                cmdHead.Parameters.AddWithValue("@ex", SubTotal)
                cmdHead.Parameters.AddWithValue("@vt", VatTotal)
                cmdHead.Parameters.AddWithValue("@gt", GrandTotal)
                cmdHead.Parameters.AddWithValue("@rem", If(String.IsNullOrEmpty(CurrentBillRemark), "", CurrentBillRemark))
                cmdHead.Parameters.AddWithValue("@rnd", RoundOff)
                cmdHead.Parameters.AddWithValue("@other", currentOtherCharges)
                cmdHead.ExecuteNonQuery()

                ' The auto-increment id of the new header becomes the real invoice number. For
                ' example, id 57 gives "INV-57".
                InvoiceIDNew = cmdHead.LastInsertedId

                NewInvoiceNo = "INV-" & InvoiceIDNew
                ' Stored so the ledger, log, print and WhatsApp steps all use the final number,
                ' not the placeholder.
                CurrentInvoiceNoToPrint = NewInvoiceNo

                ' Update temp to real
                Dim updInvSql As String = "UPDATE sales_header SET invoice_no = @real WHERE invoice_id = @id"
                Dim updCmd As New MySqlCommand(updInvSql, dbConn, Tran)
                updCmd.Parameters.AddWithValue("@real", NewInvoiceNo)
                updCmd.Parameters.AddWithValue("@id", InvoiceIDNew)
                updCmd.ExecuteNonQuery()
            End If

            ' --- DETAILS & STOCK DEDUCTION ---
            For Each row As DataGridViewRow In gridCart.Rows
                ' Skips the grid's blank entry row, which holds no product.
                If row.IsNewRow Then Continue For
                ' Cell values are converted to Integer and Decimal implicitly, so an empty or
                ' non-numeric cell throws and rolls back the whole save.
                Dim pid As Integer = row.Cells("colID").Value
                Dim qty As Decimal = row.Cells("colQty").Value
                Dim price As Decimal = row.Cells("colPrice").Value
                Dim tot As Decimal = row.Cells("colTotal").Value
                ' The unit name is stored on the line. A later edit matches it against
                ' product_packaging to find how many pieces to restore.
                Dim unit As String = row.Cells("colUnit").Value.ToString()

                Dim multiplier As Decimal = 1
                ' Uses pieces per unit from the optional multiplier column. A missing column,
                ' DBNull or zero all fall back to 1, meaning one piece per unit.
                If gridCart.Columns.Contains("colMultiplier") AndAlso Not IsDBNull(row.Cells("colMultiplier").Value) Then
                    multiplier = GetSafeDec(row.Cells("colMultiplier").Value)
                    If multiplier = 0 Then multiplier = 1
                End If

                ' Calculate actual pieces to deduct (e.g., 1 box * 10 pieces/box = 10 pieces)
                Dim actualPiecesToDeduct As Decimal = qty * multiplier

                ' The line total is treated as including 5% VAT, and lineNet holds the net
                ' amount. For a total of 105, lineNet is 100 and vatAmt is 5.
                Dim lineNet As Decimal = (tot / 1.05)
                Dim vatAmt As Decimal = tot - lineNet
                Dim costPrice As Decimal = 0

                ' The product's purchase price is read as a per-piece cost. When there is no row
                ' or the value is NULL, the cost stays 0.
                Dim cmdCost As New MySqlCommand("SELECT purchase_price FROM products WHERE prod_id = @pid", dbConn, Tran)
                cmdCost.Parameters.AddWithValue("@pid", pid)
                Dim costRes = cmdCost.ExecuteScalar()

                If costRes IsNot Nothing AndAlso Not IsDBNull(costRes) Then
                    costPrice = Convert.ToDecimal(costRes)
                End If

                ' Cost per sold unit. A piece cost of 2 with 10 pieces per box stores 20.
                Dim unitCostPrice As Decimal = costPrice * multiplier


                ' Rows tagged "MARKED" store is_marked as 1, and all other rows store 0.
                Dim isMarked As Integer = If(row.Tag IsNot Nothing AndAlso row.Tag.ToString() = "MARKED", 1, 0)

                ' Insert Details
                Dim SqlDet As String = "INSERT INTO sales_details (invoice_id, prod_id, unit_name, arabic_name, qty, rate, vat_amt, total_amt, cost_price, is_marked) VALUES (@invID, @pid, @unit, @aname, @qty, @rate, @vamt, @tamt, @cost, @mark)"
                Dim cmdDet As New MySqlCommand(SqlDet, dbConn, Tran)
                cmdDet.Parameters.AddWithValue("@invID", InvoiceIDNew)
                cmdDet.Parameters.AddWithValue("@pid", pid)
                cmdDet.Parameters.AddWithValue("@unit", unit)
                Dim arabicName As String = ""

                ' The Arabic name is optional; without the column or a value, an empty string is
                ' stored.
                If gridCart.Columns.Contains("colArabicName") AndAlso Not IsDBNull(row.Cells("colArabicName").Value) Then
                    arabicName = row.Cells("colArabicName").Value.ToString()
                End If
                cmdDet.Parameters.AddWithValue("@aname", arabicName)
                cmdDet.Parameters.AddWithValue("@qty", qty) ' Still store the pack quantity in sales_details
                cmdDet.Parameters.AddWithValue("@rate", price)
                cmdDet.Parameters.AddWithValue("@vamt", vatAmt)
                cmdDet.Parameters.AddWithValue("@tamt", tot)
                cmdDet.Parameters.AddWithValue("@cost", unitCostPrice)
                cmdDet.Parameters.AddWithValue("@mark", isMarked)
                cmdDet.ExecuteNonQuery()

                ' Deduct Base Stock using the actual pieces
                Dim SqlStockBase As String = "UPDATE products SET stock_qty = stock_qty - @actualPieces WHERE prod_id = @pid"
                ' Base stock drops by pieces, not by the pack quantity stored on the line.
                Dim cmdStockBase As New MySqlCommand(SqlStockBase, dbConn, Tran)
                cmdStockBase.Parameters.AddWithValue("@actualPieces", actualPiecesToDeduct)
                cmdStockBase.Parameters.AddWithValue("@pid", pid)
                cmdStockBase.ExecuteNonQuery()

                ' Deduct Batch Stock using the actual pieces
                Dim TempQty As Decimal = actualPiecesToDeduct

                ' Batches with stock left are used up earliest expiry first. For example, 12
                ' pieces taken from batch A (5 left) and batch B (20 left) leaves A at 0 and B at
                ' 13.
                Dim GetBatchesSql As String = "SELECT detail_id, rem_qty FROM purchase_details WHERE prod_id=@pid AND rem_qty > 0 ORDER BY expiry_date ASC, detail_id ASC"
                Using CmdBatch As New MySqlCommand(GetBatchesSql, dbConn, Tran)
                    CmdBatch.Parameters.AddWithValue("@pid", pid)
                    Using batchReader As MySqlDataReader = CmdBatch.ExecuteReader()
                        Dim DeductQueries As New List(Of String)
                        ' If the batches hold fewer pieces than needed, the loop ends with TempQty
                        ' above zero. Only the products row then reflects the full deduction.
                        While batchReader.Read() AndAlso TempQty > 0
                            Dim BatchID As Integer = CInt(batchReader("detail_id"))
                            Dim BatchRem As Decimal = CDec(batchReader("rem_qty"))

                            Dim Deduct As Decimal = Math.Min(BatchRem, TempQty)

                            DeductQueries.Add("UPDATE purchase_details SET rem_qty = rem_qty - " & Deduct & " WHERE detail_id = " & BatchID)
                            TempQty -= Deduct
                        End While
                        ' Closed before the queued deductions run on the same connection.
                        batchReader.Close()

                        ' Execute Batch Deduction Queries
                        For Each q In DeductQueries
                            Using cmdDed As New MySqlCommand(q, dbConn, Tran)
                                cmdDed.ExecuteNonQuery()
                            End Using
                        Next
                    End Using
                End Using
            Next

            ' --- CREDIT LIMIT & LEDGER ---
            If cmbCustomer.SelectedValue >= 1 Then
                Dim CreditLimit As Decimal = 0
                Dim CurrentBalance As Decimal = 0

                ' Check Credit Limit
                Dim CmdInfo As New MySqlCommand("SELECT credit_limit, current_balance FROM customers WHERE cust_id=@id", dbConn, Tran)
                CmdInfo.Parameters.AddWithValue("@id", cmbCustomer.SelectedValue)
                Using R As MySqlDataReader = CmdInfo.ExecuteReader()
                    If R.Read() Then
                        ' A NULL limit or balance is read as 0. In edit mode, the balance already
                        ' has the old credit bill's reversal from earlier in this transaction.
                        CreditLimit = If(IsDBNull(R("credit_limit")), 0, R.GetDecimal("credit_limit"))
                        CurrentBalance = If(IsDBNull(R("current_balance")), 0, R.GetDecimal("current_balance"))
                    End If
                End Using

                If PaidCredit > 0 Then
                    ' A limit of 0 means no limit. Example: balance 800 plus credit 300 is 1100,
                    ' which exceeds a limit of 1000. The save is rolled back and the cart is left
                    ' in place to adjust.
                    If (CurrentBalance + PaidCredit) > CreditLimit AndAlso CreditLimit > 0 Then
                        Tran.Rollback()
                        Alert("❌ CREDIT LIMIT EXCEEDED!", "")
                        Exit Sub
                    End If

                    ' Only the credited part of the bill is added to the customer's running
                    ' balance.
                    Dim CmdCust As New MySqlCommand("UPDATE customers SET current_balance = current_balance + @cred WHERE cust_id = @cust", dbConn, Tran)
                    CmdCust.Parameters.AddWithValue("@cred", PaidCredit)
                    CmdCust.Parameters.AddWithValue("@cust", cmbCustomer.SelectedValue)
                    CmdCust.ExecuteNonQuery()
                End If

                ' (Ledger updates for edits or new are needed to track the historical difference)
                If CurrentEditingInvoiceID > 0 Then
                    ' Removes the old invoice entry and its "-CASH" and "-CARD" payment entries
                    ' before new ones are written. Both kinds share the invoice number as a
                    ' prefix.
                    Dim delLed As New MySqlCommand("DELETE FROM customer_ledger WHERE reference_no = @ref OR reference_no LIKE @refPay", dbConn, Tran)
                    delLed.Parameters.AddWithValue("@ref", CurrentInvoiceNoToPrint)
                    delLed.Parameters.AddWithValue("@refPay", CurrentInvoiceNoToPrint & "-%")
                    delLed.ExecuteNonQuery()
                End If

                ' Debits the full grand total. The balance column adds back cash and card to the
                ' already-updated current_balance. Example: old balance 500, cash 80, card 30,
                ' credit 40 makes current_balance 540, so this row shows 650.
                Dim SqlLedger As String = "INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) " &
                                           "VALUES (@cust, NOW(), 'Invoice', @ref, 'Sale Transaction', @gt, 0, (SELECT current_balance + @paidCash + @paidCard FROM customers WHERE cust_id=@cust))"
                Dim CmdLedgerInv As New MySqlCommand(SqlLedger, dbConn, Tran)
                CmdLedgerInv.Parameters.AddWithValue("@cust", cmbCustomer.SelectedValue)
                CmdLedgerInv.Parameters.AddWithValue("@ref", NewInvoiceNo)
                CmdLedgerInv.Parameters.AddWithValue("@gt", GrandTotal)
                CmdLedgerInv.Parameters.AddWithValue("@paidCash", PaidCash)
                CmdLedgerInv.Parameters.AddWithValue("@paidCard", PaidCard)
                CmdLedgerInv.ExecuteNonQuery()

                ' Cash Payment Entry
                If PaidCash > 0 Then
                    ' Continuing the example, the cash row credits 80 and shows 540 plus card 30,
                    ' which is 570.
                    Dim SqlLedgerCash As String = "INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) " &
                                               "VALUES (@cust, NOW(), 'Payment', @ref, 'Upfront Payment (CASH)', 0, @cred, (SELECT current_balance + @paidCard FROM customers WHERE cust_id=@cust))"
                    Dim CmdLedgerCash As New MySqlCommand(SqlLedgerCash, dbConn, Tran)
                    CmdLedgerCash.Parameters.AddWithValue("@cust", cmbCustomer.SelectedValue)
                    CmdLedgerCash.Parameters.AddWithValue("@ref", NewInvoiceNo & "-CASH")
                    CmdLedgerCash.Parameters.AddWithValue("@cred", PaidCash)
                    CmdLedgerCash.Parameters.AddWithValue("@paidCard", PaidCard)
                    CmdLedgerCash.ExecuteNonQuery()
                End If

                ' Card Payment Entry
                If PaidCard > 0 Then
                    ' The card row credits 30 and shows current_balance, which is 540, so the
                    ' three rows step 650, 570, 540.
                    Dim SqlLedgerCard As String = "INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) " &
                                               "VALUES (@cust, NOW(), 'Payment', @ref, 'Upfront Payment (CARD)', 0, @cred, (SELECT current_balance FROM customers WHERE cust_id=@cust))"
                    Dim CmdLedgerCard As New MySqlCommand(SqlLedgerCard, dbConn, Tran)
                    CmdLedgerCard.Parameters.AddWithValue("@cust", cmbCustomer.SelectedValue)
                    CmdLedgerCard.Parameters.AddWithValue("@ref", NewInvoiceNo & "-CARD")
                    CmdLedgerCard.Parameters.AddWithValue("@cred", PaidCard)
                    CmdLedgerCard.ExecuteNonQuery()
                End If
            End If

            ' Nothing above is permanent until this commit. The steps after it run on an already
            ' saved bill.
            Tran.Commit()

            ' The total is taken from the label text as displayed, not from the parsed figure.
            Dim logDetails As String = "Invoice: " & CurrentInvoiceNoToPrint & " | Total: " & lblGrandTotal.Text

            LogActivity(ActionTitle, logDetails)

            ' --- PRINT & WHATSAPP LOGIC ---
            If SendWhatsAppOnSave Then
                ' Print data is built first because the WhatsApp step uses it.
                PreparePrintData(CurrentInvoiceNoToPrint, FinalPayMode)
                GenerateWhatsAppAndSaveLocal(CurrentInvoiceNoToPrint)
                SendWhatsAppOnSave = False
            End If

            ' --- POST SAVE PRINTING ACTION ---
            If IsA4PrintScheduled Then
                ' Schedule A4 Print
                Dim PrintDlg As New PrintDialog()
                ' The printer and paper-type globals are switched to A4 only for this print.
                ' Finally restores them even if printing throws. Cancelling the dialog skips
                ' printing but still clears the flag.
                If PrintDlg.ShowDialog() = DialogResult.OK Then
                    ' Temporarily set A4 settings for printing
                    Dim oldType As String = UserPaperType
                    Dim oldPrinter As String = UserPrinter

                    Try
                        UserPaperType = "A4"
                        UserPrinter = PrintDlg.PrinterSettings.PrinterName

                        ' An empty pay mode is passed for A4 prints, while the receipt path below
                        ' passes FinalPayMode.
                        PrintReceipt(CurrentInvoiceNoToPrint, "")
                    Finally
                        UserPaperType = oldType
                        UserPrinter = oldPrinter
                    End Try
                End If
                IsA4PrintScheduled = False
            ElseIf PrintReceiptOnSave Then
                ' The normal receipt prints only when no A4 print was scheduled.
                PrintReceipt(CurrentInvoiceNoToPrint, FinalPayMode)
            End If

            ' --- RESET UI & UPDATE STATUS BAR ---
            ResetInputs()

            ' Clear the cart grid
            gridCart.Rows.Clear()
            ' Running the calculation on the empty grid brings the total labels back to zero.
            CalculateTotals()

            ' Reset Customer Combobox to the first item (usually Walk-in)
            If cmbCustomer.Items.Count > 0 Then cmbCustomer.SelectedIndex = 0
            ' Reset directly, since the balance shown belonged to the previous customer.
            lblCustBalance.Text = "Bal: 0.00"

            ' Reset Payment Mode Indicator to the default (typically CASH)
            SelectedPayMode = "CASH"
            currentOtherCharges = 0

            ' Refreshes the mode indicator to match the reset "CASH" value.
            UpdateModeVisuals()

            ' Hide DELETE button if visible
            If btnDeleteBill IsNot Nothing Then btnDeleteBill.Visible = False

            ' Reset Buttons and Totals
            CurrentEditingInvoiceID = 0 ' Ensure Save/Update button reverts to New Sale mode
            ' Together with the edit id set to 0, this returns the button to new-sale mode.
            btnSave.Text = "QUICK SAVE"
            btnSave.BackColor = Color.SeaGreen

            ' Update the main form's totals (if open)
            If Application.OpenForms.OfType(Of frmMainDashboard)().Any() Then
                ' Dashboard figures are refreshed only when a dashboard form is open.
                frmMainDashboard.LoadDashboardStats(Nothing, Nothing)
            End If
            ' Cached product data is dropped so the next search reads the new stock levels.
            InvalidateCache() ' Force cache reload on next search
            txtBarcode.Focus()
            txtBarcode.SelectAll()

        Catch ex As Exception
            ' Rolls back any work done after BeginTransaction. The error text is shown, and the
            ' cart is kept so the cashier can retry.
            If Tran IsNot Nothing Then Tran.Rollback()
            Alert("Error Saving: " & ex.Message, "")
        Finally
            ' Runs on every path inside the Try, including the credit-limit exit and a failed
            ' connection. Tendered amounts are cleared, printing defaults back on, and the
            ' connection is closed.
            FinalCashTendered = 0
            FinalCardTendered = 0
            FinalChangeAmount = 0
            PrintReceiptOnSave = True
            IsA4PrintScheduled = False
            DisconnectDB()
        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Returns True only when the customer row exists and is_active is 1. A missing row, failed
    ''' connection or any exception, such as a NULL value in the conversion, gives False. The
    ''' connection is left open.
    ''' </summary>
    Public Function CheckCustomerActive(cID As Integer) As Boolean
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT is_active FROM customers WHERE cust_id=@id", dbConn)
                cmd.Parameters.AddWithValue("@id", cID)
                Dim is_active_val As Object = cmd.ExecuteScalar()
                If is_active_val IsNot Nothing AndAlso Convert.ToInt32(is_active_val) = 1 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch
        End Try
        Return False ' Not found or error
    End Function

    ''' <summary>
    ''' Binds every customer to the combo box. Errors are ignored, so on failure the list keeps its
    ''' earlier contents.
    ''' </summary>
    Public Sub LoadCustomers()
        Try
            Dim da As New MySqlDataAdapter("SELECT cust_id, name FROM customers ", dbConn)
            Dim dt As New DataTable
            da.Fill(dt)
            cmbCustomer.DataSource = dt
            cmbCustomer.DisplayMember = "name"
            ' With cust_id as the value member, SelectedValue gives the id that the save uses for
            ' the header, ledger and credit checks.
            cmbCustomer.ValueMember = "cust_id"

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds only the logged-in user's name. Each call appends another entry and selects the first
    ''' one.
    ''' </summary>
    Public Sub LoadSalesmen()
        cmbSalesman.Items.Add(CurrentUserName)
        cmbSalesman.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Removes the first selected row. The pending edit is committed first so totals are not
    ''' recalculated from a cell still being typed. Serial numbers and totals are then refreshed,
    ''' and focus goes back to the barcode box.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        gridCart.EndEdit()

        If gridCart.SelectedRows.Count > 0 Then
            gridCart.Rows.RemoveAt(gridCart.SelectedRows(0).Index)
            UpdateSerialNumbers()
            CalculateTotals()
        End If
        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' Puts pieces of a product back into the purchase batches that were drawn down, inside the
    ''' caller's transaction (a bill's edit and its delete, and Sales History's void).
    ''' </summary>
    Friend Shared Sub RestoreBatchStock(pid As Integer, qty As Decimal, Tran As MySql.Data.MySqlClient.MySqlTransaction)
        ' Restore batch stock (FIFO: Oldest first)
        Dim TempQty As Decimal = qty

        ' Only batches that have had stock taken out (rem_qty below qty) can take
        ' stock back. They are filled earliest expiry first, with detail_id breaking
        ' ties, which mirrors the order a sale deducts them in.
        Dim cmdGetBatches As String = "SELECT detail_id, qty, rem_qty FROM purchase_details " &
                                      "WHERE prod_id=@pid AND rem_qty < qty " &
                                      "ORDER BY expiry_date ASC, detail_id ASC"

        Using batchCmd As MySqlCommand = New MySqlCommand(cmdGetBatches, dbConn, Tran)
            batchCmd.Parameters.AddWithValue("@pid", pid)
            Using batchRdr As MySqlDataReader = batchCmd.ExecuteReader()

                Dim BatchUpdateQueries As New List(Of String)
                ' Example: restoring 15 pieces with batch A missing 10 and batch B
                ' missing 8 adds 10 to A and 5 to B. If the batches have less room
                ' than needed, the rest is not written to any batch.
                While batchRdr.Read() AndAlso TempQty > 0
                    Dim detID As Integer = CInt(batchRdr("detail_id"))
                    Dim bQty As Decimal = CDec(batchRdr("qty"))
                    Dim bRemQty As Decimal = CDec(batchRdr("rem_qty"))

                    Dim spaceAvailable As Decimal = bQty - bRemQty
                    Dim amountToAdd As Decimal = Math.Min(spaceAvailable, TempQty)

                    BatchUpdateQueries.Add("UPDATE purchase_details SET rem_qty = rem_qty + " & amountToAdd & " WHERE detail_id = " & detID)
                    TempQty -= amountToAdd
                End While
                ' Closed before the queued updates run: a connection holds one open reader.
                batchRdr.Close()

                ' Execute Batch Updates
                For Each q In BatchUpdateQueries
                    Using cmdUpd As New MySqlCommand(q, dbConn, Tran)
                        cmdUpd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Using
    End Sub

End Class
