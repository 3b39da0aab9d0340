Imports BelbeTor

Public Class PurchaseTests

    Friend Shared Function NewSupplier(name As String) As Integer
        TestDb.Exec(App.DbName, "INSERT INTO suppliers (company_name, balance) VALUES (@p0, 0)", name)
        Return CInt(TestDb.Scalar(App.DbName, "SELECT supp_id FROM suppliers WHERE company_name=@p0", name))
    End Function

    Private Shared Function Balance(sid As Integer) As Decimal
        Return CDec(TestDb.Scalar(App.DbName, "SELECT balance FROM suppliers WHERE supp_id=@p0", sid))
    End Function

    ' F10 pressed on the form: its WM_KEYDOWN reaches the focused control, which lets the form preview it.
    Private Shared Sub PressF10(f As Form)
        Dim c = If(f.ActiveControl, f)
        Ui.CallPrivate(c, "WndProc", Message.Create(c.Handle, &H100, New IntPtr(Keys.F10), IntPtr.Zero))
    End Sub

    ' A stock purchase through frmPurchase: supplier picked in the list, one line (its quantity then
    ' changed through EDIT when newQty is given), saved with F10.
    Friend Shared Sub Buy(sid As Integer, inv As String, pay As String, barcode As String, unit As String, qty As String, Optional bill As String = "", Optional newQty As String = "")
        Ui.Run(Sub()
                   Dim p As New frmPurchase() : p.Show()
                   Ui.Handlers(GetType(frmSupplierList)) = Sub(sl)
                                                               For Each r As DataGridViewRow In Ctl(Of DataGridView)(sl, "gridData").Rows
                                                                   r.Selected = CInt(r.Cells("supp_id").Value) = sid
                                                               Next
                                                               DirectCast(sl, frmSupplierList).SelectItem()
                                                           End Sub
                   Ui.CallPrivate(p, "Supplier_KeyDown", Nothing, New KeyEventArgs(Keys.Enter))
                   Ctl(Of TextBox)(p, "txtInvoiceNo").Text = inv
                   Ctl(Of ComboBox)(p, "cmbPaymentType").Text = pay
                   p.SearchProductByCode(barcode)
                   Dim cu = Ctl(Of ComboBox)(p, "cmbUnit")
                   cu.Text = unit
                   Ui.CallPrivate(p, "cmbUnit_SelectionChangeCommitted", cu, EventArgs.Empty)
                   Ctl(Of TextBox)(p, "txtQty").Text = qty
                   Dim ex = Ctl(Of DateTimePicker)(p, "dtpExpiry")
                   ex.Checked = True : ex.Value = New Date(2030, 3, 31)
                   p.AddItemToGrid(Nothing, Nothing)
                   If newQty <> "" Then
                       Ctl(Of DataGridView)(p, "gridItems").Rows(0).Selected = True
                       Ctl(Of Button)(p, "btnEdit").PerformClick()
                       Ctl(Of TextBox)(p, "txtQty").Text = newQty
                       Ctl(Of Button)(p, "btnAdd").PerformClick()
                   End If
                   If bill <> "" Then
                       PickFile(bill)
                       Ctl(Of Button)(p, "btnAttach").PerformClick()
                   End If
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   PressF10(p)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(1, CInt(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM purchase_header WHERE supp_inv_no=@p0", inv)))
    End Sub

    <Fact>
    Public Sub StockPurchase_CreditPackWithExpiryAndBill_SavedWithF10()
        App.SignInAdmin()
        Dim t = DateTime.Now.Ticks
        Dim bc = "2" & t Mod 100000000000L
        Dim pid = ProductTests.AddProduct("Buy " & t, bc, "PCS", "5.25", "7.00")
        Dim sid = NewSupplier("Supp " & t)
        Dim bill = IO.Path.Combine(TestDb.Folder("in"), "bill.png")
        IO.File.WriteAllBytes(bill, {137, 80, 78, 71})
        Buy(sid, "A-" & t, "Credit", bc, "BOX", "2", bill)
        Dim path = CStr(TestDb.Scalar(App.DbName, "SELECT bill_image_path FROM purchase_header WHERE supp_inv_no=@p0", "A-" & t))
        Assert.True(IO.File.Exists(path), path)
        IO.File.Delete(path)
        If Not IO.Directory.EnumerateFileSystemEntries(IO.Path.GetDirectoryName(path)).Any() Then IO.Directory.Delete(IO.Path.GetDirectoryName(path))
        Assert.Equal(34D, CDec(TestDb.Scalar(App.DbName, "SELECT stock_qty FROM products WHERE prod_id=@p0", pid)))
        Assert.Equal(New Date(2030, 3, 31), CDate(TestDb.Scalar(App.DbName, "SELECT expiry_date FROM purchase_details WHERE prod_id=@p0", pid)))
        Assert.Equal(126D, Balance(sid))
        Assert.Equal(126D, CDec(TestDb.Scalar(App.DbName, "SELECT credit FROM supplier_ledger WHERE supp_id=@p0", sid)))
    End Sub

    <Fact>
    Public Sub StockPurchase_LineEditedFromTheGrid_NewQtyAtTheCostWithVat()
        App.SignInAdmin()
        Dim t = DateTime.Now.Ticks
        Dim bc = "8" & t Mod 100000000000L
        ProductTests.AddProduct("Edit " & t, bc, "PCS", "2.10", "3.00")
        Dim sid = NewSupplier("Edit " & t)
        Buy(sid, "E-" & t, "Credit", bc, "PCS", "48", newQty:="60")
        Assert.Equal(126D, CDec(TestDb.Scalar(App.DbName, "SELECT grand_total FROM purchase_header WHERE supp_inv_no=@p0", "E-" & t)))
        Assert.Equal(126D, Balance(sid))
    End Sub

    <Fact>
    Public Sub PurchaseHistory_EditPackPurchase_KeepsThePackAndThePiecePrice()
        App.SignInAdmin()
        Dim t = DateTime.Now.Ticks
        Dim bc = "8" & t Mod 100000000000L
        Dim pid = ProductTests.AddProduct("Pack " & t, bc, "PCS", "10.50", "12.50")
        Dim sid = NewSupplier("Pack " & t)
        Buy(sid, "P-" & t, "Credit", bc, "BOX", "1")
        Dim line As String = Nothing
        Ui.Run(Sub()
                   Dim h As New frmPurchaseHistory() : h.Show()
                   For Each r As DataGridViewRow In Ctl(Of DataGridView)(h, "gridHistory").Rows
                       r.Selected = r.Cells("supp_inv_no").Value.ToString() = "P-" & t
                   Next
                   Ui.Handlers(GetType(frmPurchase)) = Sub(p)
                                                           Dim r = Ctl(Of DataGridView)(p, "gridItems").Rows(0)
                                                           line = $"{r.Cells("unit").Value} x {CDec(r.Cells("qty").Value):0.##} at {CDec(r.Cells("sale_price").Value):0.##}"
                                                           Ui.Answers.Enqueue(DialogResult.Yes)
                                                           p.BeginInvoke(New Action(Sub() PressF10(p)))
                                                       End Sub
                   Ui.CallPrivate(h, "EditPurchase", h, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("BOX x 1 at 80", line)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Update Completed"))
        Assert.Equal(12.5D, CDec(TestDb.Scalar(App.DbName, "SELECT sale_price FROM products WHERE prod_id=@p0", pid)))
        Assert.Equal(80D, CDec(TestDb.Scalar(App.DbName, "SELECT pack_price FROM product_packaging WHERE prod_id=@p0", pid)))
        Assert.Equal(22D, CDec(TestDb.Scalar(App.DbName, "SELECT stock_qty FROM products WHERE prod_id=@p0", pid)))
        Assert.Equal(126D, Balance(sid))
    End Sub

    <Fact>
    Public Sub QuickPurchase_OnCredit_PostsToTheSupplier()
        App.SignInAdmin()
        Dim sid = NewSupplier("Quick " & DateTime.Now.Ticks)
        Ui.Run(Sub()
                   Dim q As New frmQuickPurchase() : q.Show()
                   Ui.SetField(q, "SelectedSupplierID", sid)
                   Ctl(Of TextBox)(q, "txtInvoiceNo").Text = "Q-" & sid : Ctl(Of TextBox)(q, "txtAmount").Text = "105"
                   Ctl(Of ComboBox)(q, "cmbPaymentType").Text = "Credit"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(q, "btnSave_Click", q, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(105D, Balance(sid))
        Assert.Equal("QUICK PURCHASE", TestDb.Scalar(App.DbName, "SELECT remarks FROM purchase_header WHERE supp_id=@p0", sid))
    End Sub

    <Fact>
    Public Sub PurchaseHistory_VoidCreditWithReversal_ReversesBalanceAndLedger()
        App.SignInAdmin()
        Dim t = DateTime.Now.Ticks
        Dim bc = "3" & t Mod 100000000000L
        Dim pid = ProductTests.AddProduct("Void " & t, bc, "PCS", "5.25", "7.00")
        Dim sid = NewSupplier("Void " & t)
        Buy(sid, "V-" & t, "Credit", bc, "PCS", "4")
        Assert.Equal(21D, Balance(sid))
        Ui.Run(Sub()
                   Dim h As New frmPurchaseHistory() : h.Show()
                   For Each r As DataGridViewRow In Ctl(Of DataGridView)(h, "gridHistory").Rows
                       r.Selected = r.Cells("supp_inv_no").Value.ToString() = "V-" & t
                   Next
                   Ui.Answers.Enqueue(DialogResult.Yes) : Ui.Answers.Enqueue(DialogResult.Yes)
                   h.DeletePurchase(Nothing, Nothing)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Voided Successfully"))
        Assert.Equal(0D, Balance(sid))
        Assert.Equal(10D, CDec(TestDb.Scalar(App.DbName, "SELECT stock_qty FROM products WHERE prod_id=@p0", pid)))
        Assert.Equal(21D, CDec(TestDb.Scalar(App.DbName, "SELECT debit FROM supplier_ledger WHERE supp_id=@p0 AND description LIKE 'Voided%'", sid)))
    End Sub

    <Fact>
    Public Sub SupplierList_NewSupplier_ReturnsIdAndName()
        App.SignInAdmin()
        Dim name = "New Supp " & DateTime.Now.Ticks
        Dim list As frmSupplierList = Nothing
        Ui.Run(Sub()
                   list = New frmSupplierList() : list.Show()
                   Ui.Handlers(GetType(frmSupplier)) = Sub(s)
                                                           Ctl(Of TextBox)(s, "txtName").Text = name
                                                           Ui.CallPrivate(s, "SaveSupplier")
                                                       End Sub
                   Ui.CallPrivate(list, "CreateNewSupplier", list, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(name, list.SelectedName)
        Assert.Equal(name, TestDb.Scalar(App.DbName, "SELECT company_name FROM suppliers WHERE supp_id=@p0", list.SelectedID))
    End Sub

    <Fact>
    Public Sub SupplierPayment_NewThenVoid_MovesTheBalance()
        App.SignInAdmin()
        Dim name = "Pay " & DateTime.Now.Ticks
        Dim sid = NewSupplier(name)
        TestDb.Exec(App.DbName, "UPDATE suppliers SET balance=100 WHERE supp_id=@p0", sid)
        Ui.Run(Sub()
                   Dim sp As New frmSupplierPayment() : sp.Show()
                   sp.ShowEntry_New() : sp.LoadSupplierDetails(sid)
                   Ctl(Of TextBox)(sp, "txtAmount").Text = "40"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   sp.SavePayment()
                   Assert.Equal(60D, Balance(sid))
                   sp.LoadPaymentHistory()
                   Dim g = Ctl(Of DataGridView)(sp, "gridHistory")
                   g.CurrentCell = g.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells("Supplier").Value.ToString() = name).Cells("ID")
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(sp, "DeletePayment_Click", sp, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(100D, Balance(sid))
    End Sub

    <Fact>
    Public Sub SupplierLedger_StatementThenRepair_KeepsStockPurchasesAndVoids()
        App.SignInAdmin()
        Dim t = DateTime.Now.Ticks
        Dim bc = "1" & t Mod 100000000000L
        ProductTests.AddProduct("Ledger " & t, bc, "PCS", "5.25", "7.00")
        Dim sid = NewSupplier("Ledger " & t)
        Buy(sid, "L1-" & t, "Credit", bc, "PCS", "4")
        Buy(sid, "L2-" & t, "Credit", bc, "PCS", "2")
        Ui.Run(Sub()
                   Dim h As New frmPurchaseHistory() : h.Show()
                   For Each r As DataGridViewRow In Ctl(Of DataGridView)(h, "gridHistory").Rows
                       r.Selected = r.Cells("supp_inv_no").Value.ToString() = "L2-" & t
                   Next
                   Ui.Answers.Enqueue(DialogResult.Yes) : Ui.Answers.Enqueue(DialogResult.Yes)
                   h.DeletePurchase(Nothing, Nothing)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(21D, Balance(sid))
        Ui.Run(Sub()
                   Dim sl As New frmSupplierLedger() : sl.Show()
                   Ctl(Of ComboBox)(sl, "cmbSupplier").SelectedValue = sid
                   sl.LoadLedger(Nothing, Nothing)
                   sl.SaveReport(Nothing, Nothing)
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(sl, "RepairLedger", sl, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Report generated"))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Repaired Successfully"))
        Assert.Equal(21D, Balance(sid))
        Assert.Equal(1, CInt(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM supplier_ledger WHERE supp_id=@p0 AND description LIKE 'Purchase (CREDIT)%'", sid)))
    End Sub
End Class
