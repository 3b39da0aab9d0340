Imports BelbeTor

Public Class AdminTests

    <Fact>
    Public Sub Admin_BackupUsersLogAndQuery_ThroughTheirScreens()
        App.SignInAdmin()
        Dim tag = DateTime.Now.Ticks.ToString()
        Dim file = IO.Path.Combine(TestDb.Folder("backups"), $"now_{tag}.sql")
        Ui.Run(Sub()
                   Dim s As New frmSettings() : s.Show()
                   PickFile(file)
                   Ui.CallPrivate(s, "btnBackup_Click", s, EventArgs.Empty)
                   Dim u As New frmUserManagement() : u.Show()
                   u.ShowEntry_New()
                   Ctl(Of TextBox)(u, "txtUsername").Text = "u" & tag : Ctl(Of TextBox)(u, "txtPassword").Text = "pw"
                   u.SaveUser(u, EventArgs.Empty)
                   Dim log As New frmActivityLog() : log.Show()
                   Ctl(Of TextBox)(log, "txtSearch").Text = "Manual Backup"
                   log.LoadLogs(log, EventArgs.Empty)
                   Assert.True(Ctl(Of DataGridView)(log, "gridLog").Rows.Count > 0)
                   Dim q As New frmQueryEditor() : q.Show()
                   Ctl(Of TextBox)(q, "txtQuery").Text = "SELECT username FROM users"
                   Ui.CallPrivate(q, "ExecuteQuery", q, EventArgs.Empty)
                   Assert.StartsWith("Success!", Ctl(Of Label)(q, "lblStatus").Text)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("User Saved Successfully"))
        Assert.Contains("Host: 127.0.0.1", IO.File.ReadAllText(file))
    End Sub

    ' The owner e-mails saved in Settings are what the program loads at sign-in; the Z report goes there.
    <Fact>
    Public Sub Settings_SmtpTest_AndDailyClosingEmailedToTheSavedOwners()
        App.SignInAdmin()
        Ui.Run(Sub()
                   Dim s As New frmSettings() : s.Show()
                   Ctl(Of TextBox)(s, "txtSmtpHost").Text = "127.0.0.1" : Ctl(Of TextBox)(s, "txtSmtpPort").Text = TestDb.SmtpPort
                   Ctl(Of TextBox)(s, "txtSmtpUser").Text = "pos@shop.test" : Ctl(Of TextBox)(s, "txtOwnerEmails").Text = "owner@shop.test"
                   Ctl(Of CheckBox)(s, "chkSmtpSSL").Checked = False
                   Ui.CallPrivate(s, "btnTestEmail_Click", s, EventArgs.Empty)
                   Ui.CallPrivate(s, "btnSave_Click", s, EventArgs.Empty)
                   modSettings.LoadGlobalCompanySettings()
                   Dim d As New frmDailySummary() : d.Show()
                   Ui.CallPrivate(d, "SendEmailReportHandler", d, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Test email sent successfully"))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Z-Report Summary emailed successfully"))
        ' aiosmtpd logs each message's headers; BelbeTor's come from pos@shop.test to owner@shop.test.
        Dim sent = TestDb.Mail("Subject: Z-Report").Split({"MESSAGE FOLLOWS"}, StringSplitOptions.None).
            Where(Function(m) m.Contains("<pos@shop.test>") AndAlso m.Contains("To: owner@shop.test"))
        Assert.Contains(sent, Function(m) m.Contains("Subject: Test Email"))
        Assert.Contains(sent, Function(m) m.Contains("Subject: Z-Report"))
    End Sub

    <Fact>
    Public Sub StaffGrantedReports_GetsThem_AndAdminSeesTheVanGroup()
        App.SignInAdmin()
        Dim name = "rep" & DateTime.Now.Ticks
        Ui.Run(Sub()
                   Dim u As New frmUserManagement() : u.Show()
                   u.ShowEntry_New()
                   Ctl(Of TextBox)(u, "txtUsername").Text = name : Ctl(Of TextBox)(u, "txtPassword").Text = "pw"
                   Ctl(Of CheckBox)(u, "chkReports").Checked = True
                   u.SaveUser(u, EventArgs.Empty)
                   Dim d As New frmMainDashboard() : d.Show()
                   Ui.CallPrivate(Ui.Find(Of Button)(d, "VANS / ROUTES"), "OnClick", EventArgs.Empty)
                   Assert.NotNull(Application.OpenForms.OfType(Of frmVanManagement)().FirstOrDefault())
                   Dim login As New frmLogin()
                   Ui.CallPrivate(login, "SetupLayout")
                   Ctl(Of TextBox)(login, "txtUser").Text = name : Ctl(Of TextBox)(login, "txtPass").Text = "pw"
                   Ui.CallPrivate(login, "btnSignIn_Click", login, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(name, modSettings.CurrentUserName)
        Assert.True(modSettings.CanViewReports)
        App.SignInAdmin()
    End Sub

    ' Test, then Save on a new database name: Save stores the settings and builds that database.
    <Fact>
    Public Sub ServerConfig_SaveOnANewDatabase_BuildsItsTables()
        App.Init()
        Dim db = "bt_new_" & DateTime.Now.Ticks
        Try
            Ui.Run(Sub()
                       Dim f As New frmServerConfig() : f.Show()
                       Ctl(Of TextBox)(f, "txtServer").Text = "127.0.0.1" : Ctl(Of TextBox)(f, "txtPort").Text = TestDb.Port
                       Ctl(Of TextBox)(f, "txtUser").Text = "root" : Ctl(Of TextBox)(f, "txtPass").Text = ""
                       Ctl(Of TextBox)(f, "txtDatabase").Text = db
                       Ctl(Of Button)(f, "btnTest").PerformClick()
                       modDatabase.RestoreDatabase(IO.Path.Combine(TestDb.Folder("backups"), "missing.sql"))
                       Ui.Answers.Enqueue(DialogResult.Yes) ' a new installation: create the tables
                       ' Save ends in Application.Restart, which xunit's own AppDomain refuses (no entry
                       ' assembly): Save shows that error instead of closing every form.
                       Ctl(Of Button)(f, "btnSave").PerformClick()
                       Ui.CloseAll()
                   End Sub)
            Assert.Contains(Ui.Seen, Function(b) b.Contains("System Error during Restore"))
            Assert.Contains(Ui.Seen, Function(b) b.Contains("Setup Complete"))
            Assert.Equal(db, Global.BelbeTor.My.MySettings.Default.db_name)
            Assert.Equal(2L, CLng(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = @p0 AND table_name IN ('products', 'sales_header')", db)))
        Finally
            App.Init() : Global.BelbeTor.My.MySettings.Default.Save()
            TestDb.Exec(App.DbName, $"DROP DATABASE IF EXISTS `{db}`")
        End Try
    End Sub

    <Fact>
    Public Sub Settings_OpenedFromTheDashboard_ShowsItsTop()
        App.SignInAdmin()
        Dim scrolled As Point
        Ui.Run(Sub()
                   Dim d As New frmMainDashboard() : d.Show()
                   d.OpenSettings(d, EventArgs.Empty)
                   Dim s = Application.OpenForms.OfType(Of frmSettings)().First()
                   For i = 1 To 20 : Application.DoEvents() : Threading.Thread.Sleep(20) : Next
                   scrolled = s.AutoScrollPosition
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(Point.Empty, scrolled)
    End Sub
End Class
