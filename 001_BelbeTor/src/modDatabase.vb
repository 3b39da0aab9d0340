' Provides the app's MySQL access: a shared connection, audit logging, supplier ledger posting,
' backup and restore through the MySQL command-line tools, factory reset, and invoice-number
' cleanup. ConnectDB opens the shared dbConn from user settings with fallback values.
' FactoryResetData, EnsureDefaultData, ExecuteTxnSQL and the restore check all run on that
' connection, and DisconnectDB closes it. LogActivity and CleanupOldLogs build their own
' short-lived connections, so logging never touches dbConn or its transaction. PostSupplierLedger
' runs on whatever connection and transaction the caller passes in. Backup and restore start
' mysqldump or mysql as child processes, found by checking fixed install paths in order.
Imports MySql.Data.MySqlClient
Imports System.Net
Imports System.Management
Imports System.IO

Module modDatabase
    ' 1. Database Objects
    Public dbConn As New MySqlConnection
    Public dbCmd As New MySqlCommand
    Public dbReader As MySqlDataReader

    Public strServer As String = ""
    Public strUser As String = ""
    Public strPass As String = ""
    Public strDatabase As String = ""

    ' 2. The Connection Function
    Public Function ConnectDB() As Boolean
        ' Returns True at once if dbConn is already open. Otherwise it builds a connection string
        ' from settings and opens it. Any failure is shown in a message box and returns False, so
        ' callers must check the result before using dbConn.
        Try
            ' Instantiate if Nothing
            If dbConn Is Nothing Then dbConn = New MySqlConnection

            ' Check if already open to prevent errors
            If dbConn.State = ConnectionState.Open Then
                ' An open connection is reused as-is, so several callers can call ConnectDB in a
                ' row without reopening or rebuilding the connection string.
                Return True
            End If

            ' --- SAFETY DEFAULTS ---
            ' If user settings are empty, use these standard values
            Dim s_server As String = My.Settings.db_server
            Dim s_name As String = My.Settings.db_name
            Dim s_user As String = My.Settings.db_user
            Dim s_pass As String = My.Settings.db_pass
            Dim s_port As String = My.Settings.db_port

            ' Server, database name, user and port fall back to fixed values, and the password has
            ' no fallback; for example, an empty db_port setting connects on 3309.
            If String.IsNullOrEmpty(s_server) Then s_server = "localhost"
            If String.IsNullOrEmpty(s_name) Then s_name = "inventory_db"
            If String.IsNullOrEmpty(s_user) Then s_user = "root"
            If String.IsNullOrEmpty(s_port) Then s_port = "3309"

            ' Build Connection String
            Dim strConn As String = $"Server={s_server};Port={s_port};Database={s_name};Uid={s_user};Pwd={s_pass};Charset=utf8;"

            ' Connect
            dbConn.ConnectionString = strConn
            ' Open raises MySqlException for server or credential errors, which is caught first;
            ' any other exception goes to the general handler.
            dbConn.Open()

            Return True

        Catch ex As MySqlException
            ' The message includes the driver's error text so the user can tell a wrong host from
            ' a wrong password.
            MsgBox("Database Connection Failed!" & vbCrLf &
                   "Check Server Config." & vbCrLf & vbCrLf &
                   "Error: " & ex.Message, MsgBoxStyle.Critical, "Connection Error")
            Return False
        Catch ex As Exception
            MsgBox("System Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
            Return False
        End Try
    End Function

    ' 3. The Disconnect Function
    Public Sub DisconnectDB()
        ' Closing only when open means a second call, or a call on a connection that never opened,
        ' does nothing.
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
    End Sub

    ' 4. Audit Log Function
    Public Sub LogActivity(action As String, description As String)
        ' Writes one audit row on a connection of its own, built from settings without the
        ' defaults that ConnectDB applies. Any exception is swallowed, so a failed log write loses
        ' the row silently and the caller never knows.
        Try
            ' Connection Safety
            Dim s_server As String = My.Settings.db_server
            Dim s_port As String = My.Settings.db_port
            Dim s_name As String = My.Settings.db_name
            Dim s_user As String = My.Settings.db_user
            Dim s_pass As String = My.Settings.db_pass
            Dim strConn As String = $"Server={s_server};Port={s_port};Database={s_name};Uid={s_user};Pwd={s_pass};"

            Using conn As New MySqlConnection(strConn)
                conn.Open()
                Dim q As String = "INSERT INTO activity_logs (log_date, user_id, action_type, description, ip_address) VALUES (@d, @u, @a, @desc, @ip)"
                Using cmd As New MySqlCommand(q, conn)
                    ' The log time comes from this machine's clock, while CleanupOldLogs compares
                    ' it against the server's NOW().
                    cmd.Parameters.AddWithValue("@d", Now)
                    cmd.Parameters.AddWithValue("@u", CurrentUserID)
                    cmd.Parameters.AddWithValue("@a", action)
                    cmd.Parameters.AddWithValue("@desc", description)
                    ' The ip_address column receives the computer's host name, not a numeric
                    ' address.
                    cmd.Parameters.AddWithValue("@ip", Dns.GetHostName())
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' Ignore logging failures to keep the app running
        End Try
    End Sub

    ' 5. Cleanup Function (6 Months)
    Public Sub CleanupOldLogs()
        ' Deletes audit rows whose log_date is more than six calendar months before the server's
        ' current time. It uses its own connection, and all errors are ignored.
        Try
            Dim s_server As String = My.Settings.db_server
            Dim s_port As String = My.Settings.db_port
            Dim s_name As String = My.Settings.db_name
            Dim s_user As String = My.Settings.db_user
            Dim s_pass As String = My.Settings.db_pass
            Dim strConn As String = $"Server={s_server};Port={s_port};Database={s_name};Uid={s_user};Pwd={s_pass};"

            Using conn As New MySqlConnection(strConn)
                conn.Open()
                Dim q As String = "DELETE FROM activity_logs WHERE log_date < DATE_SUB(NOW(), INTERVAL 6 MONTH)"
                Using cmd As New MySqlCommand(q, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

#Region "Supplier Ledger Logic"
    ''' <summary>
    ''' Posts a purchase to the supplier ledger inside the caller's connection and transaction;
    ''' nothing is committed here, and exceptions propagate to the caller. A CREDIT purchase raises
    ''' the supplier's balance and writes one row. Any other mode writes a bill row and a matching
    ''' payment row and leaves the master balance unchanged. A null payMode throws at ToUpper.
    ''' </summary>
    Public Sub PostSupplierLedger(sid As Integer, amount As Decimal, payMode As String, invNo As String, pid As Integer, tdat As Date, conn As MySqlConnection, txn As MySqlTransaction)
        ' 1. Normalize PayMode
        payMode = payMode.ToUpper()

        ' 2. Description Logic
        Dim desc As String = "Purchase (" & payMode & ") Inv: " & invNo

        ' 3. CREDIT TERM (Buying on Account)
        ' We increase Balance (We owe them money)
        If payMode = "CREDIT" Then
            ' Update Master Balance
            Dim sqlMaster As String = "UPDATE suppliers SET balance = balance + @amt WHERE supp_id = @sid"
            ' The master UPDATE must run before the ledger INSERT, because the INSERT's subquery
            ' reads suppliers.balance and, within the same transaction, sees the raised value. For
            ' example, balance 500 plus a credit purchase of 200 gives a ledger row with credit
            ' 200 and balance 700.
            Dim cmdMaster As New MySqlCommand(sqlMaster, conn, txn)
            cmdMaster.Parameters.AddWithValue("@amt", amount)
            cmdMaster.Parameters.AddWithValue("@sid", sid)
            cmdMaster.ExecuteNonQuery()

            ' Log Ledger (Credit Column)
            Dim sqlLedger As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) " &
                                  "VALUES (@sid, @tdat, @desc, 0, @cred, (SELECT balance FROM suppliers WHERE supp_id=@sid), @pid)"
            ' The balance column is filled by a subquery on suppliers rather than a parameter, so
            ' the row stores whatever master balance exists at insert time.
            Dim cmdLedger As New MySqlCommand(sqlLedger, conn, txn)
            cmdLedger.Parameters.AddWithValue("@sid", sid)
            cmdLedger.Parameters.AddWithValue("@tdat", tdat)
            cmdLedger.Parameters.AddWithValue("@desc", desc)
            cmdLedger.Parameters.AddWithValue("@cred", amount) ' Credit = Bill Amount
            cmdLedger.Parameters.AddWithValue("@pid", pid)
            cmdLedger.ExecuteNonQuery()

            ' 4. CASH / CARD / CHEQUE (Immediate Payment)
        Else
            ' STEP A: Record the Purchase (Credit Side) - No Master Balance Change
            ' Balance Formula: (Old Balance + Bill Amount) - 0
            Dim sqlBill As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) " &
                                "VALUES (@sid, @tdat, @desc, 0, @cred, (SELECT balance + @cred FROM suppliers WHERE supp_id=@sid), @pid)"
            ' The bill row shows a running balance of the master balance plus the bill, without
            ' changing the master. With balance 500 and a cash bill of 200, this row shows credit
            ' 200 and balance 700.
            Dim cmdBill As New MySqlCommand(sqlBill, conn, txn)
            cmdBill.Parameters.AddWithValue("@sid", sid)
            cmdBill.Parameters.AddWithValue("@tdat", tdat)
            cmdBill.Parameters.AddWithValue("@desc", desc)
            cmdBill.Parameters.AddWithValue("@cred", amount)
            cmdBill.Parameters.AddWithValue("@pid", pid)
            cmdBill.ExecuteNonQuery()

            ' STEP B: Record the Payment (Debit Side) - No Master Balance Change
            ' Balance Formula: (Old Balance + Bill) - Bill = Old Balance (Paid in Full)
            Dim payDesc As String = payMode & " Payment for Inv: " & invNo
            ' Any mode other than CREDIT, including an empty string, reaches this branch. The
            ' payment row takes its balance straight from the unchanged master, so in the example
            ' it shows debit 200 and balance 500, netting the bill out.
            Dim sqlPay As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance, purchase_id) " &
                                   "VALUES (@sid, @tdat, @desc, @deb, 0, (SELECT balance FROM suppliers WHERE supp_id=@sid), @pid)"
            ' Both rows share the same purchase_id and date, so the bill and its payment can be
            ' matched by purchase.
            Dim cmdPay As New MySqlCommand(sqlPay, conn, txn)
            cmdPay.Parameters.AddWithValue("@sid", sid)
            cmdPay.Parameters.AddWithValue("@tdat", tdat)
            cmdPay.Parameters.AddWithValue("@desc", payDesc)
            cmdPay.Parameters.AddWithValue("@deb", amount)
            cmdPay.Parameters.AddWithValue("@pid", pid)
            cmdPay.ExecuteNonQuery()
        End If
    End Sub
