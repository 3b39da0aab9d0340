Imports TortaLix

Public Class AdminTests

    <Fact>
    Public Sub Dashboard_ExpiredTrial_ShowsBillsLeftAndHomeFigures()
        App.SignInAdmin()
        Dim trial = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TortaLix", "trial.dat")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(trial))
        IO.File.WriteAllText(trial, Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Now.AddDays(-10).ToString("yyyyMMdd"))))
        TestDb.Exec(App.DbName, "DELETE FROM device_activations")
        TestDb.Exec(App.DbName, "UPDATE company_info SET company_name = 'Torta Test Cafe'")
        TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price) VALUES ('Dash item', 5)")
        TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no, invoice_date, cust_id, grand_total) VALUES (@p0, NOW(), 1, 21)", "AD-" & (Now.Ticks Mod 100000000))
        Dim bills = CInt(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM sales_header WHERE DATE(invoice_date) = CURDATE() AND is_return = 0"))
        Dim bizBills = TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM sales_header WHERE DATE(IF(HOUR(invoice_date) < 5, DATE_SUB(invoice_date, INTERVAL 1 DAY), invoice_date)) = @p0 AND is_return = 0", Now.AddHours(-5).ToString("yyyy-MM-dd")).ToString()
        Dim status = "", billsShown = ""
        Ui.Run(Sub()
                   Dim d As New frmMainDashboard()
                   d.Show()
                   status = DirectCast(Ui.GetField(d, "lblLicenseStatus"), Label).Text
                   billsShown = Ui.Find(Of Label)(DirectCast(Ui.GetField(d, "pnlDashboardStats"), Panel), "lblTodayBills").Text
                   Ui.SetField(d, "IsLoggingOut", True)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal($"License: Expired ({Math.Max(0, 10 - bills)} Bills Left)", status)
        Assert.Equal(bizBills, billsShown)
    End Sub

    <Fact>
    Public Sub FactoryReset_KeepMaster_WipesTortaLixTablesAndKeepsDefaults()
        App.SignInAdmin()
        TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no, cust_id, grand_total) VALUES (@p0, 1, 5)", "FR-" & (Now.Ticks Mod 100000000))
        Ui.Run(Sub()
                   modDatabase.FactoryResetData(True)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Factory Reset Complete"))
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM sales_header")))
        Assert.Equal("admin", TestDb.Scalar(App.DbName, "SELECT username FROM users WHERE user_id = 1"))
    End Sub
End Class
