Imports BelbeTor

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Points BelbeTor's settings at the test server and builds its database once.
Public Module App
    Public Const DbName As String = "inventory_db"
    Private built As Boolean

    Public Sub Init()
        Dim s = Global.BelbeTor.My.MySettings.Default
        s.db_server = "127.0.0.1" : s.db_port = TestDb.Port : s.db_user = "root" : s.db_pass = "" : s.db_name = DbName
        s.BackupFolder = TestDb.Folder("backups") : s.BillSaveFolder = TestDb.Folder("bills") : s.DefaultPrinter = "POS-80"
        If built Then Return
        Ui.Run(Sub() modDatabaseBuilder.CreateTables(TestDb.ConnString(DbName)))
        built = True
    End Sub

    ' The session as frmLogin's sign-in sets it for the default admin (behind the licence gate).
    Public Sub SignInAdmin()
        Init()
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
