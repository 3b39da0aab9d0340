Imports BelbeTor

' Starts BelbeTor behind its licence gate for a try by hand: the settings come from the program's
' user.config (or DB_PORT), admin signs in through frmLogin's own sign-in, and the dashboard runs.
Module TryMain
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Dim s = Global.BelbeTor.My.MySettings.Default
        If Environment.GetEnvironmentVariable("DB_PORT") IsNot Nothing Then s.db_server = "127.0.0.1" : s.db_port = Environment.GetEnvironmentVariable("DB_PORT")
        modDatabaseBuilder.CreateTables($"Server={s.db_server};Port={s.db_port};Database={s.db_name};Uid={s.db_user};Pwd={s.db_pass};")
        Dim login As New frmLogin()
        Ui.CallPrivate(login, "SetupLayout")
        DirectCast(Ui.GetField(login, "txtUser"), TextBox).Text = If(Environment.GetEnvironmentVariable("TRY_USER"), "admin")
        DirectCast(Ui.GetField(login, "txtPass"), TextBox).Text = If(Environment.GetEnvironmentVariable("TRY_PASS"), "admin123")
        Ui.CallPrivate(login, "btnSignIn_Click", login, EventArgs.Empty)
        Application.Run()
    End Sub
End Module
