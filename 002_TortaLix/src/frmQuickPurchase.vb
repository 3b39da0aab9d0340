Imports MySql.Data.MySqlClient

''' <summary>
''' Form for entering a new non-stock supplier bill or editing an existing one. Load builds the
''' controls in code. The picker buttons and the amount box fill the supplier, date and amount
''' fields. btnSave_Click writes the header, the detail line and the ledger posting through one
''' MySQL transaction.
''' </summary>
Public Class frmQuickPurchase

    ''' <summary>
    ''' Zero means a new purchase. Any positive value is the purchase_id to edit, and the caller
    ''' must set it before the form loads because Load reads it once.
    ''' </summary>
    Public EditPurchaseID As Integer = 0
    ''' <summary>
    ''' Grand total and payment type as stored before editing. At save they are used to take the old
    ''' credit amount back off the supplier balance.
    ''' </summary>
    Private OldAmount As Decimal = 0
    Private OldPaymentType As String = ""
    ''' <summary>
    ''' Stays zero until a supplier is picked or loaded, and save refuses to run while it is zero.
    ''' </summary>
    Private SelectedSupplierID As Integer = 0
    ''' <summary>
    ''' Starts with the current time of day, and that time part is also saved, because only the
    ''' display text is formatted to a day.
    ''' </summary>
    Private SelectedDate As Date = Now

    ''' <summary>
    ''' Order matters here: btnSave, txtAmount and lblTitle are Nothing until SetupLayout creates
    ''' them, so the styling and the edit-mode changes must come after it.
    ''' </summary>
    Private Sub frmQuickPurchase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Quick Purchase Entry (Non-Stock)"
        Me.Size = New Size(800, 600)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.BackColor = Color.WhiteSmoke

        SetupLayout()
        ApplyTheme(Me)

        btnSave.BackColor = Color.SeaGreen
        txtAmount.BackColor = Color.LightYellow
        txtAmount.Font = New Font("Segoe UI", 16, FontStyle.Bold)

        ' In edit mode the defaults set in SetupLayout are overwritten with the stored purchase.
        If EditPurchaseID > 0 Then
            lblTitle.Text = "✏️ EDIT QUICK PURCHASE"
            btnSave.Text = "💾 UPDATE PURCHASE"
            btnSave.BackColor = Color.DarkOrange
            LoadOldPurchaseData()
        End If
    End Sub

    ''' <summary>
    ''' Assigning new controls to the WithEvents fields connects them to the Handles clauses below.
    ''' This means the click handlers only work after this method has run.
    ''' </summary>
    Private Sub SetupLayout()
        lblTitle = New Label With {.Text = "⚡ QUICK PURCHASE", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Location = New Point(20, 20), .AutoSize = True, .ForeColor = Color.DarkOrange}
        Me.Controls.Add(lblTitle)

        ' Supplier
        Dim lblSupp As New Label With {.Text = "Supplier:", .Location = New Point(20, 70), .AutoSize = True}
        ' The supplier name is read-only, so SelectedSupplierID can only change through the search
        ' dialog.
        txtSupplier = New TextBox With {.Location = New Point(120, 68), .Width = 250, .ReadOnly = True}
        btnSuppSearch = New Button With {.Text = "🔍", .Location = New Point(380, 67), .Size = New Size(40, 28), .FlatStyle = FlatStyle.Flat}
        Me.Controls.Add(lblSupp) : Me.Controls.Add(txtSupplier) : Me.Controls.Add(btnSuppSearch)

        ' Invoice
        Dim lblInv As New Label With {.Text = "Invoice No:", .Location = New Point(20, 110), .AutoSize = True}
        txtInvoiceNo = New TextBox With {.Location = New Point(120, 108), .Width = 250}
        Me.Controls.Add(lblInv) : Me.Controls.Add(txtInvoiceNo)

        ' Date
        Dim lblDate As New Label With {.Text = "Bill Date:", .Location = New Point(20, 150), .AutoSize = True}
        ' The date box is read-only and only shows SelectedDate; btnChangeDate is the only way to
        ' change it.
        txtDate = New TextBox With {.Location = New Point(120, 148), .Width = 200, .ReadOnly = True, .Text = SelectedDate.ToString("dd-MM-yyyy"), .Cursor = Cursors.Hand}
        btnChangeDate = New Button With {.Text = "📅", .Location = New Point(330, 147), .Size = New Size(40, 28), .FlatStyle = FlatStyle.Flat}
        Me.Controls.Add(lblDate) : Me.Controls.Add(txtDate) : Me.Controls.Add(btnChangeDate)

        ' Payment Type
        Dim lblType As New Label With {.Text = "Payment:", .Location = New Point(20, 190), .AutoSize = True}
        cmbPaymentType = New ComboBox With {.Location = New Point(120, 188), .Width = 250, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Index 1 makes CARD the default payment type for new bills.
        cmbPaymentType.Items.AddRange(New Object() {"CASH", "CARD", "CREDIT"}) : cmbPaymentType.SelectedIndex = 1
        Me.Controls.Add(lblType) : Me.Controls.Add(cmbPaymentType)

        ' Amount
        Dim lblAmt As New Label With {.Text = "Total Amount" & vbCrLf & "(Incl. VAT):", .Location = New Point(20, 235), .AutoSize = True}
        ' Read-only so the amount can only be entered through the NumPad opened by
        ' txtAmount_Click.
        txtAmount = New TextBox With {.Location = New Point(120, 230), .Width = 250, .ReadOnly = True, .Text = "0.00", .TextAlign = HorizontalAlignment.Right, .Cursor = Cursors.Hand}
        Me.Controls.Add(lblAmt) : Me.Controls.Add(txtAmount)

        Dim lblHint As New Label With {.Text = "Click amount box to open NumPad", .Location = New Point(120, 270), .AutoSize = True, .ForeColor = Color.Gray, .Font = New Font("Segoe UI", 8)}
        Me.Controls.Add(lblHint)

        btnSave = New Button With {.Text = "✅ SAVE PURCHASE", .Location = New Point(120, 310), .Size = New Size(150, 50), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        btnCancel = New Button With {.Text = "CANCEL", .Location = New Point(280, 310), .Size = New Size(90, 50), .FlatStyle = FlatStyle.Flat}
        Me.Controls.Add(btnSave) : Me.Controls.Add(btnCancel)

    End Sub

    ''' <summary>
    ''' The NumPad opens with the current amount. If it is cancelled, the box keeps its previous
    ''' value.
    ''' </summary>
    Private Sub txtAmount_Click(sender As Object, e As EventArgs) Handles txtAmount.Click
        Dim np As New frmNumPad("Enter Bill Amount", GetSafeDec(txtAmount.Text))
        If np.ShowDialog() = DialogResult.OK Then
            txtAmount.Text = np.EnteredValue.ToString("N2")
        End If
    End Sub

    ''' <summary>
    ''' GetDate is given the current date as its starting value, and its result replaces
    ''' SelectedDate before the box is refreshed.
    ''' </summary>
    Private Sub btnChangeDate_Click(sender As Object, e As EventArgs) Handles btnChangeDate.Click
        SelectedDate = GetDate(SelectedDate).Date.Add(Now.TimeOfDay)
        txtDate.Text = SelectedDate.ToString("dd-MM-yyyy")
    End Sub

    ''' <summary>
    ''' The ID and the name are only taken when the list returns OK, so cancelling keeps the earlier
    ''' choice.
    ''' </summary>
    Private Sub btnSuppSearch_Click(sender As Object, e As EventArgs) Handles btnSuppSearch.Click
        Dim supText As New frmSupplierList()
        If supText.ShowDialog() = DialogResult.OK Then
            SelectedSupplierID = supText.SelectedID
            txtSupplier.Text = supText.SelectedName
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        ' The checks run in order, and each one returns after its message, so nothing touches the
        ' database until all three pass.
        If SelectedSupplierID = 0 Then MsgBox("Please select a supplier.", MsgBoxStyle.Exclamation) : Return
        If txtInvoiceNo.Text.Trim() = "" Then MsgBox("Please enter an Invoice Number.", MsgBoxStyle.Exclamation) : Return
        If GetSafeDec(txtAmount.Text) <= 0 Then MsgBox("Amount must be greater than zero.", MsgBoxStyle.Exclamation) : Return

        ' Works the VAT back out of the inclusive total at 5%. For example, 105.00 gives exclVat =
        ' 105 / 1.05 = 100.00 and vatAmt = 5.00.
        Dim totalIncVat As Decimal = GetSafeDec(txtAmount.Text)
        Dim vatRate As Decimal = 0.05D
        Dim exclVat As Decimal = totalIncVat / (1 + vatRate)
        Dim vatAmt As Decimal = totalIncVat - exclVat

        Try
            If ConnectDB() Then

                ' This product lookup or insert runs on the connection before the transaction
                ' begins, so it is not part of the rollback below. A failure here goes to the
                ' outer Database Error handler.
                Dim genericProdID As Integer = GetOrCreateGeneralItem()

                Dim trans As MySqlTransaction = dbConn.BeginTransaction()

                Try
                    If EditPurchaseID > 0 Then
                        ' A credit bill was added to the supplier balance, so the old amount is
                        ' subtracted first. PostSupplierLedger is called again later with the new
                        ' total and payment type. The supplier cannot be changed in edit mode, so
                        ' the same supplier is reversed.
                        If OldPaymentType.ToUpper() = "CREDIT" Then
                            Dim revBal As String = "UPDATE suppliers SET balance = balance - @old WHERE supp_id = @sid"
                            Dim cmdRev As New MySqlCommand(revBal, dbConn, trans)
                            cmdRev.Parameters.AddWithValue("@old", OldAmount)
                            cmdRev.Parameters.AddWithValue("@sid", SelectedSupplierID)
                            cmdRev.ExecuteNonQuery()
                        End If

                        ' Clears this purchase's ledger rows so that reposting with the same
                        ' purchase ID does not leave the old entry next to the new one.
                        Dim delLedg As String = "DELETE FROM supplier_ledger WHERE purchase_id = @pid"
                        Dim cmdDel As New MySqlCommand(delLedg, dbConn, trans)
                        cmdDel.Parameters.AddWithValue("@pid", EditPurchaseID)
                        cmdDel.ExecuteNonQuery()

                        ' Overwrites every header field from the form. The remark is reset to
                        ' QUICK PURCHASE, while user_id and status keep their stored values.
                        Dim updH As String = "UPDATE purchase_header SET supp_inv_no=@inv, txn_date=@dt, supp_id=@sid, total_amount_excl_vat=@ex, total_vat_amount=@vt, grand_total=@gt, payment_type=@pt, remarks='QUICK PURCHASE' WHERE purchase_id=@pid"
                        Dim cmdH As New MySqlCommand(updH, dbConn, trans)
                        cmdH.Parameters.AddWithValue("@inv", txtInvoiceNo.Text.Trim())
                        cmdH.Parameters.AddWithValue("@dt", SelectedDate)
                        cmdH.Parameters.AddWithValue("@sid", SelectedSupplierID)
                        cmdH.Parameters.AddWithValue("@ex", exclVat)
                        cmdH.Parameters.AddWithValue("@vt", vatAmt)
                        cmdH.Parameters.AddWithValue("@gt", totalIncVat)
                        cmdH.Parameters.AddWithValue("@pt", cmbPaymentType.Text)
                        cmdH.Parameters.AddWithValue("@pid", EditPurchaseID)

                        Dim rowsAffected As Integer = cmdH.ExecuteNonQuery()
                        ' Updates every detail row of the purchase with the full amounts. This
                        ' matches the single line of qty 1 that the insert branch creates.
                        Dim updD As String = "UPDATE purchase_details SET cost_price=@ex, vat_amt=@vt, total_amt=@gt WHERE purchase_id=@pid"
                        Dim cmdD As New MySqlCommand(updD, dbConn, trans)
                        cmdD.Parameters.AddWithValue("@ex", exclVat)
                        cmdD.Parameters.AddWithValue("@vt", vatAmt)
                        cmdD.Parameters.AddWithValue("@gt", totalIncVat)
                        cmdD.Parameters.AddWithValue("@pid", EditPurchaseID)
                        cmdD.ExecuteNonQuery()

                        ' Throwing here sends control to the inner Catch, which rolls back the
                        ' reversal, the ledger delete and the detail update.
                        If rowsAffected = 0 Then Throw New Exception("Failed to update Purchase Header. Record not found.")

                        ' The ledger is reposted with the new total and payment type under the
                        ' same purchase ID.
                        PostSupplierLedger(SelectedSupplierID, totalIncVat, cmbPaymentType.Text, txtInvoiceNo.Text, EditPurchaseID, SelectedDate, dbConn, trans)
                        LogActivity("EDIT_PURCHASE", "Updated Quick Purchase Inv: " & txtInvoiceNo.Text & " (New Type: " & cmbPaymentType.Text & ")")

                    Else
                        ' New bills are stored as Completed and tagged with the current user.
                        Dim sqlH As String = "INSERT INTO purchase_header (supp_inv_no, txn_date, supp_id, total_amount_excl_vat, total_vat_amount, grand_total, payment_type, user_id, status, remarks) VALUES (@inv, @dt, @sid, @ex, @vt, @gt, @pt, @uid, 'Completed', 'QUICK PURCHASE')"
                        Dim cmdH As New MySqlCommand(sqlH, dbConn, trans)
                        cmdH.Parameters.AddWithValue("@inv", txtInvoiceNo.Text.Trim())
                        cmdH.Parameters.AddWithValue("@dt", SelectedDate)
                        cmdH.Parameters.AddWithValue("@sid", SelectedSupplierID)
                        cmdH.Parameters.AddWithValue("@ex", exclVat)
                        cmdH.Parameters.AddWithValue("@vt", vatAmt)
                        cmdH.Parameters.AddWithValue("@gt", totalIncVat)
                        cmdH.Parameters.AddWithValue("@pt", cmbPaymentType.Text)
                        cmdH.Parameters.AddWithValue("@uid", CurrentUserID)
                        cmdH.ExecuteNonQuery()
                        ' The header's auto-increment ID links the detail line and the ledger
                        ' entry to this bill.
                        Dim newPurchaseID As Integer = Convert.ToInt32(cmdH.LastInsertedId)

                        ' One line of the general item with quantity 1, so the cost price equals
                        ' the whole amount before VAT.
                        Dim sqlD As String = "INSERT INTO purchase_details (purchase_id, prod_id, qty, cost_price, vat_amt, total_amt) VALUES (@pid, @prod, 1, @cost, @vat, @tot)"
                        Dim cmdD As New MySqlCommand(sqlD, dbConn, trans)
                        cmdD.Parameters.AddWithValue("@pid", newPurchaseID)
                        cmdD.Parameters.AddWithValue("@prod", genericProdID)
                        cmdD.Parameters.AddWithValue("@cost", exclVat)
                        cmdD.Parameters.AddWithValue("@vat", vatAmt)
                        cmdD.Parameters.AddWithValue("@tot", totalIncVat)
                        cmdD.ExecuteNonQuery()

                        PostSupplierLedger(SelectedSupplierID, totalIncVat, cmbPaymentType.Text, txtInvoiceNo.Text, newPurchaseID, SelectedDate, dbConn, trans)
                    End If

                    ' Nothing written through trans is permanent until this commit. Any exception
                    ' before it undoes them all.
                    trans.Commit()
                    If EditPurchaseID = 0 Then LogActivity("QUICK_PURCHASE", "Quick Purchase Inv: " & txtInvoiceNo.Text & " | Amt: " & totalIncVat.ToString("N2"))
                    MsgBox("Quick Purchase Saved Successfully!", MsgBoxStyle.Information)
                    ' Setting DialogResult to OK tells a caller using ShowDialog that a purchase
                    ' was saved.
                    Me.DialogResult = DialogResult.OK
                    Me.Close()

                Catch ex As Exception
                    ' Undoes all writes made under trans; the form stays open so the user can
                    ' retry.
                    trans.Rollback()
                    MsgBox("Transaction Error: " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception
            MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            ' Runs on every path, including validation passing but ConnectDB returning False, in
            ' which case nothing is saved and no message is shown.
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the prod_id of the product named General Items, creating it when none exists. Every
    ''' quick purchase line points to this product.
    ''' </summary>
    Private Function GetOrCreateGeneralItem() As Integer
        Dim prodID As Integer = 0
        ' LIMIT 1 means that when several rows share the name, whichever one MySQL returns first
        ' is used.
        Dim result As Object = New MySqlCommand("SELECT prod_id FROM products WHERE item_name = 'General Items' LIMIT 1", dbConn).ExecuteScalar()

        If result IsNot Nothing AndAlso Not IsDBNull(result) Then
            prodID = Convert.ToInt32(result)
        Else
            ' Uses the lowest existing category and unit IDs. MIN over an empty table is NULL, so
            ' IFNULL falls back to 1.
            Dim catId As Integer = Convert.ToInt32(New MySqlCommand("SELECT IFNULL(MIN(cat_id), 1) FROM categories", dbConn).ExecuteScalar())
            Dim unitId As Integer = Convert.ToInt32(New MySqlCommand("SELECT IFNULL(MIN(unit_id), 1) FROM units", dbConn).ExecuteScalar())

            ' Creates the product with zero prices and zero stock, so it adds nothing to stock
            ' value.
            Dim sql As String = "INSERT INTO products " &
                                "(item_code, barcode, item_name, cat_id, unit_id, cost_price, purchase_price, sale_price, stock_qty, is_active) " &
                                "VALUES ('GEN-000', 'GEN-000', 'General Items', @cat, @unit, 0, 0, 0, 0, 0)"
            Dim pCmd As New MySqlCommand(sql, dbConn)
            pCmd.Parameters.AddWithValue("@cat", catId)
            pCmd.Parameters.AddWithValue("@unit", unitId)
            pCmd.ExecuteNonQuery()
            ' The new product's auto-increment ID is returned, so the first quick purchase can use
            ' it straight away.
            prodID = Convert.ToInt32(pCmd.LastInsertedId)
        End If
        Return prodID
    End Function

    ''' <summary>
    ''' Fills the form from the stored header and keeps the old amount and payment type for the
    ''' reversal at save. It needs EditPurchaseID set and the controls already built.
    ''' </summary>
    Private Sub LoadOldPurchaseData()
        Try
            If ConnectDB() Then
                ' LEFT JOIN keeps the header even when its supplier row is gone; the supplier name
                ' then shows blank.
                Dim cmd As New MySqlCommand("SELECT h.supp_inv_no, h.supp_id, h.grand_total, h.payment_type, h.txn_date, s.company_name " &
                                            "FROM purchase_header h " &
                                            "LEFT JOIN suppliers s ON h.supp_id = s.supp_id " &
                                            "WHERE h.purchase_id = @id", dbConn)
                cmd.Parameters.AddWithValue("@id", EditPurchaseID)
                Dim dr As MySqlDataReader = cmd.ExecuteReader

                If dr.Read() Then
                    txtInvoiceNo.Text = dr("supp_inv_no").ToString()
                    SelectedSupplierID = Convert.ToInt32(dr("supp_id"))
                    txtSupplier.Text = dr("company_name").ToString()
                    OldAmount = Convert.ToDecimal(dr("grand_total"))
                    txtAmount.Text = OldAmount.ToString("N2")
                    OldPaymentType = dr("payment_type").ToString()
                    ' Setting Text on the drop-down list selects the item with the matching text.
                    cmbPaymentType.Text = OldPaymentType
                    ' A NULL txn_date falls back to the current date and time.
                    SelectedDate = If(IsDBNull(dr("txn_date")), Now, Convert.ToDateTime(dr("txn_date")))
                    txtDate.Text = SelectedDate.ToString("dd-MM-yyyy")

                    ' Supplier search is disabled so the supplier, and with it the balance
                    ' reversed at save, stay the same as when the bill was first saved.
                    btnSuppSearch.Enabled = False
                    cmbPaymentType.Enabled = True
                End If
                dr.Close()
            End If
        Catch ex As Exception
            ' Silent fail
        Finally
            DisconnectDB()
        End Try
    End Sub

End Class
