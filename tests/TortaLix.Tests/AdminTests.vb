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
                   modDatabase.FactoryResetData(True)
                   Dim d As New frmMainDashboard()
                   d.Show()
                   active = Ui.Find(Of Label)(DirectCast(Ui.GetField(d, "pnlDashboardStats"), Panel), "lblActiveTables").Text
                   Ui.SetField(d, "IsLoggingOut", True)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Factory Reset Complete"))
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM sales_header")))
        Assert.Equal("0", active)
        Assert.Equal(0L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM pos_shifts WHERE status = 'OPEN'")))
        Assert.True(CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM products")) > 0)
        Assert.Equal("admin", TestDb.Scalar(App.DbName, "SELECT username FROM users WHERE user_id = 1"))
    End Sub

    ' A local SMTP server taking `count` messages; the task gives what it was sent.
    Public Shared Function Smtp(count As Integer, ByRef port As Integer) As Task(Of String)
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        port = DirectCast(l.LocalEndpoint, Net.IPEndPoint).Port
        Return Task.Run(Function()
                            Dim all As New Text.StringBuilder()
                            For i = 1 To count
                                Using c = l.AcceptTcpClient(), s = c.GetStream(), r As New IO.StreamReader(s), w As New IO.StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
                                    w.WriteLine("220 test")
                                    Dim inData = False
                                    Do
                                        Dim line = r.ReadLine()
                                        If line Is Nothing Then Exit Do
                                        If inData Then
                                            If line = "." Then inData = False : w.WriteLine("250 ok") Else all.AppendLine(line)
                                        ElseIf line.StartsWith("DATA") Then
                                            inData = True : w.WriteLine("354 go")
                                        ElseIf line.StartsWith("QUIT") Then
                                            w.WriteLine("221 bye") : Exit Do
                                        Else
                                            w.WriteLine("250 ok")
                                        End If
                                    Loop
                                End Using
                            Next
                            l.Stop()
                            Return all.ToString()
                        End Function)
    End Function

    <Fact>
    Public Sub Settings_SmtpTestAndBackupNow_DailySummaryEmailed()
        App.SignInAdmin()
        Dim port As Integer
        Dim mail = Smtp(2, port)
        Dim file = IO.Path.Combine(TestDb.Folder("backups"), $"now_{Now.Ticks}.sql")
        Ui.Run(Sub()
                   Dim s As New frmSettings() : s.Show()
                   Ctl(Of TextBox)(s, "txtSmtpHost").Text = "127.0.0.1" : Ctl(Of TextBox)(s, "txtSmtpPort").Text = port.ToString()
                   Ctl(Of TextBox)(s, "txtSmtpUser").Text = "pos@cafe.test" : Ctl(Of TextBox)(s, "txtOwnerEmails").Text = "owner@cafe.test"
                   Ctl(Of CheckBox)(s, "chkSmtpSSL").Checked = False
                   Ui.CallPrivate(s, "btnTestEmail_Click", s, EventArgs.Empty)
                   PickFile(file)
                   Ui.CallPrivate(s, "btnBackup_Click", s, EventArgs.Empty)
                   modSettings.OwnerEmails = "owner@cafe.test"
                   Dim d As New frmDailySummary() : d.Show()
                   Ui.CallPrivate(d, "SendEmailReportHandler", d, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("emailed successfully"))
        Assert.True(mail.Wait(10000))
        Assert.Contains("Subject: Test Email", mail.Result)
        Assert.Contains("Z-Report", mail.Result)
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
End Class
