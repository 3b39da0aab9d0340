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

    ' The POS's TABLE button: the table tapped on the table screen (on its group's tab) and, when it
    ' has a running order, OPEN chosen on the table's action screen.
    Private Sub OpenTable(f As frmPOS, id As Integer)
        Ui.Handlers(GetType(frmTableActionSelector)) = Sub(a) Ui.Find(Of Button)(a, "OPEN").PerformClick()
        Ui.Handlers(GetType(frmTableManagement)) = Sub(t) t.BeginInvoke(New Action(Sub()
                                                                                      Dim b = Ui.AllControls(t).OfType(Of Button)().First(Function(x) TypeOf x.Tag Is DataRow AndAlso CInt(DirectCast(x.Tag, DataRow)("table_id")) = id)
                                                                                      DirectCast(b.Parent.Parent.Parent, TabControl).SelectedTab = DirectCast(b.Parent.Parent, TabPage)
                                                                                      b.PerformClick()
                                                                                  End Sub))
        Ctl(Of Button)(f, "btnSelectTable").PerformClick()
        Application.DoEvents()
    End Sub

    ' TL10-TL12, TL14, TL15: a dine-in order to two kitchens, a line removed and sent again, the
    ' order reloaded from its table and settled on credit to a named customer.
    <Fact>
    Public Sub DineIn_KotRemoveResendReloadSettleOnCredit()
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        Dim s = Setup(tag)
        Dim k1 = CInt(TestDb.Scalar(App.DbName, "SELECT kitchen_id FROM kitchen_locations WHERE location_name = @p0", "Hot " & tag))
        Dim kot = 0, mode = "", lines = 0L, resent = 0D
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   Ctl(Of Button)(f, "btnDinin").PerformClick()
                   OpenTable(f, s.T)
                   Add(f, s.Grill, 21D, k1) : Add(f, s.Drink, 10.5D, k1 + 1) : Add(f, s.Drink, 10.5D, k1 + 1)
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   kot = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(kot_id) FROM restaurant_kot_master WHERE table_id = @p0", s.T))
                   mode = CStr(TestDb.Scalar(App.DbName, "SELECT service_mode FROM restaurant_kot_master WHERE kot_id = @p0", kot))
                   OpenTable(f, s.T)
                   Assert.Equal("Table: T" & tag, DirectCast(Ui.GetField(f, "lblTableName"), Label).Text)
                   Dim grid = DirectCast(Ui.GetField(f, "cartGrid"), DataGridView)
                   grid.Rows(grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("prod_id").Value) = s.Drink).Index).Selected = True
                   Ui.CallPrivate(f, "btnCartRemove_Click", f, EventArgs.Empty)
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   lines = CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM restaurant_kot_details WHERE kot_id = @p0", kot))
                   OpenTable(f, s.T)
                   Ui.CallPrivate(f, "LoadCustomerDetails", s.Cust)
                   Application.DoEvents()
                   Assert.Equal("21.00", DirectCast(Ui.GetField(f, "lblGrandTotal"), Label).Text)
                   Ui.CallPrivate(f, "ProcessSettlement", "CREDIT", True, -1D, -1D, False)
                   ' A new order on the table: one more grill added from the search row to the sent line
                   ' goes to the kitchen again.
                   TestDb.Exec(App.DbName, "UPDATE kitchen_locations SET printer_name = 'POS-80' WHERE kitchen_id = @p0", k1)
                   Ctl(Of Button)(f, "btnDinin").PerformClick()
                   OpenTable(f, s.T)
                   Add(f, s.Grill, 21D, k1)
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   OpenTable(f, s.T)
                   Ctl(Of TextBox)(f, "txtProdSearch").Tag = modProductCache.GetFilteredProducts("", False, "", s.Grill)(0)
                   Ctl(Of Button)(f, "btnAddProd").PerformClick()
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   resent = CDec(TestDb.Scalar(App.DbName, "SELECT qty FROM restaurant_kot_details WHERE kot_id = (SELECT MAX(kot_id) FROM restaurant_kot_master WHERE table_id = @p0)", s.T))
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("DINE-IN", mode)
        Assert.Equal(1L, lines)
        Assert.Equal(2D, resent)
        Dim inv = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(invoice_id) FROM sales_header WHERE cust_id = @p0", s.Cust))
        Assert.Equal(21D, CDec(TestDb.Scalar(App.DbName, "SELECT credit_amt FROM sales_header WHERE invoice_id = @p0", inv)))
        Assert.Equal(8D, CDec(TestDb.Scalar(App.DbName, "SELECT SUM(cost_price) FROM sales_details WHERE invoice_id = @p0", inv)))
        Assert.Equal(121D, CDec(TestDb.Scalar(App.DbName, "SELECT current_balance FROM customers WHERE cust_id = @p0", s.Cust)))
        Assert.Equal(21D, CDec(TestDb.Scalar(App.DbName, "SELECT debit FROM customer_ledger WHERE cust_id = @p0 AND txn_type = 'Invoice'", s.Cust)))
    End Sub

    ' TL15: a cash sale to a customer owing 100, paid in the payment popup with 50 cash: its receipt
    ' shows the cash given, the change and the balance still 100; the next bill, settled by
    ' SETTLE & PRINT, prints no cash given or change of its own.
    <Fact>
    Public Sub CashSale_ReceiptShowsItsTendersAndTheUnchangedBalance()
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        Dim s = Setup(tag)
        Dim since = Now.AddSeconds(-1)
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   Ui.CallPrivate(f, "LoadCustomerDetails", s.Cust)
                   Add(f, s.Grill, 21D, 0) : Add(f, s.Drink, 10.5D, 0)
                   Ui.Handlers(GetType(frmPaymentPopup)) = Sub(p) p.BeginInvoke(New Action(Sub()
                                                                                              Ctl(Of TextBox)(p, "txtCash").Text = "50"
                                                                                              Ctl(Of Button)(p, "btnConfirm").PerformClick()
                                                                                          End Sub))
                   Ctl(Of Button)(f, "btnPayment").PerformClick()
                   Threading.Thread.Sleep(1100) ' invoice numbers are stamped to the second
                   Add(f, s.Drink, 10.5D, 0)
                   Ctl(Of Button)(f, "btnSettlePrint").PerformClick()
                   Ui.CloseAll()
               End Sub)
        Dim first = Receipt(CStr(TestDb.Scalar(App.DbName, "SELECT invoice_no FROM sales_header WHERE cust_id = @p0", s.Cust)), since)
        Dim second = Receipt(CStr(TestDb.Scalar(App.DbName, "SELECT invoice_no FROM sales_header ORDER BY invoice_id DESC LIMIT 1")), since)
        Assert.Matches("Cash Given[\s\S]*\s50\.00\s+18\.50\s", first)
        Assert.Matches("Prev\. Balance[^\n]*\s+100\.00\s+New Balance[^\n]*\s+100\.00\s", first)
        Assert.Contains("Drink " & tag, second)
        Assert.DoesNotContain("Cash Given", second) : Assert.DoesNotContain("Change", second)
    End Sub

    ' TL10: with more than 200 products in the shop a category tap still shows its product; its size
    ' is picked in the size popup and a kitchen note added to the line; the on-screen keyboard's
    ' search narrows the grid; the product lookup adds a product at the typed quantity.
    <Fact>
    Public Sub Grid_CategorySizeNoteKeyboardSearchAndLookup()
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        If CInt(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM products WHERE is_active = 1 AND item_name < 'Zest'")) < 200 Then
            TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price) SELECT CONCAT('Bulk ', @p0, '-', seq), 1 FROM seq_1_to_200", tag)
        End If
        TestDb.Exec(App.DbName, "INSERT INTO categories (cat_name) VALUES (@p0)", "Cat " & tag)
        Dim cat = CInt(TestDb.Scalar(App.DbName, "SELECT cat_id FROM categories WHERE cat_name = @p0", "Cat " & tag))
        TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price, cat_id) VALUES (@p0, 10, @p1), (@p2, 4, NULL)", "Zest Pizza " & tag, cat, "Zest Cola " & tag)
        Dim pizza = CInt(TestDb.Scalar(App.DbName, "SELECT prod_id FROM products WHERE item_name = @p0", "Zest Pizza " & tag))
        TestDb.Exec(App.DbName, "INSERT INTO product_variants (prod_id, variant_name, sale_price) VALUES (@p0, 'Small', 8), (@p0, 'Large', 12)", pizza)
        Dim inCategory = "", searched = "", cart = "", total = ""
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   Dim press = Sub(root As Control, key As String) Ui.AllControls(root).OfType(Of Button)().First(Function(b) Equals(b.Tag, key) OrElse b.Text = key).PerformClick()
                   Dim shown = Function() String.Join("|", Ctl(Of FlowLayoutPanel)(f, "rightFP2").Controls.OfType(Of Button)().Select(Function(b) DirectCast(b.Tag, DataRow)("item_name")))
                   Dim cats = Ctl(Of FlowLayoutPanel)(f, "centerFP2")
                   Do Until cats.Controls.OfType(Of Button)().Any(Function(b) Equals(b.Tag, cat))
                       Ctl(Of Button)(f, "btnNextCat").PerformClick()
                   Loop
                   cats.Controls.OfType(Of Button)().First(Function(b) Equals(b.Tag, cat)).PerformClick()
                   inCategory = shown()
                   Ui.Handlers(GetType(frmVariantPopup)) = Sub(v) Ui.Find(Of Button)(v, "LARGE").PerformClick()
                   Ctl(Of FlowLayoutPanel)(f, "rightFP2").Controls.OfType(Of Button)().First().PerformClick()
                   Ctl(Of DataGridView)(f, "cartGrid").Rows(0).Selected = True
                   Ui.Handlers(GetType(frmNoteInput)) = Sub(n)
                                                            press(n, "No Onion")
                                                            Ui.Find(Of Button)(n, "DONE").PerformClick()
                                                        End Sub
                   Ctl(Of Button)(f, "btnCartNote").PerformClick()
                   Ui.Handlers(GetType(frmKeyboard)) = Sub(k) k.BeginInvoke(New Action(Sub()
                                                                                         For Each c In "COLA " & tag
                                                                                             press(k, If(c = " "c, "SPACE", c.ToString()))
                                                                                         Next
                                                                                         press(k, "ENTER")
                                                                                     End Sub))
                   Ui.CallPrivate(f, "txtSearchProduct_Click", f, EventArgs.Empty)
                   searched = shown()
                   Ui.Handlers(GetType(frmProductLookup)) = Sub(l) l.BeginInvoke(New Action(Sub()
                                                                                              Ctl(Of TextBox)(l, "txtSearchName").Text = "Zest Cola " & tag
                                                                                              Ctl(Of DataGridView)(l, "gridData").Rows(0).Selected = True
                                                                                              Ui.Find(Of Button)(l, "SELECT").PerformClick()
                                                                                          End Sub))
                   Ui.CallPrivate(f, "HandleProductSearch")
                   Ctl(Of TextBox)(f, "txtQty").Text = "2"
                   Ctl(Of Button)(f, "btnAddProd").PerformClick()
                   Application.DoEvents()
                   cart = String.Join("|", Ctl(Of DataGridView)(f, "cartGrid").Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells("item_name").Value} x{r.Cells("qty").Value:0.##} {r.Cells("amount").Value:0.00} {r.Cells("note").Value}"))
                   total = Ctl(Of Label)(f, "lblGrandTotal").Text
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("Zest Pizza " & tag, inCategory)
        Assert.Equal("Zest Cola " & tag, searched)
        Assert.Equal($"Zest Pizza {tag} (Large) x1 12.00 No Onion|Zest Cola {tag} x2 8.00 ", cart)
        Assert.Equal("20.00", total)
    End Sub

    ' The product lookup's pick is what goes into the cart: a pack row at its pack price; a tap on the
    ' product's tile then adds a line of its own at the piece price, where the lookup's piece row
    ' goes too. After its search the lookup still shows only its own columns, under its headers.
    <Fact>
    Public Sub Lookup_PickedPackOrPieceIsTheCartLine()
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        Dim name = "Mango Juice " & (Now.Ticks Mod 100000000)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price, unit_id) SELECT @p0, 7, unit_id FROM units WHERE unit_name = 'PCS'", name)
        TestDb.Exec(App.DbName, "INSERT INTO product_packaging (prod_id, pack_name, qty_multiplier, pack_price) SELECT prod_id, 'Crate', 12, 70 FROM products WHERE item_name = @p0 UNION ALL SELECT prod_id, 'Box of 6', 6, 36 FROM products WHERE item_name = @p0", name)
        Dim tapped = "", total = "", cart = "", columns As New List(Of String)
        Ui.Run(Sub()
                   Dim f As New frmPOS() : f.Show()
                   Dim lines = Function() String.Join("|", Ctl(Of DataGridView)(f, "cartGrid").Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells("item_name").Value}, {r.Cells("qty").Value:0.##} x {r.Cells("price").Value:0.00}"))
                   For Each unit In {"Box of 6", "PCS"}
                       Dim lookup As Form = Nothing
                       Ui.Handlers(GetType(frmProductLookup)) = Sub(l) l.BeginInvoke(New Action(Sub()
                                                                                                  lookup = l
                                                                                                  Ctl(Of TextBox)(l, "txtSearchName").Text = name
                                                                                                  Application.DoEvents()
                                                                                                  Dim g = Ctl(Of DataGridView)(l, "gridData")
                                                                                                  columns.Add(String.Join(",", g.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Select(Function(c) c.HeaderText)))
                                                                                                  g.ClearSelection()
                                                                                                  g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("unit").Value) = unit).Selected = True
                                                                                                  DirectCast(l, frmProductLookup).SelectItem()
                                                                                              End Sub))
                       Ui.CallPrivate(Ctl(Of TextBox)(f, "txtProdSearch"), "OnClick", EventArgs.Empty)
                       Ctl(Of Button)(f, "btnAddProd").PerformClick()
                       lookup.Dispose() ' the POS keeps its lookup for the next search: a new one is answered afresh
                       If tapped = "" Then
                           Ui.CallPrivate(f, "LoadProducts", 0, name)
                           Ctl(Of FlowLayoutPanel)(f, "rightFP2").Controls.OfType(Of Button)().Single().PerformClick()
                           Application.DoEvents()
                           tapped = lines() : total = Ctl(Of Label)(f, "lblGrandTotal").Text
                       End If
                   Next
                   cart = lines()
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"{name}, 1 x 36.00|{name}, 1 x 7.00", tapped)
        Assert.Equal("43.00", total)
        Assert.Equal($"{name}, 1 x 36.00|{name}, 2 x 7.00", cart)
        Assert.All(columns, Sub(c) Assert.Equal("Code,Barcode,Item Name,Unit,Price", c))
    End Sub
End Class
