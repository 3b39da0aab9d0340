Imports TortaLix

Public Class RestaurantTests

    Private Function Id(sql As String, p As Object) As Integer
        Return CInt(TestDb.Scalar(App.DbName, sql, p))
    End Function

    ' TL10, TL13, TL15, TL18: a delivery order sent to the kitchen, its driver assigned from the KOT
    ' list, settled by split tender, then collected on the delivery summary (its rows in view).
    <Fact>
    Public Sub Delivery_AssignDriverSettleSplitCollect()
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        TestDb.Exec(App.DbName, "INSERT INTO delivery_boys (name, phone) VALUES (@p0, '050')", "Ravi " & tag)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code, item_name, sale_price) VALUES (@p0, @p1, 30)", "R" & tag, "Biryani " & tag)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name) VALUES (@p0)", "Dana " & tag)
        Dim boy = Id("SELECT db_id FROM delivery_boys WHERE name = @p0", "Ravi " & tag)
        Dim prod = Id("SELECT prod_id FROM products WHERE item_code = @p0", "R" & tag)
        Dim cust = Id("SELECT cust_id FROM customers WHERE name = @p0", "Dana " & tag)
        Dim kot = 0, summaryRows = 0, gridClear = False
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   Ui.CallPrivate(f, "ServiceType_Click", Ui.GetField(f, "btnDelivery"), EventArgs.Empty)
                   Ui.CallPrivate(f, "LoadCustomerDetails", cust)
                   Ui.CallPrivate(f, "AddItemToCartDirect", prod, "", "Biryani", 30D, 0, "", 0)
                   Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   kot = Id("SELECT MAX(kot_id) FROM restaurant_kot_master WHERE cust_id = @p0", cust)
                   Ui.Handlers(GetType(frmDeliveryBoyLookup)) = Sub(l)
                                                                    Ui.SetField(l, "SelectedID", boy) : Ui.SetField(l, "SelectedName", "Ravi")
                                                                    l.DialogResult = DialogResult.OK
                                                                End Sub
                   Ui.CallPrivate(New frmKOTActionSelector(kot, "K", 30D), "AssignDriver_Click", Nothing, EventArgs.Empty)
                   Ui.CallPrivate(f, "LoadOrderIntoCart", kot)
                   Ui.SetField(f, "CurrentKOTID", kot)
                   Application.DoEvents()
                   frmPOS.FinalCashTendered = 20D : frmPOS.FinalCardTendered = 10D
                   Ui.CallPrivate(f, "ProcessSettlement", "SPLIT", False, 20D, 10D, False)
                   Dim s As New frmDeliveryBoySummary()
                   s.Show()
                   DirectCast(Ui.GetField(s, "dtpDate"), DateTimePicker).Value = Now.AddHours(-5).Date ' business day (starts 05:00)
                   Ui.CallPrivate(s, "LoadReport")
                   Dim g = DirectCast(Ui.GetField(s, "gridSummary"), DataGridView)
                   summaryRows = g.Rows.Count
                   Dim bars = s.Controls.OfType(Of Panel)().ToList()
                   gridClear = g.Top >= bars.First(Function(b) b.Dock = DockStyle.Top).Bottom AndAlso g.Bottom <= bars.First(Function(b) b.Dock = DockStyle.Bottom).Top
                   g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("db_id").Value) = boy).Selected = True
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(s, "btnSettle_Click", Nothing, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.True(summaryRows > 0)
        Assert.True(gridClear, "the drivers' rows lie below the header and above the footer")
        Dim inv = Id("SELECT MAX(invoice_id) FROM sales_header WHERE cust_id = @p0", cust)
        Assert.Equal(boy, Id("SELECT delivery_boy_id FROM sales_header WHERE invoice_id = @p0", inv))
        Assert.Equal("SPLIT|20.00|10.00|Collected", CStr(TestDb.Scalar(App.DbName, "SELECT CONCAT_WS('|', payment_type, cash_amt, card_amt, delivery_status) FROM sales_header WHERE invoice_id = @p0", inv)))
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM restaurant_kot_master WHERE kot_id = @p0", kot)))
    End Sub

    ' TL14, TL16: a table's order moved to a free table by the table screen, merged into a second
    ' table's order, its bill printed; then the open shift closed with its Z slip.
    <Fact>
    Public Sub Tables_TransferMergePrint_ShiftClose()
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        TestDb.Exec(App.DbName, "INSERT INTO dining_tables (table_name, group_id) VALUES (@p0, NULL), (@p1, NULL), (@p2, NULL)", "A" & tag, "B" & tag, "C" & tag)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code, item_name, sale_price) VALUES (@p0, @p1, 21)", "S" & tag, "Soup " & tag)
        Dim t = {"A", "B", "C"}.Select(Function(n) Id("SELECT table_id FROM dining_tables WHERE table_name = @p0", n & tag)).ToArray()
        Dim prod = Id("SELECT prod_id FROM products WHERE item_code = @p0", "S" & tag)
        Dim kotC = 0
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   For Each tid In {t(0), t(2)}
                       Ui.CallPrivate(f, "btnNewBill_Click", f, EventArgs.Empty)
                       Ui.CallPrivate(f, "ServiceType_Click", Ui.GetField(f, "btnDinin"), EventArgs.Empty)
                       Ui.SetField(f, "SelectedTableID", tid)
                       Ui.CallPrivate(f, "AddItemToCartDirect", prod, "", "Soup", 21D, 0, "", 0)
                       Ui.CallPrivate(f, "btnSendKOT_Click", f, EventArgs.Empty)
                   Next
                   kotC = Id("SELECT kot_id FROM restaurant_kot_master WHERE table_id = @p0", t(2))
                   Dim kotA = Id("SELECT kot_id FROM restaurant_kot_master WHERE table_id = @p0", t(0))
                   Ui.Handlers(GetType(frmTableLookup)) = Sub(l)
                                                              Ui.SetField(l, "SelectedTableID", t(1)) : l.DialogResult = DialogResult.OK
                                                          End Sub
                   Ui.CallPrivate(New frmTableActionSelector(t(0), "A", kotA), "TransferTable_Click", Nothing, EventArgs.Empty)
                   Ui.Handlers(GetType(frmTableLookup)) = Sub(l)
                                                              Ui.SetField(l, "SelectedTableID", t(2)) : l.DialogResult = DialogResult.OK
                                                          End Sub
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(New frmTableActionSelector(t(1), "B", kotA), "MergeTables_Click", Nothing, EventArgs.Empty)
                   Ui.CallPrivate(New frmTableActionSelector(t(2), "C", kotC), "PrintBill_Click", Nothing, EventArgs.Empty)
                   TestDb.Exec(App.DbName, "INSERT INTO pos_shifts (user_id, start_time, opening_cash, status) VALUES (1, NOW(), 100, 'OPEN')")
                   modSettings.ActiveShiftID = Id("SELECT MAX(shift_id) FROM pos_shifts WHERE user_id = @p0", 1)
                   Dim z As New frmShiftClose()
                   z.Show()
                   Ui.CallPrivate(z, "ProcessCloseShift")
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM restaurant_kot_master WHERE table_id IN (@p0, @p1)", t(0), t(1))))
        Assert.Equal(42D, CDec(TestDb.Scalar(App.DbName, "SELECT grand_total FROM restaurant_kot_master WHERE kot_id = @p0", kotC)))
        Assert.Equal("CLOSED", CStr(TestDb.Scalar(App.DbName, "SELECT status FROM pos_shifts ORDER BY shift_id DESC LIMIT 1")))
        Assert.Equal(0, modSettings.ActiveShiftID)
    End Sub
End Class
