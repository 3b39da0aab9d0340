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
End Class
