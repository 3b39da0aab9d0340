Imports BelbeTor

' The POS screen's jobs run through frmPOS's own handlers on a real database and the POS-80 printer.
Public Class PosTests

    ' A product sold by the piece with a 12-piece CARTON pack barcode, a scale product (barcode "20"
    ' + 5 digits, 8.00 a kilo) and a credit customer with a phone, each unique to this test.
    Private Class Data
        Public Tag, Pack, Scale As String
        Public Piece, Kilo, Cust As Integer
    End Class

    Private Function NewData() As Data
        App.SignInAdmin()
        Dim d As New Data With {.Tag = DateTime.Now.Ticks.ToString().Substring(9)}
        d.Pack = "77" & d.Tag : d.Scale = "20" & d.Tag.Substring(d.Tag.Length - 5)
        TestDb.Exec(App.DbName, "UPDATE products SET barcode=NULL WHERE barcode=@p0", d.Scale)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code,barcode,item_name,unit_id,cost_price,purchase_price,sale_price,stock_qty,is_active) VALUES (@p0,@p1,@p2,1,0.5,0.5,1,100,1)", "P" & d.Tag, "66" & d.Tag, "Water " & d.Tag)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code,barcode,item_name,unit_id,cost_price,purchase_price,sale_price,stock_qty,is_active) VALUES (@p0,@p1,@p2,3,4,4,8,30,1)", "S" & d.Tag, d.Scale, "Tomato " & d.Tag)
        d.Piece = CInt(TestDb.Scalar(App.DbName, "SELECT prod_id FROM products WHERE item_code=@p0", "P" & d.Tag))
        d.Kilo = CInt(TestDb.Scalar(App.DbName, "SELECT prod_id FROM products WHERE item_code=@p0", "S" & d.Tag))
        TestDb.Exec(App.DbName, "INSERT INTO product_packaging (prod_id,pack_barcode,pack_name,qty_multiplier,pack_price) VALUES (@p0,@p1,'CARTON',12,10)", d.Piece, d.Pack)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name,phone,credit_limit,current_balance,default_payment) VALUES (@p0,'0501234567',1000,0,'CREDIT')", "Cust " & d.Tag)
        d.Cust = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0", "Cust " & d.Tag))
        Return d
    End Function

    Friend Shared Sub Scan(pos As frmPOS, code As String)
        pos.txtBarcode.Text = code
        Ui.CallPrivate(pos, "txtBarcode_KeyDown", pos.txtBarcode, New KeyEventArgs(Keys.Enter))
    End Sub

    Friend Shared Sub PickCustomer(pos As frmPOS, custId As Integer)
        pos.cmbCustomer.SelectedValue = custId
        pos.GetCustomerBalance(Nothing, Nothing)
    End Sub

    ' F9: the payment popup takes this much cash and confirms.
    Friend Shared Sub PayInPopup(pos As frmPOS, cash As String)
        Ui.Handlers(GetType(frmPaymentPopup)) = Sub(f)
                                                     DirectCast(Ui.GetField(f, "_txtCash"), TextBox).Text = cash
                                                     Ui.CallPrivate(f, "btnConfirm_Click", f, EventArgs.Empty)
                                                 End Sub
        Ui.CallPrivate(pos, "frmPOS_KeyDown", pos, New KeyEventArgs(Keys.F9))
    End Sub

    Private Shared Function Dec(sql As String, ParamArray args() As Object) As Decimal
        Return Convert.ToDecimal(TestDb.Scalar(App.DbName, sql, args))
    End Function

    <Fact>
    Public Sub Sale_PackAndScaleScanned_CreditCustomerPaysPartInPopup_SavesBillStockLedgerAndPrints()
        Dim d = NewData()
        Dim pdfs = TestDb.Pdfs()
        Ui.Run(Sub()
                   Dim pos As New frmPOS() : pos.Show()
                   Scan(pos, d.Pack)
                   Scan(pos, d.Scale & "016007")
                   PickCustomer(pos, d.Cust)
                   PayInPopup(pos, "10")
                   Ui.CloseAll()
               End Sub)
        Dim inv = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(invoice_id) FROM sales_header WHERE cust_id=@p0", d.Cust))
        Assert.Equal("SPLIT/CREDIT|26.00", TestDb.Scalar(App.DbName, "SELECT CONCAT(payment_type,'|',grand_total) FROM sales_header WHERE invoice_id=@p0", inv))
        Assert.Equal("CARTON 1.000,KG 2.000", TestDb.Scalar(App.DbName, "SELECT GROUP_CONCAT(CONCAT(unit_name,' ',qty) ORDER BY unit_name) FROM sales_details WHERE invoice_id=@p0", inv))
        Assert.Equal(88D, Dec("SELECT stock_qty FROM products WHERE prod_id=@p0", d.Piece))
        Assert.Equal(28D, Dec("SELECT stock_qty FROM products WHERE prod_id=@p0", d.Kilo))
        Assert.Equal(16D, Dec("SELECT current_balance FROM customers WHERE cust_id=@p0", d.Cust))
        Assert.Equal(10D, Dec("SELECT credit FROM customer_ledger WHERE reference_no=@p0", "INV-" & inv & "-CASH"))
        Assert.True(TestDb.Pdfs(pdfs) > pdfs, "receipt printed")
    End Sub

    <Fact>
    Public Sub EditAndDelete_PackBillPaidPartly_StockBatchesAndBalanceComeBack()
        Dim d = NewData()
        TestDb.Exec(App.DbName, "INSERT INTO purchase_details (prod_id,qty,rem_qty,cost_price,expiry_date) VALUES (@p0,5,5,0.5,'2030-01-01'),(@p0,20,20,0.5,'2031-01-01')", d.Piece)
        Dim batches = "SELECT GROUP_CONCAT(rem_qty ORDER BY detail_id) FROM purchase_details WHERE prod_id=@p0"
        Dim inv As Integer
        Dim pos As frmPOS = Nothing
        Ui.Run(Sub()
                   pos = New frmPOS() : pos.Show()
                   Scan(pos, d.Pack)
                   PickCustomer(pos, d.Cust)
                   PayInPopup(pos, "4")
                   inv = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(invoice_id) FROM sales_header WHERE cust_id=@p0", d.Cust))
                   pos.LoadBillForEdit(inv)
                   Assert.Equal(12D, Convert.ToDecimal(pos.gridCart.Rows(0).Cells("colMultiplier").Value))
                   Assert.False(pos.cmbCustomer.Enabled)
                   PayInPopup(pos, "4")
                   Assert.True(pos.cmbCustomer.Enabled, "customer combo enabled after the update")
               End Sub)
        Assert.Equal(88D, Dec("SELECT stock_qty FROM products WHERE prod_id=@p0", d.Piece))
        Assert.Equal("0.00,13.00", TestDb.Scalar(App.DbName, batches, d.Piece))
        Assert.Equal(6D, Dec("SELECT current_balance FROM customers WHERE cust_id=@p0", d.Cust))
        Ui.Run(Sub()
                   pos.LoadBillForEdit(inv)
                   Ui.Answers.Enqueue(DialogResult.OK) : Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(pos, "DeleteInvoice_Click", pos, EventArgs.Empty)
                   Assert.Equal("CASH", Ui.GetField(pos, "SelectedPayMode"))
                   Assert.True(pos.cmbCustomer.Enabled)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Invoice Deleted"))
        Assert.Equal(100D, Dec("SELECT stock_qty FROM products WHERE prod_id=@p0", d.Piece))
        Assert.Equal("5.00,20.00", TestDb.Scalar(App.DbName, batches, d.Piece))
        Assert.Equal(0D, Dec("SELECT current_balance FROM customers WHERE cust_id=@p0", d.Cust))
        Assert.Equal(0D, Dec("SELECT SUM(debit-credit) FROM customer_ledger WHERE cust_id=@p0", d.Cust))
    End Sub

    <Fact>
    Public Sub UnknownCode_ProductEntrySavesTheItemWithTheScannedCode()
        Dim d = NewData()
        Dim code = "55" & d.Tag
        Ui.Run(Sub()
                   Dim pos As New frmPOS() : pos.Show()
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   ' SAVE runs from the entry form's own loop, where a "Missing Name/Category" box gets answered.
                   Ui.Handlers(GetType(frmProductEntry)) = Sub(f) f.BeginInvoke(New Action(Sub()
                                                                                                Ctl(Of ComboBox)(f, "cmbCategory").Text = "General" : Ctl(Of TextBox)(f, "txtName").Text = "Soap " & d.Tag
                                                                                                Ctl(Of TextBox)(f, "txtCode").Text = "N" & d.Tag : Ctl(Of TextBox)(f, "txtPrice").Text = "3"
                                                                                                Ui.CallPrivate(f, "btnSave_Click", f, EventArgs.Empty)
                                                                                                If f.DialogResult <> DialogResult.OK Then f.DialogResult = DialogResult.Cancel
                                                                                            End Sub))
                   Scan(pos, code)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("Soap " & d.Tag, TestDb.Scalar(App.DbName, "SELECT item_name FROM products WHERE barcode=@p0", code))
    End Sub

    <Fact>
    Public Sub OtherCharges_AreStoredOnTheNewBill_AndComeBackForEdit()
        Dim d = NewData()
        Dim stored = "SELECT h.Other_Charges FROM sales_header h JOIN sales_details d ON d.invoice_id=h.invoice_id WHERE d.prod_id=@p0"
        Dim shown = ""
        Dim charge = Sub(pos As frmPOS, amount As String)
                         Ui.Handlers(GetType(frmNumPad)) = Sub(f)
                                                               DirectCast(Ui.GetField(f, "txtDisplay"), TextBox).Text = amount
                                                               Ui.CallPrivate(f, "ConfirmAndClose")
                                                           End Sub
                         Ui.CallPrivate(pos, "btnOtherCharges_Click", pos, EventArgs.Empty)
                     End Sub
        Ui.Run(Sub()
                   Dim pos As New frmPOS() : pos.Show()
                   Scan(pos, "66" & d.Tag)
                   charge(pos, "2.50")
                   PayInPopup(pos, "3.50")
                   Assert.Equal(2.5D, Dec(stored, d.Piece))
                   pos.LoadBillForEdit(CInt(TestDb.Scalar(App.DbName, "SELECT invoice_id FROM sales_details WHERE prod_id=@p0", d.Piece)))
                   shown = Ctl(Of Label)(pos, "lblOtherCharges").Text
                   charge(pos, "1.00")
                   PayInPopup(pos, "2")
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("Other: 2.50", shown)
        Assert.Equal(1D, Dec(stored, d.Piece))
    End Sub

    ' A click on a cell of the cart's first row once it is the current cell, as Mono's grid takes
    ' the press (it starts the cell's edit there); the popups' half-second guard has passed.
    Private Shared Sub ClickCell(pos As frmPOS, column As String)
        Dim g = pos.gridCart
        g.CurrentCell = g.Rows(0).Cells(column)
        Ui.SetField(pos, "LastPopupTime", DateTime.MinValue)
        Dim rc = g.GetCellDisplayRectangle(g.Columns(column).Index, 0, False)
        Ui.CallPrivate(g, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, rc.X + rc.Width \ 2, rc.Y + rc.Height \ 2, 0))
    End Sub

    ' Qty, Unit and (with a PIN) Price clicked on the current row, a line removed, the bill held,
    ' recalled and paid: the bill keeps what the popups picked.
    <Fact>
    Public Sub Cart_ClickedQtyUnitPinPrice_RemoveHoldRecallAndPay()
        Dim d = NewData()
        Dim hold As Integer
        Ui.Run(Sub()
                   Dim pos As New frmPOS() : pos.Show()
                   Scan(pos, "66" & d.Tag) : Scan(pos, d.Scale & "008000")
                   Dim typed = "3"
                   Ui.Handlers(GetType(frmNumPad)) = Sub(f)
                                                         DirectCast(Ui.GetField(f, "txtDisplay"), TextBox).Text = typed
                                                         Ui.CallPrivate(f, "ConfirmAndClose")
                                                     End Sub
                   Ui.Handlers(GetType(frmUnitSelection)) = Sub(f)
                                                                Dim g = DirectCast(Ui.GetField(f, "gridUnits"), DataGridView)
                                                                g.ClearSelection()
                                                                g.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells("unit_name").Value.ToString() = "CARTON").Selected = True
                                                                Ui.CallPrivate(f, "SelectItem", f, EventArgs.Empty)
                                                            End Sub
                   ClickCell(pos, "colQty") : ClickCell(pos, "colUnit")
                   Dim role = modSettings.CurrentUserRole
                   modSettings.CurrentUserRole = "Cashier" : modSettings.CanEditPrice = False
                   Ui.Handlers(GetType(frmAdminPIN)) = Sub(f)
                                                           For Each k In "1234" : Ui.CallPrivate(f, "Key_Click", New Button With {.Text = k}, EventArgs.Empty) : Next
                                                       End Sub
                   typed = "9.5"
                   ClickCell(pos, "colPrice")
                   modSettings.CurrentUserRole = role : modSettings.CanEditPrice = True
                   Assert.Equal("CARTON 9.5 x 3 = 28.5", String.Format("{0} {1} x {2} = {3}", pos.gridCart.Rows(0).Cells("colUnit").Value, pos.gridCart.Rows(0).Cells("colPrice").Value, pos.gridCart.Rows(0).Cells("colQty").Value, pos.gridCart.Rows(0).Cells("colTotal").Value))
                   Scan(pos, d.Pack)
                   pos.gridCart.ClearSelection() : pos.gridCart.Rows(2).Selected = True
                   pos.btnRemove.PerformClick()
                   Assert.Equal(2, pos.gridCart.Rows.Count)
                   Ui.Answers.Enqueue(DialogResult.OK) : Ui.Answers.Enqueue(DialogResult.OK) : Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(pos, "frmPOS_KeyDown", pos, New KeyEventArgs(Keys.F6))
                   Assert.Equal(0, pos.gridCart.Rows.Count)
                   Assert.Equal(1, Ui.Seen.Where(Function(b) b.Contains("clear the entire bill")).Count())
                   hold = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(hold_id) FROM sales_hold_header"))
                   Ui.Handlers(GetType(frmHoldList)) = Sub(f)
                                                           Dim g = DirectCast(Ui.GetField(f, "gridHolds"), DataGridView)
                                                           g.ClearSelection()
                                                           g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("hold_id").Value) = hold).Selected = True
                                                           DirectCast(f, frmHoldList).SelectAndClose()
                                                       End Sub
                   Ui.CallPrivate(pos, "frmPOS_KeyDown", pos, New KeyEventArgs(Keys.F5))
                   Assert.Equal("1 CARTON 12.00 28.5|2 KG 1.00 8", String.Join("|", pos.gridCart.Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells("colSNo").Value} {r.Cells("colUnit").Value} {r.Cells("colMultiplier").Value} {Convert.ToDecimal(r.Cells("colTotal").Value):0.##}")))
                   PayInPopup(pos, "36.5")
                   Ui.CloseAll()
               End Sub)
        Assert.Contains("PIN_OVERRIDE", CStr(TestDb.Scalar(App.DbName, "SELECT GROUP_CONCAT(action_type) FROM activity_logs WHERE description LIKE '%Edit Item Price%'")))
        Assert.Equal(0L, Convert.ToInt64(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM sales_hold_header WHERE hold_id=@p0", hold)))
        Assert.Equal("CARTON 3.000 9.50", TestDb.Scalar(App.DbName, "SELECT CONCAT(unit_name,' ',qty,' ',rate) FROM sales_details WHERE prod_id=@p0", d.Piece))
        Assert.Equal(64D, Dec("SELECT stock_qty FROM products WHERE prod_id=@p0", d.Piece))
    End Sub

    <Fact>
    Public Sub SaveAndShare_SavesReceiptPngAndShowsWhatsAppWaitForTheCustomersNumber()
        Dim d = NewData()
        Dim phone As String = Nothing
        Ui.Run(Sub()
                   Dim pos As New frmPOS() : pos.Show()
                   Scan(pos, d.Pack)
                   PickCustomer(pos, d.Cust)
                   Ui.Handlers(GetType(frmWhatsAppWait)) = Sub(f)
                                                               phone = DirectCast(f, frmWhatsAppWait).TargetPhone
                                                               Ui.CallPrivate(f, "lblCloseX_Click", f, EventArgs.Empty)
                                                           End Sub
                   Ui.CallPrivate(pos, "frmPOS_KeyDown", pos, New KeyEventArgs(Keys.F10))
                   Ui.CloseAll()
               End Sub)
        Dim inv = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(invoice_id) FROM sales_header WHERE cust_id=@p0", d.Cust))
        Assert.Equal("0501234567", phone)
        Assert.True(IO.File.Exists(IO.Path.Combine(TestDb.Folder("bills"), "Cust " & d.Tag, "INV-" & inv & ".png")), "receipt PNG saved in the customer's bill folder")
    End Sub

    <Fact>
    Public Sub Keys_F3CustomerReceipt_ShiftPQuickPurchase_F11SyncFeedsTheLookup_OpenDrawer()
        Dim d = NewData()
        Dim seen As New List(Of String)
        Dim pdfs = TestDb.Pdfs()
        Ui.Run(Sub()
                   Dim pos As New frmPOS() : pos.Show()
                   Assert.Equal(0, modProductCache.GetFilteredProducts("Juice " & d.Tag).Count)
                   TestDb.Exec(App.DbName, "INSERT INTO products (item_code,barcode,item_name,sale_price,stock_qty,is_active) VALUES (@p0,@p0,@p1,6.5,10,1)", "J" & d.Tag, "Juice " & d.Tag)
                   Ui.CallPrivate(pos, "frmPOS_KeyDown", pos, New KeyEventArgs(Keys.F11))
                   Assert.Equal(1, modProductCache.GetFilteredProducts("Juice " & d.Tag).Count)
                   PickCustomer(pos, d.Cust)
                   Ui.Handlers(GetType(frmCustomerPayment)) = Sub(f)
                                                                  seen.Add("receipt for " & DirectCast(f, frmCustomerPayment).PreSelectedCustID)
                                                                  f.DialogResult = DialogResult.Cancel
                                                              End Sub
                   Ui.CallPrivate(pos, "frmPOS_KeyDown", pos, New KeyEventArgs(Keys.F3))
                   Ui.Handlers(GetType(frmQuickPurchase)) = Sub(f)
                                                                seen.Add("quick purchase")
                                                                f.DialogResult = DialogResult.Cancel
                                                            End Sub
                   Ui.CallPrivate(pos, "frmPOS_KeyDown", pos, New KeyEventArgs(Keys.P Or Keys.Shift))
                   Ui.CallPrivate(pos, "btncashdrawer_Click", pos, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal({"receipt for " & d.Cust, "quick purchase"}, seen.ToArray())
        Assert.True(TestDb.Pdfs(pdfs) > pdfs, "drawer kick printed")
    End Sub

    <Fact>
    Public Sub ItemHistory_ListsTheCustomersEarlierPricesAndReturnsTheChosenOne()
        Dim d = NewData()
        For Each amt In {9.5D, 8.75D}
            TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no,invoice_date,cust_id,user_id,grand_total) VALUES (@p0,NOW(),@p1,1,@p2)", $"H{amt}-{d.Tag}", d.Cust, amt)
            TestDb.Exec(App.DbName, "INSERT INTO sales_details (invoice_id,prod_id,unit_name,qty,rate,vat_amt,total_amt) VALUES ((SELECT invoice_id FROM sales_header WHERE invoice_no=@p0),@p1,'PCS',1,@p2,0,@p2)", $"H{amt}-{d.Tag}", d.Piece, amt)
        Next
        Dim listed As Integer, price As Decimal
        Ui.Run(Sub()
                   Ui.Handlers(GetType(frmItemHistory)) = Sub(f)
                                                              Dim g = DirectCast(f.Controls("gridHistory"), DataGridView)
                                                              listed = g.Rows.Count
                                                              g.ClearSelection()
                                                              g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CDec(r.Cells("rate").Value) = 8.75D).Selected = True
                                                              DirectCast(f, frmItemHistory).SelectPrice(Nothing, Nothing)
                                                          End Sub
                   Dim h As New frmItemHistory With {.CustomerID = d.Cust, .ProductID = d.Piece}
                   If h.ShowDialog() = DialogResult.OK Then price = h.SelectedPrice
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(2, listed)
        Assert.Equal(8.75D, price)
    End Sub

    ' A bill of 10.00 to a customer owing 50 who pays 4 in the popup: its printed receipt shows
    ' 50.00 before and 56.00 after, though another bill's payment (INV-<n>0-CASH) starts with its number.
    <Fact>
    Public Sub Receipt_ShowsTheBalancesFromTheBillsOwnPayments()
        Dim d = NewData()
        TestDb.Exec(App.DbName, "UPDATE customers SET current_balance=50 WHERE cust_id=@p0", d.Cust)
        Dim inv = "INV-" & TestDb.Scalar(App.DbName, "SELECT AUTO_INCREMENT FROM information_schema.TABLES WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME='sales_header'").ToString()
        TestDb.Exec(App.DbName, "INSERT INTO customer_ledger (cust_id,txn_type,reference_no,credit) VALUES (@p0,'Payment',@p1,7)", d.Cust, inv & "0-CASH")
        Dim since = Now.AddSeconds(-1)
        Ui.Run(Sub()
                   Dim pos As New frmPOS() : pos.Show()
                   Scan(pos, d.Pack)
                   PickCustomer(pos, d.Cust)
                   PayInPopup(pos, "4")
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(inv, TestDb.Scalar(App.DbName, "SELECT MAX(invoice_no) FROM sales_header WHERE cust_id=@p0", d.Cust))
        Assert.Matches("Prev\. Balance[^\n]*\s+50\.00\s[\s\S]*New Balance[^\n]*\s+56\.00\s", Receipt("#: " & inv & " /", since))
    End Sub
End Class
