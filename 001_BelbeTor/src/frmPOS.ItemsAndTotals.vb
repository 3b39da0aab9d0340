Imports MySql.Data.MySqlClient
Imports BelbeTor.modDatabase
Imports BelbeTor.modTheme
Imports BelbeTor.modGlobals

Partial Public Class frmPOS
    Inherits Form

    ' --- STATE VARIABLES ---

    Public Sub LoadItemData(ByVal id As Integer, ByVal barcode As String, ByVal isDirectAdd As Boolean, Optional ByVal targetUnit As String = "")
        Try
            If ConnectDB() Then
                ' The first SELECT matches the product's own barcode or item code, with a
                ' multiplier of 1 and the base sale price; the second matches a pack barcode,
                ' taking the pack name as the unit, the pack multiplier and the pack price. UNION
                ' drops rows that are exact duplicates across both halves.
                Dim sql As String = "SELECT p.prod_id, p.item_code, p.item_name, p.arabic_name, p.unit_id, " &
                                    "(SELECT unit_name FROM units WHERE unit_id = p.unit_id) as u_name, " &
                                    "1 AS multiplier, p.sale_price, p.cost_price " &
                                    "FROM products p WHERE p.barcode=@b OR p.item_code=@b " &
                                    "UNION " &
                                    "SELECT p.prod_id, p.item_code, p.item_name, p.arabic_name, p.unit_id, " &
                                    "pk.pack_name as u_name, pk.qty_multiplier AS multiplier, " &
                                    "pk.pack_price AS sale_price, p.cost_price " &
                                    "FROM product_packaging pk " &
                                    "JOIN products p ON pk.prod_id = p.prod_id " &
                                    "WHERE pk.pack_barcode=@b"

                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@b", barcode)
                Dim dr As MySqlDataReader = cmd.ExecuteReader()

                ' Only the first row returned is used; any further matches for the same code are
                ' ignored.
                If dr.Read() Then
                    Dim pId As Integer = Convert.ToInt32(dr("prod_id"))
                    Dim dbItemName As String = dr("item_name").ToString()
                    Dim dbArabicName As String = If(IsDBNull(dr("arabic_name")), "", dr("arabic_name").ToString())
                    Dim dbItemCode As String = dr("item_code").ToString()
                    ' A product with no unit row, or a pack with no name, is shown as PCS.
                    Dim dbUnitName As String = If(IsDBNull(dr("u_name")), "PCS", dr("u_name").ToString())
                    Dim price As Decimal = Convert.ToDecimal(dr("sale_price"))
                    Dim mult As Decimal = Convert.ToDecimal(dr("multiplier"))

                    Dim rawCost As Decimal = If(IsDBNull(dr("cost_price")), 0, Convert.ToDecimal(dr("cost_price")))
                    ' The cost is scaled to the scanned unit, e.g. a cost of 2.00 on a pack with
                    ' multiplier 12 gives 24.00 per cart line.
                    Dim costPerUnit As Decimal = rawCost * mult

                    ' The reader is closed before the next call, because an open reader on the
                    ' same connection blocks further commands on it.
                    dr.Close()
                    price = GetBatchSpecificPrice(pId, mult, price)
                    ' Each scan adds quantity 1, so the line total equals the possibly
                    ' batch-adjusted price.
                    AddToGrid(pId, dbItemCode, dbItemName, dbArabicName, dbUnitName, price, Decimal.One, price, mult, costPerUnit)

                    txtBarcode.Clear()
                    txtBarcode.Focus()

                ElseIf barcode <> "" Then
                    ' Closed first: product entry loads its combos on the same connection.
                    dr.Close()
                    ' ==========================================
                    ' --- CUSTOM "ITEM NOT FOUND" DIALOG ---
                    ' ==========================================
                    Dim pMsg As New Form With {.Width = 550, .Height = 250, .FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.CenterScreen, .BackColor = Color.FromArgb(40, 44, 52), .TopMost = True}
                    Dim lblMsg As New Label With {.Text = "Item Not Found!" & vbCrLf & "Would you like to add it to the database now?", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.White, .Dock = DockStyle.Top, .Height = 100, .TextAlign = ContentAlignment.MiddleCenter}
                    pMsg.Controls.Add(lblMsg)

                    Dim btnYes As New Button With {.Text = "✅ YES (Add Item)", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Size = New Size(220, 90), .Location = New Point(35, 120), .FlatStyle = FlatStyle.Flat}
                    btnYes.DialogResult = DialogResult.Yes
                    pMsg.Controls.Add(btnYes)

                    Dim btnNo As New Button With {.Text = "❌ NO (Cancel)", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .BackColor = Color.IndianRed, .ForeColor = Color.White, .Size = New Size(220, 90), .Location = New Point(295, 120), .FlatStyle = FlatStyle.Flat}
                    btnNo.DialogResult = DialogResult.No
                    pMsg.Controls.Add(btnNo)

                    ' The dialog has no close button, so only YES or NO dismisses it.
                    Dim pMsgResult As DialogResult = pMsg.ShowDialog()
                    pMsg.Dispose()
                    lblMsg.Font.Dispose() : btnYes.Font.Dispose() : btnNo.Font.Dispose()
                    If pMsgResult = DialogResult.Yes Then
                        Dim fProd As New frmProductEntry() With {.PreloadedBarcode = barcode}
                        fProd.ShowDialog()
                        fProd.Dispose()
                        ' The product cache is refreshed after the entry form closes, but the new
                        ' item is not put in the cart; it has to be scanned again.
                        CacheProducts()
                        txtBarcode.Clear()
                        txtBarcode.Focus()
                    Else
                        ' Selecting the text lets the next scan overwrite the failed code.
                        txtBarcode.SelectAll()
                    End If
                Else
                    ' An empty barcode with no match lands here and nothing is added.
                    txtBarcode.SelectAll()
                End If
            End If
        Catch ex As Exception
            Alert("Error scanning item: " & ex.Message, "")
        Finally
            ' Runs on success, failure and when ConnectDB returns False, so every call ends with
            ' the connection released.
            DisconnectDB()
        End Try
    End Sub

    Private Sub gridCart_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles gridCart.CellEndEdit
        If gridCart.Columns(e.ColumnIndex).Name = "colQty" Or gridCart.Columns(e.ColumnIndex).Name = "colPrice" Then
            Dim row = gridCart.Rows(e.RowIndex)
            ' The line total is rebuilt from both cells whichever one was edited, then the summary
            ' labels are refreshed.
            row.Cells("colTotal").Value = GetSafeDec(row.Cells("colQty").Value) * GetSafeDec(row.Cells("colPrice").Value)
            CalculateTotals()
        End If
    End Sub

    ' --- TAX & OTHER CHARGES LOGIC ---
    Public Sub CalculateTotals()
        ' 1. Calculate the raw Sub Total from items (The Gross Total which already contains VAT)
        Dim subTotal As Decimal = 0
        For Each row As DataGridViewRow In gridCart.Rows
            subTotal += GetSafeDec(row.Cells("colTotal").Value)
        Next

        ' 2. Reverse Calculate VAT using a temp DOUBLE
        Dim netAmount As Decimal = CDec(CDbl(subTotal) / 1.05)
        Dim vatAmount As Decimal = subTotal - netAmount

        ' 3. Round the Grand Total to the nearest 0.25 (Same as Sales)
        Dim rawGrandTotal As Decimal = subTotal
        ' Scaling by 4, rounding to a whole number and dividing back snaps to quarters: 10.13
        ' becomes 40.52, then 41, then 10.25, a round off of +0.12; a midpoint like 10.125 becomes
        ' 40.5, which rounds away from zero to 41, giving 10.25.
        Dim rounded025 As Decimal = Math.Round((rawGrandTotal * 4), MidpointRounding.AwayFromZero) / 4
        Dim roundOffAmount As Decimal = rounded025 - rawGrandTotal

        ' 4. Update the Bottom Summary Panel UI
        lblSubTotal.Text = "Sub: " & netAmount.ToString("N2")
        lblVAT.Text = "VAT: " & vatAmount.ToString("N2")

        If roundOffAmount = 0 Then
            lblRoundOff.Text = "Round Off: 0.00"
        Else
            ' The custom format always shows a sign, e.g. +0.12 or -0.08.
            lblRoundOff.Text = "Round Off: " & roundOffAmount.ToString("+0.00;-0.00")
        End If

        ' btnPayment_Click parses this label back into a number, so the "AED " prefix must stay in
        ' step with that code.
        lblGrandTotal.Text = "AED " & rounded025.ToString("N2")
        lblOtherCharges.Text = "Other: " & currentOtherCharges.ToString("N2")

        ' 5. Calculate and Update the Final Payment Amount
        Dim finalAmountPayable As Decimal = rounded025 + currentOtherCharges
        lblAdjustedTotal.Text = "Total Pay: " & finalAmountPayable.ToString("N2")
    End Sub


    Private Sub btnPayment_Click(sender As Object, e As EventArgs)
        ' 1. Guard Clauses
        If gridCart.Rows.Count = 0 Then
            Alert("Cart is empty!", "")
            Return
        End If
        ' The sale stops when CheckZeroPriceWarning returns False.
        If Not CheckZeroPriceWarning() Then Exit Sub
        ' Customer IDs of 1 or less skip the active-account check and are later given a zero
        ' balance.
        If cmbCustomer.SelectedValue > 1 Then
            If Not CheckCustomerActive(CInt(cmbCustomer.SelectedValue)) Then
                Alert("STOP: This transaction cannot be processed." & vbCrLf &
                          "Reason: This customer account has been DEACTIVATED.", "")
                Exit Sub
            End If
        End If

        ' 2. CRITICAL: Zero out the receiver variables before opening a new sale
        FinalCashTendered = 0
        FinalCardTendered = 0
        FinalChangeAmount = 0

        ' 3. Setup Popup
        Dim payPopup As New frmPaymentPopup()

        ' 4. Pass the exact Grand Total
        payPopup.BillTotal = Decimal.Parse(lblGrandTotal.Text.Replace("AED ", ""))
        payPopup.CustID = Convert.ToInt32(cmbCustomer.SelectedValue)

        ' Pass the balance so the popup can block 999 if needed
        If cmbCustomer.SelectedValue > 1 Then
            ' Both prefixes are removed so the balance parses whichever label form is showing.
            payPopup.CustBalance = Decimal.Parse(lblCustBalance.Text.Replace("Bal: AED ", "").Replace("Bal: ", ""))
        Else
            payPopup.CustBalance = 0
        End If

        ' Pass the last known mode back to the popup so it can pre-select it
        payPopup.PreselectedMode = SelectedPayMode

        ' 5. Show Popup and Handle Result
        If payPopup.ShowDialog() = DialogResult.OK Then

            ' A. Store the requested mode and visuals for next time
            SelectedPayMode = payPopup.FinalPaymentMode
            Call UpdateModeVisuals()

            ' B. Set print state
            PrintReceiptOnSave = payPopup.PrintEnabled

            ' The A4 flag is kept on the form for the save step that follows.
            If payPopup.IsA4Request Then
                IsA4PrintScheduled = True
            Else
                IsA4PrintScheduled = False
            End If

            ' C. Save the transaction using the single save procedure
            Call btnSave_Click(Nothing, Nothing)
        End If

        ' 6. Focus reset
        txtBarcode.Focus()
        ' Focus returns to the scan box whether or not the payment went through, ready for the
        ' next barcode.
        txtBarcode.SelectAll()
    End Sub

End Class
