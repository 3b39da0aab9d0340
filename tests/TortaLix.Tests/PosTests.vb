Imports TortaLix

Public Class PosTests

    ' Two kitchens on their own queues, a hall table, a grill and a drink, a customer owing 100.
    Private Function Setup(tag As String) As (T As Integer, Grill As Integer, Drink As Integer, Cust As Integer)
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        TestDb.Exec(App.DbName, "INSERT INTO kitchen_locations (location_name, printer_name) VALUES (@p0, 'KITCHEN-1'), (@p1, 'KITCHEN-2')", "Hot " & tag, "Bar " & tag)
        Dim k1 = CInt(TestDb.Scalar(App.DbName, "SELECT kitchen_id FROM kitchen_locations WHERE location_name = @p0", "Hot " & tag))
        TestDb.Exec(App.DbName, "INSERT INTO table_groups (group_name) VALUES (@p0)", "Hall " & tag)
        TestDb.Exec(App.DbName, "INSERT INTO dining_tables (table_name, group_id) VALUES (@p0, (SELECT MAX(group_id) FROM table_groups))", "T" & tag)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code, item_name, sale_price, purchase_price, kitchen_id) VALUES (@p0, @p1, 21, 8, @p2), (@p3, @p4, 10.5, 3, @p5)",
                    "G" & tag, "Grill " & tag, k1, "D" & tag, "Drink " & tag, k1 + 1)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name, current_balance) VALUES (@p0, 100)", "Noor " & tag)
        Return (CInt(TestDb.Scalar(App.DbName, "SELECT table_id FROM dining_tables WHERE table_name = @p0", "T" & tag)),
                CInt(TestDb.Scalar(App.DbName, "SELECT prod_id FROM products WHERE item_code = @p0", "G" & tag)),
                CInt(TestDb.Scalar(App.DbName, "SELECT prod_id FROM products WHERE item_code = @p0", "D" & tag)),
                CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name = @p0", "Noor " & tag)))
    End Function

    Private Sub Add(f As frmPOS, prodId As Integer, price As Decimal, kitchen As Integer)
        Ui.CallPrivate(f, "AddItemToCartDirect", prodId, "", "Item " & prodId, price, 0, "", kitchen)
        Application.DoEvents()
    End Sub

    ' TL10-TL12, TL14, TL15: a dine-in order to two kitchens, a line removed and sent again, the
    ' order reloaded from its table and settled on credit to a named customer.
    <Fact>
    Public Sub DineIn_KotRemoveResendReloadSettleOnCredit()
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        Dim s = Setup(tag)
        Dim k1 = CInt(TestDb.Scalar(App.DbName, "SELECT kitchen_id FROM kitchen_locations WHERE location_name = @p0", "Hot " & tag))
        Dim kot = 0, mode = "", lines = 0L
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   Ui.CallPrivate(f, "ServiceType_Click", Ui.GetField(f, "btnDinin"), EventArgs.Empty)
                   Ui.SetField(f, "SelectedTableID", s.T)
                   Add(f, s.Grill, 21D, k1) : Add(f, s.Drink, 10.5D, k1 + 1) : Add(f, s.Drink, 10.5D, k1 + 1)
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   kot = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(kot_id) FROM restaurant_kot_master WHERE table_id = @p0", s.T))
                   mode = CStr(TestDb.Scalar(App.DbName, "SELECT service_mode FROM restaurant_kot_master WHERE kot_id = @p0", kot))
                   Ui.CallPrivate(f, "LoadOrderIntoCart", kot)
                   Ui.SetField(f, "CurrentKOTID", kot)
                   Application.DoEvents()
                   Assert.Equal("Table: T" & tag, DirectCast(Ui.GetField(f, "lblTableName"), Label).Text)
                   Dim grid = DirectCast(Ui.GetField(f, "cartGrid"), DataGridView)
                   grid.Rows(grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("prod_id").Value) = s.Drink).Index).Selected = True
                   Ui.CallPrivate(f, "btnCartRemove_Click", f, EventArgs.Empty)
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   lines = CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM restaurant_kot_details WHERE kot_id = @p0", kot))
                   Ui.CallPrivate(f, "LoadOrderIntoCart", kot)
                   Ui.SetField(f, "CurrentKOTID", kot)
                   Ui.CallPrivate(f, "LoadCustomerDetails", s.Cust)
                   Application.DoEvents()
                   Assert.Equal("21.00", DirectCast(Ui.GetField(f, "lblGrandTotal"), Label).Text)
                   Ui.CallPrivate(f, "ProcessSettlement", "CREDIT", True, -1D, -1D, False)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("DINE-IN", mode)
        Assert.Equal(1L, lines)
        Dim inv = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(invoice_id) FROM sales_header WHERE cust_id = @p0", s.Cust))
        Assert.Equal(21D, CDec(TestDb.Scalar(App.DbName, "SELECT credit_amt FROM sales_header WHERE invoice_id = @p0", inv)))
        Assert.Equal(8D, CDec(TestDb.Scalar(App.DbName, "SELECT SUM(cost_price) FROM sales_details WHERE invoice_id = @p0", inv)))
        Assert.Equal(121D, CDec(TestDb.Scalar(App.DbName, "SELECT current_balance FROM customers WHERE cust_id = @p0", s.Cust)))
        Assert.Equal(21D, CDec(TestDb.Scalar(App.DbName, "SELECT debit FROM customer_ledger WHERE cust_id = @p0 AND txn_type = 'Invoice'", s.Cust)))
    End Sub

    ' The gaps mended: a merged total stays VAT-inclusive, a cash
    ' sale's receipt keeps the old balance, tenders reset with the bill, a category tap past 200
    ' products, '&' in an alert.
    <Fact>
    Public Sub Mended_RemovedLineMergeTotalReceiptBalanceTendersCategoryAlert()
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        Dim s = Setup(tag)
        Dim kot = 0, merged = 0D, oldBal = -1D, newBal = -1D, shown = 0, plainAmp = False
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   Ui.CallPrivate(f, "ServiceType_Click", Ui.GetField(f, "btnDinin"), EventArgs.Empty)
                   Ui.SetField(f, "SelectedTableID", s.T)
                   Add(f, s.Grill, 21D, 0) : Add(f, s.Drink, 10.5D, 0)
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   kot = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(kot_id) FROM restaurant_kot_master WHERE table_id = @p0", s.T))
                   Dim sel As New frmTableActionSelector(s.T, "T" & tag, kot)
                   modDatabase.ConnectDB()
                   Ui.CallPrivate(sel, "RecalculateKOTGrandTotal", kot)
                   modDatabase.DisconnectDB()
                   merged = CDec(TestDb.Scalar(App.DbName, "SELECT grand_total FROM restaurant_kot_master WHERE kot_id = @p0", kot))
                   ' Settle in cash for the named customer: the receipt's balances stay 100.
                   Ui.CallPrivate(f, "LoadOrderIntoCart", kot)
                   Ui.SetField(f, "CurrentKOTID", kot)
                   Ui.CallPrivate(f, "LoadCustomerDetails", s.Cust)
                   Application.DoEvents()
                   Threading.Thread.Sleep(1100) ' invoice numbers are stamped to the second
                   frmPOS.FinalCashTendered = 50D : frmPOS.FinalChangeAmount = 18.5D
                   Ui.CallPrivate(f, "ProcessSettlement", "CASH", False, 50D, 0D, False)
                   Assert.Equal(0D, frmPOS.FinalCashTendered + frmPOS.FinalChangeAmount)
                   modPrinting.PrintCustomer = "Noor " & tag
                   modPrinting.GetTrueCustomerBalances(CStr(TestDb.Scalar(App.DbName, "SELECT MAX(invoice_no) FROM sales_header WHERE cust_id = @p0", s.Cust)), 31.5D, oldBal, newBal)
                   TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price) SELECT CONCAT('Bulk ', @p0, '-', seq), 1 FROM seq_1_to_201", tag)
                   TestDb.Exec(App.DbName, "INSERT INTO categories (cat_name) VALUES (@p0)", "Cat " & tag)
                   TestDb.Exec(App.DbName, "UPDATE products SET cat_id = (SELECT cat_id FROM categories WHERE cat_name = @p0) WHERE prod_id = @p1", "Cat " & tag, s.Grill)
                   modProductCache.InvalidateCache()
                   Ui.CallPrivate(f, "LoadProducts", CInt(TestDb.Scalar(App.DbName, "SELECT cat_id FROM categories WHERE cat_name = @p0", "Cat " & tag)), "")
                   shown = DirectCast(Ui.GetField(f, "allProductButtons"), IList).Count
                   Ui.Handlers(GetType(Form)) = Sub(a)
                                                    plainAmp = Ui.AllControls(a).OfType(Of Label)().Any(Function(l) l.Text = "Created & Updated" AndAlso Not l.UseMnemonic)
                                                    a.Close()
                                                End Sub
                   modTheme.Alert("Created & Updated", "T")
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(31.5D, merged)
        Assert.Equal(100D, oldBal) : Assert.Equal(100D, newBal)
        Assert.Equal(1, shown)
        Assert.True(plainAmp)
    End Sub
End Class
