Imports TortaLix

Public Class StartTests

    <Fact>
    Public Sub Login_OnNewServer_BuildsDatabaseAndSignsInAdmin()
        App.Init()
        Dim name = "tl_new_" & DateTime.Now.Ticks
        Global.TortaLix.My.MySettings.Default.db_name = name
        Dim login As frmLogin = Nothing
        Try
            Ui.Run(Sub()
                       login = New frmLogin()
                       login.Show() ' its Load starts CreateTables in a Task.Run
                   End Sub)
            ' The builder seeds company_info last and then shows its message box (answered by Ui).
            Dim deadline = DateTime.Now.AddSeconds(90)
            Do Until CInt(TestDb.Scalar("information_schema", "SELECT COUNT(*) FROM tables WHERE table_schema=@p0 AND table_name='company_info'", name)) = 1 AndAlso
                     CInt(TestDb.Scalar(name, "SELECT COUNT(*) FROM company_info")) > 0 AndAlso Ui.Seen.ToArray().Any(Function(b) b.Contains("Database Structure Created"))
                Assert.True(DateTime.Now < deadline, "CreateTables did not finish; boxes: " & String.Join(" / ", Ui.Seen.ToArray()))
                Threading.Thread.Sleep(200)
            Loop
            Assert.True(CInt(TestDb.Scalar("information_schema", "SELECT COUNT(*) FROM tables WHERE table_schema=@p0", name)) > 20)

            ' The first-time wizard's settings and product steps each take the screen's working area.
            Dim steps As New List(Of String)
            Ui.Run(Sub()
                       For Each t In {GetType(frmSettings), GetType(frmProductEntry)}
                           Ui.Handlers(t) = Sub(f)
                                                steps.Add(f.GetType().Name & " " & (f.Bounds = Screen.PrimaryScreen.WorkingArea))
                                                f.DialogResult = DialogResult.Cancel
                                            End Sub
                       Next
                       DirectCast(Ui.GetField(login, "txtUser"), TextBox).Text = "admin"
                       DirectCast(Ui.GetField(login, "txtPass"), TextBox).Text = "admin123"
                       Ui.CallPrivate(login, "btnSignIn_Click", login, EventArgs.Empty)
                       Assert.Contains(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is frmMainDashboard)
                       Ui.CloseAll()
                   End Sub)
            Assert.Equal({"frmSettings True", "frmProductEntry True"}, steps)
            Assert.Equal("admin", modSettings.CurrentUserName)
            Assert.Equal("ADMIN", modSettings.CurrentUserRole.ToUpper())
            Assert.True(CanViewReports AndAlso CanEditItems AndAlso CanDeleteTransactions AndAlso CanAccessSettings AndAlso CanGiveDiscount AndAlso
                        CanOpenSales AndAlso CanOpenPurchases AndAlso CanOpenPayments AndAlso CanOpenInventory AndAlso CanOpenAccounts AndAlso
                        CanEditPrice AndAlso CanEditSales AndAlso CanEditPurchases)
            Assert.True(CInt(TestDb.Scalar(name, "SELECT COUNT(*) FROM activity_logs WHERE action_type='LOGIN'")) > 0)
        Finally
            App.Init()
            TestDb.Exec("information_schema", $"DROP DATABASE IF EXISTS `{name}`")
        End Try
    End Sub

    ' Activated / trial days left / trial over but under 10 bills today / refused. The trial starts at the
    ' date in LocalApplicationData\TortaLix\trial.dat; the bills are today's sales_header rows.
    <Fact>
    Public Sub TransactionLimit_FollowsTrialAndDailyBills()
        App.Init()
        Dim name = "tl_lic_" & DateTime.Now.Ticks
        TestDb.Exec("information_schema", $"CREATE DATABASE `{name}`")
        For Each t In {"company_info", "device_activations", "sales_header"}
            TestDb.Exec(name, $"CREATE TABLE `{t}` LIKE `{App.DbName}`.`{t}`")
        Next
        Global.TortaLix.My.MySettings.Default.db_name = name
        Dim trialFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TortaLix", "trial.dat")
        Dim startTrial = Sub(d As Date)
                             IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(trialFile))
                             IO.File.WriteAllText(trialFile, Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(d.ToString("yyyyMMdd"))))
                         End Sub
        Dim allowed = Function()
                          Dim r As Boolean
                          Ui.Run(Sub() r = modLicense.CheckTransactionLimitAllowed())
                          Return r
                      End Function
        Try
            ' No real key can be made here: a forged one for this machine does not activate.
            TestDb.Exec(name, "INSERT INTO device_activations (machine_id, license_key) VALUES (@p0, @p1)", modLicense.GetMachineID(), "20991231-ABCD-ABCD-ABCD-ABCD")
            Dim activated = True
            Ui.Run(Sub() activated = modLicense.IsAppActivated())
            Assert.False(activated)

            For i = 1 To 10
                TestDb.Exec(name, "INSERT INTO sales_header (invoice_no, invoice_date) VALUES (@p0, NOW())", "T" & i)
            Next
            startTrial(Date.Today.AddDays(-3))
            Assert.Equal(4, modLicense.GetTrialDaysRemaining())
            Assert.True(allowed(), "trial days left")

            startTrial(Date.Today.AddDays(-8))
            Assert.False(allowed(), "trial over, 10 bills today")
            TestDb.Exec(name, "UPDATE sales_header SET is_return = 1 WHERE invoice_no = 'T10'")
            Assert.True(allowed(), "trial over, 9 bills today")
        Finally
            IO.File.Delete(trialFile) ' the next check starts a new trial today
            App.Init()
            TestDb.Exec("information_schema", $"DROP DATABASE IF EXISTS `{name}`")
        End Try
    End Sub

    ' TL02: once the trial is over and today has 10 bills, the POS's SETTLE shows the upgrade popup
    ' and saves no bill.
    <Fact>
    Public Sub TrialOver_TenBillsToday_SettleShowsUpgradePopup()
        App.SignInAdmin()
        modSettings.GlobalEnableShift = False
        Dim trialFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TortaLix", "trial.dat")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(trialFile))
        IO.File.WriteAllText(trialFile, Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Date.Today.AddDays(-8).ToString("yyyyMMdd"))))
        TestDb.Exec(App.DbName, "DELETE FROM device_activations")
        Dim today = "SELECT COUNT(*) FROM sales_header WHERE DATE(invoice_date) = CURDATE() AND is_return = 0"
        For i = CInt(TestDb.Scalar(App.DbName, today)) + 1 To 10
            TestDb.Exec(App.DbName, "INSERT INTO sales_header (invoice_no, invoice_date, cust_id) VALUES (@p0, NOW(), 1)", $"TL{Now.Ticks Mod 100000000}-{i}")
        Next
        Dim before = CLng(TestDb.Scalar(App.DbName, today))
        Dim popup = ""
        Try
            Ui.Run(Sub()
                       Dim f As New frmPOS()
                       f.Show()
                       Ui.Handlers(GetType(frmVariantPopup)) = Sub(v) Ui.Find(Of Button)(v, "AED").PerformClick()
                       Ctl(Of FlowLayoutPanel)(f, "rightFP2").Controls.OfType(Of Button)().First().PerformClick()
                       Ui.Handlers(GetType(frmPurchasePopup)) = Sub(p)
                                                                    popup = p.Text
                                                                    p.DialogResult = DialogResult.Cancel
                                                                End Sub
                       Ctl(Of Button)(f, "btnQuickSettle").PerformClick()
                       Ui.CloseAll()
                   End Sub)
        Finally
            IO.File.Delete(trialFile) ' the next check starts a new trial today
        End Try
        Assert.Equal("Upgrade License Plans", popup)
        Assert.Equal(before, CLng(TestDb.Scalar(App.DbName, today)))
    End Sub
End Class
