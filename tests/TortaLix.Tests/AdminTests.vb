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
        IO.File.Delete(trial) ' a new trial for the tests after, which bill past 10 a day
        Assert.Equal($"License: Expired ({Math.Max(0, 10 - bills)} Bills Left)", status)
        Assert.Equal(bizBills, billsShown)
    End Sub

    ' TL03: a transactions-only reset empties the sales, the running orders and the shifts (the
    ' dashboard's Active Tables reads 0), and keeps products and users.
    <Fact>
    Public Sub FactoryReset_KeepMaster_WipesTortaLixTablesAndKeepsDefaults()
        App.SignInAdmin()
        TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no, cust_id, grand_total) VALUES (@p0, 1, 5)", "FR-" & (Now.Ticks Mod 100000000))
        TestDb.Exec(App.DbName, "INSERT INTO restaurant_kot_master (kot_no, table_id, service_mode) VALUES ('FR', 1, 'DINE-IN')")
        TestDb.Exec(App.DbName, "INSERT INTO pos_shifts (user_id, start_time, status) VALUES (1, NOW(), 'OPEN')")
        Dim active = ""
        Ui.Run(Sub()
                   modDatabase.RestoreDatabase(IO.Path.Combine(TestDb.Folder("backups"), "missing.sql"))
                   modDatabase.FactoryResetData(True)
                   Dim d As New frmMainDashboard()
                   d.Show()
                   active = Ui.Find(Of Label)(DirectCast(Ui.GetField(d, "pnlDashboardStats"), Panel), "lblActiveTables").Text
                   Ui.SetField(d, "IsLoggingOut", True)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("System Error during Restore"))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Factory Reset Complete"))
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM sales_header")))
        Assert.Equal("0", active)
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM pos_shifts WHERE status = 'OPEN'")))
        Assert.True(CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM products")) > 0)
        Assert.Equal("admin", TestDb.Scalar(App.DbName, "SELECT username FROM users WHERE user_id = 1"))
    End Sub

    <Fact>
    Public Sub Settings_SmtpTestAndBackupNow_DailySummaryEmailed()
        App.SignInAdmin()
        Dim file = IO.Path.Combine(TestDb.Folder("backups"), $"now_{Now.Ticks}.sql")
        Ui.Run(Sub()
                   Dim s As New frmSettings() : s.Show()
                   Ctl(Of TextBox)(s, "txtSmtpHost").Text = "127.0.0.1" : Ctl(Of TextBox)(s, "txtSmtpPort").Text = TestDb.SmtpPort
                   Ctl(Of TextBox)(s, "txtSmtpUser").Text = "pos@cafe.test" : Ctl(Of TextBox)(s, "txtOwnerEmails").Text = "owner@cafe.test"
                   Ctl(Of CheckBox)(s, "chkSmtpSSL").Checked = False
                   Ui.CallPrivate(s, "btnTestEmail_Click", s, EventArgs.Empty)
                   PickFile(file)
                   Ui.CallPrivate(s, "btnBackup_Click", s, EventArgs.Empty)
                   Ui.CallPrivate(s, "btnSave_Click", s, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        App.SignInAdmin() ' the next session reads the saved mail settings
        Ui.Run(Sub()
                   Dim d As New frmDailySummary() : d.Show()
                   Ui.CallPrivate(d, "SendEmailReportHandler", d, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("emailed successfully"))
        Dim sent = "<pos@cafe.test>" & vbLf & "To: owner@cafe.test" & vbLf & "Subject: " ' TortaLix's own mail, not BelbeTor's
        Assert.Contains(sent & "Test Email", TestDb.Mail(sent & "Test Email"))
        Assert.Contains(sent & "Z-Report", TestDb.Mail(sent & "Z-Report"))
        Assert.Contains("Host: 127.0.0.1", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub UsersActivityLogAndActivation_ThroughTheirScreens()
        App.SignInAdmin()
        Dim name = "tl" & Now.Ticks
        Dim refused = False, queryOpened = False, configOpened = False
        TestDb.Exec(App.DbName, "INSERT INTO products (item_name, sale_price) VALUES ('Act item', 5)")
        Ui.Run(Sub()
                   Dim u As New frmUserManagement() : u.Show()
                   u.ShowEntry_New()
                   Ctl(Of TextBox)(u, "txtUsername").Text = name : Ctl(Of TextBox)(u, "txtPassword").Text = "pw"
                   u.SaveUser(u, EventArgs.Empty)
                   Dim log As New frmActivityLog() : log.Show()
                   Ctl(Of TextBox)(log, "txtSearch").Text = name
                   log.LoadLogs(log, EventArgs.Empty)
                   Assert.True(Ctl(Of DataGridView)(log, "gridLog").Rows.Count > 0)
                   Ui.Handlers(GetType(frmQueryEditor)) = Sub(q)
                                                              queryOpened = True : q.DialogResult = DialogResult.Cancel
                                                          End Sub
                   Ui.Handlers(GetType(frmServerConfig)) = Sub(c)
                                                               configOpened = True : c.DialogResult = DialogResult.Cancel
                                                           End Sub
                   Ui.Handlers(GetType(frmActivation)) = Sub(a) a.BeginInvoke(New Action(Sub()
                                                                                             Ctl(Of TextBox)(a, "txtLicenseKey").Text = "AAAA-BBBB-CCCC-DDDD"
                                                                                             Ui.CallPrivate(a, "btnActivate_Click", a, EventArgs.Empty)
                                                                                             refused = Ui.Seen.Any(Function(b) b.Contains("Invalid or Expired"))
                                                                                             Ui.CallPrivate(a, "ConfigureDatabase_Click", a, EventArgs.Empty)
                                                                                             Ui.Find(Of Button)(a, "Query Editor").PerformClick()
                                                                                             Ui.CallPrivate(a, "frmActivation_KeyDown", a, New KeyEventArgs(Keys.Control Or Keys.Shift Or Keys.D))
                                                                                             a.DialogResult = DialogResult.Cancel
                                                                                         End Sub))
                   Dim d As New frmMainDashboard() : d.Show()
                   Ui.CallPrivate(d, "ProcessCmdKey", New Message(), Keys.Control Or Keys.Shift Or Keys.A)
                   Ui.SetField(d, "IsLoggingOut", True)
                   Ui.CloseAll()
               End Sub)
        Assert.True(refused)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Server Settings Saved"))
        Assert.True(queryOpened) : Assert.True(configOpened)
        Assert.Equal("127.0.0.1", Global.TortaLix.My.MySettings.Default.db_server)
        Assert.Equal(1L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM users WHERE username = @p0", name)))
    End Sub

    ' TL09: a cashier without the void right signs in and voids an expense from the dashboard's
    ' EXPENSE screen with the master PIN: a wrong PIN is refused, the right one lets the void through.
    <Fact>
    Public Sub Cashier_VoidsExpenseWithMasterPin()
        App.SignInAdmin()
        Dim name = "cashier" & (Now.Ticks Mod 100000000)
        Dim desc = "Pin exp " & Now.Ticks
        TestDb.Exec(App.DbName, "INSERT INTO users (username, password_hash, role, can_open_payments) VALUES (@p0, 'pw', 'Cashier', 1)", name)
        TestDb.Exec(App.DbName, "INSERT IGNORE INTO expense_categories (cat_name) VALUES ('Gas')")
        TestDb.Exec(App.DbName, "INSERT INTO expenses (exp_date, cat_id, amount, description, user_id) VALUES (NOW(), (SELECT cat_id FROM expense_categories WHERE cat_name = 'Gas'), 15, @p0, 1)", desc)
        Ui.Run(Sub()
                   Dim login As New frmLogin()
                   Ui.CallPrivate(login, "SetupLayout")
                   Ctl(Of TextBox)(login, "txtUser").Text = name : Ctl(Of TextBox)(login, "txtPass").Text = "pw"
                   Ui.CallPrivate(login, "btnSignIn_Click", login, EventArgs.Empty)
                   Dim d = Application.OpenForms.OfType(Of frmMainDashboard)().First()
                   Ui.Find(Of Button)(d, "SALES & BILLING").PerformClick()
                   Ui.Find(Of Button)(d, "EXPENSE").PerformClick()
                   Dim x = Application.OpenForms.OfType(Of frmExpenseEntry)().First()
                   Dim g = Ctl(Of DataGridView)(x, "gridHistory")
                   g.ClearSelection()
                   g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Description").Value) = desc).Selected = True
                   Ui.Handlers(GetType(frmAdminPIN)) = Sub(p) p.BeginInvoke(New Action(Sub()
                                                                                         For Each k In "99991234"
                                                                                             Ui.AllControls(p).OfType(Of Button)().First(Function(b) b.Text = k).PerformClick()
                                                                                         Next
                                                                                     End Sub))
                   Ui.DefaultAnswer = DialogResult.Yes
                   Ui.Find(Of Button)(x, "VOID").PerformClick()
                   Ui.SetField(d, "IsLoggingOut", True)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("ACCESS DENIED"))
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM expenses WHERE description = @p0", desc)))
        Assert.Equal(1L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM activity_logs WHERE action_type = 'PIN_OVERRIDE' AND description LIKE @p0", $"%Void Expense (User: {name})%")))
    End Sub
End Class
