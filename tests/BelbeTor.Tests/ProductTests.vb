Imports BelbeTor

Public Class ProductTests

    ' A new product with a pack, saved through frmProductEntry; returns its id.
    Friend Shared Function AddProduct(name As String, barcode As String, unit As String, cost As String, price As String, Optional arabicName As String = "") As Integer
        Ui.Run(Sub()
                   Dim f As New frmProductEntry() : f.Show()
                   Ctl(Of TextBox)(f, "txtBarcode").Text = barcode : Ctl(Of TextBox)(f, "txtName").Text = name
                   Ctl(Of TextBox)(f, "txtArabicName").Text = arabicName
                   Ctl(Of ComboBox)(f, "cmbCategory").Text = "General" : Ctl(Of ComboBox)(f, "cmbUnit").Text = unit
                   Ctl(Of TextBox)(f, "txtCost").Text = cost : Ctl(Of TextBox)(f, "txtPrice").Text = price : Ctl(Of TextBox)(f, "txtStock").Text = "10"
                   Ctl(Of DataGridView)(f, "gridPackages").Rows.Add("7" & barcode, "BOX", "12", "80")
                   Ui.CallPrivate(f, "btnSave_Click", f, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Return CInt(TestDb.Scalar(App.DbName, "SELECT prod_id FROM products WHERE item_name=@p0", name))
    End Function

    <Fact>
    Public Sub ProductEntry_AddWithPack_EditFromListKeepsCategoryAndUnit()
        App.SignInAdmin()
        Dim name = "Milk " & DateTime.Now.Ticks
        Dim id = AddProduct(name, "6" & DateTime.Now.Ticks Mod 100000000000L, "PCS", "5.25", "7.00", "حليب طازج")
        Assert.Equal("حليب طازج", TestDb.Scalar(App.DbName, "SELECT arabic_name FROM products WHERE prod_id=@p0", id))
        Assert.Equal(5D, CDec(TestDb.Scalar(App.DbName, "SELECT purchase_price FROM products WHERE prod_id=@p0", id)))
        Assert.Equal(12D, CDec(TestDb.Scalar(App.DbName, "SELECT qty_multiplier FROM product_packaging WHERE prod_id=@p0 AND pack_name='BOX'", id)))
        Dim seen As String = ""
        Ui.Run(Sub()
                   Dim l As New frmProductList() : l.Show()
                   Dim g = Ctl(Of DataGridView)(l, "gridProducts")
                   g.ClearSelection()
                   g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("prod_id").Value) = id).Selected = True
                   Ui.Handlers(GetType(frmProductEntry)) = Sub(fe)
                                                                seen = Ctl(Of ComboBox)(fe, "cmbCategory").Text & "/" & Ctl(Of ComboBox)(fe, "cmbUnit").Text
                                                                Ctl(Of TextBox)(fe, "txtPrice").Text = "7.50"
                                                                Ui.CallPrivate(fe, "btnSave_Click", fe, EventArgs.Empty)
                                                            End Sub
                   Ui.CallPrivate(l, "ShowEditEntry", l, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal("General/PCS", seen)
        Assert.Equal(7.5D, CDec(TestDb.Scalar(App.DbName, "SELECT sale_price FROM products WHERE prod_id=@p0", id)))
        Assert.Equal("PCS", TestDb.Scalar(App.DbName, "SELECT u.unit_name FROM products p JOIN units u ON u.unit_id=p.unit_id WHERE p.prod_id=@p0", id))
    End Sub

    ' Find & Edit in Product Entry: the product list, shown as a dialog, shows its search box and
    ' every toolbar button whole; the picked product loads into the entry.
    <Fact>
    Public Sub ProductEntry_FindAndEdit_ListShowsItsWholeToolbarAndLoadsThePick()
        App.SignInAdmin()
        Dim name = "Rice " & DateTime.Now.Ticks
        Dim id = AddProduct(name, "5" & DateTime.Now.Ticks Mod 100000000000L, "PCS", "5.25", "7.00")
        Dim cut As New List(Of String), loaded = ""
        Ui.Run(Sub()
                   Dim f As New frmProductEntry() : f.Show()
                   Ui.Handlers(GetType(frmProductList)) = Sub(l)
                                                              Dim shown = Ui.AllControls(l).Where(Function(c) TypeOf c Is Button OrElse TypeOf c Is TextBox).Where(Function(c) c.Parent.Dock = DockStyle.Top OrElse c.Parent.Parent.Dock = DockStyle.Top).ToList()
                                                              Dim area = Rectangle.Intersect(l.RectangleToScreen(l.ClientRectangle), Screen.PrimaryScreen.WorkingArea)
                                                              For Each c In shown
                                                                  Dim r = c.RectangleToScreen(c.ClientRectangle)
                                                                  If Not area.Contains(r) OrElse shown.Any(Function(o) o IsNot c AndAlso o.RectangleToScreen(o.ClientRectangle).IntersectsWith(r)) Then cut.Add(c.Text)
                                                              Next
                                                              Dim g = Ctl(Of DataGridView)(l, "gridProducts")
                                                              Ui.CallPrivate(l, "Grid_Click", g, New DataGridViewCellEventArgs(0, g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("prod_id").Value) = id).Index))
                                                          End Sub
                   Ui.CallPrivate(f, "btnSearchEdit_Click", f, EventArgs.Empty)
                   loaded = Ctl(Of TextBox)(f, "txtName").Text
                   Ui.CloseAll()
               End Sub)
        Assert.Empty(cut)
        Assert.Equal(name, loaded)
    End Sub

    <Fact>
    Public Sub BarcodeLabels_PrintToTheBarcodePrinter()
        App.SignInAdmin()
        Dim id = AddProduct("Label " & DateTime.Now.Ticks, "5" & DateTime.Now.Ticks Mod 100000000000L, "PCS", "1", "2")
        Global.BelbeTor.My.MySettings.Default.BarcodePrinter = "POS-80"
        Dim pdfs = TestDb.Pdfs()
        Dim options As frmBarcodeLabelOptions = Nothing
        Ui.Run(Sub()
                   Dim f As New frmProductEntry() : f.Show()
                   f.LoadProductToEdit(id)
                   Ui.Handlers(GetType(frmBarcodeLabelOptions)) = Sub(o)
                                                                      options = DirectCast(o, frmBarcodeLabelOptions)
                                                                      Ctl(Of CheckBox)(o, "chkExpiry").Checked = True
                                                                      Ui.CallPrivate(o, "btnOK_Click", o, EventArgs.Empty)
                                                                  End Sub
                   Ui.CallPrivate(f, "btnPrintBarcode_Click", f, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.NotNull(options)
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), options.ExpiryDate)
        Assert.DoesNotContain(Ui.Seen, Function(b) b.Contains("Error"))
        Assert.True(TestDb.Pdfs(pdfs) > pdfs, "label printed")
    End Sub

    <Fact>
    Public Sub ProductList_CsvExportThenImport_RoundTrip()
        App.SignInAdmin()
        Dim t = DateTime.Now.Ticks
        Dim id = AddProduct("Csv " & t, "4" & t Mod 100000000000L, "PCS", "1", "2")
        Dim path = IO.Path.Combine(TestDb.Folder("csv"), "products.csv")
        Ui.Run(Sub()
                   Dim l As New frmProductList() : l.Show()
                   PickFile(path)
                   Ui.CallPrivate(l, "ExportToCSV", l, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Dim lines = IO.File.ReadAllLines(path).ToList()
        Assert.Contains(lines, Function(x) x.Contains("Csv " & t))
        lines.Add($"IMP-{t},3{t Mod 100000000000L},Imported {t},عصير برتقال,General,PCS,2.00,3.50,12,0")
        IO.File.WriteAllLines(path, lines)
        Ui.Run(Sub()
                   Dim l As New frmProductList() : l.Show()
                   PickFile(path)
                   Ui.CallPrivate(l, "ImportFromCSV", l, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(3.5D, CDec(TestDb.Scalar(App.DbName, "SELECT sale_price FROM products WHERE item_name=@p0", "Imported " & t)))
        Assert.Equal("عصير برتقال", TestDb.Scalar(App.DbName, "SELECT arabic_name FROM products WHERE item_name=@p0", "Imported " & t))
    End Sub

    <Fact>
    Public Sub ScalePrices_FromTheDashboard_EditAndPushToTheScale()
        App.SignInAdmin()
        Dim t = DateTime.Now.Ticks
        Dim code = "99" & (t Mod 100000).ToString("00000")
        TestDb.Exec(App.DbName, "UPDATE products SET barcode=CONCAT('x', barcode) WHERE barcode=@p0", code)
        Dim id = AddProduct("Scale " & t, code, "KG", "10", "20")
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim received = Task.Run(Function()
                                    Using c = listener.AcceptTcpClient(), r As New IO.StreamReader(c.GetStream())
                                        Return r.ReadToEnd()
                                    End Using
                                End Function)
        Dim opened = False
        Ui.Run(Sub()
                   Ui.Handlers(GetType(frmScalePrices)) = Sub(d)
                                                              opened = True : d.DialogResult = DialogResult.Cancel
                                                          End Sub
                   Ui.CallPrivate(New frmMainDashboard(), "OpenScalePrices", Nothing, EventArgs.Empty)
                   Dim sc As New frmScalePrices() : sc.Show()
                   Dim g = Ctl(Of DataGridView)(sc, "gridScale")
                   Dim row = g.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells("Barcode").Value.ToString() = code)
                   Ui.Handlers(GetType(Form)) = Sub(d)
                                                    Ui.AllControls(d).OfType(Of TextBox)().First().Text = "24.5"
                                                    d.DialogResult = DialogResult.OK
                                                End Sub
                   Ui.CallPrivate(sc, "gridScale_CellClick", g, New DataGridViewCellEventArgs(g.Columns("Sale Price").Index, row.Index))
                   Ui.Handlers(GetType(Form)) = Sub(d)
                                                    Dim boxes = Ui.AllControls(d).OfType(Of TextBox)().ToList()
                                                    boxes(0).Text = "127.0.0.1" : boxes(1).Text = port.ToString()
                                                    Ui.Find(Of Button)(d, "PUSH").PerformClick()
                                                End Sub
                   Ui.CallPrivate(sc, "PushToScale_Click", sc, EventArgs.Empty)
                   Ui.Handlers.Remove(GetType(Form))
                   Ui.CloseAll()
               End Sub)
        Assert.True(opened)
        Assert.True(received.Wait(10000))
        listener.Stop()
        Assert.Equal(24.5D, CDec(TestDb.Scalar(App.DbName, "SELECT sale_price FROM products WHERE prod_id=@p0", id)))
        Assert.Contains("PLU" & vbTab & code.Substring(2) & vbTab & "0" & vbTab & vbTab & "3" & vbTab & "24,5", received.Result)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Successfully pushed"))
    End Sub
End Class
