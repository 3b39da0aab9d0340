Imports BelbeTor

' The report screens, opened from the dashboard as a user opens them, over bills, purchases,
' payments and expenses made through the program's own screens.
Public Class ReportTests

    Private ReadOnly Tag As String = DateTime.Now.Ticks.ToString().Substring(8)

    ' This test's product (barcode 55<tag>: 10.50 a piece, cost 4.00 excl. VAT, 20 in stock) and credit customer.
    Private Function NewData() As Integer
        App.SignInAdmin()
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code,barcode,item_name,unit_id,cost_price,purchase_price,sale_price,stock_qty,is_active) VALUES (@p0,@p1,@p2,1,4,4,10.5,20,1)", "R" & Tag, "55" & Tag, "Item " & Tag)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name,phone,credit_limit,current_balance,default_payment) VALUES (@p0,'0501234567',1000,0,'CREDIT')", "Cust " & Tag)
        Return CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0", "Cust " & Tag))
    End Function

    ' Two pieces (21.00), or the codes given, sold on the POS to the customer, who pays this much
    ' cash in the F9 popup.
    Private Function Sell(cust As Integer, cash As String, ParamArray codes() As String) As String
        Ui.Run(Sub()
                   Dim pos As New frmPOS() : pos.Show()
                   For Each code In If(codes.Length > 0, codes, {"55" & Tag, "55" & Tag}) : PosTests.Scan(pos, code) : Next
                   PosTests.PickCustomer(pos, cust)
                   PosTests.PayInPopup(pos, cash)
                   Ui.CloseAll()
               End Sub)
        Return CStr(TestDb.Scalar(App.DbName, "SELECT MAX(invoice_no) FROM sales_header WHERE cust_id=@p0", cust))
    End Function

    ' The dashboard with the screen its sidebar entry opens.
    Private Shared Function Open(Of T As Form)(entry As String) As T
        Dim d As New frmMainDashboard() : d.Show()
        Ui.CallPrivate(Ui.Find(Of Button)(d, entry), "OnClick", EventArgs.Empty)
        Return Application.OpenForms.OfType(Of T)().Single()
    End Function

    Private Shared Function Row(g As DataGridView, column As String, value As String) As DataGridViewRow
        Return g.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(column).Value) = value)
    End Function

    <Fact>
    Public Sub PosSalesHistory_OfficialVoidOfAPartlyPaidCreditSale_GivesStockBatchesAndBalanceBack()
        Dim cust = NewData()
        Dim pid = CInt(TestDb.Scalar(App.DbName, "SELECT prod_id FROM products WHERE item_code=@p0", "R" & Tag))
        TestDb.Exec(App.DbName, "INSERT INTO product_packaging (prod_id,pack_barcode,pack_name,qty_multiplier,pack_price) VALUES (@p0,@p1,'CARTON',12,100)", pid, "56" & Tag)
        TestDb.Exec(App.DbName, "INSERT INTO purchase_details (prod_id,qty,rem_qty,cost_price,expiry_date) VALUES (@p0,5,5,4,'2030-01-01'),(@p0,20,20,4,'2031-01-01')", pid)
        Dim batches = "SELECT GROUP_CONCAT(rem_qty ORDER BY detail_id) FROM purchase_details WHERE prod_id=@p0"
        Dim inv = Sell(cust, "6", "55" & Tag, "56" & Tag)
        Assert.Equal(104.5D, CDec(TestDb.Scalar(App.DbName, "SELECT current_balance FROM customers WHERE cust_id=@p0", cust)))
        Assert.Equal("0.00,12.00", TestDb.Scalar(App.DbName, batches, pid))
        Dim left = -1
        Ui.Run(Sub()
                   Dim h = Open(Of frmPOSSalesHistory)("POS SALES HISTORY")
                   Ctl(Of TextBox)(h, "txtSearch").Text = inv
                   Dim g = Ctl(Of DataGridView)(h, "gridHistory")
                   g.CurrentCell = Row(g, "Invoice No", inv).Cells("Invoice No")
                   Ui.Handlers(GetType(Form)) = Sub(f) Ui.Find(Of Button)(f, "OFFICIAL VOID").PerformClick()
                   Ui.Find(Of Button)(h, "VOID SALE").PerformClick()
                   left = g.Rows.Count
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Official Void Successful"))
        Assert.Equal(0, left)
        Assert.Equal(20D, CDec(TestDb.Scalar(App.DbName, "SELECT stock_qty FROM products WHERE item_code=@p0", "R" & Tag)))
        Assert.Equal("5.00,20.00", TestDb.Scalar(App.DbName, batches, pid))
        Assert.Equal(0D, CDec(TestDb.Scalar(App.DbName, "SELECT current_balance FROM customers WHERE cust_id=@p0", cust)))
        Assert.Equal(0D, CDec(TestDb.Scalar(App.DbName, "SELECT SUM(debit-credit) FROM customer_ledger WHERE cust_id=@p0", cust)))
        Assert.Equal(0L, Convert.ToInt64(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM sales_header WHERE invoice_no=@p0", inv)))
    End Sub

    <Fact>
    Public Sub StockReport_F5_SearchShowsTheQuantityAndAssetValue()
        NewData()
        Dim seen As String = Nothing
        Ui.Run(Sub()
                   Dim d As New frmMainDashboard() : d.Show()
                   Ui.CallPrivate(d, "frmMainDashboard_KeyDown", d, New KeyEventArgs(Keys.F5))
                   Dim s = Application.OpenForms.OfType(Of frmStockReport)().Single()
                   Ctl(Of TextBox)(s, "txtSearch").Text = "Item " & Tag
                   Dim r = Ctl(Of DataGridView)(s, "gridStock").Rows(0)
                   seen = $"{r.Cells("item_name").Value} {r.Cells("Qty").Value:0} {r.Cells("CostInc").Value:0.00} {r.Cells("TotalVal").Value:0.00} | {Ctl(Of Label)(s, "lblTotalItems").Text} | {Ctl(Of Label)(s, "lblStockValue").Text}"
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"Item {Tag} 20 4.20 80.00 | Total Items: 1 | Stock Value: AED 80.00", seen)
    End Sub

    <Fact>
    Public Sub ExpiryReport_ListsThePurchasedBatchWithItsExpiryAndSupplier()
        App.SignInAdmin()
        Dim bc = "8" & DateTime.Now.Ticks Mod 100000000000L
        ProductTests.AddProduct("Exp " & Tag, bc, "PCS", "5.25", "7.00")
        Dim sid = PurchaseTests.NewSupplier("Exp Supp " & Tag)
        PurchaseTests.Buy(sid, "E-" & Tag, "Cash", bc, "BOX", "2")
        Dim seen As String = Nothing
        Ui.Run(Sub()
                   Dim x = Open(Of frmExpiryReport)("EXPIRY DETAILS")
                   Ctl(Of TextBox)(x, "txtSearch").Text = "Exp " & Tag
                   Dim g = Ctl(Of DataGridView)(x, "gridExpiry")
                   seen = String.Join("|", g.Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells("Product").Value} {r.Cells("Expiry").Value:yyyy-MM-dd} {r.Cells("AvailQty").Value:0} {r.Cells("Supplier").Value}"))
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"Exp {Tag} 2030-03-31 24 Exp Supp {Tag}", seen)
    End Sub

    <Fact>
    Public Sub VatReturn_ShowsTheSalesVatAndExportsItInTheDetailedCsv()
        Dim inv = Sell(NewData(), "21")
        Dim csv = IO.Path.Combine(TestDb.Folder("exports"), $"vat_{Tag}.csv")
        Dim seen As String = Nothing
        Ui.Run(Sub()
                   Dim v = Open(Of frmVATReport)("VAT RETURN")
                   Dim r = Row(Ctl(Of DataGridView)(v, "gridSales"), "Invoice No", inv)
                   seen = $"{r.Cells("Qty").Value:0} {r.Cells("Excl VAT").Value:0.00} {r.Cells("VAT Amount").Value:0.00} {r.Cells("Total").Value:0.00}"
                   PickFile(csv)
                   Ui.Find(Of Button)(v, "DETAILED").PerformClick()
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("2 20.00 1.00 21.00", seen)
        Assert.Contains(IO.File.ReadAllLines(csv), Function(l) l.StartsWith(inv & ",") AndAlso l.EndsWith($",Item {Tag},2.00,20.00,1.00,21.00"))
    End Sub

    <Fact>
    Public Sub ProfitAndLoss_ASaleAddsItsNetSalesAndCost_AndThePreviewOpens()
        Dim cust = NewData()
        Dim figures = Function()
                          Dim p = Open(Of frmPnLReport)("P&L Report")
                          Ui.Find(Of Button)(p, "CALCULATE").PerformClick()
                          Return Ctl(Of DataGridView)(p, "gridPnL").Rows.Cast(Of DataGridViewRow)().
                              Where(Function(r) CStr(r.Cells(1).Value) <> "").ToDictionary(Function(r) CStr(r.Cells(0).Value).Trim(), Function(r) CDec(r.Cells(1).Value))
                      End Function
        Dim before As Dictionary(Of String, Decimal) = Nothing, after As Dictionary(Of String, Decimal) = Nothing
        Ui.Run(Sub()
                   before = figures()
                   Ui.CloseAll()
               End Sub)
        Sell(cust, "21")
        Dim pages = 0
        Ui.Run(Sub()
                   after = figures()
                   Ui.Handlers(GetType(PrintPreviewDialog)) = Sub(f)
                                                                  Dim preview As New Printing.PreviewPrintController()
                                                                  DirectCast(f, PrintPreviewDialog).Document.PrintController = preview
                                                                  DirectCast(f, PrintPreviewDialog).Document.Print()
                                                                  pages = preview.GetPreviewPageInfo().Length
                                                                  f.DialogResult = DialogResult.Cancel
                                                              End Sub
                   Ui.Find(Of Button)(Application.OpenForms.OfType(Of frmPnLReport)().Single(), "PRINT").PerformClick()
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(20D, after("TOTAL REVENUE") - before("TOTAL REVENUE"))
        Assert.Equal(8D, after("TOTAL COGS") - before("TOTAL COGS"))
        Assert.Equal(12D, after("NET INCOME FOR THE PERIOD") - before("NET INCOME FOR THE PERIOD"))
        Assert.Equal(1, pages)
        Assert.DoesNotContain(Ui.Seen, Function(b) b.Contains("Error"))
    End Sub

    <Fact>
    Public Sub CreditReport_ShowsWhatTheCustomerStillOwesAndTheNewCredit()
        Dim cust = NewData()
        Sell(cust, "6")
        Dim seen As String = Nothing
        Ui.Run(Sub()
                   Dim c = Open(Of frmCreditReport)("• CREDIT REPORT")
                   Ctl(Of TextBox)(c, "txtSearch").Text = "Cust " & Tag
                   Dim r = Row(Ctl(Of DataGridView)(c, "gridCredit"), "name", "Cust " & Tag)
                   seen = $"{r.Cells("Total Outstanding").Value:0.00} {r.Cells("Credit In Period").Value:0.00} | {Ctl(Of Label)(c, "lblCustCount").Text}"
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("15.00 15.00 | 1 Customers", seen)
    End Sub

    <Fact>
    Public Sub CollectionReport_ListsTodaysReceiptWithItsAmountAndMode()
        Dim cust = NewData()
        TestDb.Exec(App.DbName, "UPDATE customers SET current_balance=50 WHERE cust_id=@p0", cust)
        Dim seen As String = Nothing
        Ui.Run(Sub()
                   Dim p As New frmCustomerPayment() : p.Show()
                   p.ShowEntry_New()
                   p.LoadCustomerDetails(cust)
                   Ctl(Of TextBox)(p, "txtAmount").Text = "35"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   p.SavePayment()
                   Dim c = Open(Of frmCollectionReport)("COLLECTION REPORT")
                   Dim r = Row(Ctl(Of DataGridView)(c, "gridReport"), "Customer Name", "Cust " & Tag)
                   seen = $"{r.Cells("Amount").Value:0.00} {r.Cells("Mode").Value}"
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("35.00 CASH", seen)
    End Sub

    <Fact>
    Public Sub Expenses_NewCategoryNewEditAndVoid_ThroughTheExpenseScreen()
        App.SignInAdmin()
        Dim listed As String = Nothing, left = -1
        Ui.Run(Sub()
                   Dim x = Open(Of frmExpenseEntry)("• EXPENSE")
                   Dim g = Ctl(Of DataGridView)(x, "gridHistory")
                   Dim pick = Sub()
                                  g.ClearSelection()
                                  Row(g, "Description", "Fuel " & Tag).Selected = True
                              End Sub
                   Ctl(Of Button)(x, "btnNew").PerformClick()
                   Ui.Handlers(GetType(Form)) = Sub(f)
                                                    Ui.AllControls(f).OfType(Of TextBox)().First().Text = "Cat " & Tag
                                                    f.DialogResult = DialogResult.OK
                                                End Sub
                   Ctl(Of Button)(x, "btnNewCat").PerformClick()
                   Ctl(Of TextBox)(x, "txtAmount").Text = "40"
                   Ctl(Of TextBox)(x, "txtDescription").Text = "Fuel " & Tag
                   Ctl(Of Button)(x, "btnSave").PerformClick()
                   pick()
                   Ctl(Of Button)(x, "btnEdit").PerformClick()
                   Ctl(Of TextBox)(x, "txtAmount").Text = "45"
                   Ctl(Of Button)(x, "btnSave").PerformClick()
                   pick()
                   Dim r = Row(g, "Description", "Fuel " & Tag)
                   listed = $"{r.Cells("Category").Value} {r.Cells("Amount").Value:0.00} {r.Cells("Mode").Value}"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ctl(Of Button)(x, "btnDelete").PerformClick()
                   left = g.Rows.Cast(Of DataGridViewRow)().Count(Function(rw) CStr(rw.Cells("Description").Value) = "Fuel " & Tag)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"Cat {Tag} 45.00 CASH", listed)
        Assert.Equal(0, left)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Expense Saved Successfully"))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Expense Updated Successfully"))
        Assert.Equal(0L, Convert.ToInt64(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM expenses WHERE description=@p0", "Fuel " & Tag)))
    End Sub
End Class
