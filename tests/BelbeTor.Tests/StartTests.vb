Imports BelbeTor

Public Class StartTests

    <Fact>
    Public Sub CreateTables_OnNewServer_CreatesDatabaseAndTables()
        Dim name = "bt_new_" & DateTime.Now.Ticks
        Ui.Run(Sub() modDatabaseBuilder.CreateTables(TestDb.ConnString(name)))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Database Structure Created"))
        Dim tables = CInt(TestDb.Scalar("information_schema", "SELECT COUNT(*) FROM tables WHERE table_schema=@p0", name))
        Assert.True(tables > 20, $"{tables} tables")
        Assert.Equal("admin", TestDb.Scalar(name, "SELECT username FROM users WHERE role='ADMIN' LIMIT 1"))
        TestDb.Exec("information_schema", $"DROP DATABASE `{name}`")
    End Sub

    <Fact>
    Public Sub LicenceCheck_RefusesMissingMalformedAndForgedKeys()
        App.Init()
        TestDb.Exec(App.DbName, "DELETE FROM device_activations")
        TestDb.Exec(App.DbName, "UPDATE company_info SET license_key = NULL")
        Dim activated As Boolean = True
        Ui.Run(Sub() activated = modLicense.IsAppActivated())
        Assert.False(activated)
        Dim id = modLicense.GetMachineID()
        Assert.False(modLicense.ValidateKey(id, "not-a-key"))
        Assert.False(modLicense.ValidateKey(id, "20991231-0000-0000-0000-0000"))
        TestDb.Exec(App.DbName, "INSERT INTO device_activations (machine_id, license_key) VALUES (@p0, @p1)", id, "20991231-ABCD-ABCD-ABCD-ABCD")
        activated = True
        Ui.Run(Sub() activated = modLicense.IsAppActivated())
        Assert.False(activated)
        TestDb.Exec(App.DbName, "DELETE FROM device_activations")
    End Sub

    <Fact>
    Public Sub SignIn_DefaultAdmin_SetsSessionAndEveryPermission()
        App.SignInAdmin()
        Assert.Equal("admin", modSettings.CurrentUserName)
        Assert.Equal("ADMIN", modSettings.CurrentUserRole.ToUpper())
        Assert.True(modSettings.CanViewReports AndAlso modSettings.CanEditItems AndAlso modSettings.CanDeleteTransactions AndAlso
                    modSettings.CanAccessSettings AndAlso modSettings.CanOpenSales AndAlso
                    modSettings.CanEditPrice AndAlso modSettings.CanEditPurchases)
        Assert.True(CInt(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM activity_logs WHERE action_type='LOGIN'")) > 0)
    End Sub

    <Fact>
    Public Sub Activation_FromTheLogin_ShowsTheMachineId_RefusesAnInvalidKey_DbSetupAndCtrlShiftDOpenServerConfig()
        App.Init()
        TestDb.Exec(App.DbName, "DELETE FROM device_activations")
        TestDb.Exec(App.DbName, "UPDATE company_info SET license_key = NULL")
        Dim shownId As String = Nothing, configs = 0
        Ui.Run(Sub()
                   Ui.Handlers(GetType(frmServerConfig)) = Sub(c)
                                                               configs += 1 : c.DialogResult = DialogResult.Cancel
                                                           End Sub
                   ' The boxes the activation screen opens are answered outside this handler (after it returns).
                   Ui.Handlers(GetType(frmActivation)) = Sub(a) a.BeginInvoke(New Action(Sub()
                                                                                            shownId = Ctl(Of TextBox)(a, "txtMachineID").Text
                                                                                            Ctl(Of TextBox)(a, "txtLicenseKey").Text = "20991231-ABCD-ABCD-ABCD-ABCD"
                                                                                            Ui.Find(Of Button)(a, "ACTIVATE NOW").PerformClick()
                                                                                            Ui.Find(Of Button)(a, "DB Setup").PerformClick()
                                                                                            Ui.CallPrivate(a, "frmActivation_KeyDown", a, New KeyEventArgs(Keys.Control Or Keys.Shift Or Keys.D))
                                                                                            Ui.Find(Of Button)(a, "CLOSE").PerformClick()
                                                                                        End Sub))
                   Dim login As New frmLogin() : login.Show()
                   Ui.CloseAll()
               End Sub)
        Assert.Equal(modLicense.GetMachineID(), shownId)
        Assert.False(String.IsNullOrEmpty(shownId))
        Assert.Contains(Ui.Seen, Function(b) b.Contains("Invalid or Expired Activation Key"))
        Assert.Equal(2, configs)
        Assert.Equal(0L, Convert.ToInt64(TestDb.Scalar(App.DbName, "SELECT COUNT(*) FROM device_activations")))
    End Sub
End Class
