Imports MySql.Data.MySqlClient

''' <summary>
''' Form for entering a supplier bill as one VAT-inclusive total; it either inserts a new purchase
''' or, when EditPurchaseID is set before showing, rewrites an existing one, always inside one
''' transaction.
''' </summary>
Public Class frmQuickPurchase

    ' --- VARIABLES ---
    Public EditPurchaseID As Integer = 0
    ''' <summary>
    ''' Grand total read from the stored purchase in edit mode; a CREDIT edit subtracts it from the
    ''' supplier balance before the new total is posted.
    ''' </summary>
    Private OldAmount As Decimal = 0D
    ''' <summary>
    ''' Payment type as stored before the edit; only a value of CREDIT (any case) triggers the
    ''' balance reversal on save.
    ''' </summary>
    Private OldPaymentType As String = ""
    ''' <summary>
    ''' Stays 0 until a supplier is picked or an existing purchase is loaded, and save refuses to
    ''' run while it is 0.
    ''' </summary>
    Private SelectedSupplierID As Integer = 0
    ''' <summary>
    ''' Starts at the moment the form is created and is shown in txtDate when the layout is built;
    ''' the save writes this value, not the text box.
    ''' </summary>
    Private SelectedDate As DateTime = Now

    ' ==========================================
    '           INITIALIZATION
    ' ==========================================
    Private Sub frmQuickPurchase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Form Setup
        Me.Text = "Quick Purchase Entry (Non-Stock)"
        ' Form settings are applied here at load time, after the designer's InitializeComponent
        ' size and title.
        Me.Size = New Size(800, 600)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.BackColor = Color.WhiteSmoke

        ' 2. Build Layout
        SetupLayout()

        ' 3. APPLY THEME (Ocean Blue Mode)
        modTheme.ApplyTheme(Me)

        ' Override Theme Colors
        btnSave.BackColor = Color.SeaGreen ' Keep Save button Green for safety
        ' These overrides come after ApplyTheme, so they are the last values assigned to these two
        ' controls.
        txtAmount.BackColor = Color.LightYellow ' Make amount stand out
        txtAmount.Font = New Font("Segoe UI", 16, FontStyle.Bold)

        ' 4. Check Mode (New vs Edit)
        If EditPurchaseID > 0 Then
            lblTitle.Text = "✏️ EDIT QUICK PURCHASE"
            btnSave.Text = "💾 UPDATE PURCHASE"
            btnSave.BackColor = Color.DarkOrange
            ' Must run after SetupLayout, because it writes into controls that only exist once
            ' SetupLayout has created them.
            LoadOldPurchaseData()
        End If
    End Sub

    ''' <summary>
    ''' Builds every control in code at fixed pixel positions; assigning new buttons and txtAmount
    ''' to their WithEvents fields is what connects the Handles clauses below.
    ''' </summary>
    Private Sub SetupLayout()
        ' Title
        lblTitle = New Label With {
            .Text = "⚡ QUICK PURCHASE",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .Location = New Point(20, 20),
            .AutoSize = True,
            .ForeColor = Color.DarkOrange
        }
        Me.Controls.Add(lblTitle)

        ' --- 1. SUPPLIER SELECTION ---
        Dim lblSupp = New Label With {.Text = "Supplier:", .Location = New Point(20, 70), .AutoSize = True}
        ' Read-only so the supplier name can only come from the search dialog, keeping it matched
        ' with SelectedSupplierID.
        txtSupplier = New TextBox With {.Location = New Point(120, 68), .Width = 250, .ReadOnly = True}
        btnSuppSearch = New Button With {.Text = "🔍", .Location = New Point(380, 67), .Size = New Size(40, 28), .FlatStyle = FlatStyle.Flat}

        Me.Controls.Add(lblSupp)
        Me.Controls.Add(txtSupplier)
        Me.Controls.Add(btnSuppSearch)

        ' --- 2. INVOICE NUMBER ---
        Dim lblInv = New Label With {.Text = "Invoice No:", .Location = New Point(20, 110), .AutoSize = True}
        txtInvoiceNo = New TextBox With {.Location = New Point(120, 108), .Width = 250}

        Me.Controls.Add(lblInv)
        Me.Controls.Add(txtInvoiceNo)

        ' --- 3. DATE ---
        Dim lblDate = New Label With {.Text = "Bill Date:", .Location = New Point(20, 150), .AutoSize = True}
        ' Read-only display of SelectedDate in dd-MM-yyyy, for example 07-03-2025; it is only
        ' changed through the date button or when an existing purchase loads.
        txtDate = New TextBox With {.Location = New Point(120, 148), .Width = 200, .ReadOnly = True, .Text = SelectedDate.ToString("dd-MM-yyyy"), .Cursor = Cursors.Hand}
        btnChangeDate = New Button With {.Text = "📅", .Location = New Point(330, 147), .Size = New Size(40, 28), .FlatStyle = FlatStyle.Flat}

        Me.Controls.Add(lblDate)
        Me.Controls.Add(txtDate)
        Me.Controls.Add(btnChangeDate)

        ' --- 4. PAYMENT TYPE ---
        Dim lblType = New Label With {.Text = "Payment:", .Location = New Point(20, 190), .AutoSize = True}
        cmbPaymentType = New ComboBox With {
            .Location = New Point(120, 188),
            .Width = 250,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' Default Options
        cmbPaymentType.Items.AddRange(New String() {"CASH", "CARD", "CREDIT"})
        ' Index 1 of CASH, CARD, CREDIT, so a new purchase starts as CARD.
        cmbPaymentType.SelectedIndex = 1 ' Default to CARD

        Me.Controls.Add(lblType)
        Me.Controls.Add(cmbPaymentType)

        ' --- 5. AMOUNT (The Big One) ---
        Dim lblAmt = New Label With {.Text = "Total Amount" & vbCrLf & "(Incl. VAT):", .Location = New Point(20, 235), .AutoSize = True}
        ' Read-only, so the amount changes only through the NumPad dialog or when an existing
        ' purchase loads; its "0.00" start value fails the greater-than-zero check on save.
        txtAmount = New TextBox With {
            .Location = New Point(120, 230),
            .Width = 250,
            .ReadOnly = True, ' Forces user to use NumPad
            .Text = "0.00",
            .TextAlign = HorizontalAlignment.Right,
            .Cursor = Cursors.Hand
        }
        ' (Styling applied in Load)

        Me.Controls.Add(lblAmt)
        Me.Controls.Add(txtAmount)

        ' Helper Text
        Dim lblHelp = New Label With {
            .Text = "Click amount box to open NumPad",
            .Location = New Point(120, 270),
            .AutoSize = True,
            .ForeColor = Color.Gray,
            .Font = New Font("Segoe UI", 8)
        }
        Me.Controls.Add(lblHelp)

        ' --- ACTION BUTTONS ---
        btnSave = New Button With {
            .Text = "✅ SAVE PURCHASE",
            .Location = New Point(120, 310),
            .Size = New Size(150, 50),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        btnCancel = New Button With {
            .Text = "CANCEL",
            .Location = New Point(280, 310),
            .Size = New Size(90, 50),
            .FlatStyle = FlatStyle.Flat
        }

        Me.Controls.Add(btnSave)
        Me.Controls.Add(btnCancel)
    End Sub

    ' ==========================================
    '           EVENT HANDLERS
    ' ==========================================
    Private Sub txtAmount_Click(sender As Object, e As EventArgs) Handles txtAmount.Click
        ' Open the NumPad
        Using p As New frmNumPad("Enter Bill Amount", modHelpers.GetSafeDec(txtAmount.Text))

        ' The NumPad opens with the current amount; on cancel the box keeps its old text.
        If p.ShowDialog() = DialogResult.OK Then
            ' Stored as N2 text, and the save reads the number back from this text with
            ' GetSafeDec.
            txtAmount.Text = p.EnteredValue.ToString("N2")
        End If
        End Using
    End Sub

    Private Sub btnChangeDate_Click(sender As Object, e As EventArgs) Handles btnChangeDate.Click
        ' The picker is given the current date, and whatever it returns replaces SelectedDate
        ' before the box is refreshed.
        SelectedDate = modTheme.GetDate(SelectedDate)
        txtDate.Text = SelectedDate.ToString("dd-MM-yyyy")
    End Sub

    Private Sub btnSuppSearch_Click(sender As Object, e As EventArgs) Handles btnSuppSearch.Click
        Dim f As New frmSupplierList()
        ' The ID and the name are both taken only on OK, so a cancelled search leaves the previous
        ' supplier in place.
        If f.ShowDialog() = DialogResult.OK Then
            SelectedSupplierID = f.SelectedID
            txtSupplier.Text = f.SelectedName
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks the inputs, splits the total into net and VAT, then in one transaction either updates
    ''' the existing purchase or inserts a new header and detail line, posts to the supplier ledger,
    ''' commits and returns OK to the caller.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' 1. VALIDATION
        If SelectedSupplierID = 0 Then
            MsgBox("Please select a supplier.", vbExclamation) : Return
        End If
        If txtInvoiceNo.Text.Trim = "" Then
            MsgBox("Please enter an Invoice Number.", vbExclamation) : Return
        End If
        ' Zero, negative or unreadable amounts stop the save before any database work.
        If GetSafeDec(txtAmount.Text) <= 0 Then
            MsgBox("Amount must be greater than zero.", vbExclamation) : Return
        End If

        ' 2. DEFINE VALUES
        Dim TotalAmt As Decimal = GetSafeDec(txtAmount.Text)
        ' Fixed 5% rate; the entered amount is treated as already including VAT.
        Dim VatRate As Decimal = 0.05D
        ' The net amount is backed out of the gross: 105.00 / 1.05 = 100.00, so TotalVat = 105.00
        ' − 100.00 = 5.00.
        Dim ExclVat As Decimal = TotalAmt / (1 + VatRate)
        Dim TotalVat As Decimal = TotalAmt - ExclVat

        ' 3. CRITICAL DB OPERATION
        Try
            ' If the connection fails, nothing is saved, and the Finally block still calls
            ' DisconnectDB.
            If ConnectDB() Then

                ' A. VALIDATE & PREPARE GENERAL ITEM
                Dim GenItemID As Integer = GetOrCreateGeneralItem()

                ' B. START TRANSACTION
                Dim trans As MySqlTransaction = dbConn.BeginTransaction()

                ' Any failure from here to the commit rolls back every statement run on trans.
                Try
                    ' --- HANDLE EDIT vs SAVE ---

                    If EditPurchaseID > 0 Then

                        ' --- EDIT MODE ---

                        ' 0. Reverse Old Supplier Balance if OLD was CREDIT
                        If OldPaymentType.ToUpper = "CREDIT" Then
                            ' Removes the old credit amount from the supplier's balance. Supplier
                            ' search is disabled in edit mode, so SelectedSupplierID is still the
                            ' supplier charged originally.
                            Dim cmdRevBal As New MySqlCommand("UPDATE suppliers SET balance = balance - @old WHERE supp_id = @sid", dbConn, trans)
                            cmdRevBal.Parameters.AddWithValue("@old", OldAmount)
                            cmdRevBal.Parameters.AddWithValue("@sid", SelectedSupplierID)
                            cmdRevBal.ExecuteNonQuery()
                        End If

                        ' 1. CLEANUP: Delete old payments ALWAYS for edits to ensure a clean state for the new entry
                        Dim cmdClean As String = "DELETE FROM supplier_ledger WHERE purchase_id = @pid"
                        ' Every ledger row for this purchase is removed before PostSupplierLedger
                        ' runs again, so an edit never leaves the old and new postings side by
                        ' side.
                        Dim cmdClr As New MySqlCommand(cmdClean, dbConn, trans)
                        cmdClr.Parameters.AddWithValue("@pid", EditPurchaseID)
                        cmdClr.ExecuteNonQuery()

                        ' 2. UPDATE HEADER
                        Dim sqlUp As String = "UPDATE purchase_header SET supp_inv_no=@inv, txn_date=@dt, supp_id=@sid, total_amount_excl_vat=@ex, total_vat_amount=@vt, grand_total=@gt, payment_type=@pt, remarks='QUICK PURCHASE' WHERE purchase_id=@pid"
                        Dim cmdUp As New MySqlCommand(sqlUp, dbConn, trans)
                        cmdUp.Parameters.AddWithValue("@inv", txtInvoiceNo.Text.Trim)
                        cmdUp.Parameters.AddWithValue("@dt", SelectedDate)
                        cmdUp.Parameters.AddWithValue("@sid", SelectedSupplierID)
                        cmdUp.Parameters.AddWithValue("@ex", ExclVat)
                        cmdUp.Parameters.AddWithValue("@vt", TotalVat)
                        cmdUp.Parameters.AddWithValue("@gt", TotalAmt)
                        cmdUp.Parameters.AddWithValue("@pt", cmbPaymentType.Text)
                        cmdUp.Parameters.AddWithValue("@pid", EditPurchaseID)

                        ' Row count of the header update, checked only after the detail update has
                        ' also run.
                        Dim rowCount As Integer = cmdUp.ExecuteNonQuery()

                        ' Update Details (to keep numbers in sync)
                        Dim sqlDet As String = "UPDATE purchase_details SET cost_price=@ex, vat_amt=@vt, total_amt=@gt WHERE purchase_id=@pid"
                        ' Updates every detail row of the purchase with the full totals; insert
                        ' mode writes exactly one detail row with qty 1.
                        Dim cmdDet As New MySqlCommand(sqlDet, dbConn, trans)
                        cmdDet.Parameters.AddWithValue("@ex", ExclVat)
                        cmdDet.Parameters.AddWithValue("@vt", TotalVat)
                        cmdDet.Parameters.AddWithValue("@gt", TotalAmt)
                        cmdDet.Parameters.AddWithValue("@pid", EditPurchaseID)
                        cmdDet.ExecuteNonQuery()

                        ' Throwing here sends control to the inner Catch, which rolls back the
                        ' balance reversal, the ledger delete and both updates.
                        If rowCount = 0 Then Throw New Exception("Failed to update Purchase Header. Record not found.")

                        ' 3. HANDLE PAYMENT LOGIC
                        PostSupplierLedger(SelectedSupplierID, TotalAmt, cmbPaymentType.Text, txtInvoiceNo.Text, EditPurchaseID, SelectedDate, dbConn, trans)

                        ' This entry is written before the commit, and a second QUICK_PURCHASE
                        ' entry with the amount follows once the commit succeeds.
                        LogActivity("EDIT_PURCHASE", "Updated Quick Purchase Inv: " & txtInvoiceNo.Text & " (New Type: " & cmbPaymentType.Text & ")")

                    Else

                        ' --- INSERT MODE ---

                        ' 1. Insert Header
                        Dim sqlH As String = "INSERT INTO purchase_header (supp_inv_no, txn_date, supp_id, total_amount_excl_vat, total_vat_amount, grand_total, payment_type, user_id, status, remarks) VALUES (@inv, @dt, @sid, @ex, @vt, @gt, @pt, @uid, 'Completed', 'QUICK PURCHASE')"
                        ' The header is created with status Completed, and its user_id comes from
                        ' CurrentUserID.
                        Dim cmdH As New MySqlCommand(sqlH, dbConn, trans)
                        cmdH.Parameters.AddWithValue("@inv", txtInvoiceNo.Text.Trim)
                        cmdH.Parameters.AddWithValue("@dt", SelectedDate)
                        cmdH.Parameters.AddWithValue("@sid", SelectedSupplierID)
                        cmdH.Parameters.AddWithValue("@ex", ExclVat)
                        cmdH.Parameters.AddWithValue("@vt", TotalVat)
                        cmdH.Parameters.AddWithValue("@gt", TotalAmt)
                        cmdH.Parameters.AddWithValue("@pt", cmbPaymentType.Text)
                        cmdH.Parameters.AddWithValue("@uid", CurrentUserID)
                        cmdH.ExecuteNonQuery()

                        ' Auto-increment ID of the header just inserted on this command, used to
                        ' link the detail row and the ledger posting.
                        Dim PurchaseID As Integer = Convert.ToInt32(cmdH.LastInsertedId)

                        ' 2. INSERT DETAIL
                        Dim sqlD As String = "INSERT INTO purchase_details (purchase_id, prod_id, qty, cost_price, vat_amt, total_amt) VALUES (@pid, @prod, 1, @cost, @vat, @tot)"
                        ' One line against the shared general item, with qty 1, so the detail
                        ' totals equal the header totals.
                        Dim cmdD As New MySqlCommand(sqlD, dbConn, trans)
                        cmdD.Parameters.AddWithValue("@pid", PurchaseID)
                        cmdD.Parameters.AddWithValue("@prod", GenItemID)
                        cmdD.Parameters.AddWithValue("@cost", ExclVat)
                        cmdD.Parameters.AddWithValue("@vat", TotalVat)
                        cmdD.Parameters.AddWithValue("@tot", TotalAmt)
                        cmdD.ExecuteNonQuery()

                        ' 3. HANDLE PAYMENT LOGIC
                        PostSupplierLedger(SelectedSupplierID, TotalAmt, cmbPaymentType.Text, txtInvoiceNo.Text, PurchaseID, SelectedDate, dbConn, trans)

                        ' Same sequence as in edit mode: this entry is written before the commit
                        ' and another follows after it.
                        LogActivity("QUICK_PURCHASE", "Quick Purchase Inv: " & txtInvoiceNo.Text)

                    End If

                    ' --- END EDIT vs SAVE ---

                    trans.Commit()

                    ' AUDIT LOG (Success State)
                    LogActivity("QUICK_PURCHASE", "Quick Purchase Inv: " & txtInvoiceNo.Text & " | Amt: " & TotalAmt.ToString("N2"))

                    ' Reached only after a successful commit.
                    MsgBox("Quick Purchase Saved Successfully!", vbInformation)

                    ' RETURN DIALOG RESULT TO PARENT FORM
                    Me.DialogResult = DialogResult.OK
                    ' The caller sees DialogResult.OK only on this success path, so it can refresh
                    ' its lists.
                    Me.Close()

                Catch exInner As Exception
                    ' Any error inside the transaction lands here; the form stays open with its
                    ' values, so the user can correct them and save again.
                    trans.Rollback()
                    MsgBox("Transaction Error: " & exInner.Message, vbCritical)
                End Try

            End If
        Catch ex As Exception
            ' Catches errors raised before the transaction exists, such as a failed connection or
            ' a failed general-item lookup or insert.
            MsgBox("Database Error: " & ex.Message, vbCritical)
        Finally
            ' Runs on every path, including success, validation-free early exits inside the Try,
            ' and errors.
            DisconnectDB()
        End Try
    End Sub

    ' Helper: Find or Create "General Items" product
    Private Function GetOrCreateGeneralItem() As Integer
        ' Returns the prod_id of the product named General Items, creating that product if none
        ' exists.
        Dim ItemID As Integer = 0
        ' This runs on dbConn without the save's transaction and before it starts, so a product
        ' created here stays even if the later save rolls back.
        Dim cmd As New MySqlCommand("SELECT prod_id FROM products WHERE item_name = 'General Items' LIMIT 1", dbConn)
        Dim res = cmd.ExecuteScalar()

        ' ExecuteScalar gives Nothing when no row matches, and the DBNull test covers a row whose
        ' prod_id is null; either case leads to creating the product.
        If res IsNot Nothing AndAlso Not IsDBNull(res) Then
            ItemID = Convert.ToInt32(res)
        Else
            ' Create it on the fly 
            Dim cmdCat = New MySqlCommand("SELECT IFNULL(MIN(cat_id), 1) FROM categories", dbConn)
            ' IFNULL yields 1 when categories is empty, so the new product gets cat_id 1; the same
            ' fallback is used for units below.
            Dim catID = Convert.ToInt32(cmdCat.ExecuteScalar())

            Dim cmdUnit = New MySqlCommand("SELECT IFNULL(MIN(unit_id), 1) FROM units", dbConn)
            Dim unitID = Convert.ToInt32(cmdUnit.ExecuteScalar())

            ' Fixed code and barcode GEN-000, with zero prices and zero stock, because quick
            ' purchases never move stock.
            Dim newSql As String = "INSERT INTO products (item_code, barcode, item_name, cat_id, unit_id, cost_price, purchase_price, sale_price, stock_qty) VALUES ('GEN-000', 'GEN-000', 'General Items', @cat, @unit, 0, 0, 0, 0)"
            Dim cmdCreate As New MySqlCommand(newSql, dbConn)
            cmdCreate.Parameters.AddWithValue("@cat", catID)
            cmdCreate.Parameters.AddWithValue("@unit", unitID)
            cmdCreate.ExecuteNonQuery()

            ' Auto-increment ID of the product just inserted.
            ItemID = Convert.ToInt32(cmdCreate.LastInsertedId)
        End If
        Return ItemID
    End Function

    ' Load existing purchase data for editing
    Private Sub LoadOldPurchaseData()
        ' Fills the form from an existing purchase and records OldAmount and OldPaymentType for
        ' the save's reversal logic.
        Try
            If ConnectDB() Then
                ' A LEFT JOIN still returns the header if its supplier row is missing; in that
                ' case the supplier box is left blank.
                Dim sql As String = "SELECT h.supp_inv_no, h.supp_id, h.grand_total, h.payment_type, h.txn_date, s.company_name " &
                                   "FROM purchase_header h LEFT JOIN suppliers s ON h.supp_id = s.supp_id " &
                                   "WHERE h.purchase_id = @id"
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@id", EditPurchaseID)

                Dim r As MySqlDataReader = cmd.ExecuteReader()
                If r.Read() Then
                    txtInvoiceNo.Text = r("supp_inv_no").ToString()
                    SelectedSupplierID = Convert.ToInt32(r("supp_id"))
                    txtSupplier.Text = r("company_name").ToString()

                    ' Load old values into state variables for editing context
                    OldAmount = Convert.ToDecimal(r("grand_total"))
                    txtAmount.Text = OldAmount.ToString("N2")

                    OldPaymentType = r("payment_type").ToString()
                    ' Selects the stored payment type in the drop-down, so a save without changes
                    ' posts under the same type.
                    cmbPaymentType.Text = OldPaymentType

                    ' A null transaction date falls back to the current time.
                    SelectedDate = If(IsDBNull(r("txn_date")), Now, Convert.ToDateTime(r("txn_date")))
                    txtDate.Text = SelectedDate.ToString("dd-MM-yyyy")

                    ' Locked because the balance reversal on save uses SelectedSupplierID and must
                    ' charge back the supplier that was loaded here.
                    btnSuppSearch.Enabled = False ' Lock Supplier on Edit
                    cmbPaymentType.Enabled = True ' Allow editing payment type on Edit
                End If
                ' The reader is closed before the Finally block disconnects.
                r.Close()
            End If
        Catch ex As Exception
            MsgBox("Database Error: " & ex.Message, vbCritical)
            btnSave.Enabled = False
        Finally
            ' Runs on every path, whether the record was found or not.
            DisconnectDB()
        End Try
    End Sub

End Class
