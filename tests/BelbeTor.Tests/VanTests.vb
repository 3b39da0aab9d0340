Imports BelbeTor

Public Class VanTests

    <Fact>
    Public Sub Van_NewTransferAndVoid_ThroughTheirScreens()
        App.SignInAdmin()
        Dim tag = DateTime.Now.Ticks.ToString().Substring(8)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code,barcode,item_name,sale_price,stock_qty,is_active) VALUES (@p0,@p0,'Water',1,50,1)", "V" & tag)
        Dim van As String = Nothing
        Ui.Run(Sub()
                   Dim f As New frmVanManagement() : f.Show()
                   Ui.CallPrivate(f, "btnAdd_Click", f, EventArgs.Empty)
                   Ctl(Of TextBox)(f, "txtVanName").Text = "Van " & tag
                   Ctl(Of TextBox)(f, "txtPlateNumber").Text = "DXB-" & tag
                   Ui.CallPrivate(f, "btnSave_Click", f, EventArgs.Empty)
                   Dim g = Ctl(Of DataGridView)(f, "gridVans")
                   van = String.Join("|", g.Rows(g.Rows.Count - 1).Cells.Cast(Of DataGridViewCell)().Skip(1).Take(2).Select(Function(c) CStr(c.Value)))
                   Dim t As New frmVanTransfer() : t.Show()
                   Dim cv = Ctl(Of ComboBox)(t, "cmbVan") : cv.SelectedIndex = cv.Items.Count - 1
                   Ui.CallPrivate(t, "FetchProductData", "V" & tag, False)
                   Ctl(Of TextBox)(t, "txtQty").Text = "5"
                   Ui.CallPrivate(t, "btnAdd_Click", t, EventArgs.Empty)
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(t, "btnSave_Click", t, EventArgs.Empty)
                   Assert.Equal(45D, CDec(TestDb.Scalar(App.DbName, "SELECT stock_qty FROM products WHERE item_code=@p0", "V" & tag)))
                   Dim h As New frmVanTransferHistory() : h.Show()
                   Dim gt = Ctl(Of DataGridView)(h, "gridTransfers") : gt.ClearSelection() : gt.Rows(0).Selected = True
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(h, "btnVoid_Click", h, EventArgs.Empty)
                   ' The van holds none of it now: a return of 3 is refused, so no stock comes from nothing.
                   Ctl(Of RadioButton)(t, "rbToWarehouse").Checked = True
                   Ui.CallPrivate(t, "FetchProductData", "V" & tag, False)
                   Ctl(Of TextBox)(t, "txtQty").Text = "3"
                   Ui.CallPrivate(t, "btnAdd_Click", t, EventArgs.Empty)
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(t, "btnSave_Click", t, EventArgs.Empty)
                   Assert.Contains(Ui.Seen, Function(m) m.Contains("Not enough van stock"))
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"Van {tag}|DXB-{tag}", van)
        Assert.Equal(50D, CDec(TestDb.Scalar(App.DbName, "SELECT stock_qty FROM products WHERE item_code=@p0", "V" & tag)))
    End Sub

    ' A van saved on the van screen and a customer; returns the van's id.
    Private Shared Function NewVan(tag As String) As Integer
        Dim f As New frmVanManagement() : f.Show()
        Ui.CallPrivate(f, "btnAdd_Click", f, EventArgs.Empty)
        Ctl(Of TextBox)(f, "txtVanName").Text = "Van " & tag
        Ui.CallPrivate(f, "btnSave_Click", f, EventArgs.Empty)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name) VALUES (@p0)", "Shop " & tag)
        Return CInt(TestDb.Scalar(App.DbName, "SELECT van_id FROM vans WHERE van_name=@p0", "Van " & tag))
    End Function

    ' A bill the van app synced: total, cash and credit, with one line of the first product.
    Private Shared Sub VanBill(van As Integer, tag As String, total As Decimal, cash As Decimal, credit As Decimal)
        TestDb.Exec(App.DbName, "INSERT INTO sales_invoices (van_id,user_id,cust_id,total_amount,cash_amt,credit_amt,invoice_date) VALUES (@p0,1,(SELECT cust_id FROM customers WHERE name=@p1),@p2,@p3,@p4,NOW())", van, "Shop " & tag, total, cash, credit)
        TestDb.Exec(App.DbName, "INSERT INTO sales_invoice_items (invoice_id,prod_id,qty,price,total) VALUES (LAST_INSERT_ID(),(SELECT MIN(prod_id) FROM products),1,@p0,@p0)", total)
    End Sub

    <Fact>
    Public Sub VanCreditReport_FromTheSidebar_ListsOnlyTheVansCreditBills()
        App.SignInAdmin()
        Dim tag = DateTime.Now.Ticks.ToString().Substring(8)
        Dim seen As String = Nothing
        Ui.Run(Sub()
                   Dim van = NewVan(tag)
                   VanBill(van, tag, 30, 10, 20) : VanBill(van, tag, 15, 15, 0)
                   Dim d As New frmMainDashboard() : d.Show()
                   Ui.CallPrivate(Ui.Find(Of Button)(d, "VAN CREDIT REPORT"), "OnClick", EventArgs.Empty)
                   Dim c = Application.OpenForms.OfType(Of frmVanCreditReport)().Single()
                   seen = String.Join("|", Ctl(Of DataGridView)(c, "gridCredit").Rows.Cast(Of DataGridViewRow)().
                                      Where(Function(r) CStr(r.Cells("Van Route").Value) = "Van " & tag).
                                      Select(Function(r) $"{r.Cells("Customer").Value} {r.Cells("Total Bill").Value:0.00} {r.Cells("Cash Paid").Value:0.00} {r.Cells("Credit Given").Value:0.00}"))
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"Shop {tag} 30.00 10.00 20.00", seen)
    End Sub

    <Fact>
    Public Sub VanSalesLedger_FilteredByVan_TotalsItsBillsAndShowsABillsLines()
        App.SignInAdmin()
        Dim tag = DateTime.Now.Ticks.ToString().Substring(8)
        Dim seen As String = Nothing
        Ui.Run(Sub()
                   Dim van = NewVan(tag)
                   VanBill(van, tag, 30, 30, 0) : VanBill(van, tag, 12.5D, 0, 12.5D)
                   Dim d As New frmMainDashboard() : d.Show()
                   Ui.CallPrivate(Ui.Find(Of Button)(d, "VAN SALES LEDGER"), "OnClick", EventArgs.Empty)
                   Dim l = Application.OpenForms.OfType(Of frmSalesHistory)().Single()
                   Ctl(Of ComboBox)(l, "cmbVanFilter").SelectedValue = van
                   Dim g = Ctl(Of DataGridView)(l, "gridInvoices")
                   g.ClearSelection() : g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CDec(r.Cells("Total (AED)").Value) = 30).Selected = True
                   Dim items = Ctl(Of DataGridView)(l, "gridItems")
                   seen = $"{g.Rows.Count} | {Ctl(Of Label)(l, "lblTotalRevenue").Text} | {items.Rows.Count} {items.Rows(0).Cells("Total").Value:0.00}"
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("2 | Total Revenue: 42.50 AED | 1 30.00", seen)
    End Sub
End Class
