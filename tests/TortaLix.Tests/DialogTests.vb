Imports TortaLix

' TL26: dialogs offered to a caller list what the caller's inputs select and hand back the choice.
Public Class DialogTests

    <Fact>
    Public Sub Dialogs_ListCallersSelection_AndReturnChoice()
        App.SignInAdmin()
        Dim tag = (Now.Ticks Mod 100000000).ToString("00000000")
        TestDb.Exec(App.DbName, "INSERT INTO customers (name) VALUES (@p0)", "Dlg " & tag)
        Dim cid = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(cust_id) FROM customers"))
        TestDb.Exec(App.DbName, "INSERT INTO units (unit_name) VALUES (@p0)", "U" & tag.Substring(tag.Length - 8))
        TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price, unit_id) VALUES (@p0, 10, (SELECT MAX(unit_id) FROM units))", "Dlg " & tag)
        Dim pid = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(prod_id) FROM products"))
        TestDb.Exec(App.DbName, "INSERT INTO product_packaging (prod_id, pack_name, qty_multiplier, pack_price) VALUES (@p0, 'Box', 12, 110)", pid)
        TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no, cust_id, grand_total) VALUES (@p0, @p1, 9.5)", "DH-" & tag, cid)
        TestDb.Exec(App.DbName, "INSERT INTO sales_details (invoice_id, prod_id, qty, rate, vat_amt, total_amt) VALUES ((SELECT MAX(invoice_id) FROM sales_header), @p0, 1, 9.5, 0, 9.5)", pid)
        TestDb.Exec(App.DbName, "INSERT INTO sales_hold_header (hold_date, cust_name, total_amount, note) VALUES (NOW(), @p0, 30, 'later')", "Dlg " & tag)
        Dim holdId = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(hold_id) FROM sales_hold_header"))
        Dim rows As New Dictionary(Of String, Integer)
        Dim hist As frmItemHistory = Nothing, hold As frmHoldList = Nothing, unit As frmUnitSelection = Nothing, vari As frmVariantSelection = Nothing
        Dim results As New List(Of DialogResult)
        Ui.Run(Sub()
                   Dim pick = Sub(f As Form, grid As DataGridView, row As Integer, act As Action)
                                  rows(f.GetType().Name) = grid.Rows.Count
                                  grid.ClearSelection() : grid.Rows(row).Selected = True
                                  act()
                              End Sub
                   Ui.Handlers(GetType(frmItemHistory)) = Sub(f) pick(f, Ui.Find(Of DataGridView)(f, "gridHistory"), 0, Sub() DirectCast(f, frmItemHistory).SelectPrice(Nothing, Nothing))
                   Ui.Handlers(GetType(frmHoldList)) = Sub(f)
                                                           Dim g = Ui.AllControls(f).OfType(Of DataGridView)().First()
                                                           pick(f, g, 0, Sub() DirectCast(f, frmHoldList).SelectAndClose())
                                                       End Sub
                   Ui.Handlers(GetType(frmUnitSelection)) = Sub(f)
                                                                Dim g = Ui.AllControls(f).OfType(Of DataGridView)().First()
                                                                Dim boxRow = g.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells("unit_name").Value.ToString() = "Box").Index
                                                                pick(f, g, boxRow, Sub() Ui.CallPrivate(f, "SelectItem", f, EventArgs.Empty))
                                                            End Sub
                   Ui.Handlers(GetType(frmVariantSelection)) = Sub(f)
                                                                   Dim b = Ui.AllControls(f).OfType(Of Button)().Where(Function(x) x.Text.Contains("AED")).ToList()
                                                                   rows("frmVariantSelection") = b.Count
                                                                   b(1).PerformClick()
                                                               End Sub
                   hist = New frmItemHistory With {.CustomerID = cid, .ProductID = pid}
                   results.Add(hist.ShowDialog())
                   hold = New frmHoldList()
                   results.Add(hold.ShowDialog())
                   unit = New frmUnitSelection(pid)
                   results.Add(unit.ShowDialog())
                   Dim dt As New DataTable()
                   dt.Columns.Add("variant_name") : dt.Columns.Add("sale_price", GetType(Decimal))
                   dt.Rows.Add("Small", 8D) : dt.Rows.Add("Large", 12D)
                   vari = New frmVariantSelection(dt)
                   results.Add(vari.ShowDialog())
                   Ui.Handlers.Clear()
                   Ui.CloseAll()
               End Sub)
        Assert.All(results, Sub(r) Assert.Equal(DialogResult.OK, r))
        Assert.Equal(1, rows("frmItemHistory")) : Assert.Equal(9.5D, hist.SelectedPrice)
        Assert.True(rows("frmHoldList") >= 1) : Assert.Equal(holdId, hold.SelectedHoldID)
        Assert.Equal(2, rows("frmUnitSelection")) : Assert.Equal("Box", unit.SelectedUnit) : Assert.Equal(12D, unit.SelectedMultiplier) : Assert.Equal(110D, unit.SelectedPrice)
        Assert.Equal(2, rows("frmVariantSelection")) : Assert.Equal("Large", vari.SelectedVariant) : Assert.Equal(12D, vari.SelectedPrice)
    End Sub

    ' TL26: each dialog shows its title at the top, then its rows and its buttons, no part covered by
    ' another or cut off by the window.
    <Fact>
    Public Sub Dialogs_ShowTitleRowsAndButtons()
        App.SignInAdmin()
        Dim tag = (Now.Ticks Mod 100000000).ToString("00000000")
        TestDb.Exec(App.DbName, "INSERT INTO units (unit_name) VALUES (@p0)", "L" & tag)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price, unit_id) VALUES (@p0, 10, (SELECT MAX(unit_id) FROM units))", "Lay " & tag)
        TestDb.Exec(App.DbName, "INSERT INTO sales_hold_header (hold_date, cust_name, total_amount, note) VALUES (NOW(), @p0, 30, 'later')", "Lay " & tag)
        Dim pid = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(prod_id) FROM products"))
        Dim seen As New Dictionary(Of String, String)
        Ui.Run(Sub()
                   Dim look = Sub(f As Form)
                                  Application.DoEvents()
                                  Dim parts = f.Controls.Cast(Of Control)().Where(Function(c) c.Visible).ToList()
                                  Dim covered = parts.Where(Function(c) Not f.ClientRectangle.Contains(c.Bounds) OrElse parts.Any(Function(o) f.Controls.GetChildIndex(o) < f.Controls.GetChildIndex(c) AndAlso o.Bounds.IntersectsWith(c.Bounds)))
                                  Dim head = parts.Where(Function(c) c.Top = 0).SelectMany(Function(c) {c}.Concat(Ui.AllControls(c))).OfType(Of Label)()
                                  seen(f.GetType().Name) = String.Join(" ", head.Select(Function(l) l.Text)) & "|" & String.Join(",", covered.Select(Function(c) c.GetType().Name & c.Text))
                                  f.Close()
                              End Sub
                   For Each t In {GetType(frmUnitSelection), GetType(frmHoldList), GetType(frmVariantSelection)}
                       Ui.Handlers(t) = look
                   Next
                   Dim dt As New DataTable()
                   dt.Columns.Add("variant_name") : dt.Columns.Add("sale_price", GetType(Decimal))
                   For i = 1 To 3 : dt.Rows.Add("Size " & i, 8D + i) : Next
                   For Each f As Form In {New frmUnitSelection(pid), New frmHoldList(), New frmVariantSelection(dt)}
                       f.ShowDialog()
                   Next
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("Select Unit|", seen("frmUnitSelection"))
        Assert.Equal("Held Transactions|", seen("frmHoldList"))
        Assert.Equal("Select Variant:|", seen("frmVariantSelection"))
    End Sub
End Class
