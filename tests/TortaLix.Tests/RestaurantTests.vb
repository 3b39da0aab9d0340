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
                   ' The POS's KOT LIST: the order's card tapped to assign its driver, then again to load it.
                   Dim acts As New Queue(Of String)({"ASSIGN DRIVER", "LOAD"})
                   Ui.Handlers(GetType(frmKOTActionSelector)) = Sub(a) a.BeginInvoke(New Action(Sub() Ui.Find(Of Button)(a, acts.Dequeue()).PerformClick()))
                   Ui.Handlers(GetType(frmKOTList)) = Sub(l) l.BeginInvoke(New Action(Sub()
                                                                                          For i = 1 To 2
                                                                                              Ui.AllControls(l).OfType(Of Button)().First(Function(b) TypeOf b.Tag Is DataRow AndAlso CInt(DirectCast(b.Tag, DataRow)("invoice_id")) = kot).PerformClick()
                                                                                          Next
                                                                                      End Sub))
                   Ctl(Of Button)(f, "btnKOTList").PerformClick()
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

    ' TL06: Restaurant Setup opened from the dashboard's SYSTEM SETTINGS: a kitchen on a printer queue,
    ' a table group and a table in it, a delivery driver and an online platform, each added by its
    ' own button and listed on its tab.
    <Fact>
    Public Sub RestaurantSetup_KitchenGroupTableDriverPlatform()
        App.SignInAdmin()
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        Dim typed As New Queue(Of String)({"Hot " & tag, "", "Hall " & tag, "T" & tag, "Ravi " & tag, "050" & tag, "Plat " & tag})
        Dim listed = ""
        Ui.Run(Sub()
                   ' The setup screen's prompts: a printer picked from the installed queues, text typed, OK.
                   Ui.Handlers(GetType(Form)) = Sub(box)
                                                    Dim printers = Ui.AllControls(box).OfType(Of ComboBox)().FirstOrDefault()
                                                    If printers IsNot Nothing Then printers.SelectedItem = "POS-80"
                                                    Dim input = Ui.AllControls(box).OfType(Of TextBox)().FirstOrDefault()
                                                    If input IsNot Nothing Then input.Text = typed.Dequeue()
                                                    Ui.Find(Of Button)(box, "OK").PerformClick()
                                                End Sub
                   Dim d As New frmMainDashboard()
                   d.Show()
                   Ui.Find(Of Button)(d, "SYSTEM SETTINGS").PerformClick()
                   Ui.Find(Of Button)(d, "RESTAURANT SETUP").PerformClick()
                   Dim s = Application.OpenForms.OfType(Of frmSettingsRestaurant)().First()
                   Dim tabs = Ctl(Of TabControl)(s, "tabMain")
                   Ui.Find(Of Button)(s, "Add Printer Location").PerformClick()
                   tabs.SelectedIndex = 1
                   Ui.Find(Of Button)(s, "New Group").PerformClick()
                   Dim groups = Ctl(Of ComboBox)(s, "cmbGroups")
                   groups.SelectedIndex = groups.FindStringExact("Hall " & tag)
                   Ui.Find(Of Button)(s, "Add Single Table").PerformClick()
                   tabs.SelectedIndex = 2
                   Ui.Find(Of Button)(s, "Add Delivery Boy").PerformClick()
                   tabs.SelectedIndex = 3
                   Ui.Find(Of Button)(s, "Add Platform").PerformClick()
                   listed = String.Join("|", {"gridKitchens", "gridTables", "gridDelivery", "gridPlatforms"}.Select(
                       Function(g) String.Join(",", Ctl(Of DataGridView)(s, g).Rows.Cast(Of DataGridViewRow)().
                           Select(Function(r) String.Join(" ", r.Cells.Cast(Of DataGridViewCell)().Where(Function(c) c.Visible).Select(Function(c) CStr(c.FormattedValue)))).
                           Where(Function(v) v.Contains(tag)))))
                   Ui.SetField(d, "IsLoggingOut", True)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"Hot {tag} POS-80 |T{tag} Hall {tag} Available|Ravi {tag} 050{tag}|Plat {tag}", listed)
        Assert.Equal("POS-80", TestDb.Scalar(App.DbName, "SELECT printer_name FROM kitchen_locations WHERE location_name = @p0", "Hot " & tag))
        Assert.Equal("Hall " & tag, TestDb.Scalar(App.DbName, "SELECT g.group_name FROM dining_tables t JOIN table_groups g ON g.group_id = t.group_id WHERE t.table_name = @p0", "T" & tag))
        Assert.Equal(1L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM online_platforms WHERE platform_name = @p0", "Plat " & tag)))
    End Sub

    ' TL14, TL16: the POS's table screen opens a free table for a new order and an occupied table's
    ' running order; an order moved to a free table, merged into a second table's order and its bill
    ' printed from the same screen; then the open shift closed with its Z slip.
    <Fact>
    Public Sub Tables_OpenTransferMergePrint_ShiftClose()
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        Dim tag = (Now.Ticks Mod 100000000).ToString()
        TestDb.Exec(App.DbName, "INSERT INTO table_groups (group_name) VALUES (@p0)", "Hall " & tag)
        TestDb.Exec(App.DbName, "INSERT INTO dining_tables (table_name, group_id) SELECT CONCAT(n, @p0), (SELECT MAX(group_id) FROM table_groups) FROM (SELECT 'A' n UNION SELECT 'B' UNION SELECT 'C') t", tag)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code, item_name, sale_price) VALUES (@p0, @p1, 21)", "S" & tag, "Soup " & tag)
        Dim t = {"A", "B", "C"}.Select(Function(n) Id("SELECT table_id FROM dining_tables WHERE table_name = @p0", n & tag)).ToArray()
        Dim prod = Id("SELECT prod_id FROM products WHERE item_code = @p0", "S" & tag)
        Dim kotC = 0, opened = ""
        Ui.Run(Sub()
                   Dim f As New frmPOS()
                   f.Show()
                   ' Taps a table's button on a table screen or a table pick list.
                   Dim pick = Sub(s As Form, id As Integer)
                                  Dim b = Ui.AllControls(s).OfType(Of Button)().First(Function(x) TypeOf x.Tag Is DataRow AndAlso CInt(DirectCast(x.Tag, DataRow)("table_id")) = id)
                                  If TypeOf b.Parent.Parent Is TabPage Then DirectCast(b.Parent.Parent.Parent, TabControl).SelectedTab = DirectCast(b.Parent.Parent, TabPage)
                                  b.PerformClick()
                              End Sub
                   ' The POS's TABLE button opens the table screen; a table is tapped there and, when
                   ' occupied, the action is chosen on its action screen (target: the table it asks for).
                   Dim table = Sub(tid As Integer, action As String, target As Integer)
                                   Ui.Handlers(GetType(frmTableLookup)) = Sub(l) pick(l, target)
                                   Ui.Handlers(GetType(frmTableActionSelector)) = Sub(a) a.BeginInvoke(New Action(Sub()
                                                                                                                      Ui.Find(Of Button)(a, action).PerformClick()
                                                                                                                      If a.DialogResult = DialogResult.None Then Ui.Find(Of Button)(a, "CANCEL").PerformClick()
                                                                                                                  End Sub))
                                   Ui.Handlers(GetType(frmTableManagement)) = Sub(s) s.BeginInvoke(New Action(Sub()
                                                                                                                  pick(s, tid)
                                                                                                                  If s.DialogResult = DialogResult.None Then Ui.Find(Of Button)(s, "CLOSE").PerformClick()
                                                                                                              End Sub))
                                   Ctl(Of Button)(f, "btnSelectTable").PerformClick()
                               End Sub
                   Dim order = Sub(tid As Integer)
                                   Ctl(Of Button)(f, "btnDinin").PerformClick()
                                   table(tid, "", 0)
                                   Ui.CallPrivate(f, "AddItemToCartDirect", prod, "", "Soup", 21D, 0, "", 0)
                                   Ctl(Of Button)(f, "btnSendKOT").PerformClick()
                               End Sub
                   order(t(0))
                   table(t(0), "OPEN", 0)
                   Application.DoEvents()
                   opened = Ctl(Of Label)(f, "lblTableName").Text & " " & Ctl(Of DataGridView)(f, "cartGrid").Rows.Count & " " & Ctl(Of Label)(f, "lblGrandTotal").Text
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ctl(Of Button)(f, "btnNewBill").PerformClick()
                   order(t(2))
                   kotC = Id("SELECT kot_id FROM restaurant_kot_master WHERE table_id = @p0", t(2))
                   table(t(0), "TRANSFER", t(1))
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   table(t(1), "MERGE", t(2))
                   table(t(2), "PRINT", 0)
                   TestDb.Exec(App.DbName, "INSERT INTO pos_shifts (user_id, start_time, opening_cash, status) VALUES (1, NOW(), 100, 'OPEN')")
                   modSettings.ActiveShiftID = Id("SELECT MAX(shift_id) FROM pos_shifts WHERE user_id = @p0", 1)
                   Dim z As New frmShiftClose()
                   z.Show()
                   Ui.CallPrivate(z, "ProcessCloseShift")
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"Table: A{tag} 1 21.00", opened)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("printed successfully"))
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM restaurant_kot_master WHERE table_id IN (@p0, @p1)", t(0), t(1))))
        Assert.Equal(42D, CDec(TestDb.Scalar(App.DbName, "SELECT grand_total FROM restaurant_kot_master WHERE kot_id = @p0", kotC)))
        Assert.Equal("CLOSED", CStr(TestDb.Scalar(App.DbName, "SELECT status FROM pos_shifts ORDER BY shift_id DESC LIMIT 1")))
        Assert.Equal(0, modSettings.ActiveShiftID)
    End Sub
End Class
