Imports TortaLix

Public Class ShortcutTests

    Private Function Id(sql As String, p As Object) As Integer
        Return CInt(TestDb.Scalar(App.DbName, sql, p))
    End Function

    ' TL10, TL13: an online order for a platform picked in its lookup, sent to the kitchen, then
    ' voided from the KOT list.
    <Fact>
    Public Sub Online_PlatformKotVoidFromList()
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        TestDb.Exec(App.DbName, "INSERT INTO online_platforms (platform_name) VALUES (@p0)", "Plat" & tag)
        TestDb.Exec(App.DbName, "INSERT INTO kitchen_locations (location_name, printer_name) VALUES (@p0, 'POS-80')", "Grill " & tag)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code, item_name, sale_price, kitchen_id) VALUES (@p0, @p1, 24, (SELECT MAX(kitchen_id) FROM kitchen_locations))", "O" & tag, "Shawarma " & tag)
        Dim prod = Id("SELECT prod_id FROM products WHERE item_code = @p0", "O" & tag)
        Dim kot = 0, label = "", row = "", printed = ""
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   Ui.CallPrivate(f, "ServiceType_Click", Ui.GetField(f, "btnOnline"), EventArgs.Empty)
                   Ui.Handlers(GetType(frmOnlinePlatformLookup)) = Sub(l) Ui.Find(Of Button)(l, ("Plat" & tag).ToUpper())?.PerformClick()
                   Ui.CallPrivate(f, "HandleTableSelection")
                   label = DirectCast(Ui.GetField(f, "lblTableName"), Label).Text
                   Ui.CallPrivate(f, "AddItemToCartDirect", prod, "", "Shawarma", 24D, 0, "", 0)
                   Application.DoEvents()
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   kot = Id("SELECT MAX(kot_id) FROM restaurant_kot_master WHERE online_platform = @p0", "Plat" & tag)
                   row = CStr(TestDb.Scalar(App.DbName, "SELECT CONCAT_WS('|', service_mode, grand_total) FROM restaurant_kot_master WHERE kot_id = @p0", kot))
                   Ui.Handlers(GetType(frmKOTList)) = Sub(l) l.BeginInvoke(New Action(Sub()
                                                                                         Ui.CallPrivate(l, "FilterButton_Click", Ui.GetField(l, "btnFilterOnline"), EventArgs.Empty)
                                                                                         Dim card = Ui.AllControls(l).OfType(Of Button)().FirstOrDefault(Function(b) TypeOf b.Tag Is DataRow AndAlso CInt(DirectCast(b.Tag, DataRow)("invoice_id")) = kot)
                                                                                         card?.PerformClick()
                                                                                         l.DialogResult = DialogResult.Cancel
                                                                                     End Sub))
                   Ui.Handlers(GetType(frmKOTActionSelector)) = Sub(a) a.BeginInvoke(New Action(Sub()
                                                                                                  Ui.Answers.Enqueue(DialogResult.Yes)
                                                                                                  Ui.CallPrivate(a, "VoidOrder_Click", Nothing, EventArgs.Empty)
                                                                                              End Sub))
                   printed = CStr(TestDb.Scalar(App.DbName, "SELECT GROUP_CONCAT(DISTINCT kot_status) FROM restaurant_kot_details WHERE kot_id = @p0", kot))
                   Ui.CallPrivate(f, "btnKOTList_Click", f, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("PRINTED", printed)
        Assert.Equal("Platform: Plat" & tag, label)
        Assert.Equal("ONLINE|24.00", row)
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM restaurant_kot_details WHERE kot_id = @p0", kot)))
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM restaurant_kot_master WHERE kot_id = @p0", kot)))
    End Sub

    ' TL15, TL17: two sales settled from the payment popup with a WhatsApp receipt (PNG saved, no
    ' WhatsApp here), each image with its own bill's tenders, then the drawer, history, purchase,
    ' supplier payment and expense shortcuts.
    <Fact>
    Public Sub WhatsAppReceipt_AndShortcuts()
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code, item_name, sale_price) VALUES (@p0, @p1, 18)", "W" & tag, "Karak " & tag)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name, phone) VALUES (@p0, '050 123 4567')", "Omar " & tag)
        Dim prod = Id("SELECT prod_id FROM products WHERE item_code = @p0", "W" & tag)
        Dim cust = Id("SELECT cust_id FROM customers WHERE name = @p0", "Omar " & tag)
        Dim waUrl = "", boxes = "", opened = "", pay = {"20", ""}
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   Ui.Handlers(GetType(frmPaymentPopup)) = Sub(p) p.BeginInvoke(New Action(Sub()
                                                                                              DirectCast(Ui.GetField(p, "_txtCash"), TextBox).Text = pay(0)
                                                                                              DirectCast(Ui.GetField(p, "_txtCard"), TextBox).Text = pay(1)
                                                                                              Ui.CallPrivate(p, "btnConfirmA4_Click", Nothing, EventArgs.Empty)
                                                                                          End Sub))
                   Ui.Handlers(GetType(frmWhatsAppWait)) = Sub(w)
                                                               waUrl = DirectCast(w, frmWhatsAppWait).TargetUrl
                                                               w.BeginInvoke(New Action(Sub() Ui.CallPrivate(w, "lblCloseX_Click", Nothing, EventArgs.Empty)))
                                                           End Sub
                   ' Cash 20 on 18 (Cash Given and Change on its receipt), then card 18 (Card Paid alone).
                   For Each tender In {({"20", ""}), ({"", "18"})}
                       pay = tender
                       Ui.CallPrivate(f, "LoadCustomerDetails", cust)
                       Ui.CallPrivate(f, "AddItemToCartDirect", prod, "", "Karak", 18D, 0, "", 0)
                       Application.DoEvents()
                       Ui.CallPrivate(f, "btnPayment_Click", f, EventArgs.Empty)
                       Threading.Thread.Sleep(1100) ' invoice numbers are stamped to the second
                   Next
                   Ui.Seen.Clear()
                   For Each t In {"DRAWER", "HISTORY", "PURCH", "SUPP", "EXP"}
                       Ui.Find(Of Button)(f, t).PerformClick()
                       Application.DoEvents()
                   Next
                   opened = String.Join(",", Application.OpenForms.Cast(Of Form)().Select(Function(o) o.GetType().Name))
                   boxes = String.Join(" / ", Ui.Seen)
                   Ui.CloseAll()
               End Sub)
        Dim inv = CStr(TestDb.Scalar(App.DbName, "SELECT MAX(invoice_no) FROM sales_header WHERE cust_id = @p0", cust))
        Assert.Contains("phone=0501234567&text=*TAX INVOICE*%0A%0AInvoice No: " & inv, waUrl)
        Dim heights = CStr(TestDb.Scalar(App.DbName, "SELECT GROUP_CONCAT(invoice_no ORDER BY invoice_id) FROM sales_header WHERE cust_id = @p0", cust)).Split(","c).
            Select(Function(n) Drawing.Image.FromFile(IO.Path.Combine(TestDb.Folder("bills"), "Omar " & tag, n & ".png")).Height).ToList()
        ' The receipt grows 15 for Cash Given, 20 for Change and 15 for Card Paid: the first image is 20 taller.
        Assert.Equal(20, heights(0) - heights(1))
        Assert.Contains("Cash Drawer Release Signal Sent", boxes)
        Assert.Contains("Total Sales: AED", boxes)
        Assert.EndsWith("frmPurchase,frmSupplierPayment,frmExpenseEntry", opened)
    End Sub
End Class