#End Region

#Region "Backup & Restore Engine"

    ' 1. MANUAL BACKUP (Called from Settings - Always runs, Shows Messages)
    Public Function PerformBackup(Optional specificPath As String = "") As String
        ' Returns a status string instead of throwing: "Success", or text starting with "Failed"
        ' or "Error". Only an unexpected exception also shows a message box. A user name and
        ' database name are required, but an empty password is allowed.
        Try
            ' A. Load Settings
            Dim user As String = My.Settings.db_user
            Dim pass As String = My.Settings.db_pass
            Dim dbName As String = My.Settings.db_name

            If String.IsNullOrEmpty(user) Or String.IsNullOrEmpty(dbName) Then
                Return "Error: Database settings missing."
            End If

            ' B. Determine Backup Path
            Dim folderPath As String = "C:\POS_Backups"
            ' A configured BackupFolder replaces the default folder, and the folder is created
            ' even when specificPath will be used instead.
            If Not String.IsNullOrEmpty(My.Settings.BackupFolder) Then folderPath = My.Settings.BackupFolder
            If Not IO.Directory.Exists(folderPath) Then IO.Directory.CreateDirectory(folderPath)

            Dim finalPath As String
            If specificPath <> "" Then
                finalPath = specificPath
            Else
                ' Minute-level stamps mean two manual backups made in the same minute resolve to
                ' the same file name.
                Dim dateStamp As String = Now.ToString("yyyy-MM-dd_HH-mm")
                finalPath = Path.Combine(folderPath, "Backup_" & dateStamp & ".sql")
            End If

            ' C. Smart Path Detection
            Dim mysqlDump As String = ""
            ' The first existing path wins, checked in this order. The bare name at the end leaves
            ' the lookup to the system's executable search path.
            If File.Exists("C:\BelbeTor\MySQL_Server\bin\mysqldump.exe") Then
                mysqlDump = "C:\BelbeTor\MySQL_Server\bin\mysqldump.exe"
            ElseIf File.Exists("C:\xampp\mysql\bin\mysqldump.exe") Then
                mysqlDump = "C:\xampp\mysql\bin\mysqldump.exe"
            ElseIf File.Exists("C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe") Then
                mysqlDump = "C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe"
            Else
                mysqlDump = "mysqldump.exe"
            End If

            ' D. Arguments & Port
            Dim port As String = If(String.IsNullOrEmpty(My.Settings.db_port), "3309", My.Settings.db_port)
            Dim args As New List(Of String)
            ' The password switch is added only when a password exists, because a bare -p makes
            ' mysqldump ask for a password interactively.
            If String.IsNullOrEmpty(pass) Then
                ' --routines, --triggers and --events include stored code in the dump, and
                ' --set-gtid-purged=OFF keeps GTID_PURGED statements out of it.
                args.AddRange({"-u" & user, "-h" & My.Settings.db_server, "-P", port, "--routines", "--triggers", "--events", "--set-gtid-purged=OFF", "--result-file=" & finalPath, dbName})
            Else
                args.AddRange({"-u" & user, "-p" & pass, "-h" & My.Settings.db_server, "-P", port, "--routines", "--triggers", "--events", "--set-gtid-purged=OFF", "--result-file=" & finalPath, dbName})
            End If

            ' E. Execute Process
            Dim p As New Process()
            p.StartInfo.FileName = mysqlDump
            ' Each argument is wrapped in double quotes so that a result path containing spaces
            ' stays a single argument.
            p.StartInfo.Arguments = String.Join(" ", args.Select(Function(a) """" & a & """"))
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardError = True
            p.StartInfo.CreateNoWindow = True
            p.Start()

            ' Standard error is read to the end before waiting, so the child can't stall on a full
            ' error pipe while this thread waits for it to exit.
            Dim errorOutput As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            Dim exitCode As Integer = p.ExitCode
            p.Close()

            ' Success needs three things: exit code 0, the file present, and a length above zero.
            ' A zero-length file is reported separately from a nonzero exit.
            If File.Exists(finalPath) AndAlso exitCode = 0 Then
                Dim fi As New FileInfo(finalPath)
                If fi.Length > 0 Then Return "Success" Else Return "Failed: File is empty (0kb)."
            Else
                Return "Failed (Exit Code: " & exitCode & ")" & vbCrLf & "Errors: " & errorOutput
            End If

        Catch ex As Exception
            MsgBox("CRITICAL ERROR: " & ex.Message)
            Return "Error: " & ex.Message
        End Try
    End Function

    ' 2. SILENT AUTO BACKUP (Hybrid: Server=Immediate, Client=Pulse)
    Public Sub PerformAutoBackup(suffix As String)

        ' Silent scheduled backup that runs only when the IsServer setting is true. It removes
        ' .sql files older than 30 days, then dumps to a file named after today's date and the
        ' suffix. Failures are logged or ignored and never shown to the user.
        Try
            ' Settings
            Dim user As String = My.Settings.db_user
            Dim pass As String = My.Settings.db_pass
            Dim dbName As String = My.Settings.db_name

            ' --- LOGIC SPLIT ---

            ' If NOT Server, exit here. The Heartbeat Timer handles clients.
            If My.Settings.IsServer = False Then
                Return
            End If

            ' Missing user or database name ends the run silently, unlike PerformBackup, which
            ' returns an error string.
            If String.IsNullOrEmpty(user) Or String.IsNullOrEmpty(dbName) Then Return

            ' 1. Path & Smart File Naming
            Dim folderPath As String = "C:\POS_Backups"
            If Not String.IsNullOrEmpty(My.Settings.BackupFolder) Then folderPath = My.Settings.BackupFolder
            If Not IO.Directory.Exists(folderPath) Then IO.Directory.CreateDirectory(folderPath)

            ' @@ AUTO-DELETE FILES OLDER THAN 1 MONTH @@
            Try
                ' The *.sql pattern matches every dump in the folder, manual Backup_ files
                ' included, so any of them older than 30 days by creation time is deleted. A
                ' failure here is ignored and the backup still runs.
                Dim files As String() = IO.Directory.GetFiles(folderPath, "*.sql")
                For Each backupFile In files
                    Dim fi As New IO.FileInfo(backupFile)
                    ' Check if file is older than 30 days
                    If fi.CreationTime < DateTime.Now.AddDays(-30) Then
                        fi.Delete()
                    End If
                Next
            Catch
                ' Ignore cleanup errors
            End Try

            ' Filename based on Suffix (Shift Start, Morning, Evening)
            Dim fileName As String = "DailyBackup_" & Now.ToString("yyyy-MM-dd") & "_" & suffix & ".sql"
            ' With suffix Evening, the file is DailyBackup_ followed by today's date in yyyy-MM-dd
            ' format and then _Evening.sql. Only a Morning suffix stops when that file already
            ' exists; other suffixes run again to the same name.
            Dim fullPath As String = Path.Combine(folderPath, fileName)

            ' If file exists, stop (Prevent spam)
            If suffix = "Morning" AndAlso File.Exists(fullPath) Then Return

            ' 2. Smart Path Detection
            Dim mysqlDump As String = ""
            ' Uses the same probe order as PerformBackup, so both methods pick the same
            ' executable.
            If File.Exists("C:\BelbeTor\MySQL_Server\bin\mysqldump.exe") Then
                mysqlDump = "C:\BelbeTor\MySQL_Server\bin\mysqldump.exe"
            ElseIf File.Exists("C:\xampp\mysql\bin\mysqldump.exe") Then
                mysqlDump = "C:\xampp\mysql\bin\mysqldump.exe"
            ElseIf File.Exists("C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe") Then
                mysqlDump = "C:\Program Files\MySQL\MySQL Server 8.0\bin\mysqldump.exe"
            Else
                mysqlDump = "mysqldump.exe"
            End If

            ' 3. Port & Args
            Dim port As String = If(String.IsNullOrEmpty(My.Settings.db_port), "3309", My.Settings.db_port)
            ' Builds the same argument set as PerformBackup, with the password added only when it
            ' is set.
            Dim args As New List(Of String) From {"-u" & user}
            If Not String.IsNullOrEmpty(pass) Then args.Add("-p" & pass)
            args.AddRange({"-h" & My.Settings.db_server, "-P", port, "--routines", "--triggers", "--events", "--set-gtid-purged=OFF", "--result-file=" & fullPath, dbName})

            ' 4. Execute
            Dim p As New Process()
            p.StartInfo.FileName = mysqlDump
            p.StartInfo.Arguments = String.Join(" ", args.Select(Function(a) """" & a & """"))
            p.StartInfo.UseShellExecute = False
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.RedirectStandardError = True
            p.Start()

            Dim err As String = p.StandardError.ReadToEnd()
            ' ReadToEnd above already blocks until mysqldump closes its error stream, so this wait
            ' normally returns at once.
            p.WaitForExit(30000) ' 30s timeout
            Dim exitCode As Integer = p.ExitCode
            p.Close()

            ' Log Activity
            If exitCode <> 0 AndAlso Not String.IsNullOrEmpty(err) Then
                ' A failure is logged only when the exit code is nonzero and mysqldump also wrote
                ' error text.
                LogActivity("AUTO_BACKUP_FAIL", "Error: " & err)
            End If

        Catch ex As Exception
            ' Ignore errors to keep app running
        End Try
    End Sub
#End Region

#Region "Factory Reset & Restore"

    ''' <summary>
    ''' Clears transactional data inside one transaction on dbConn. keepProducts decides whether
    ''' master data is wiped or only has its balances zeroed. Default rows are then restored and the
    ''' transaction committed. On error the transaction is rolled back and a message shown, and the
    ''' connection is always closed.
    ''' </summary>
    Public Sub FactoryResetData(keepProducts As Boolean)
        Dim txn As MySqlTransaction = Nothing
        Try
            ' ConnectDB has already shown its own message on failure, so this returns quietly, and
            ' the Finally block still runs.
            If Not ConnectDB() Then Return

            ' The transaction belongs to dbConn, which every later helper in this method relies
            ' on.
            txn = dbConn.BeginTransaction()

            ' 1. Disable Foreign Key Checks
            Dim cmdOff As New MySqlCommand("SET FOREIGN_KEY_CHECKS=0", dbConn, txn)
            ' With foreign key checks off, parent and child tables can be truncated in any order;
            ' they are turned back on before the default rows are inserted.
            cmdOff.ExecuteNonQuery()

            ' 2. Clear Transactional Tables
            Dim tables() As String = {
            "sales_details", "sales_header",
            "sales_hold_details", "sales_hold_header",
            "purchase_details", "purchase_header",
            "customer_ledger", "customer_payments",
            "supplier_ledger", "supplier_payments",
            "activity_logs", "expenses", "business_expenses",
            "van_inventory", "van_transfers", "van_transfer_items",
            "sales_invoices", "sales_invoice_items", "sales_collections"
        }

            ' Only the tables named in the list are cleared. A new transactional table survives a
            ' reset unless it is added to the list.
            For Each t As String In tables
                Dim cmdTrunc As New MySqlCommand("TRUNCATE TABLE " & t, dbConn, txn)
                cmdTrunc.ExecuteNonQuery()
            Next

            ' 3. Reset Counters to Start from 1000
            ExecuteTxnSQL("ALTER TABLE sales_header AUTO_INCREMENT = 1000", txn)
            ' After the reset, new sales headers, purchase headers and invoices number from 1000.
            ExecuteTxnSQL("ALTER TABLE purchase_header AUTO_INCREMENT = 1000", txn)
            ExecuteTxnSQL("ALTER TABLE sales_invoices AUTO_INCREMENT = 1000", txn)

            ' 4. Handle Master Data
            If Not keepProducts Then
                ' Without keepProducts, products, packaging and suppliers are cleared fully, while
                ' customers and users keep only ID 1.
                ExecuteTxnSQL("TRUNCATE TABLE products", txn)
                ExecuteTxnSQL("TRUNCATE TABLE product_packaging", txn)
                ExecuteTxnSQL("TRUNCATE TABLE suppliers", txn)

                ' Delete customers/users starting from ID 2 (Keep ID 1)
                ExecuteTxnSQL("DELETE FROM customers WHERE cust_id > 1", txn)
                ' Setting the counter to 2 makes the next new customer follow the kept row with ID
                ' 1; users are handled the same way.
                ExecuteTxnSQL("ALTER TABLE customers AUTO_INCREMENT = 2", txn)

                ExecuteTxnSQL("DELETE FROM users WHERE user_id > 1", txn)
                ExecuteTxnSQL("ALTER TABLE users AUTO_INCREMENT = 2", txn)
            Else
                ' Reset Balances Only
                ExecuteTxnSQL("UPDATE customers SET current_balance = 0", txn)
                ' Keeping master data still zeroes customer and supplier balances so that they
                ' match the ledgers just truncated.
                ExecuteTxnSQL("UPDATE suppliers SET balance = 0", txn)
            End If

            ' 5. Re-enable Foreign Key Checks
            Dim cmdOn As New MySqlCommand("SET FOREIGN_KEY_CHECKS=1", dbConn, txn)
            ' Checks are turned back on before EnsureDefaultData so its inserts are validated
            ' normally.
            cmdOn.ExecuteNonQuery()

            ' 6. Ensure Default Data Exists
            EnsureDefaultData(txn)

            ' Commit happens only after defaults are ensured, so the success path ends with the
            ' required rows in place.
            txn.Commit()

            ' LogActivity uses its own connection, so this becomes the first row in the freshly
            ' cleared activity_logs.
            LogActivity("FACTORY_RESET", "User performed a Factory Reset. (Keep Master: " & keepProducts & ")")
            MsgBox("Factory Reset Complete!", MsgBoxStyle.Information)

        Catch ex As Exception
            ' txn is still Nothing if the failure came before BeginTransaction, so there is
            ' nothing to roll back then.
            If txn IsNot Nothing Then txn.Rollback()
            MsgBox("Error Resetting Data: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            ' Runs on every path, including the early return when ConnectDB fails.
            DisconnectDB()
        End Try
    End Sub

    ' Helper: Re-create critical system data after truncate
    Private Sub EnsureDefaultData(txn As MySqlTransaction)
        ' Restores the rows the app needs after a reset: user 1, customer 1, and at least one
        ' unit, category and company row. Each check is a COUNT followed by an insert only when
        ' the count is zero. Every command runs on dbConn with the caller's transaction, so that
        ' transaction must have been begun on dbConn.
        Dim count As Integer

        ' 1. Ensure Admin User (ID 1)
        count = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE user_id = 1", dbConn, txn)
            count = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If count = 0 Then
            ' The admin row is inserted with explicit ID 1, matching the "user_id > 1" delete in
            ' FactoryResetData, which keeps that row.
            ExecuteTxnSQL("INSERT INTO users (user_id, username, password_hash, role, full_name, is_active, max_discount_percent) " &
                          "VALUES (1, 'admin', 'admin123', 'ADMIN', 'Administrator', 1, 100.00)", txn)
        End If

        ' 2. Ensure Walking Customer (ID 1)
        count = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM customers WHERE cust_id = 1", dbConn, txn)
            count = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If count = 0 Then
            ' The walk-in customer keeps ID 1 with a zero balance, matching the "cust_id > 1"
            ' delete.
            ExecuteTxnSQL("INSERT INTO customers (cust_id, name, phone, address, current_balance) " &
                          "VALUES (1, 'Walking Customer', '0000000000', 'Local Market', 0.00)", txn)
        End If

        ' 3. Ensure Default Units
        count = 0
        ' Units, categories and company info are seeded only when their table is completely empty;
        ' existing rows are left as they are.
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM units", dbConn, txn)
            count = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If count = 0 Then
            ExecuteTxnSQL("INSERT INTO units (unit_name) VALUES ('PCS'), ('BOX'), ('KG'), ('DOZEN')", txn)
        End If

        ' 4. Ensure Default Categories
        count = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM categories", dbConn, txn)
            count = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If count = 0 Then
            ExecuteTxnSQL("INSERT INTO categories (cat_name) VALUES ('General')", txn)
        End If

        ' 5. Ensure Company Info
        count = 0
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM company_info", dbConn, txn)
            count = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If count = 0 Then
            ExecuteTxnSQL("INSERT INTO company_info (company_name, trn_number) VALUES ('My Company', '00000000')", txn)
        End If
    End Sub

    ' --- SHARED HELPER FUNCTION (ONLY ONE NEEDED) ---
    Private Sub ExecuteTxnSQL(sql As String, txn As MySqlTransaction)
        ' Runs a non-query on the shared dbConn within txn. Exceptions are not caught here, so
        ' they reach the caller's handler and its rollback.
        Dim cmd As New MySqlCommand(sql, dbConn, txn)
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Loads a .sql file into a database by piping it through the mysql client's standard input.
    ''' Each non-empty optional argument overrides its setting, but the port always comes from
    ''' settings. On exit code 0 it counts rows to confirm data arrived, then logs and restarts the
    ''' app.
    ''' </summary>
    Public Sub RestoreDatabase(filePath As String, Optional sServer As String = "", Optional sName As String = "", Optional sUser As String = "", Optional sPass As String = "")
        Try
            Dim server As String = If(sServer <> "", sServer, My.Settings.db_server)
            Dim dbName As String = If(sName <> "", sName, My.Settings.db_name)
            Dim user As String = If(sUser <> "", sUser, My.Settings.db_user)
            Dim pass As String = If(sPass <> "", sPass, My.Settings.db_pass)

            ' 1. Detect MySQL Path
            Dim mysqlClient As String = ""
            ' Same probe order as the backup methods, looking for the mysql client instead of
            ' mysqldump.
            If File.Exists("C:\BelbeTor\MySQL_Server\bin\mysql.exe") Then
                mysqlClient = "C:\BelbeTor\MySQL_Server\bin\mysql.exe"
            ElseIf File.Exists("C:\xampp\mysql\bin\mysql.exe") Then
                mysqlClient = "C:\xampp\mysql\bin\mysql.exe"
            ElseIf File.Exists("C:\Program Files\MySQL\MySQL Server 8.0\bin\mysql.exe") Then
                mysqlClient = "C:\Program Files\MySQL\MySQL Server 8.0\bin\mysql.exe"
            Else
                mysqlClient = "mysql.exe"
            End If

            Dim port As String = If(String.IsNullOrEmpty(My.Settings.db_port), "3309", My.Settings.db_port)
            Dim args As New List(Of String) From {"-u" & user}
            If Not String.IsNullOrEmpty(pass) Then args.Add("-p" & pass)
            ' The database name goes last as a positional argument, so mysql uses it as the
            ' default database for the piped statements.
            args.AddRange({"-h" & server, "-P", port, dbName})

            Dim p As New Process()
            p.StartInfo.FileName = mysqlClient
            p.StartInfo.Arguments = String.Join(" ", args.Select(Function(a) """" & a & """"))
            p.StartInfo.UseShellExecute = False
            ' Standard input is redirected so the backup file can be streamed into the client line
            ' by line.
            p.StartInfo.RedirectStandardInput = True
            p.StartInfo.RedirectStandardError = True
            p.StartInfo.CreateNoWindow = True
            p.Start()

            ' 3. Read line by line and filter out GTID_PURGED lines
            ' This prevents restoring old GTID settings which cause the crash
            Try
                ' Any line containing the text GTID_PURGED anywhere is skipped. An IOException is
                ' swallowed only while the file exists, as when mysql closes its input early; a
                ' missing file propagates to the outer handler after Finally closes the input.
                Using sr As New StreamReader(filePath)
                    Dim sw As StreamWriter = p.StandardInput
                    While Not sr.EndOfStream
                        Dim line As String = sr.ReadLine()
                        ' Only write to process if line does NOT contain GTID_PURGED
                        If Not line.Contains("GTID_PURGED") Then
                            sw.WriteLine(line)
                        End If
                    End While
                    ' Closing input marks end of file, which is what lets mysql finish and exit.
                    sw.Close()
                End Using
            Catch ioEx As IOException When File.Exists(filePath)
                ' Handle case where MySQL process might close input stream early (expected in some errors)
            Finally
                ' End of input lets mysql finish even when the file is missing.
                p.StandardInput.Close()
            End Try

            ' 4. Read Errors
            Dim errorOutput As String = p.StandardError.ReadToEnd()

            ' Standard error was read fully before this wait, so the child can't block on a full
            ' error pipe.
            p.WaitForExit()
            Dim exitCode As Integer = p.ExitCode
            p.Close()

            ' 5. Verification
            If exitCode = 0 Then
                ' The counts stay zero if the check fails. ConnectDB reads settings, not the
                ' override arguments, so the count comes from the settings database.
                Dim salesCount As Integer = 0
                Dim prodCount As Integer = 0
                Dim custCount As Integer = 0

                Try
                    ' Check Database Content
                    If ConnectDB() Then
                        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM sales_header", dbConn)
                            salesCount = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM products", dbConn)
                            prodCount = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM customers", dbConn)
                            custCount = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        DisconnectDB()
                    End If
                Catch
                End Try

                ' Any one of the three tables having rows counts as success. For example, 0 sales,
                ' 12 products and 1 customer still logs the restore and restarts.
                If salesCount > 0 Or prodCount > 0 Or custCount > 0 Then
                    LogActivity("DB_RESTORE", "Database successfully restored from: " & filePath)
                    MsgBox($"Success! Found {salesCount} Sales, {prodCount} Products and {custCount} Customers." & vbCrLf &
                           "Application will now restart.", MsgBoxStyle.Information)
                    ' Restart reloads the app against the restored data.
                    Application.Restart()
                Else
                    ' Warning if file is valid but DB is empty (or user chose wrong file)
                    MsgBox("MySQL reported success, but the database is EMPTY." & vbCrLf &
                           "Check if you selected the correct backup file.", MsgBoxStyle.Critical)
                End If
            Else
                ' CRASH PREVENTION: Show Error instead of Restarting
                MsgBox("Restore Failed (Exit Code: " & exitCode & ")" & vbCrLf & vbCrLf &
                       "MySQL Error:" & vbCrLf & errorOutput, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            MsgBox("System Error during Restore: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Assigns value to target through ByRef and returns the same value, so an assignment can be
    ''' used inside an expression.
    ''' </summary>
    Private Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

#End Region

    ' Extracts the invoice number (INV-/RET-) from scanned or typed input
    Public Function GetCleanInvoiceNo(rawInput As String) As String
        ' Returns "" for null, empty or whitespace input. Otherwise it keeps everything from the
        ' first INV- or RET- marker to the end, in upper case. INV- is checked first even when
        ' RET- appears earlier, so " scan:inv-1005 " gives "INV-1005". Input with neither marker
        ' is returned trimmed and in upper case.
        If String.IsNullOrWhiteSpace(rawInput) Then
            Return ""
        End If

        Dim cleaned As String = rawInput.Trim()
        Dim invPos As Integer = cleaned.IndexOf("INV-", StringComparison.OrdinalIgnoreCase)
        Dim retPos As Integer = cleaned.IndexOf("RET-", StringComparison.OrdinalIgnoreCase)

        If invPos >= 0 Then
            Return cleaned.Substring(invPos).ToUpper()
        ElseIf retPos >= 0 Then
            Return cleaned.Substring(retPos).ToUpper()
        Else
            Return cleaned.ToUpper()
        End If
    End Function

End Module
