Imports MySql.Data.MySqlClient

Partial Public Class frmPOS
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the module-level Print* values from the screen and the database; PrintReceipt calls it
    ''' before modPrinting.PrintReceipt, which reads those values. Failed customer or date lookups
    ''' are swallowed and leave blanks or the current time instead of stopping the print.
    ''' </summary>
    Public Sub PreparePrintData(invoiceNo As String, Optional payMode As String = "")
        ' Get Customer Details
        Dim cAddress As String = ""
        Dim cPhone As String = ""
        Dim cTRN As String = ""
        Try
            ' Customer values of 1 or below skip the lookup, so address, phone and TRN print blank
            ' for them.
            If cmbCustomer.SelectedValue IsNot Nothing AndAlso Convert.ToInt32(cmbCustomer.SelectedValue) > 1 Then
                Dim openedHere As Boolean = False
                ' openedHere is true only when this block made the connection, so a connection
                ' that was already open is not closed by this method.
                If dbConn Is Nothing OrElse dbConn.State <> ConnectionState.Open Then openedHere = ConnectDB()
                ' One row per cust_id is expected; only the first row read is used, and DBNull
                ' columns become empty strings.
                Using cmdCust As New MySqlCommand("SELECT address, phone, trn FROM customers WHERE cust_id=" & Convert.ToInt32(cmbCustomer.SelectedValue), dbConn)
                    Using rCust As MySqlDataReader = cmdCust.ExecuteReader
                        If rCust.Read Then
                            cAddress = If(IsDBNull(rCust("address")), "", rCust("address").ToString)
                            cPhone = If(IsDBNull(rCust("phone")), "", rCust("phone").ToString)
                            cTRN = If(IsDBNull(rCust("trn")), "", rCust("trn").ToString)
                        End If
                    End Using
                End Using
                If openedHere Then DisconnectDB()
            End If
        Catch
        End Try
        ' Set before the date query so the invoice number is stored even when that query fails.
        PrintInvoiceNo = invoiceNo
        ' --- FETCH DATE FROM DATABASE ---
        Dim billDate As String = ""
        ' Stays as the current time when the invoice is not yet in sales_header or the query
        ' fails.
        Dim dateTimeObj As DateTime = Now

        Try
            If ConnectDB() Then
                Using cmdDate As New MySqlCommand("SELECT invoice_date FROM sales_header WHERE invoice_no=@inv", dbConn)
                    cmdDate.Parameters.AddWithValue("@inv", invoiceNo)
                    ' ExecuteScalar gives Nothing when no row matches and DBNull when invoice_date
                    ' is null; both cases keep the fallback time.
                    Dim dbDateObj = cmdDate.ExecuteScalar()

                    If dbDateObj IsNot Nothing AndAlso Not IsDBNull(dbDateObj) Then
                        dateTimeObj = Convert.ToDateTime(dbDateObj)
                    End If
                End Using
            End If
        Catch
        End Try

        ' Format the date properly
        billDate = dateTimeObj.ToString("dd-MM-yyyy hh:mm tt")
        ' Format gives day-month-year with a 12-hour clock and AM/PM marker.
        PrintDate = billDate
        ' Basic Details
        PrintCustomer = cmbCustomer.Text
        PrintCustAddress = cAddress
        PrintCustPhone = cPhone
        PrintCustTRN = cTRN

        ' Totals are taken as the label text, so they print exactly as displayed and not as
        ' recomputed numbers.
        PrintTotal = lblGrandTotal.Text
        PrintSubTotal = lblSubTotal.Text
        PrintVAT = lblVAT.Text

        ' --- OTHER CHARGES & ROUND OFF ---
        PrintOtherCharges = currentOtherCharges.ToString("N2")
        ' "Round Off: 0.25" becomes "0.25"; a label without that prefix is only trimmed.
        PrintRoundOff = lblRoundOff.Text.Replace("Round Off: ", "").Trim()
        ' "Bal: 150.00 AED" becomes "150.00".
        PrintOldBalance = lblCustBalance.Text.Replace("Bal:", "").Replace("Bal:", "").Replace("AED", "").Trim()

        ' --- REMARKS ---
        PrintRemark = CurrentBillRemark

        ' --- PAYMENT MODE ---
        ' Use passed argument if provided, else fallback to global
        If payMode <> "" Then
            ' An explicit payMode wins; an empty string means "use SelectedPayMode".
            PrintPaymentMode = payMode
        Else
            PrintPaymentMode = SelectedPayMode
        End If
        ' -------------------------

        ' Collect Items from Grid
        Dim dtItems As New DataTable
        ' Columns are added without a type, so each holds strings; the names match the grid column
        ' names the printer reads.
        dtItems.Columns.Add("colName")
        dtItems.Columns.Add("colArabicName")
        dtItems.Columns.Add("colQty")
        dtItems.Columns.Add("colPrice")
        dtItems.Columns.Add("colTotal")
        dtItems.Columns.Add("colBarcode")
        dtItems.Columns.Add("colMark")
        dtItems.Columns.Add("colSNo")

        ' Every grid row becomes one print row in grid order, so the printed order follows the
        ' serial numbers.
        For Each r As DataGridViewRow In gridCart.Rows
            Dim arabicName As String = ""
            ' Arabic name is optional; grids without colArabicName print it blank.
            If gridCart.Columns.Contains("colArabicName") AndAlso Not IsDBNull(r.Cells("colArabicName").Value) Then
                arabicName = r.Cells("colArabicName").Value.ToString
            End If
            ' Barcode prefers colBarcode and falls back to the item code, so a row with neither
            ' prints an empty code.
            Dim bCode As String = ""
            ' Try colBarcode first, then colCode
            If gridCart.Columns.Contains("colBarcode") AndAlso r.Cells("colBarcode").Value IsNot Nothing AndAlso Not IsDBNull(r.Cells("colBarcode").Value) Then
                bCode = r.Cells("colBarcode").Value.ToString()
            ElseIf gridCart.Columns.Contains("colCode") AndAlso r.Cells("colCode").Value IsNot Nothing AndAlso Not IsDBNull(r.Cells("colCode").Value) Then
                bCode = r.Cells("colCode").Value.ToString() ' Use Item Code as fallback
            End If
            ' Row Tag carries the mark flag; a Tag holding a cost price from AddToGrid is not
            ' "MARKED", so such rows print "NO".
            Dim mark As String = "NO"
            If r.Tag IsNot Nothing AndAlso r.Tag.ToString() = "MARKED" Then mark = "YES"
            ' Values are passed in the same order as the columns were added above, ending with the
            ' serial number.
            dtItems.Rows.Add(r.Cells("colName").Value, arabicName, r.Cells("colQty").Value, r.Cells("colPrice").Value, r.Cells("colTotal").Value, bCode, mark, r.Cells("colSNo").Value)
        Next
        ' Replaces any earlier item table, so each print sees only the current cart.
        PrintItems = dtItems
    End Sub

    ''' <summary>
    ''' Order matters: PreparePrintData must fill the Print* values before modPrinting.PrintReceipt
    ''' reads them.
    ''' </summary>
    Private Sub PrintReceipt(invoiceNo As String, Optional payMode As String = "")

        ' 1. Load all data into the module
        PreparePrintData(invoiceNo, payMode)

        ' 2. Call the printing function from modPrinting
        modPrinting.PrintReceipt()

    End Sub

    ''' <summary>
    ''' Starts a fresh bill without asking first, unlike btnClear_Click, and sets the save button to
    ''' its full SAVE / PRINT text.
    ''' </summary>
    Private Sub btnNewBill_Click(sender As Object, e As EventArgs) Handles btnNewBill.Click
        ' 1. Clear Inputs
        ResetInputs()

        ' 2. Clear Grid & Totals
        gridCart.Rows.Clear()
        ' Runs after the grid is emptied, so the totals are worked out against no rows.
        CalculateTotals()

        ' 3. Reset Customer to Walk-in (Index 0)
        If cmbCustomer.Items.Count > 0 Then cmbCustomer.SelectedIndex = 0
        lblCustBalance.Text = "Bal: 0.00"

        ' 4. Reset Payment to Cash
        SelectedPayMode = "CASH"
        UpdateModeVisuals()

        ' 5. RESET TO NEW BILL STATE
        If btnDeleteBill IsNot Nothing Then btnDeleteBill.Visible = False
        ' Once this is zero, OpenHistory and OpenSalesReturn are allowed to run again.
        CurrentEditingInvoiceID = 0 ' <--- CRITICAL: Reset ID so system knows we are creating, not updating.

        btnSave.Text = "✅ SAVE / PRINT (F12)"
        btnSave.BackColor = Color.SeaGreen

        ' Refresh Dashboard (decrements Draft count if we just cleared a bill)
        If Application.OpenForms.OfType(Of frmMainDashboard).Any() Then
            ' Called only while a dashboard form is open; Nothing is passed for the handler's
            ' sender and event arguments.
            frmMainDashboard.LoadDashboardStats(Nothing, Nothing)
        End If

        ' 6. Focus
        txtBarcode.Focus()
        ' Focus and selection go back to the barcode box so the next scan replaces any leftover
        ' text.
        txtBarcode.SelectAll()
    End Sub

    ''' <summary>
    ''' Same reset as btnNewBill_Click, but it asks first when the cart has rows and sets the save
    ''' button to its QUICK SAVE text.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        If gridCart.Rows.Count > 0 Then
            ' An empty cart is cleared without a prompt; declining leaves everything as it was.
            If Not Confirm("Are you sure you want to clear the entire bill?", "") Then Exit Sub
        End If

        ' 1. Reset Inputs
        ResetInputs()

        ' 2. Clear Grid
        gridCart.Rows.Clear()
        CalculateTotals()

        ' 3. Reset Defaults
        If cmbCustomer.Items.Count > 0 Then cmbCustomer.SelectedIndex = 0
        lblCustBalance.Text = "Bal: 0.00"
        SelectedPayMode = "CASH"
        UpdateModeVisuals()

        ' Clear Edit ID and Revert Button State
        If btnDeleteBill IsNot Nothing Then btnDeleteBill.Visible = False
        CurrentEditingInvoiceID = 0 ' <--- RESET EDIT ID
        ' Button text differs from btnNewBill_Click's, so the label depends on which handler reset
        ' the screen.
        btnSave.Text = "✅ QUICK SAVE (Space)"
        btnSave.BackColor = Color.SeaGreen

        ' Refresh Dashboard (decrements Draft count if we just cleared a bill)
        If Application.OpenForms.OfType(Of frmMainDashboard).Any() Then
            frmMainDashboard.LoadDashboardStats(Nothing, Nothing)
        End If

        txtBarcode.Focus()
        txtBarcode.SelectAll()
    End Sub
    ''' <summary>
    ''' Lets the user pick a saved invoice from frmDailyReport and loads it into the cart for
    ''' editing.
    ''' </summary>
    Private Sub OpenHistory(sender As Object, e As EventArgs)
        ' 1. VALIDATION: Prevent opening history if screen is not empty
        If gridCart.Rows.Count > 0 Then
            ' Declining leaves the cart and edit state untouched.
            If Not Confirm("Current screen is not empty! Clear it first?", "") Then Exit Sub
            ' Clear if confirmed
            ResetInputs()
            gridCart.Rows.Clear()
            CalculateTotals()
        End If

        ' 2. EDIT LOCK: Prevent opening another bill if one is already loaded
        If CurrentEditingInvoiceID > 0 Then
            ' Checked against CurrentEditingInvoiceID, which stays set until a bill is saved or
            ' cleared, so loading a second bill is refused even after the grid was emptied above.
            Alert("⚠️ RESTRICTED: You are currently editing a bill." & vbCrLf & "Please SAVE or CLEAR the current bill before loading another one.", "")
            Exit Sub
        End If

        ' 3. OPEN HISTORY IN SELECTION MODE
        Dim frm As New frmDailyReport()
        frm.IsSelectionMode = True ' <--- This tells the form to act as a picker

        ' SelectedInvoiceID is read only when the picker closes with OK; any other result loads
        ' nothing.
        If frm.ShowDialog() = DialogResult.OK Then
            ' 4. LOAD THE SELECTED BILL
            LoadBillForEdit(frm.SelectedInvoiceID)
        End If

        ' Refocus
        txtBarcode.Focus()
        txtBarcode.SelectAll()
    End Sub

    ''' <summary>
    ''' Toggles a mark on the first selected cart row; the flag lives in the row Tag and is read by
    ''' PreparePrintData.
    ''' </summary>
    Private Sub btnMarkItem_Click(sender As Object, e As EventArgs)
        If gridCart.SelectedRows.Count > 0 Then
            Dim row As DataGridViewRow = gridCart.SelectedRows(0)

            ' Toggle Color
            If row.Tag IsNot Nothing AndAlso row.Tag.ToString() = "MARKED" Then
                ' Currently Marked -> Unmark
                row.Tag = Nothing
                ' Unmarking sets Tag to Nothing, so any other value the Tag held is gone as well.
                row.DefaultCellStyle.BackColor = Color.White
                row.Cells("colName").Style.Font = Nothing ' Reset specific font
            Else
                ' Currently Unmarked -> Mark
                row.Tag = "MARKED"
                ' Same colour and underline that LoadBillForEdit applies for is_marked lines, so
                ' loaded and toggled marks look alike.
                row.DefaultCellStyle.BackColor = Color.LightCyan
                ' Underline the Name
                row.Cells("colName").Style.Font = New Font(gridCart.Font, FontStyle.Underline)
            End If
        Else
            Alert("Please select an item in the cart to mark it.", "")
        End If
        ' Focus goes back to the barcode box in both branches so scanning can continue.
        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' Blocked while an invoice is being edited; otherwise opens the return screen modally and
    ''' refreshes the balance once it closes.
    ''' </summary>
    Private Sub OpenSalesReturn(sender As Object, e As EventArgs)
        If CurrentEditingInvoiceID > 0 Then
            MsgBox("⚠️ RESTRICTED: You are currently editing a bill." & vbCrLf & "Please SAVE or CLEAR the current bill before processing a return.", MsgBoxStyle.Critical, "Edit in Progress")
            Exit Sub
        End If
        Dim frm As New frmSalesReturn()
        frm.ShowDialog()

        ' Any customer value above 0 gets a balance refresh, a lower limit than the above-1 test
        ' in PreparePrintData.
        If cmbCustomer.SelectedValue IsNot Nothing AndAlso Convert.ToInt32(cmbCustomer.SelectedValue) > 0 Then
            GetCustomerBalance(sender, e)
        End If

        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' Loads a saved invoice into the cart for editing, after a permission or PIN check and two
    ''' database checks that refuse returns and invoices that already have a return.
    ''' </summary>
    Public Sub LoadBillForEdit(invID As Integer)
        ' SECURITY CHECK: Ask for PIN before opening Sales Invoice for editing
        If Not HasPermissionOrPIN("Edit Sales Invoice", CanEditSales) Then
            Exit Sub
        End If

        Try
            If ConnectDB() Then
                ' 0. SECURITY CHECK: Is this a Return? OR Has this bill been returned?
                Dim sqlCheck As String = "SELECT invoice_no, is_return, (SELECT COUNT(*) FROM sales_header WHERE is_return = 1 AND return_ref = sh.invoice_no) AS return_count FROM sales_header sh WHERE invoice_id = @invID"
                Dim cmdCheck As New MySqlCommand(sqlCheck, dbConn)
                cmdCheck.Parameters.AddWithValue("@invID", invID)
                Dim rCheck As MySqlDataReader = cmdCheck.ExecuteReader()

                Dim isReturn As Boolean = False
                Dim refCount As Integer = 0

                ' When no row matches invID, isReturn stays False and refCount stays 0, so both
                ' blocks pass.
                If rCheck.Read() Then
                    isReturn = Convert.ToBoolean(rCheck("is_return"))
                    refCount = Convert.ToInt32(rCheck("return_count"))
                End If
                rCheck.Close()

                ' BLOCK 1: Sales Returns (credit notes) can NEVER be edited - Tax Audit Compliance
                If isReturn Then
                    MsgBox("❌ SECURITY BLOCK: You cannot edit a Sales Return (Credit Note) receipt!", MsgBoxStyle.Critical, "Edit Locked")
                    ' Each block disconnects before leaving, since the method exits before the
                    ' header load.
                    DisconnectDB()
                    Exit Sub
                End If

                ' BLOCK 2: Original invoice that already has a return cannot be edited (Tax Audit)
                If refCount > 0 Then
                    MsgBox("❌ SECURITY BLOCK: This bill cannot be edited!" & vbCrLf & vbCrLf &
                           "A Sales Return has already been processed against this original invoice." & vbCrLf &
                           "Tax regulations prohibit altering a bill after a Credit Note is issued.", MsgBoxStyle.Critical, "Edit Locked")
                    DisconnectDB()
                    Exit Sub
                End If
                ' 1. Load Invoice Header
                Dim cmd As MySqlCommand = New MySqlCommand("SELECT * FROM sales_header WHERE invoice_id=" & invID, dbConn)
                Dim r As MySqlDataReader = cmd.ExecuteReader()

                ' When no header row is found, the edit state stays as it was and only the item
                ' load below runs.
                If r.Read Then
                    ' Set Global Edit Variables
                    CurrentEditingInvoiceID = invID

                    ' CRITICAL: Save Invoice No for Printing Later!
                    CurrentInvoiceNoToPrint = r("invoice_no").ToString()

                    ' Set Customer
                    cmbCustomer.SelectedValue = Convert.ToInt32(r("cust_id"))
                    ' --- SET PAYMENT MODE ---
                    SelectedPayMode = r("payment_type").ToString()
                    UpdateModeVisuals()
                    ' -----------------------
                    ' --- LOAD REMARK ---
                    CurrentBillRemark = If(IsDBNull(r("remarks")), "", r("remarks").ToString())
                    currentOtherCharges = If(IsDBNull(r("Other_Charges")), 0D, Convert.ToDecimal(r("Other_Charges")))

                    ' A remark starting with "DELETED" is handled like an empty one: the button
                    ' keeps its plain colour and the remark is dropped.
                    If CurrentBillRemark <> "" AndAlso Not CurrentBillRemark.StartsWith("DELETED") Then
                        btnAddRemark.BackColor = Color.Orange ' Highlight existing note
                    Else
                        btnAddRemark.BackColor = Color.DarkOrchid
                        CurrentBillRemark = "" ' Ensure clean state if deleted/empty
                    End If
                    ' -------------------
                    ' Update UI to show "UPDATE MODE"
                    btnSave.Text = "UPDATE BILL #" & CurrentInvoiceNoToPrint
                    btnSave.BackColor = Color.Orange

                    ' Show Delete Button
                    btnDeleteBill.Visible = True

                    ' Customer is set again from cust_id just before the balance lookup.
                    Dim custID As Integer = r("cust_id")
                    cmbCustomer.SelectedValue = custID

                    ' Reader is closed before GetCustomerBalance so the shared connection has no
                    ' open reader if that call uses it.
                    r.Close()
                    GetCustomerBalance(Nothing, Nothing)
                End If
                ' Also closes the reader on the path where no header row was read.
                r.Close()

                ' 2. Load Invoice Details (Items)
                Dim strM = "SELECT d.prod_id, " & _
                           "p.item_code, " & _
                           "p.item_name, " & _
                           "d.arabic_name, " & _
                           "d.unit_name, " & _
                           "d.rate, " & _
                           "d.qty, " & _
                           "d.total_amt, " & _
                           "d.is_marked, " & _
                           "COALESCE(pk.qty_multiplier, 1) AS multiplier " & _
                           "FROM sales_details d " & _
                           "LEFT JOIN products p ON d.prod_id = p.prod_id " & _
                           "LEFT JOIN product_packaging pk ON d.prod_id = pk.prod_id AND d.unit_name = pk.pack_name " & _
                           "WHERE d.invoice_id = " & invID
                ' LEFT JOIN keeps lines whose product row no longer exists; rate, qty, unit and
                ' total come from the saved line, not current product data.
                Dim da As New MySqlDataAdapter(strM, dbConn)
                Dim dt As New DataTable
                da.Fill(dt)

                ' The cart is emptied before the saved lines are added, so nothing already on
                ' screen merges with them.
                gridCart.Rows.Clear()

                For Each row As DataRow In dt.Rows
                    ' An empty row is added and then filled by column name, without the merge step
                    ' AddToGrid performs.
                    Dim idx As Integer = gridCart.Rows.Add()
                    gridCart.Rows(idx).Cells("colID").Value = row("prod_id")

                    ' Handle DBNull for Item Code and Name
                    gridCart.Rows(idx).Cells("colCode").Value = If(IsDBNull(row("item_code")), "", row("item_code"))
                    ' Lines whose product is missing show "Unknown" and an empty item code.
                    gridCart.Rows(idx).Cells("colName").Value = If(IsDBNull(row("item_name")), "Unknown", row("item_name"))
                    gridCart.Rows(idx).Cells("colArabicName").Value = If(IsDBNull(row("arabic_name")), "", row("arabic_name"))
                    gridCart.Rows(idx).Cells("colUnit").Value = row("unit_name")
                    gridCart.Rows(idx).Cells("colPrice").Value = row("rate")
                    gridCart.Rows(idx).Cells("colQty").Value = row("qty")
                    gridCart.Rows(idx).Cells("colMultiplier").Value = row("multiplier")

                    ' Saved total_amt is used as stored and not recomputed from rate and qty.
                    gridCart.Rows(idx).Cells("colTotal").Value = row("total_amt")

                    ' Handle Mark
                    If Not IsDBNull(row("is_marked")) AndAlso Convert.ToBoolean(row("is_marked")) = True Then
                        ' Marked lines get "MARKED" in Tag; loaded rows never carry a cost price
                        ' in Tag as AddToGrid rows do.
                        gridCart.Rows(idx).Tag = "MARKED"
                        gridCart.Rows(idx).DefaultCellStyle.BackColor = Color.LightCyan
                        gridCart.Rows(idx).Cells("colName").Style.Font = New Font(gridCart.Font, FontStyle.Underline)
                    End If

                Next

                ' Serial numbers and totals are refreshed once, after all lines are in.
                UpdateSerialNumbers()
                CalculateTotals()

                ' Lock Customer in edit mode
                cmbCustomer.Enabled = False

            End If
        Catch ex As Exception
            ' Any error shows its message; grid rows added before the failure stay.
            MsgBox("Error loading bill: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a 13-character scale label: the first 7 characters find the product, the next 5 give a
    ''' money or quantity value, and the first 2 pick how that value is used.
    ''' </summary>
    Private Sub HandleScaleBarcode(fullBarcode As String)
        ' Longer input is cut to 13 characters; input shorter than 12 makes Substring throw, which
        ' the catch below reports as a scale barcode error.
        Try
            ' Safety: Ensure barcode is 13 digits
            If fullBarcode.Length > 13 Then fullBarcode = fullBarcode.Substring(0, 13)

            ' 1. EXTRACT DATA (The "20" logic)
            ' Indices: XXXXXXX (0-6) + VVVVV (7-11) + X (12)
            Dim itemPrefix As String = fullBarcode.Substring(0, 7) ' Item ID (e.g. "2000551")
            ' Characters 7 to 11 hold the value; character 12 is never read.
            Dim longValueStr As String = fullBarcode.Substring(7, 5) ' Value (e.g. "06950")
            ' Only "20" and "99" are handled below.
            Dim categoryCode As String = fullBarcode.Substring(0, 2) ' Category (e.g. "20")

            ' 2. FIND PRODUCT
            If ConnectDB() Then
                ' Lookup uses the 7-character prefix as the stored barcode and only active
                ' products; products without a unit get "PCS".
                Dim sql As String = "SELECT p.*, IFNULL(u.unit_name, 'PCS') AS unit_name FROM products p LEFT JOIN units u ON p.unit_id = u.unit_id WHERE p.barcode=@code AND p.is_active=1"
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@code", itemPrefix)
                Dim r As MySqlDataReader = cmd.ExecuteReader()

                If r.Read() Then
                    Dim prodID As Integer = Convert.ToInt32(r("prod_id"))
                    Dim pName As String = r("item_name").ToString()
                    Dim pArabic As String = If(Not IsDBNull(r("arabic_name")), r("arabic_name").ToString(), "")
                    Dim salePrice As Decimal = Convert.ToDecimal(r("sale_price"))
                    Dim costPrice As Decimal = If(Not IsDBNull(r("cost_price")), Convert.ToDecimal(r("cost_price")), 0)
                    Dim currentItemCode As String = r("item_code").ToString()
                    Dim unitName As String = r("unit_name").ToString().ToUpper() ' e.g. "KG" or "PCS"

                    ' Reader is closed before AddToGrid, which touches the grid and totals.
                    r.Close() ' Close reader before dealing with logic

                    ' With any other prefix both stay 0, so a line with qty 0 and total 0 is added
                    ' or merged.
                    Dim calcQty As Decimal = 0
                    Dim calcTotal As Decimal = 0

                    ' --- LOGIC WEIGHT (Prefix 20): Value = Total Money ---
                    If categoryCode = "20" Then
                        ' To calculate: Total = Value / 100
                        ' e.g. GetSafeDec("06950") = 6950. Dividing by 100 = 69.50.
                        calcTotal = modHelpers.GetSafeDec(longValueStr) / 100
                        ' Calculate Qty based on Price (e.g. 69.50 / 29.00 = 2.396)
                        If salePrice > 0 Then
                            ' Value "01250" gives 12.50; at a sale price of 5.00 the qty is 2.5. A
                            ' sale price of 0 leaves qty 0.
                            calcQty = Math.Round(calcTotal / salePrice, 3)
                        End If

                        ' --- LOGIC FIXED (Prefix 99): Value = Quantity ---
                    ElseIf categoryCode = "99" Then

                        ' Convert to Decimal first for logic
                        Dim rawQty As Decimal = modHelpers.GetSafeDec(longValueStr) / 1000
                        ' Value "00750" gives 0.75 and "02000" gives 2.
                        calcQty = rawQty

                        ' STRICT LOGIC: If the value is purely a fractional grams (0.1 to 0.9 kg) 
                        ' OR if it has any decimals at all without being a whole number, 
                        ' force the unit to KG by overwriting 'unitName' 
                        ' before 'AddToGrid' is called.
                        If (rawQty > 0 And rawQty < 1) OrElse (rawQty Mod 1 <> 0) Then
                            ' 0.75 and 2.5 both switch to KG; 2 keeps the product's unit.
                            unitName = "KG"
                        End If

                        If unitName.Contains("PCS") Or unitName.Contains("PC") Then
                            ' A whole quantity with a PCS unit stays whole; KG never contains
                            ' "PC", so quantities forced to KG are not floored.
                            calcQty = Math.Floor(calcQty) ' Floor to 0 decimals if PCS
                        End If

                        ' Qty 0.75 at a sale price of 12.00 gives 9.00.
                        calcTotal = Math.Round(calcQty * salePrice, 2)
                    End If

                    ' Multiplier is always 1 for scale items.
                    AddToGrid(prodID, currentItemCode, pName, pArabic, unitName, salePrice, calcQty, calcTotal, 1, costPrice)
                    CalculateTotals()
                    txtBarcode.Clear()
                    txtBarcode.Focus()
                Else
                    r.Close()
                    ' The message shows only the 7-character prefix that was looked up.
                    Alert("Scale Item Not Found for Barcode: " & itemPrefix, "")
                    txtBarcode.Clear()
                    txtBarcode.Focus()
                End If
                ' Disconnect runs after both the found and not-found paths, but not when an
                ' exception is thrown.
                DisconnectDB()
            End If
        Catch ex As Exception
            ' Lookup and conversion errors end here, so a failed scan adds nothing.
            Alert("Scale Barcode Error: " & ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Merges into a row with the same product, unit and price, or adds a new row storing costPrice
    ''' in its Tag; that Tag is shared with the MARKED flag, so marking a row replaces the cost.
    ''' Serial numbers and totals are refreshed in both cases.
    ''' </summary>
    Public Sub AddToGrid(pID As Integer, pCode As String, pName As String, pArabicName As String, pUnit As String, pPrice As Decimal, pQty As Decimal, pTotal As Decimal, pMultiplier As Decimal, costPrice As Decimal)

        ' 1. CHECK FOR EXISTING ROW (Merge Logic)
        Dim merged As Boolean = False

        For Each row As DataGridViewRow In gridCart.Rows
            ' Check Item ID, Unit Name, AND Price must match
            Dim rdID As Long = 0
            ' Rows without a parsable colID keep 0 and match only a pID of 0.
            If row.Cells("colID").Value IsNot Nothing Then Long.TryParse(row.Cells("colID").Value.ToString(), rdID)

            ' A different unit or price makes a separate line, so one product can appear on
            ' several rows.
            If rdID = pID AndAlso
           row.Cells("colUnit").Value.ToString() = pUnit AndAlso
           modHelpers.GetSafeDec(row.Cells("colPrice").Value) = pPrice Then

                ' If found, update existing row
                Dim existingQty As Decimal = modHelpers.GetSafeDec(row.Cells("colQty").Value)
                ' Existing 1.5 plus added 2.5 gives 4.0.
                Dim newQty As Decimal = existingQty + pQty

                ' Update Row
                row.Cells("colQty").Value = newQty
                ' Total is rebuilt as qty times price, so the incoming pTotal is ignored on a
                ' merge: 4.0 at 10.00 gives 40.00.
                row.Cells("colTotal").Value = (newQty * pPrice)

                ' Scroll/Highlight existing row instead of adding new
                gridCart.ClearSelection()
                row.Selected = True

                ' Smart Scroll Logic (Only if row is out of view)
                Dim visibleRows As Integer = gridCart.DisplayedRowCount(False)

                ' With rows 10 to 17 shown (8 visible), row 20 sets the first shown row to 20 - 8
                ' + 1 = 13, which puts row 20 at the bottom.
                If row.Index >= gridCart.FirstDisplayedScrollingRowIndex + visibleRows Then
                    ' Row is BELOW the visible area. Scroll UP to put it at the bottom.
                    gridCart.FirstDisplayedScrollingRowIndex = Math.Max(0, row.Index - visibleRows + 1)
                ElseIf row.Index < gridCart.FirstDisplayedScrollingRowIndex Then
                    ' Row is ABOVE the visible area. Scroll DOWN to put it at the top.
                    gridCart.FirstDisplayedScrollingRowIndex = row.Index
                End If

                ' Stops at the first match, so at most one row is updated.
                merged = True
                Exit For
            End If
        Next

        ' 2. CREATE NEW ROW (Standard Logic)
        If Not merged Then
            ' colSNo, colID, colCode, colName, colArabicName, colUnit, colPrice, colQty, colTotal, colMultiplier
            Dim newIdx As Integer = gridCart.Rows.Add("0", pID, pCode, pName, pArabicName, pUnit, pPrice, pQty, pTotal, pMultiplier)

            ' Store Cost Price in Row Tag for easy Report access later
            gridCart.Rows(newIdx).Tag = costPrice

            ' --- AUTO-SELECT NEW ROW AND SCROLL ---
            gridCart.ClearSelection() ' Unselect others
            ' Only the new row is selected, so a mark toggle right after adding acts on it.
            gridCart.Rows(newIdx).Selected = True

            ' Scroll to bottom if needed
            Dim visibleRows As Integer = gridCart.DisplayedRowCount(False)
            ' A row beyond the visible area scrolls so it becomes the last shown row; rows already
            ' in view do not scroll.
            If newIdx >= (gridCart.FirstDisplayedScrollingRowIndex + visibleRows) Then
                gridCart.FirstDisplayedScrollingRowIndex = Math.Max(0, newIdx - visibleRows + 1)
            End If
            ' -------------------------------------------
        End If

        ' Runs after both branches, so numbering stays 1..n and totals include the change.
        UpdateSerialNumbers()
        CalculateTotals()

    End Sub

    ''' <summary>
    ''' Numbers rows 1..n by their grid position; errors are ignored, so numbering can be skipped
    ''' while the grid is being cleared or loaded.
    ''' </summary>
    Public Sub UpdateSerialNumbers()
        Try
            ' colSNo holds text, replacing the "0" placeholder that AddToGrid gives new rows.
            For i As Integer = 0 To gridCart.Rows.Count - 1
                gridCart.Rows(i).Cells("colSNo").Value = (i + 1).ToString()
            Next
        Catch ex As Exception
            ' Ignore errors during clear/load
        End Try
    End Sub


    ''' <summary>
    ''' Only the unit column is committed at once; edits in other columns commit in the usual way
    ''' when the cell is left.
    ''' </summary>
    Private Sub gridCart_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles gridCart.CurrentCellDirtyStateChanged
        ' CRITICAL: Commit the edit immediately when the unit selection changes.
        ' This forces an immediate update of the Unit, Rate, and Total cells.
        If gridCart.IsCurrentCellDirty AndAlso gridCart.CurrentCell.ColumnIndex = gridCart.Columns("colUnit").Index Then
            ' Commit turns the pending edit into the cell value right away instead of waiting for
            ' the cell to lose focus.
            gridCart.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub


End Class
