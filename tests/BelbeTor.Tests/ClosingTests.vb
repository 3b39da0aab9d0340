Imports BelbeTor

' The daily closing (Z report) screen: its figures for today, read after its own LoadData.
Public Class ClosingTests

    Private Shared Function Figures(f As frmDailySummary, ParamArray names() As String) As Decimal()
        f.LoadData(Nothing, Nothing)
        Return names.Select(Function(n) CDec(Ui.GetField(f, n))).ToArray()
    End Function

    ' A bill as the POS leaves it: header and line; a credit bill also debits the customer's ledger.
    Private Shared Sub AddBill(inv As String, cust As Integer, pay As String, amount As Decimal)
        TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no,invoice_date,cust_id,user_id,payment_type,grand_total,is_return) VALUES (@p0,NOW(),@p1,1,@p2,@p3,0)", inv, cust, pay, amount)
        TestDb.Exec(App.DbName, "INSERT INTO sales_details (invoice_id,prod_id,unit_name,qty,rate,vat_amt,total_amt) VALUES ((SELECT invoice_id FROM sales_header WHERE invoice_no=@p0),(SELECT MAX(prod_id) FROM products),'PCS',1,@p1,0,@p1)", inv, amount)
        If pay = "CREDIT" Then TestDb.Exec(App.DbName, "INSERT INTO customer_ledger (cust_id,txn_date,txn_type,reference_no,description,debit,credit,balance) VALUES (@p0,NOW(),'Invoice',@p1,'Sale Transaction',@p2,0,@p2)", cust, inv, amount)
    End Sub

    <Fact>
    Public Sub DailyClosing_EachReturnComesOffOnce_CashOnlyWhenPaidInCash()
        App.SignInAdmin()
        Dim t = DateTime.Now.Ticks.ToString().Substring(8)
        TestDb.Exec(App.DbName, "INSERT INTO customers (name,current_balance) VALUES (@p0,20)", "Z " & t)
        Dim cid = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0", "Z " & t))
        TestDb.Exec(App.DbName, "INSERT INTO products (item_code,item_name,sale_price,stock_qty,is_active) VALUES (@p0,'Z item',10,5,1)", "Z" & t)
        Dim before(), after() As Decimal
        Ui.Run(Sub()
                   Dim z As New frmDailySummary() : z.Show()
                   before = Figures(z, "CashSales", "CashInHand", "TotalReturn")
                   AddBill("ZA" & t, cid, "CASH", 100D) : AddBill("ZB" & t, cid, "CREDIT", 20D) : AddBill("ZC" & t, cid, "CASH", 200D)
                   For Each inv In {"ZA" & t, "ZB" & t}
                       Dim r As New frmSalesReturn() : r.Show()
                       Ctl(Of TextBox)(r, "txtInvoiceNo").Text = inv
                       Ui.CallPrivate(r, "LoadInvoice")
                       Ui.Answers.Enqueue(DialogResult.Yes)
                       Ui.CallPrivate(r, "ProcessReturn", r, EventArgs.Empty)
                   Next
                   after = Figures(z, "CashSales", "CashInHand", "TotalReturn")
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(120D, after(2) - before(2))
        Assert.Equal(300D, after(0) - before(0))
        Assert.Equal(200D, after(1) - before(1))
    End Sub

    <Fact>
    Public Sub DailyClosing_CollectionsAreTheCustomerPaymentsAsTheyStand()
        App.SignInAdmin()
        Dim name = "Coll " & DateTime.Now.Ticks
        TestDb.Exec(App.DbName, "INSERT INTO customers (name,current_balance) VALUES (@p0,100)", name)
        Dim cid = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0", name))
        TestDb.Exec(App.DbName, "INSERT INTO customers (name,current_balance) VALUES (@p0,0)", "To " & name)
        Dim other = CInt(TestDb.Scalar(App.DbName, "SELECT cust_id FROM customers WHERE name=@p0", "To " & name))
        Dim before(), after() As Decimal
        Ui.Run(Sub()
                   Dim z As New frmDailySummary() : z.Show()
                   before = Figures(z, "TotalReceived", "CashCollections", "CardCollections", "CountReceived")
                   Dim p As New frmCustomerPayment() : p.Show()
                   Dim g = Ctl(Of DataGridView)(p, "gridHistory")
                   Dim pay = Sub(amount As String, mode As String)
                                 Ctl(Of TextBox)(p, "txtAmount").Text = amount : Ctl(Of ComboBox)(p, "cmbMode").Text = mode
                                 Ui.Answers.Enqueue(DialogResult.Yes)
                                 p.SavePayment()
                             End Sub
                   Dim pick = Sub() g.CurrentCell = g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("ID").Value) = CInt(TestDb.Scalar(App.DbName, "SELECT MAX(payment_id) FROM customer_payments WHERE cust_id=@p0", cid))).Cells("Amount")
                   p.ShowEntry_New() : p.LoadCustomerDetails(cid) : pay("30", "CASH")
                   ' The edit moves the payment to another customer as well.
                   pick() : Ui.CallPrivate(p, "EditPayment_Click", p, EventArgs.Empty) : p.LoadCustomerDetails(other) : pay("40", "CASH")
                   p.ShowEntry_New() : p.LoadCustomerDetails(cid) : pay("50", "CARD")
                   pick() : Ui.Answers.Enqueue(DialogResult.Yes) : Ui.CallPrivate(p, "DeletePayment_Click", p, EventArgs.Empty)
                   after = Figures(z, "TotalReceived", "CashCollections", "CardCollections", "CountReceived")
                   Ui.CloseAll()
               End Sub)
        Assert.Equal({40D, 40D, 0D, 1D}, after.Zip(before, Function(a, b) a - b).ToArray())
        Assert.Equal("100.00|-40.00", TestDb.Scalar(App.DbName, "SELECT CONCAT((SELECT current_balance FROM customers WHERE cust_id=@p0),'|',(SELECT current_balance FROM customers WHERE cust_id=@p1))", cid, other))
        Assert.Equal(1L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM customer_payments WHERE cust_id=@p0", other)))
    End Sub
End Class
