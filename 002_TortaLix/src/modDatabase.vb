Imports MySql.Data.MySqlClient
Imports System.Net
Imports System.Diagnostics
Imports System.IO

Module modDatabase
    ''' <summary>
    ''' Shared connection used by ConnectDB, DisconnectDB, FactoryResetData, EnsureDefaultData,
    ''' ExecuteTxnSQL, GetDataTable, ExecuteNonQuery and the post-restore row counts. LogActivity
    ''' and CleanupOldLogs open their own connections, so their rows are never part of a transaction
    ''' on this one.
    ''' </summary>
    Public dbConn As New MySqlConnection
    Public dbCmd As New MySqlCommand
    Public dbReader As MySqlDataReader

    Public strServer As String = ""
    Public strUser As String = ""
    Public strPass As String = ""
    Public strDatabase As String = ""

#Region "Core Database Functions"

    ''' <summary>
    ''' Returns True at once if dbConn is already open, without rereading settings, so changed
    ''' settings take effect only after DisconnectDB. Otherwise it builds a connection string from
    ''' the settings, filling blanks with defaults. Failures are shown in a message box and returned
    ''' as False, never thrown, so callers must check the result before using dbConn.
    ''' </summary>
    Public Function ConnectDB() As Boolean
        Try
            ' Recreates the shared object only when it has been set to Nothing; otherwise the same
            ' MySqlConnection is closed and reopened across calls.
            If dbConn Is Nothing Then dbConn = New MySqlConnection
            If dbConn.State = ConnectionState.Open Then Return True

            Dim srv As String = My.MySettings.Default.db_server
            Dim db As String = My.MySettings.Default.db_name
            Dim usr As String = My.MySettings.Default.db_user
            Dim pwd As String = My.MySettings.Default.db_pass
            Dim prt As String = My.MySettings.Default.db_port

            ' Each blank setting except the password falls back on its own. For example, with
            ' only db_server blank, the connection goes to localhost with the stored port, name,
            ' user and password.
            ' LogActivity and CleanupOldLogs read the raw settings without these fallbacks.
            If String.IsNullOrEmpty(srv) Then srv = "localhost"
            If String.IsNullOrEmpty(db) Then db = "TortaLix"
            If String.IsNullOrEmpty(usr) Then usr = "root"
            If String.IsNullOrEmpty(prt) Then prt = "3311"

            ' Charset=utf8 is set only on this shared connection, not on the separate logging
            ' connections.
            Dim strConn As String = $"Server={srv};Port={prt};Database={db};Uid={usr};Pwd={pwd};Charset=utf8;"

            dbConn.ConnectionString = strConn
            dbConn.Open()
            Return True

        Catch ex As MySqlException
            ' Server and login failures arrive as MySqlException. Other errors, such as a
            ' malformed connection string, fall through to the general handler below.
            MsgBox("Database Connection Failed!" & vbCrLf & "Check Server Config." & vbCrLf & vbCrLf & "Error: " & ex.Message, MsgBoxStyle.Critical, "Connection Error")
            Return False
        Catch ex As Exception
            MsgBox("System Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes only an open connection. GetDataTable, ExecuteNonQuery and FactoryResetData call this
    ''' in Finally, so each use of them ends with dbConn closed, and the next ConnectDB reopens it.
    ''' </summary>
    Public Sub DisconnectDB()
        If dbConn.State = ConnectionState.Open Then dbConn.Close()
    End Sub

#End Region

#Region "Activity Logging & Cleanup"

    ''' <summary>
    ''' Each call opens and disposes its own connection and inserts one row: the local clock time
    ''' from Now, CurrentUserID, the action, the description and the machine's host name. Every
    ''' exception is swallowed, so a logging failure never interrupts the caller and leaves no
    ''' trace.
    ''' </summary>
    Public Sub LogActivity(ByVal action As String, ByVal description As String)
        Try
            Dim connStr As String = $"Server={My.MySettings.Default.db_server};Port={My.MySettings.Default.db_port};Database={My.MySettings.Default.db_name};Uid={My.MySettings.Default.db_user};Pwd={My.MySettings.Default.db_pass};"
            Using conn As New MySqlConnection(connStr)
                conn.Open()
                Dim sql As String = "INSERT INTO activity_logs (log_date, user_id, action_type, description, ip_address) VALUES (@d, @u, @a, @desc, @ip)"
                Using cmd As New MySqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@d", Now)
                    cmd.Parameters.AddWithValue("@u", CurrentUserID)
                    cmd.Parameters.AddWithValue("@a", action)
                    cmd.Parameters.AddWithValue("@desc", description)
                    ' The host name, not a numeric address, is what goes into ip_address.
                    cmd.Parameters.AddWithValue("@ip", Dns.GetHostName())
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The cut-off is six months before the database server's NOW(), while LogActivity stamps rows
    ''' with the client clock. A difference between the two clocks shifts which rows are removed.
    ''' Errors are swallowed, as in LogActivity.
    ''' </summary>
    Public Sub CleanupOldLogs()
        Try
            Dim connStr As String = $"Server={My.MySettings.Default.db_server};Port={My.MySettings.Default.db_port};Database={My.MySettings.Default.db_name};Uid={My.MySettings.Default.db_user};Pwd={My.MySettings.Default.db_pass};"
            Using conn As New MySqlConnection(connStr)
                conn.Open()
                Dim sql As String = "DELETE FROM activity_logs WHERE log_date < DATE_SUB(NOW(), INTERVAL 6 MONTH)"
                Using cmd As New MySqlCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Supplier Posting (Transaction Safe)"

    ''' <summary>
    ''' Every statement runs on the caller's connection and transaction. Nothing here commits or
    ''' rolls back, and there is no Try, so exceptions reach the caller, which owns the commit and
    ''' the rollback. payMode is uppercased so "credit" matches CREDIT. Any other mode is treated as
    ''' paid at purchase. An unknown sid updates no supplier row, and the balance subqueries then
    ''' yield NULL.
    ''' </summary>
    Public Sub PostSupplierLedger(ByVal sid As Integer, ByVal amount As Decimal, ByVal payMode As String, ByVal invNo As String, ByVal pid As Integer, ByVal tdat As DateTime, ByVal conn As MySqlConnection, ByVal txn As MySqlTransaction)
        payMode = payMode.ToUpper()
        Dim descText As String = "Purchase (" & payMode & ") Inv: " & invNo

        ' For a credit purchase, the supplier balance is raised first, so the ledger row's
        ' subquery reads the updated value inside the same transaction. Example: balance 500,
        ' amount 200 gives suppliers.balance 700 and a ledger row with credit 200 and balance 700.
        ' Swapping the two statements would record 500.
        If payMode = "CREDIT" Then
            Dim uSql As String = "UPDATE suppliers SET balance = balance + @amt WHERE supp_id = @sid"
            Dim uCmd As New MySqlCommand(uSql, conn, txn)
            uCmd.Parameters.AddWithValue("@amt", amount)
            uCmd.Parameters.AddWithValue("@sid", sid)
            uCmd.ExecuteNonQuery()

            Dim lSql As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES (@sid, @tdat, @desc, 0, @cred, (SELECT balance FROM suppliers WHERE supp_id=@sid), @pid)"
            Dim lCmd As New MySqlCommand(lSql, conn, txn)
            lCmd.Parameters.AddWithValue("@sid", sid)
            lCmd.Parameters.AddWithValue("@tdat", tdat)
            lCmd.Parameters.AddWithValue("@desc", descText)
            lCmd.Parameters.AddWithValue("@cred", amount)
            lCmd.Parameters.AddWithValue("@pid", pid)
            lCmd.ExecuteNonQuery()
        Else
            ' For a paid purchase, suppliers.balance is never changed. Instead, two ledger rows
            ' show the purchase and its payment. This first row's running balance is the stored
            ' balance plus the amount.
            Dim lSql As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES (@sid, @tdat, @desc, 0, @cred, (SELECT balance + @cred FROM suppliers WHERE supp_id=@sid), @pid)"
            Dim lCmd As New MySqlCommand(lSql, conn, txn)
            lCmd.Parameters.AddWithValue("@sid", sid)
            lCmd.Parameters.AddWithValue("@tdat", tdat)
            lCmd.Parameters.AddWithValue("@desc", descText)
            lCmd.Parameters.AddWithValue("@cred", amount)
            lCmd.Parameters.AddWithValue("@pid", pid)
            lCmd.ExecuteNonQuery()

            Dim payDesc As String = payMode & " Payment for Inv: " & invNo
            ' The payment row reads the unchanged stored balance. Example: balance 500, amount 200
            ' gives a purchase row with balance 700, then a debit row of 200 with balance 500,
            ' netting to zero.
            Dim lSql2 As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) VALUES (@sid, @tdat, @desc, @deb, 0, (SELECT balance FROM suppliers WHERE supp_id=@sid), @pid)"
            Dim lCmd2 As New MySqlCommand(lSql2, conn, txn)
            lCmd2.Parameters.AddWithValue("@sid", sid)
            lCmd2.Parameters.AddWithValue("@tdat", tdat)
            lCmd2.Parameters.AddWithValue("@desc", payDesc)
            lCmd2.Parameters.AddWithValue("@deb", amount)
            lCmd2.Parameters.AddWithValue("@pid", pid)
            lCmd2.ExecuteNonQuery()
        End If
    End Sub

