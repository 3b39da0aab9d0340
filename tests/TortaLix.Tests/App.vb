Imports TortaLix

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Points TortaLix's settings at the test server and builds its database once.
Public Module App
    Public Const DbName As String = "TortaLix"
    Private built As Boolean

    Public Sub Init()
        Dim s = Global.TortaLix.My.MySettings.Default
        s.db_server = "127.0.0.1" : s.db_port = TestDb.Port : s.db_user = "root" : s.db_pass = "" : s.db_name = DbName
        s.BackupFolder = TestDb.Folder("backups") : s.BillSaveFolder = TestDb.Folder("bills") : s.DefaultPrinter = "POS-80"
        If built Then Return
        Ui.Run(Sub() modDatabaseBuilder.CreateTables(TestDb.ConnString(DbName)))
        ' A shop with a product: the dashboard that SignInAdmin opens skips the first-time wizard, whose
        ' settings, product and POS dialogs would otherwise run inside whichever test signs in first.
        TestDb.Exec(DbName, "INSERT INTO products (item_name, sale_price) VALUES ('Kit item', 5)")
        built = True
    End Sub

    ' The session as TortaLix's frmLogin sign-in sets it for the default admin.
    Public Sub SignInAdmin()
        Init()
        ' The POS numbers a bill by the second (INV-yyMMddHHmmss): a test starts once the second of an
        ' earlier test's bill has passed, or its own bill would be refused as a duplicate.
        Do While CInt(TestDb.Scalar(DbName, "SELECT COUNT(*) FROM sales_header WHERE invoice_no = @p0", "INV-" & Now.ToString("yyMMddHHmmss"))) > 0
            Threading.Thread.Sleep(100)
        Loop
        Ui.Run(Sub()
                   Dim login As New frmLogin()
                   Ui.CallPrivate(login, "SetupLayout")
                   DirectCast(Ui.GetField(login, "txtUser"), TextBox).Text = "admin"
                   DirectCast(Ui.GetField(login, "txtPass"), TextBox).Text = "admin123"
                   Ui.CallPrivate(login, "btnSignIn_Click", login, EventArgs.Empty)
                   Ui.CloseAll()
               End Sub)
    End Sub
End Module
