Imports TortaLix

Public Class BackOfficeTests

    <Fact>
    Public Sub QuickPurchase_Save_BooksToHiddenGeneralItemAndLogsOnce()
        App.SignInAdmin()
        Dim inv = "QP-" & Now.Ticks
        TestDb.Exec(App.DbName, "INSERT INTO suppliers (company_name) VALUES (@p0)", "Supp " & inv)
        Dim sid = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(supp_id) FROM suppliers"))
        Ui.Run(Sub()
                   Dim f As New frmQuickPurchase()
                   f.Show()
                   Ui.SetField(f, "SelectedSupplierID", sid)
                   DirectCast(Ui.GetField(f, "txtInvoiceNo"), TextBox).Text = inv
                   DirectCast(Ui.GetField(f, "_txtAmount"), TextBox).Text = "105.00"
                   DirectCast(Ui.GetField(f, "cmbPaymentType"), ComboBox).Text = "CREDIT"
                   Ui.CallPrivate(f, "btnSave_Click", f, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(105D, CDec(TestDb.Scalar(App.DbName, "SELECT grand_total FROM purchase_header WHERE supp_inv_no = @p0", inv)))
        Assert.Equal(105D, CDec(TestDb.Scalar(App.DbName, "SELECT balance FROM suppliers WHERE supp_id = @p0", sid)))
        Assert.Equal(0, CInt(TestDb.Scalar(App.DbName, "SELECT is_active FROM products WHERE item_name = 'General Items'")))
        Assert.Equal(1L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM activity_logs WHERE description LIKE @p0", "%" & inv & "%")))
    End Sub

    <Fact>
    Public Sub ProductList_Edit_LoadsProductAndUpdatesIt()
        App.SignInAdmin()
        Dim name = "Edit " & Now.Ticks
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code, item_name, cat_id, sale_price) VALUES (@p0, @p1, (SELECT MIN(cat_id) FROM categories), 7)", name.Substring(name.Length - 10), name)
        Dim pid = CInt(TestDb.Scalar(App.DbName, "SELECT prod_id FROM products WHERE item_name = @p0", name))
        Dim shown = ""
        Ui.Run(Sub()
                   Ui.Handlers(GetType(frmProductEntry)) = Sub(f)
                                                               shown = DirectCast(Ui.GetField(f, "_txtName"), TextBox).Text
                                                               DirectCast(Ui.GetField(f, "txtPriceLarge"), TextBox).Text = "12.00"
                                                               f.BeginInvoke(New Action(Sub() Ui.CallPrivate(f, "btnSave_Click", f, EventArgs.Empty)))
                                                           End Sub
                   Dim e As New frmProductEntry()
                   e.LoadProductToEdit(pid)
                   Assert.Equal(DialogResult.OK, e.ShowDialog())
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(name, shown)
        Assert.Equal(1L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM products WHERE item_name = @p0", name)))
        Assert.Equal(12D, CDec(TestDb.Scalar(App.DbName, "SELECT sale_price FROM product_variants WHERE prod_id = @p0 AND variant_name = 'Large'", pid)))
    End Sub

    <Fact>
    Public Sub Expense_BeforePosOpened_JoinsTheOpenShift()
        App.SignInAdmin()
        TestDb.Exec(App.DbName, "INSERT INTO pos_shifts (user_id, start_time, status) VALUES (@p0, NOW(), 'OPEN')", modSettings.CurrentUserID)
        Dim shift = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(shift_id) FROM pos_shifts"))
        Dim desc = "Exp " & Now.Ticks
        TestDb.Exec(App.DbName, "INSERT IGNORE INTO expense_categories (cat_name) VALUES ('Gas')")
        modSettings.GlobalEnableShift = True : modSettings.ActiveShiftID = 0
        Ui.Run(Sub()
                   Dim f As New frmExpenseEntry()
                   f.Show()
                   DirectCast(Ui.GetField(f, "cmbCategory"), ComboBox).SelectedIndex = 0
                   DirectCast(Ui.GetField(f, "txtAmount"), TextBox).Text = "15"
                   DirectCast(Ui.GetField(f, "cmbPayMode"), ComboBox).SelectedIndex = 0
                   DirectCast(Ui.GetField(f, "txtDescription"), TextBox).Text = desc
                   Ui.CallPrivate(f, "SaveExpense", f, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(shift, CInt(TestDb.Scalar(App.DbName, "SELECT shift_id FROM expenses WHERE description = @p0", desc)))
        TestDb.Exec(App.DbName, "UPDATE pos_shifts SET status = 'CLOSED' WHERE shift_id = @p0", shift)
    End Sub

    Private Shared Sub SelectRow(g As DataGridView, col As String, value As Object)
        g.ClearSelection()
        Dim r = g.Rows.Cast(Of DataGridViewRow)().First(Function(x) x.Cells(col).Value.ToString() = value.ToString())
        r.Selected = True : g.CurrentCell = r.Cells(col)
    End Sub

    ' TL19: a supplier bill with an attachment saved by F10 pressed in the form: with local copies of
    ' purchase documents off the bill keeps the attached file's path, with them on a copy in the
    ' documents folder; then voided from the history.
    <Fact>
    Public Sub Purchase_WithBillByF10_ThenVoidFromHistory()
        App.SignInAdmin()
        Dim inv = "PB-" & Now.Ticks
        TestDb.Exec(App.DbName, "INSERT INTO suppliers (company_name, balance) VALUES (@p0, 0)", inv)
        Dim sid = CInt(TestDb.Scalar(App.DbName, "SELECT supp_id FROM suppliers WHERE company_name = @p0", inv))
        Dim bill = IO.Path.Combine(TestDb.Folder("in"), "bill.png")
        IO.File.WriteAllBytes(bill, {137, 80, 78, 71})
        modSettings.GlobalPurchaseImageFolder = TestDb.Folder("docs")
        Dim bal = Function() CDec(TestDb.Scalar(App.DbName, "SELECT balance FROM suppliers WHERE supp_id = @p0", sid))
        Dim stored As New List(Of String)
        For Each copyDocs In {False, True}
            modSettings.GlobalEnablePurchaseImages = copyDocs
            Ui.Run(Sub()
                       Dim p As New frmPurchase() : p.Show()
                       Ui.SetField(p, "SelectedSupplierID", sid)
                       Ctl(Of TextBox)(p, "txtInvoiceNo").Text = inv & copyDocs : Ctl(Of ComboBox)(p, "cmbPaymentType").Text = "CREDIT"
                       Ui.PickFile(bill)
                       Ui.CallPrivate(p, "AttachFile", p, EventArgs.Empty)
                       Ctl(Of TextBox)(p, "txtTaxableAmount").Text = "100" : Ctl(Of TextBox)(p, "txtVATAmount").Text = "5" : Ctl(Of TextBox)(p, "txtTotalAmount").Text = "105"
                       Ui.Answers.Enqueue(DialogResult.Yes)
                       p.Activate() : Ctl(Of TextBox)(p, "txtTotalAmount").Focus()
                       Application.DoEvents()
                       Process.Start("xdotool", "key F10").WaitForExit()
                       For i = 1 To 20 : Application.DoEvents() : Threading.Thread.Sleep(20) : Next
                       Ui.CloseAll()
                   End Sub)
            stored.Add(CStr(TestDb.Scalar(App.DbName, "SELECT bill_image_path FROM purchase_header WHERE supp_inv_no = @p0", inv & copyDocs)))
        Next
        Assert.Equal(bill, stored(0))
        Assert.StartsWith(TestDb.Folder("docs"), stored(1)) : Assert.True(IO.File.Exists(stored(1)))
        Assert.Equal(210D, bal())
        Ui.Run(Sub()
                   Dim h As New frmPurchaseHistory() : h.Show()
                   SelectRow(Ctl(Of DataGridView)(h, "gridHistory"), "supp_inv_no", inv & True)
                   Ui.Answers.Enqueue(DialogResult.Yes) : Ui.Answers.Enqueue(DialogResult.Yes)
                   h.DeletePurchase(Nothing, Nothing)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Voided Successfully"))
        Assert.Equal(105D, bal())
    End Sub

    <Fact>
    Public Sub Customers_CsvRoundTripWithDuplicatePrompt_PaymentAndLedger()
        App.SignInAdmin()
        Dim name = "Cust " & Now.Ticks
        Dim csv = IO.Path.Combine(TestDb.Folder("exports"), name & ".csv")
        Ui.Run(Sub()
                   Dim f As New frmCustomer() : f.Show()
                   f.ShowEntry_New()
                   Ctl(Of TextBox)(f, "txtName").Text = name : Ctl(Of TextBox)(f, "txtAddress").Text = "Villa 3, Jumeirah, Dubai"
                   Ctl(Of TextBox)(f, "txtOpeningBal").Text = "150"
                   Global.TortaLix.My.MySettings.Default.db_port = "1" ' no server: nothing saved, no success told
                   modDatabase.DisconnectDB()
                   f.SaveCustomer()
                   App.Init()
                   Assert.DoesNotContain(Ui.Seen, Function(b) b.Contains("Saved Successfully"))
                   f.SaveCustomer()
                   TestDb.Exec(App.DbName, "INSERT INTO customers (name, address) VALUES (@p0, @p1)", name & " B", "Villa 3" & vbCrLf & "Jumeirah")
                   Ui.PickFile(csv)
                   Ui.CallPrivate(f, "ExportToCSV", f, EventArgs.Empty)
                   Assert.Contains(IO.File.ReadAllLines(csv), Function(r) r.StartsWith(name & " B,") AndAlso r.Contains("Jumeirah"))
                   TestDb.Exec(App.DbName, "UPDATE customers SET address = 'old' WHERE name = @p0", name)
                   Ui.PickFile(csv)
                   ' The file holds every customer: the first duplicate's Update is applied to all of them.
                   Ui.Answers.Enqueue(DialogResult.Yes) : Ui.Answers.Enqueue(DialogResult.Yes) : Ui.DefaultAnswer = DialogResult.No
                   Ui.CallPrivate(f, "ImportFromCSV", f, EventArgs.Empty)
                   Ui.DefaultAnswer = DialogResult.OK
                   Dim cid = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name = @p0", name))
                   Dim p As New frmCustomerPayment() : p.Show()
                   p.ShowEntry_New() : p.LoadCustomerDetails(cid)
                   Ctl(Of TextBox)(p, "txtAmount").Text = "100"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   p.SavePayment()
                   Dim l As New frmCustomerLedger() : l.Show()
                   Ctl(Of ComboBox)(l, "cmbCustomer").SelectedValue = cid
                   l.LoadLedger(l, EventArgs.Empty)
                   Assert.True(Ctl(Of DataGridView)(l, "gridLedger").Rows.Count >= 1)
                   l.SaveReport(l, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Export Successful"))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Report generated successfully"))
        Assert.Equal("Villa 3, Jumeirah, Dubai|50.00", TestDb.Scalar(App.DbName, "SELECT CONCAT(address, '|', current_balance) FROM customers WHERE name = @p0", name))
    End Sub

    <Fact>
    Public Sub Suppliers_PaymentAndLedger_ShowStatementShareRepair()
        App.SignInAdmin()
        Dim name = "Supp " & Now.Ticks
        Dim sid As Integer
        Ui.Run(Sub()
                   Dim s As New frmSupplier() : s.Show()
                   Ctl(Of TextBox)(s, "txtName").Text = name
                   Ui.CallPrivate(s, "SaveSupplier")
                   sid = CInt(TestDb.Scalar(App.DbName, "SELECT supp_id FROM suppliers WHERE company_name = @p0", name))
                   Dim q As New frmQuickPurchase() : q.Show()
                   Ui.SetField(q, "SelectedSupplierID", sid)
                   Ctl(Of TextBox)(q, "txtInvoiceNo").Text = name : Ctl(Of TextBox)(q, "txtAmount").Text = "100"
                   Ctl(Of ComboBox)(q, "cmbPaymentType").Text = "CREDIT"
                   Ui.CallPrivate(q, "btnSave_Click", q, EventArgs.Empty)
                   Dim sp As New frmSupplierPayment() : sp.Show()
                   sp.ShowEntry_New() : sp.LoadSupplierDetails(sid)
                   Ctl(Of TextBox)(sp, "txtAmount").Text = "40"
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   sp.SavePayment()
                   Dim sl As New frmSupplierLedger() : sl.Show()
                   Ctl(Of ComboBox)(sl, "cmbSupplier").SelectedValue = sid
                   sl.LoadLedger(Nothing, Nothing)
                   sl.SaveReport(Nothing, Nothing)
                   Ui.CallPrivate(sl, "ShareLedger", sl, EventArgs.Empty)
                   Dim g = Ctl(Of DataGridView)(sl, "gridLedger")
                   Dim gridRight = g.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Max(Function(c) g.GetColumnDisplayRectangle(c.Index, False).Right)
                   Assert.True(Ui.ClipboardImage().Width >= gridRight, "statement image narrower than the grid (" & gridRight & " px)")
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(sl, "RepairLedger", sl, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Report generated"))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Repaired Successfully"))
        Assert.Equal(60D, CDec(TestDb.Scalar(App.DbName, "SELECT balance FROM suppliers WHERE supp_id = @p0", sid)))
    End Sub

    <Fact>
    Public Sub ProductEntry_VariantsAndKitchen_ListSearchCsvDelete()
        App.SignInAdmin()
        Dim name = "Shawarma " & Now.Ticks
        Dim csv = IO.Path.Combine(TestDb.Folder("csv"), name & ".csv")
        ' Arabic names save from the entry screen and import from a CSV (the server runs utf8mb4).
        Dim importCsv = IO.Path.Combine(TestDb.Folder("csv"), name & " in.csv")
        IO.File.WriteAllLines(importCsv, {"item_code,barcode,item_name,arabic_name,category,unit,cost,price,stock,min", $"F{Now.Ticks},,Falafel {name},فلافل,General,PCS,1,5,0,10"})
        TestDb.Exec(App.DbName, "INSERT INTO kitchen_locations (location_name, is_active) VALUES (@p0, 1)", "Grill " & name)
        Dim kid = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(kitchen_id) FROM kitchen_locations"))
        Ui.Run(Sub()
                   Dim f As New frmProductEntry() : f.Show()
                   Ctl(Of TextBox)(f, "txtName").Text = name : Ctl(Of TextBox)(f, "txtArabicName").Text = "شاورما دجاج"
                   Ctl(Of ComboBox)(f, "cmbCategory").SelectedIndex = 0 : Ctl(Of ComboBox)(f, "cmbKOT").SelectedValue = kid
                   Ctl(Of TextBox)(f, "txtPrice").Text = "10" : Ctl(Of TextBox)(f, "txtPriceSmall").Text = "8" : Ctl(Of TextBox)(f, "txtPriceLarge").Text = "14"
                   Ui.CallPrivate(f, "btnSave_Click", f, EventArgs.Empty)
                   Dim l As New frmProductList() : l.Show()
                   Dim search = Ctl(Of TextBox)(l, "txtSearch")
                   search.Text = name : l.LoadData()
                   Dim g = Ctl(Of DataGridView)(l, "gridProducts")
                   Assert.Equal(1, g.Rows.Count)
                   Ui.PickFile(csv)
                   Ui.CallPrivate(l, "ExportToCSV", l, EventArgs.Empty)
                   SelectRow(g, "item_name", name)
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(l, "DeleteProduct", l, EventArgs.Empty)
                   Ui.PickFile(importCsv)
                   Ui.CallPrivate(l, "ImportFromCSV", l, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(kid, CInt(TestDb.Scalar(App.DbName, "SELECT kitchen_id FROM products WHERE item_name = @p0", name)))
        Assert.Equal(2L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM product_variants v JOIN products p ON p.prod_id = v.prod_id WHERE p.item_name = @p0", name)))
        Assert.Contains(IO.File.ReadAllLines(csv), Function(x) x.Contains(name) AndAlso x.Contains("شاورما دجاج"))
        Assert.Equal("شاورما دجاج", TestDb.Scalar(App.DbName, "SELECT arabic_name FROM products WHERE item_name = @p0", name))
        Assert.Equal("فلافل", TestDb.Scalar(App.DbName, "SELECT arabic_name FROM products WHERE item_name = @p0", "Falafel " & name))
        Assert.Equal(0, CInt(TestDb.Scalar(App.DbName, "SELECT is_active FROM products WHERE item_name = @p0", name)))
    End Sub

    ' Product Entry's Find & Edit shows Product Management as a dialog: its search box and every
    ' toolbar button lie whole inside the window, none over another.
    <Fact>
    Public Sub ProductEntry_FindAndEdit_ListShowsSearchAndButtonsWhole()
        App.SignInAdmin()
        Dim covered = "not shown"
        Ui.Run(Sub()
                   Dim f As New frmProductEntry() : f.Show()
                   Ui.Handlers(GetType(frmProductList)) = Sub(l)
                                                              Dim parts = Ui.AllControls(Ctl(Of TextBox)(l, "txtSearch").Parent).Where(Function(c) TypeOf c Is TextBox OrElse TypeOf c Is Button).ToList()
                                                              Dim onScreen = Function(c As Control) c.Parent.RectangleToScreen(c.Bounds)
                                                              Dim area = Rectangle.Intersect(l.RectangleToScreen(l.ClientRectangle), Screen.PrimaryScreen.WorkingArea)
                                                              covered = String.Join(",", parts.Where(Function(c) Not area.Contains(onScreen(c)) OrElse parts.Any(Function(o) o IsNot c AndAlso onScreen(o).IntersectsWith(onScreen(c)))).Select(Function(c) c.GetType().Name & c.Text))
                                                              l.Close()
                                                          End Sub
                   Ui.CallPrivate(f, "btnSearchEdit_Click", f, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("", covered)
    End Sub

    <Fact>
    Public Sub Expense_NewCategory_ThenSaved()
        App.SignInAdmin()
        Dim cat = "Cat" & (Now.Ticks Mod 100000000)
        Dim desc = "Exp " & Now.Ticks
        Ui.Run(Sub()
                   Dim f As New frmExpenseEntry() : f.Show()
                   Ui.Handlers(GetType(Form)) = Sub(d)
                                                    Ui.AllControls(d).OfType(Of TextBox)().First().Text = cat
                                                    d.DialogResult = DialogResult.OK
                                                End Sub
                   Ui.CallPrivate(f, "btnNewCat_Click", f, EventArgs.Empty)
                   Ui.Handlers.Remove(GetType(Form))
                   Ctl(Of ComboBox)(f, "cmbCategory").Text = cat
                   Ctl(Of TextBox)(f, "txtAmount").Text = "12.5"
                   Ctl(Of ComboBox)(f, "cmbPayMode").SelectedIndex = 0
                   Ctl(Of TextBox)(f, "txtDescription").Text = desc
                   Ui.CallPrivate(f, "SaveExpense", f, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(cat, TestDb.Scalar(App.DbName, "SELECT c.cat_name FROM expenses e JOIN expense_categories c ON c.cat_id = e.cat_id WHERE e.description = @p0", desc))
    End Sub

    <Fact>
    Public Sub ScalePrices_PushToAListener()
        App.SignInAdmin()
        Dim code = "99" & (Now.Ticks Mod 100000).ToString("00000")
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code, barcode, item_name, sale_price, is_active) VALUES (@p0, @p1, @p2, 24.5, 1)", "SC" & Now.Ticks, code, "Scale " & code)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim received = Task.Run(Function()
                                    Using c = listener.AcceptTcpClient(), r As New IO.StreamReader(c.GetStream())
                                        Return r.ReadToEnd()
                                    End Using
                                End Function)
        Ui.Run(Sub()
                   Dim sc As New frmScalePrices() : sc.Show()
                   Ctl(Of DataGridView)(sc, "gridScale").Rows.Cast(Of DataGridViewRow)().Last(Function(r) r.Cells("Barcode").Value.ToString() = code).Cells("colSelect").Value = True
                   Ui.Handlers(GetType(Form)) = Sub(d)
                                                    If d.Text <> "Scale Network Settings" Then Ui.Seen.Add(Ui.BoxText(d)) : d.DialogResult = DialogResult.OK : Return
                                                    Dim boxes = Ui.AllControls(d).OfType(Of TextBox)().ToList()
                                                    boxes(0).Text = "127.0.0.1" : boxes(1).Text = port.ToString()
                                                    d.BeginInvoke(New Action(Sub() Ui.Find(Of Button)(d, "PUSH").PerformClick()))
                                                End Sub
                   Ui.CallPrivate(sc, "PushToScale_Click", sc, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.True(received.Wait(10000))
        listener.Stop()
        Assert.Contains(code.Substring(2), received.Result)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Successfully pushed"))
    End Sub
End Class