#End Region

#Region "Backup & Restore"

    ''' <summary>
    ''' Reports its outcome as text rather than throwing: "Success", a message starting "Failed" or
    ''' one starting "Error:". Callers must compare strings. It runs mysqldump into specificPath
    ''' when given, otherwise into a timestamped file in the backup folder. Only unexpected
    ''' exceptions also show a message box.
    ''' </summary>
    Public Function PerformBackup(Optional ByVal specificPath As String = "") As String
        Try
            Dim usr As String = My.MySettings.Default.db_user
            Dim pwd As String = My.MySettings.Default.db_pass
            Dim dbname As String = My.MySettings.Default.db_name

            ' A blank password is allowed and simply omits -p below.
            If String.IsNullOrEmpty(usr) Or String.IsNullOrEmpty(dbname) Then Return "Error: Database settings missing."

            Dim folder As String = "C:\POS_Backups"
            If Not String.IsNullOrEmpty(My.MySettings.Default.BackupFolder) Then
                folder = My.MySettings.Default.BackupFolder
            End If

            ' The backup folder is created even when specificPath is used; the folder of
            ' specificPath itself is not created here.
            If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)

            Dim fullPath As String
            If specificPath <> "" Then
                fullPath = specificPath
            Else
                ' The file name has minute precision, as Backup_yyyy-MM-dd_HH-mm.sql, so two
                ' backups within the same minute write to the same file.
                fullPath = Path.Combine(folder, "Backup_" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm") & ".sql")
            End If

            ' The first existing executable from the fixed install folders is used. Otherwise the
            ' bare name is left to the system search path, and if it is not found, Process.Start
            ' throws and the catch returns "Error:".
            Dim mysqlDumpPath As String = ""
            If File.Exists("C:\GarreNorRestaurantPOS\MySQL_Server\bin\mysqldump.exe") Then
                mysqlDumpPath = "C:\GarreNorRestaurantPOS\MySQL_Server\bin\mysqldump.exe"
            ElseIf File.Exists("C:\TortaLix\MySQL_Server\bin\mysqldump.exe") Then
                mysqlDumpPath = "C:\TortaLix\MySQL_Server\bin\mysqldump.exe"
            ElseIf File.Exists("C:\xampp\mysql\bin\mysqldump.exe") Then
                mysqlDumpPath = "C:\xampp\mysql\bin\mysqldump.exe"
            ElseIf File.Exists("C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe") Then
                mysqlDumpPath = "C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe"
            Else
                mysqlDumpPath = "mysqldump.exe"
            End If

            ' Same port fallback as ConnectDB, so a blank db_port means 3311 for both.
            Dim port As String = If(String.IsNullOrEmpty(My.MySettings.Default.db_port), "3311", My.MySettings.Default.db_port)
            Dim args As String = ""

            If String.IsNullOrEmpty(pwd) Then
                ' --routines, --triggers and --events include stored programs in the dump.
                ' --set-gtid-purged=OFF keeps GTID_PURGED statements out, which RestoreDatabase
                ' also filters.
                args = $"-u{usr} -h{My.MySettings.Default.db_server} -P {port} --routines --triggers --events --set-gtid-purged=OFF {dbname}"
            Else
                args = $"-u{usr} -p{pwd} -h{My.MySettings.Default.db_server} -P {port} --routines --triggers --events --set-gtid-purged=OFF {dbname}"
            End If

            Dim proc As New System.Diagnostics.Process()
            proc.StartInfo.FileName = mysqlDumpPath
            ' The path is quoted so folders with spaces work. The dump goes to the file through
            ' --result-file rather than standard output, which is why only standard error is
            ' redirected.
            proc.StartInfo.Arguments = args & $" --result-file=""{fullPath}"""
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.RedirectStandardError = True
            proc.StartInfo.CreateNoWindow = True
            proc.Start()

            ' Standard error is read to the end before WaitForExit, so the child cannot block on a
            ' full error pipe while this thread waits for it to exit.
            Dim errorText As String = proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            Dim exitCode As Integer = proc.ExitCode
            proc.Close()

            ' Success needs exit code 0, an existing file and a non-zero length. A file that
            ' exists alone is not enough, because mysqldump may leave an empty one after failing.
            If File.Exists(fullPath) AndAlso exitCode = 0 Then
                Dim fileLen As Long = New System.IO.FileInfo(fullPath).Length
                If fileLen > 0 Then
                    Return "Success"
                Else
                    Return "Failed: File is empty (0kb)."
                End If
            Else
                Return "Failed (Exit Code: " & exitCode & ")" & vbCrLf & "Errors: " & errorText
            End If

        Catch ex As Exception
            MsgBox("CRITICAL ERROR: " & ex.Message)
            Return "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Scheduled variant of PerformBackup. It does nothing unless the IsServer setting is True,
    ''' returns no status and swallows every error. A failed dump is recorded only through
    ''' LogActivity.
    ''' </summary>
    Public Sub PerformAutoBackup(ByVal suffix As String)
        Try
            Dim usr As String = My.MySettings.Default.db_user
            Dim pwd As String = My.MySettings.Default.db_pass
            Dim dbname As String = My.MySettings.Default.db_name

            If My.MySettings.Default.IsServer = False Then Exit Sub
            If String.IsNullOrEmpty(usr) Or String.IsNullOrEmpty(dbname) Then Exit Sub

            Dim folder As String = "C:\POS_Backups"
            If Not String.IsNullOrEmpty(My.MySettings.Default.BackupFolder) Then
                folder = My.MySettings.Default.BackupFolder
            End If
            If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)

            Try
                ' Deletes every .sql file in the folder created more than 30 days ago, including
                ' manual backups. The inner Try means an undeletable file stops the rest of the
                ' pruning but not the backup.
                Dim files() As String = IO.Directory.GetFiles(folder, "*.sql")
                For Each f As String In files
                    Dim info As New IO.FileInfo(f)
                    If info.CreationTime < DateTime.Now.AddDays(-30) Then info.Delete()
                Next
            Catch
            End Try

            ' One file per day per suffix; for example, suffix "Morning" gives
            ' DailyBackup_yyyy-MM-dd_Morning.sql.
            Dim filename As String = "DailyBackup_" & DateTime.Now.ToString("yyyy-MM-dd") & "_" & suffix & ".sql"
            Dim fullPath As String = Path.Combine(folder, filename)

            ' Only the Morning run is skipped when today's file already exists. Any other suffix
            ' overwrites its same-day file on every call.
            If suffix = "Morning" Then
                If File.Exists(fullPath) Then Exit Sub
            End If

            Dim mysqlDumpPath As String = ""
            If File.Exists("C:\GarreNorRestaurantPOS\MySQL_Server\bin\mysqldump.exe") Then
                mysqlDumpPath = "C:\GarreNorRestaurantPOS\MySQL_Server\bin\mysqldump.exe"
            ElseIf File.Exists("C:\TortaLix\MySQL_Server\bin\mysqldump.exe") Then
                mysqlDumpPath = "C:\TortaLix\MySQL_Server\bin\mysqldump.exe"
            ElseIf File.Exists("C:\xampp\mysql\bin\mysqldump.exe") Then
                mysqlDumpPath = "C:\xampp\mysql\bin\mysqldump.exe"
            ElseIf File.Exists("C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe") Then
                mysqlDumpPath = "C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe"
            Else
                mysqlDumpPath = "mysqldump.exe"
            End If

            Dim port As String = If(String.IsNullOrEmpty(My.MySettings.Default.db_port), "3311", My.MySettings.Default.db_port)
            ' Builds the same options as PerformBackup in one expression; an empty password
            ' contributes only an extra space.
            Dim argString As String = $"-u{usr} {If(String.IsNullOrEmpty(pwd), "", "-p" & pwd)} -h{My.MySettings.Default.db_server} -P {port} --routines --triggers --events --set-gtid-purged=OFF {dbname}"

            Dim p As New System.Diagnostics.Process()
            p.StartInfo.FileName = mysqlDumpPath
            p.StartInfo.Arguments = argString & $" --result-file=""{fullPath}"""
            p.StartInfo.UseShellExecute = False
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.RedirectStandardError = True
            p.Start()

            Dim autoError As String = p.StandardError.ReadToEnd()
            ' The timeout is 30 seconds, in milliseconds. Because ReadToEnd above already waits
            ' for the error stream to close, the wait usually ends at exit. If the process is
            ' still running, reading ExitCode throws and the outer catch swallows it.
            p.WaitForExit(30000)
            Dim exitCode As Integer = p.ExitCode
            p.Close()

            ' A failure is logged only when stderr had text; a non-zero exit with empty stderr
            ' goes unrecorded.
            If exitCode <> 0 AndAlso Not String.IsNullOrEmpty(autoError) Then
                LogActivity("AUTO_BACKUP_FAIL", "Error: " & autoError)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Wipes transactional data inside one transaction on dbConn, re-creates the defaults, commits
    ''' and logs. The Finally always closes the shared connection. If ConnectDB fails, only its own
    ''' message appears and nothing is changed.
    ''' </summary>
    Public Sub FactoryResetData(ByVal keepProducts As Boolean)
        Dim txn As MySqlTransaction = Nothing
        Try
            If ConnectDB() Then
                txn = dbConn.BeginTransaction()

                ' Foreign key checks are switched off for this session so parent tables such as
                ' sales_header can be truncated while child rows reference them. The order of the
                ' list below therefore does not matter.
                Dim cmdCheck As New MySqlCommand("SET FOREIGN_KEY_CHECKS=0", dbConn, txn)
                cmdCheck.ExecuteNonQuery()

                Dim tablesToWipe() As String = {
                    "sales_details", "sales_header",
                    "sales_hold_details", "sales_hold_header",
                    "purchase_details", "purchase_header",
                    "customer_ledger", "customer_payments",
                    "supplier_ledger", "supplier_payments",
                    "activity_logs", "expenses", "business_expenses",
                    "restaurant_kot_details", "restaurant_kot_master", "pos_shifts"
                }

                For Each tbl As String In tablesToWipe
                    Dim cmd As New MySqlCommand("TRUNCATE TABLE " & tbl, dbConn, txn)
                    cmd.ExecuteNonQuery()
                Next

                ' The next sale and purchase ids start at 1000 after the wipe.
                ExecuteTxnSQL("ALTER TABLE sales_header AUTO_INCREMENT = 1000", txn)
                ExecuteTxnSQL("ALTER TABLE purchase_header AUTO_INCREMENT = 1000", txn)

                ' A full reset also clears master data. It keeps customer 1 and user 1 and sets
                ' their counters to 2, so the next new rows get id 2.
                If keepProducts = False Then
                    ExecuteTxnSQL("TRUNCATE TABLE products", txn)
                    ExecuteTxnSQL("TRUNCATE TABLE product_packaging", txn)
                    ExecuteTxnSQL("TRUNCATE TABLE suppliers", txn)
                    ExecuteTxnSQL("DELETE FROM customers WHERE cust_id > 1", txn)
                    ExecuteTxnSQL("ALTER TABLE customers AUTO_INCREMENT = 2", txn)
                    ExecuteTxnSQL("DELETE FROM users WHERE user_id > 1", txn)
                    ExecuteTxnSQL("ALTER TABLE users AUTO_INCREMENT = 2", txn)
                Else
                    ExecuteTxnSQL("UPDATE customers SET current_balance = 0", txn)
                    ExecuteTxnSQL("UPDATE suppliers SET balance = 0", txn)
                End If

                ' Checks are switched back on before EnsureDefaultData inserts, so the defaults
                ' are inserted with checks active.
                Dim cmdCheck2 As New MySqlCommand("SET FOREIGN_KEY_CHECKS=1", dbConn, txn)
                cmdCheck2.ExecuteNonQuery()

                EnsureDefaultData(txn)

                txn.Commit()
                ' Logged after the commit on LogActivity's own connection, so this entry becomes
                ' the first row of the emptied activity_logs.
                LogActivity("FACTORY_RESET", "User performed a Factory Reset. (Keep Master: " & keepProducts & ")")
                MsgBox("Factory Reset Complete!", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ' txn is still Nothing if the failure came before BeginTransaction, so the rollback is
            ' guarded.
            If txn IsNot Nothing Then txn.Rollback()
            MsgBox("Error Resetting Data: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts each default only when it is missing: user 1 and customer 1 by fixed id, and units,
    ''' categories and company_info only when those tables are empty. Calling it twice therefore
    ''' adds nothing the second time. dbConn must already be open, with txn begun on it.
    ''' </summary>
    Private Sub EnsureDefaultData(ByVal txn As MySqlTransaction)
        Dim cnt As Integer = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE user_id = 1", dbConn, txn)
            cnt = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If cnt = 0 Then ExecuteTxnSQL("INSERT INTO users (user_id, username, password_hash, role, full_name, is_active, max_discount_percent) VALUES (1, 'admin', 'admin123', 'ADMIN', 'Administrator', 1, 100.00)", txn)

        cnt = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM customers WHERE cust_id = 1", dbConn, txn)
            cnt = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If cnt = 0 Then ExecuteTxnSQL("INSERT INTO customers (cust_id, name, phone, address, current_balance) VALUES (1, 'Walking Customer', '0000000000', 'Local Market', 0.00)", txn)

        cnt = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM units", dbConn, txn)
            cnt = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If cnt = 0 Then ExecuteTxnSQL("INSERT INTO units (unit_name) VALUES ('PCS'), ('BOX'), ('KG'), ('DOZEN')", txn)

        cnt = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM categories", dbConn, txn)
            cnt = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If cnt = 0 Then ExecuteTxnSQL("INSERT INTO categories (cat_name) VALUES ('General')", txn)

        cnt = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM company_info", dbConn, txn)
            cnt = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If cnt = 0 Then ExecuteTxnSQL("INSERT INTO company_info (company_name, trn_number) VALUES ('My Company', '00000000')", txn)
    End Sub

    ''' <summary>
    ''' Runs on the shared dbConn, so txn must have been started on that connection.
    ''' </summary>
    Private Sub ExecuteTxnSQL(ByVal sql As String, ByVal txn As MySqlTransaction)
        Dim cmd As New MySqlCommand(sql, dbConn, txn)
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Feeds a backup file into the mysql client through standard input. Each optional argument
    ''' overrides its own setting only when non-empty, and the port always comes from settings. A
    ''' zero exit code is then checked against real row counts before the application restarts.
    ''' </summary>
    Public Sub RestoreDatabase(ByVal filePath As String, Optional ByVal sServer As String = "", Optional ByVal sName As String = "", Optional ByVal sUser As String = "", Optional ByVal sPass As String = "")
        Try
            Dim connServer As String = If(sServer <> "", sServer, My.MySettings.Default.db_server)
            Dim connDB As String = If(sName <> "", sName, My.MySettings.Default.db_name)
            Dim connUser As String = If(sUser <> "", sUser, My.MySettings.Default.db_user)
            Dim connPass As String = If(sPass <> "", sPass, My.MySettings.Default.db_pass)

            Dim mysqlCmd As String = ""
            ' As in the backup methods, the bare name is left to the system search path.
            If File.Exists("C:\GarreNorRestaurantPOS\MySQL_Server\bin\mysql.exe") Then
                mysqlCmd = "C:\GarreNorRestaurantPOS\MySQL_Server\bin\mysql.exe"
            ElseIf File.Exists("C:\TortaLix\MySQL_Server\bin\mysql.exe") Then
                mysqlCmd = "C:\TortaLix\MySQL_Server\bin\mysql.exe"
            ElseIf File.Exists("C:\xampp\mysql\bin\mysql.exe") Then
                mysqlCmd = "C:\xampp\mysql\bin\mysql.exe"
            ElseIf File.Exists("C:\Program Files\MySQL\MySQL Server 8.0\bin\mysql.exe") Then
                mysqlCmd = "C:\Program Files\MySQL\MySQL Server 8.0\bin\mysql.exe"
            Else
                mysqlCmd = "mysql.exe"
            End If

            Dim port As String = If(String.IsNullOrEmpty(My.MySettings.Default.db_port), "3311", My.MySettings.Default.db_port)
            Dim args As String = $"-u{connUser} {If(connPass = "", "", "-p" & connPass)} -h{connServer} -P {port} {connDB}"

            Dim proc As New System.Diagnostics.Process()
            proc.StartInfo.FileName = mysqlCmd
            proc.StartInfo.Arguments = args
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.RedirectStandardInput = True
            proc.StartInfo.RedirectStandardError = True
            proc.StartInfo.CreateNoWindow = True
            proc.Start()

            ' The file is streamed line by line, and any line containing GTID_PURGED is dropped.
            ' An IOException, from reading the file or writing to the pipe, is swallowed, and the
            ' exit code then decides the outcome; a missing file goes to the outer Catch instead.
            ' The writer is closed on every path, which sends end of input so mysql can finish.
            Try
                Using reader As New StreamReader(filePath)
                    Dim writer As StreamWriter = proc.StandardInput
                    While Not reader.EndOfStream
                        Dim line As String = reader.ReadLine
                        If Not line.Contains("GTID_PURGED") Then writer.WriteLine(line)
                    End While
                    writer.Close()
                End Using
            Catch ex As IOException When File.Exists(filePath)
            Finally
                proc.StandardInput.Close()
            End Try

            Dim errorText As String = proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            Dim exitCode As Integer = proc.ExitCode
            proc.Close()

            ' Row counts are read through ConnectDB, which uses the settings, not the override
            ' arguments. If ConnectDB fails or a query throws, the counts stay 0 and the restore
            ' is reported as empty.
            If exitCode = 0 Then
                Dim sCount As Integer = 0 : Dim pCount As Integer = 0 : Dim cCount As Integer = 0
                Try
                    If ConnectDB() Then
                        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM sales_header", dbConn)
                            sCount = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM products", dbConn)
                            pCount = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM customers", dbConn)
                            cCount = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        DisconnectDB()
                    End If
                Catch
                End Try

                ' Any non-zero count passes. For example, 0 sales, 0 products and 1 customer still
                ' counts as success. Application.Restart then closes this instance and starts a
                ' new one.
                If sCount > 0 Or pCount > 0 Or cCount > 0 Then
                    LogActivity("DB_RESTORE", "Database successfully restored from: " & filePath)
                    MsgBox($"Success! Found {sCount} Sales, {pCount} Products and {cCount} Customers." & vbCrLf & "Application will now restart.", MsgBoxStyle.Information)
                    Application.Restart()
                Else
                    MsgBox("MySQL reported success, but the database is EMPTY." & vbCrLf & "Check if you selected the correct backup file.", MsgBoxStyle.Critical)
                End If
            Else
                MsgBox("Restore Failed (Exit Code: " & exitCode & ")" & vbCrLf & vbCrLf & "MySQL Error:" & vbCrLf & errorText, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            MsgBox("System Error during Restore: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Never returns Nothing. A failed connection or query yields an empty DataTable, after a
    ''' message for query errors. The connection is closed after every call, so this cannot be used
    ''' inside a transaction held on dbConn.
    ''' </summary>
    Public Function GetDataTable(sql As String) As DataTable
        Dim dt As New DataTable()
        Try
            If ConnectDB() Then
                Dim da As New MySqlDataAdapter(sql, dbConn)
                da.Fill(dt)
            End If
        Catch ex As Exception
            MsgBox("Data Error: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
            DisconnectDB()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same connect-run-close pattern as GetDataTable. Failures appear only as a message box, so
    ''' the caller cannot tell whether the statement ran.
    ''' </summary>
    Public Sub ExecuteNonQuery(sql As String)
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            MsgBox("Execution Error: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
            DisconnectDB()
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the text from the first "INV-" onward, matched case-insensitively, otherwise from the
    ''' first "RET-", and uppercases the result. "INV-" wins even when "RET-" comes earlier. For
    ''' example, "RET-5 inv-9" gives salesIdx 6 and returns "INV-9". Blank or Nothing input returns
    ''' "".
    ''' </summary>
    Public Function GetCleanInvoiceNo(ByVal rawInput As String) As String
        If String.IsNullOrWhiteSpace(rawInput) Then Return ""
        Dim input As String = rawInput.Trim()

        Dim salesIdx As Integer = input.IndexOf("INV-", StringComparison.OrdinalIgnoreCase)
        Dim returnIdx As Integer = input.IndexOf("RET-", StringComparison.OrdinalIgnoreCase)

        If salesIdx >= 0 Then
            Return input.Substring(salesIdx).ToUpper()
        ElseIf returnIdx >= 0 Then
            Return input.Substring(returnIdx).ToUpper()
        Else
            Return input.ToUpper()
        End If
    End Function

End Module
