Imports TortaLix

Public Class ReportTests

    ' Bills as the POS writes them: the pay split and VAT on the header, lines at VAT 0.
    Private Sub AddBill(inv As String, total As Decimal, cash As Decimal, card As Decimal, credit As Decimal)
        TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no, invoice_date, cust_id, total_amount_excl_vat, total_vat_amount, grand_total, cash_amt, card_amt, credit_amt) VALUES (@p0, NOW(), 1, @p1, @p2, @p3, @p4, @p5, @p6)",
                    inv, total / 1.05D, total - total / 1.05D, total, cash, card, credit)
        TestDb.Exec(App.DbName, "INSERT INTO sales_details (invoice_id, qty, rate, vat_amt, total_amt) VALUES ((SELECT invoice_id FROM sales_header WHERE invoice_no = @p0), 1, @p1, 0, @p1)", inv, total)
    End Sub

    <Fact>
    Public Sub DailyClosing_SplitsCashCardCreditFromTheBills()
        App.SignInAdmin()
        Dim t = Now.Ticks Mod 100000000
        Dim before As New Dictionary(Of String, Decimal)
        Dim after As New Dictionary(Of String, Decimal)
        Dim read = Sub(f As Form, d As Dictionary(Of String, Decimal))
                       For Each n In {"CashSales", "CardSales", "CreditSales"} : d(n) = CDec(Ui.GetField(f, n)) : Next
                   End Sub
        Dim day = Now.AddHours(-5).Date
        Ui.Run(Sub()
                   Dim f As New frmDailySummary()
                   f.Show()
                   Dim dtp = DirectCast(f.Controls(0).Controls("dtpDate"), DateTimePicker)
                   dtp.Value = day : f.LoadData(Nothing, Nothing)
                   read(f, before)
                   AddBill("DC1-" & t, 105D, 105D, 0D, 0D) : AddBill("DC2-" & t, 210D, 0D, 210D, 0D) : AddBill("DC3-" & t, 100D, 30D, 50D, 20D)
                   f.LoadData(Nothing, Nothing)
                   read(f, after)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(135D, after("CashSales") - before("CashSales"))
        Assert.Equal(260D, after("CardSales") - before("CardSales"))
        Assert.Equal(20D, after("CreditSales") - before("CreditSales"))
    End Sub

    <Fact>
    Public Sub DailyClosing_CollectionsAreTheCustomerPaymentsAsTheyStand()
        App.SignInAdmin()
        Dim name = "Coll " & Now.Ticks
        TestDb.Exec(App.DbName, "INSERT INTO customers (name, current_balance) VALUES (@p0, 100)", name)
        Dim cid = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name = @p0", name))
        Dim before(), after() As Decimal
        Dim read = Function(z As frmDailySummary)
                       z.LoadData(Nothing, Nothing)
                       Return {"TotalReceived", "CashCollections", "CardCollections", "CountReceived"}.Select(Function(n) CDec(Ui.GetField(z, n))).ToArray()
                   End Function
        Ui.Run(Sub()
                   Dim z As New frmDailySummary() : z.Show()
                   before = read(z)
                   Dim p As New frmCustomerPayment() : p.Show()
                   Dim g = Ui.Ctl(Of DataGridView)(p, "gridHistory")
                   Dim pay = Sub(amount As String, mode As String)
                                 Ui.Ctl(Of TextBox)(p, "txtAmount").Text = amount : Ui.Ctl(Of ComboBox)(p, "cmbMode").Text = mode
                                 Ui.Answers.Enqueue(DialogResult.Yes)
                                 p.SavePayment()
                             End Sub
                   Dim pick = Sub() g.CurrentCell = g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("ID").Value) = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(payment_id) FROM customer_payments WHERE cust_id = @p0", cid))).Cells("Amount")
                   p.ShowEntry_New() : p.LoadCustomerDetails(cid) : pay("30", "CASH")
                   pick() : Ui.CallPrivate(p, "EditPayment_Click", p, EventArgs.Empty) : pay("40", "CASH")
                   p.ShowEntry_New() : p.LoadCustomerDetails(cid) : pay("50", "CARD")
                   pick() : Ui.Answers.Enqueue(DialogResult.Yes) : Ui.CallPrivate(p, "DeletePayment_Click", p, EventArgs.Empty)
                   after = read(z)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal({40D, 40D, 0D, 1D}, after.Zip(before, Function(a, b) a - b).ToArray())
    End Sub

    <Fact>
    Public Sub VatReturn_OutputVatComesFromTheBillHeader()
        App.SignInAdmin()
        Dim inv = "VT-" & (Now.Ticks Mod 100000000)
        AddBill(inv, 105D, 105D, 0D, 0D)
        Dim rowVat As Decimal = -1
        Ui.Run(Sub()
                   Dim f As New frmVATReport()
                   f.Show()
                   DirectCast(Ui.GetField(f, "dtpFrom"), DateTimePicker).Value = Now.AddDays(-2)
                   DirectCast(Ui.GetField(f, "dtpTo"), DateTimePicker).Value = Now.AddDays(1)
                   Ui.CallPrivate(f, "LoadData", Nothing, Nothing)
                   Dim g = DirectCast(Ui.GetField(f, "gridSales"), DataGridView)
                   rowVat = CDec(g.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells("Invoice No").Value.ToString() = inv).Cells("VAT Amount").Value)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(5D, rowVat)
    End Sub
    <Fact>
    Public Sub Reports_PnLCreditCollectionF4_SalesHistoryPrint_ZReportLandsAsPdf()
        App.SignInAdmin()
        Dim inv = "RP-" & (Now.Ticks Mod 100000000)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name, current_balance) VALUES (@p0, 20)", inv)
        Dim cid = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(cust_id) FROM customers"))
        AddBill(inv, 100D, 30D, 50D, 20D)
        TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price) VALUES ('Report item', 5)")
        TestDb.Exec(App.DbName, "UPDATE sales_header SET cust_id = @p0 WHERE invoice_no = @p1", cid, inv)
        Dim pdfs = TestDb.Pdfs()
        Ui.Run(Sub()
                   Dim pl As New frmPnLReport() : pl.Show()
                   Ui.CallPrivate(pl, "btnGenerate_Click", pl, EventArgs.Empty)
                   Assert.True(Ui.Ctl(Of DataGridView)(pl, "gridPnL").Rows.Count > 0)
                   Dim cr As New frmCreditReport() : cr.Show()
                   cr.LoadData(inv)
                   Assert.Equal(1, Ui.Ctl(Of DataGridView)(cr, "gridCredit").Rows.Count)
                   Dim co As New frmCollectionReport() : co.Show()
                   co.LoadReport()
                   Dim d As New frmMainDashboard() : d.Show()
                   Ui.CallPrivate(d, "frmMainDashboard_KeyDown", d, New KeyEventArgs(Keys.F4))
                   Assert.NotNull(Application.OpenForms.OfType(Of frmDailyReport)().FirstOrDefault())
                   Ui.SetField(d, "IsLoggingOut", True)
                   Dim h As New frmPOSSalesHistory() : h.Show()
                   Ui.Ctl(Of TextBox)(h, "txtSearch").Text = inv
                   Ui.CallPrivate(h, "LoadData", Nothing, Nothing)
                   Dim g = Ui.Ctl(Of DataGridView)(h, "gridHistory")
                   g.CurrentCell = g.Rows(0).Cells("Invoice No")
                   Ui.CallPrivate(h, "PrintA4Receipt", h, EventArgs.Empty)
                   Dim z As New frmDailySummary() : z.Show()
                   z.LoadData(Nothing, Nothing)
                   z.PrintZReportHandler(Nothing, Nothing)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Bill sent to POS-80"))
        Assert.True(TestDb.Pdfs(pdfs + 1) >= pdfs + 2, "receipt and Z report as PDFs")
    End Sub
End Class
