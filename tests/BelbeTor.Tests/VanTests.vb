Imports BelbeTor

Public Class VanTests

    <Fact>
    Public Sub Van_NewTransferAndVoid_ThroughTheirScreens()
        App.SignInAdmin()
        Dim tag = DateTime.Now.Ticks.ToString().Substring(8)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code,barcode,item_name,sale_price,stock_qty,is_active) VALUES (@p0,@p0,'Water',1,50,1)", "V" & tag)
        Dim van As String = Nothing
        Ui.Run(Sub()
                   Dim f As New frmVanManagement() : f.Show()
                   Ui.CallPrivate(f, "btnAdd_Click", f, EventArgs.Empty)
                   Ctl(Of TextBox)(f, "txtVanName").Text = "Van " & tag
                   Ctl(Of TextBox)(f, "txtPlateNumber").Text = "DXB-" & tag
                   Ui.CallPrivate(f, "btnSave_Click", f, EventArgs.Empty)
                   Dim g = Ctl(Of DataGridView)(f, "gridVans")
                   van = String.Join("|", g.Rows(g.Rows.Count - 1).Cells.Cast(Of DataGridViewCell)().Skip(1).Take(2).Select(Function(c) CStr(c.Value)))
                   Dim t As New frmVanTransfer() : t.Show()
                   Dim cv = Ctl(Of ComboBox)(t, "cmbVan") : cv.SelectedIndex = cv.Items.Count - 1
                   Ui.CallPrivate(t, "FetchProductData", "V" & tag, False)
                   Ctl(Of TextBox)(t, "txtQty").Text = "5"
                   Ui.CallPrivate(t, "btnAdd_Click", t, EventArgs.Empty)
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(t, "btnSave_Click", t, EventArgs.Empty)
                   Assert.Equal(45D, CDec(TestDb.Scalar(App.DbName, "SELECT stock_qty FROM products WHERE item_code=@p0", "V" & tag)))
                   Dim h As New frmVanTransferHistory() : h.Show()
                   Dim gt = Ctl(Of DataGridView)(h, "gridTransfers") : gt.ClearSelection() : gt.Rows(0).Selected = True
                   Ui.Answers.Enqueue(DialogResult.Yes)
                   Ui.CallPrivate(h, "btnVoid_Click", h, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"Van {tag}|DXB-{tag}", van)
        Assert.Equal(50D, CDec(TestDb.Scalar(App.DbName, "SELECT stock_qty FROM products WHERE item_code=@p0", "V" & tag)))
    End Sub
End Class
