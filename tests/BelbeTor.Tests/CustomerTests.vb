Imports BelbeTor

Public Class CustomerTests

    <Fact>
    Public Sub Customer_NewExportReimportPayAndStatement_ThroughTheirScreens()
        App.SignInAdmin()
        Dim tag = DateTime.Now.Ticks.ToString()
        Dim csv = IO.Path.Combine(TestDb.Folder("exports"), $"cust_{tag}.csv")
        Dim pdfs = TestDb.Pdfs()
        Ui.Run(Sub()
                   Dim f As New frmCustomer() : f.Show()
                   f.ShowEntry_New()
                   Ctl(Of TextBox)(f, "txtName").Text = "Cust " & tag
                   Ctl(Of TextBox)(f, "txtAddress").Text = "Shop 4, Karama, Dubai"
                   Ctl(Of TextBox)(f, "txtOpeningBal").Text = "150"
                   Global.BelbeTor.My.MySettings.Default.db_port = "1" ' no server: nothing saved, no success told
                   modDatabase.DisconnectDB()
                   f.SaveCustomer()
                   App.Init()
                   Assert.DoesNotContain(Ui.Seen, Function(b) b.Contains("Saved Successfully"))
                   f.SaveCustomer()
                   TestDb.Exec(App.DbName, "INSERT INTO customers (name, address) VALUES (@p0, @p1)", "Two " & tag, "Villa 3" & vbCrLf & "Jumeirah")
                   PickFile(csv)
                   Ui.CallPrivate(f, "ExportToCSV", f, EventArgs.Empty)
                   Assert.Contains(IO.File.ReadAllLines(csv), Function(r) r.StartsWith("Two " & tag & ",") AndAlso r.Contains("Jumeirah"))
                   TestDb.Exec(App.DbName, "UPDATE customers SET is_active=0 WHERE name=@p0", "Cust " & tag)
                   PickFile(csv)
                   Ui.Answers.Enqueue(DialogResult.Cancel) : Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(f, "ImportFromCSV", f, EventArgs.Empty)
                   Dim p As New frmCustomerPayment() : p.Show()
                   p.ShowEntry_New()
                   p.LoadCustomerDetails(CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0 AND is_active=1", "Cust " & tag)))
                   Ctl(Of TextBox)(p, "txtAmount").Text = "100"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   p.SavePayment()
                   Dim l As New frmCustomerLedger() : l.Show()
                   Ctl(Of ComboBox)(l, "cmbCustomer").SelectedValue = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0 AND is_active=1", "Cust " & tag))
                   l.LoadLedger(l, EventArgs.Empty)
                   l.SaveReport(l, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Export Successful"))
        Assert.DoesNotContain(Ui.Seen, Function(b) b.Contains("Printer Error"))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Report generated successfully"))
        Assert.Equal("Shop 4, Karama, Dubai|50.00", TestDb.Scalar(App.DbName, "SELECT CONCAT(address,'|',current_balance) FROM customers WHERE name=@p0 AND is_active=1", "Cust " & tag))
        Assert.True(TestDb.Pdfs(pdfs) > pdfs, "receipt printed")
    End Sub

    <Fact>
    Public Sub SalesReturn_OfAScannedInvoiceNumber_CannotBeReturnedTwice()
        App.SignInAdmin()
        Dim inv = "INV-R" & DateTime.Now.Ticks.ToString().Substring(8)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code,item_name,sale_price,stock_qty,is_active) VALUES (@p0,'Tea',10,5,1)", inv)
        TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no,invoice_date,cust_id,user_id,payment_type,grand_total,is_return) VALUES (@p0,NOW(),1,1,'CASH',10.5,0)", inv)
        TestDb.Exec(App.DbName, "INSERT INTO sales_details (invoice_id,prod_id,unit_name,qty,rate,vat_amt,total_amt) VALUES ((SELECT invoice_id FROM sales_header WHERE invoice_no=@p0),(SELECT prod_id FROM products WHERE item_code=@p0),'PCS',1,10,0.5,10.5)", inv)
        Ui.Run(Sub()
                   Dim f As New frmSalesReturn() : f.Show()
                   Ctl(Of TextBox)(f, "txtInvoiceNo").Text = "scan " & inv.ToLower()
                   Ui.CallPrivate(f, "LoadInvoice")
                   Ctl(Of TextBox)(f, "txtInvoiceNo").Text = inv & "X" ' not found: the loaded invoice goes
                   Ui.CallPrivate(f, "LoadInvoice")
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(f, "ProcessReturn", f, EventArgs.Empty)
                   Ui.Answers.Clear()
                   Ctl(Of TextBox)(f, "txtInvoiceNo").Text = "scan " & inv.ToLower()
                   Ui.CallPrivate(f, "LoadInvoice")
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(f, "ProcessReturn", f, EventArgs.Empty)
                   Ui.Seen.Clear()
                   Ctl(Of TextBox)(f, "txtInvoiceNo").Text = "scan " & inv.ToLower()
                   Ui.CallPrivate(f, "LoadInvoice")
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("already been returned"))
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM sales_header WHERE return_ref = @p0", inv & "X")))
    End Sub

    <Fact>
    Public Sub CustomerPayment_SaveAndShare_PutsTheReceiptPngInTheCustomersFolder()
        App.SignInAdmin()
        Dim name = "Receipt " & DateTime.Now.Ticks
        TestDb.Exec(App.DbName, "INSERT INTO customers (name,phone,current_balance) VALUES (@p0,'0501234567',100)", name)
        Dim cid = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0", name))
        Ui.Run(Sub()
                   Ui.Handlers(GetType(frmWhatsAppWait)) = Sub(f) Ui.CallPrivate(f, "lblCloseX_Click", f, EventArgs.Empty)
                   Dim p As New frmCustomerPayment() : p.Show()
                   p.ShowEntry_New() : p.LoadCustomerDetails(cid)
                   Ctl(Of TextBox)(p, "txtAmount").Text = "25"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(Ui.Find(Of Button)(p, "WHATSAPP"), "OnClick", EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Dim rcp = CStr(TestDb.Scalar(App.DbName, "SELECT receipt_no FROM customer_payments WHERE cust_id=@p0", cid))
        Assert.True(IO.File.Exists(IO.Path.Combine(TestDb.Folder("bills"), name, rcp & ".png")), String.Join(" / ", Ui.Seen))
    End Sub

    <Fact>
    Public Sub SalesReturn_ProcessAndShare_PrintsTheCreditNoteAndPutsItsPngInTheCustomersFolder()
        App.SignInAdmin()
        Dim inv = "INV-S" & DateTime.Now.Ticks.ToString().Substring(8)
        Dim since = Now.AddSeconds(-1)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name,phone,current_balance) VALUES (@p0,'0501234567',10)", "Return " & inv)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code,item_name,sale_price,stock_qty,is_active) VALUES (@p0,'Tea',10,5,1)", inv)
        TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no,invoice_date,cust_id,user_id,payment_type,grand_total,is_return) VALUES (@p0,NOW(),(SELECT cust_id FROM customers WHERE name=@p1),1,'CREDIT',10,0)", inv, "Return " & inv)
        TestDb.Exec(App.DbName, "INSERT INTO sales_details (invoice_id,prod_id,unit_name,qty,rate,vat_amt,total_amt) VALUES ((SELECT invoice_id FROM sales_header WHERE invoice_no=@p0),(SELECT prod_id FROM products WHERE item_code=@p0),'PCS',1,10,0.48,10)", inv)
        Ui.Run(Sub()
                   Ui.Handlers(GetType(frmWhatsAppWait)) = Sub(w) Ui.CallPrivate(w, "lblCloseX_Click", w, EventArgs.Empty)
                   Dim f As New frmSalesReturn() : f.Show()
                   Ctl(Of TextBox)(f, "txtInvoiceNo").Text = inv
                   Ui.CallPrivate(f, "LoadInvoice")
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(Ui.Find(Of Button)(f, "SHARE"), "OnClick", EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Dim ret = CStr(TestDb.Scalar(App.DbName, "SELECT invoice_no FROM sales_header WHERE return_ref=@p0", inv))
        Dim png = IO.Path.Combine(TestDb.Folder("bills"), "Return " & inv, ret & ".png")
        Assert.True(IO.File.Exists(png), String.Join(" / ", Ui.Seen))
        Assert.Matches("CREDIT NOTE[\s\S]*Prev\. Balance[^\n]*\s+10\.00\s[\s\S]*New Balance[^\n]*\s+0\.00\s", Receipt("#: " & ret & " /", since))
        ' The PNG is the credit note's own drawing (its heading and balances), pixel for pixel.
        Dim again = IO.Path.Combine(TestDb.Folder("bills"), ret & "-again.png")
        Ui.Run(Sub()
                   modPrinting.IsReturnReceipt = True : modPrinting.SaveReceiptAsPNG(again) : modPrinting.IsReturnReceipt = False
               End Sub)
        Using a As New Bitmap(png), b As New Bitmap(again)
            Assert.Equal(a.Size, b.Size)
            Assert.True(Enumerable.Range(0, a.Height).All(Function(y) Enumerable.Range(0, a.Width).All(Function(x) a.GetPixel(x, y) = b.GetPixel(x, y))), "the PNG is headed as a credit note")
        End Using
    End Sub

    <Fact>
    Public Sub LedgerShareImages_HoldTheWholeGrid()
        App.SignInAdmin()
        Dim name = "Ledger " & DateTime.Now.Ticks
        TestDb.Exec(App.DbName, "INSERT INTO customers (name,current_balance) VALUES (@p0,0)", name)
        Dim cid = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0", name))
        TestDb.Exec(App.DbName, "INSERT INTO suppliers (company_name) VALUES (@p0)", name)
        Dim sid = CInt(TestDb.Scalar(App.DbName, "SELECT supp_id FROM suppliers WHERE company_name=@p0", name))
        Dim widths As New List(Of Integer)
        ' Where the grid's last visible column ends on screen.
        Dim gridRight = Function(g As DataGridView) g.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Max(Function(c) g.GetColumnDisplayRectangle(c.Index, False).Right)
        Ui.Run(Sub()
                   Dim p As New frmCustomerPayment() : p.Show()
                   p.ShowEntry_New() : p.LoadCustomerDetails(cid)
                   Ctl(Of TextBox)(p, "txtAmount").Text = "10"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   p.SavePayment()
                   Dim sp As New frmSupplierPayment() : sp.Show()
                   sp.ShowEntry_New() : sp.LoadSupplierDetails(sid)
                   Ctl(Of TextBox)(sp, "txtAmount").Text = "10"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   sp.SavePayment()
                   Dim l As New frmCustomerLedger() : l.Show()
                   Ctl(Of ComboBox)(l, "cmbCustomer").SelectedValue = cid
                   l.LoadLedger(l, EventArgs.Empty)
                   Ui.CallPrivate(l, "ShareLedger", l, EventArgs.Empty)
                   Dim png = IO.Directory.GetFiles(IO.Path.Combine(TestDb.Folder("bills"), name), "Statement_*.png").Single()
                   Using img = Image.FromFile(png) : widths.Add(img.Width) : End Using
                   widths.Add(gridRight(Ctl(Of DataGridView)(l, "gridLedger")))
                   Dim sl As New frmSupplierLedger() : sl.Show()
                   Ctl(Of ComboBox)(sl, "cmbSupplier").SelectedValue = sid
                   sl.LoadLedger(Nothing, Nothing)
                   Ui.CallPrivate(sl, "ShareLedger", sl, EventArgs.Empty)
                   widths.Add(Ui.ClipboardImage().Width)
                   widths.Add(gridRight(Ctl(Of DataGridView)(sl, "gridLedger")))
                   Ui.CloseAll()
               End Sub)
        Assert.True(widths(0) >= widths(1), "customer statement " & widths(0) & " px for a grid ending at " & widths(1))
        Assert.True(widths(2) >= widths(3), "supplier statement " & widths(2) & " px for a grid ending at " & widths(3))
    End Sub
End Class
