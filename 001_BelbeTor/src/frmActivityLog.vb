Public Class frmActivityLog

    ''' <summary>
    ''' Controls.Clear discards the designer's controls so SetupLayout can build the screen in code.
    ''' SetupLayout must run before the date pickers are set, because it is where they are created.
    ''' </summary>
    Private Sub frmActivityLog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Controls.Clear()
        ApplyTheme(Me)
        SetupLayout()

        ' Default Range: Today only (00:00 to 23:59)
        dtpTo.Value = Now.Date.AddHours(23).AddMinutes(59)
        dtpFrom.Value = Now.Date
        ' LoadUsers runs first so the combo is bound with the '- All Users -' row at index 0
        ' selected, which LoadLogs reads as no user filter. The Nothing arguments fill the
        ' event-handler signature that LoadLogs shares with the Refresh button.
        LoadUsers() : LoadLogs(Nothing, Nothing)
    End Sub
    Private Sub SetupLayout()
        Text = "Security Audit Trail" : Size = New Size(1100, 650) : StartPosition = FormStartPosition.CenterParent : BackColor = Color.WhiteSmoke

        Dim pnlFilter As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Controls.Add(pnlFilter)

        ' Helper to create Labels above inputs
        Dim AddLabel = Sub(txt As String, x As Integer)
                           Dim l As New Label With {.Text = txt, .Location = New Point(x, 15), .AutoSize = True, .ForeColor = Color.Gray}
                           pnlFilter.Controls.Add(l)
                       End Sub

        AddLabel("From Date:", 20)
        dtpFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(20, 40), .Width = 120}
        AddLabel("To Date:", 160)
        dtpTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(160, 40), .Width = 120}
        AddLabel("Filter by User:", 300)
        cmbUser = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(300, 40), .Width = 150}
        AddLabel("Search Actions:", 470)
        txtSearch = New TextBox With {.Location = New Point(470, 40), .Width = 200}
        chkDeepSearch = New CheckBox With {.Text = "📂 Load All History", .Location = New Point(720, 40), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = BlueColor}
        AddHandler chkDeepSearch.CheckedChanged, AddressOf ToggleDeepSearch
        pnlFilter.Controls.Add(chkDeepSearch)
        btnShow = New Button With {.Text = "🔄 REFRESH", .Location = New Point(900, 35), .Size = New Size(120, 38), .BackColor = BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        ' LoadLogs has the EventHandler signature, so the button calls it directly. Filters take
        ' effect only on Refresh or when the deep-search box is toggled, not as each control
        ' changes.
        AddHandler btnShow.Click, AddressOf LoadLogs
        pnlFilter.Controls.AddRange(New Control() {dtpFrom, dtpTo, cmbUser, txtSearch, btnShow})

        gridLog = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None}
        ' BringToFront puts the grid at the front of the z-order, so it is docked last and its
        ' Fill takes only the area under the 80-pixel filter panel.
        Controls.Add(gridLog) : gridLog.BringToFront()
    End Sub

    ''' <summary>
    ''' Only the From date moves; the To date, user and keyword stay as they are, and the log
    ''' reloads at once.
    ''' </summary>
    Private Sub ToggleDeepSearch(sender As Object, e As EventArgs)
        If chkDeepSearch.Checked Then
            ' If turning ON, go back to a very old date (2023 start of project)
            dtpFrom.Value = New Date(2023, 1, 1)
            MsgBox("Warning: Loading all history might be slow if you have thousands of records.", vbInformation + vbOKOnly)
        Else
            ' If turning OFF, reset back to 3 months ago
            dtpFrom.Value = Now.Date.AddMonths(-3)
        End If
        LoadLogs(Nothing, Nothing)
    End Sub

    Sub LoadUsers()
        Try
            Dim dt As New DataTable
            ' This query runs on dbConn without calling ConnectDB first. On any error the Catch
            ' shows a message and the combo stays unfilled.
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter("SELECT user_id, username FROM users", dbConn)
            da.Fill(dt)
            ' Add "All Users" option manually at index 0
            Dim r = dt.NewRow() : r("user_id") = 0 : r("username") = "- All Users -" : dt.Rows.InsertAt(r, 0)
            cmbUser.DataSource = dt : cmbUser.DisplayMember = "username" : cmbUser.ValueMember = "user_id"
        Catch ex As Exception : MsgBox("Error loading users: " & ex.Message) : End Try
    End Sub

    Sub LoadLogs(sender As Object, e As EventArgs)
        ' The Finally calls DisconnectDB on every path, including when ConnectDB returns False or
        ' the query throws. Errors appear in a message box and leave the grid empty.
        Try
            gridLog.DataSource = Nothing 'Clear the previous DataGrid , even on disconnection 
            If ConnectDB() Then

                ' Whatever the filters, SALE_DELETE, SALE_VOID and PRODUCT_DELETE rows never
                ' appear here. The LEFT JOIN keeps log rows whose user_id matches no user, showing
                ' a blank username.
                Dim sql As String = "SELECT l.log_date, u.username, l.action_type, l.description, l.ip_address " &
                                     "FROM activity_logs l " &
                                     "LEFT JOIN users u ON l.user_id = u.user_id " &
                                     "WHERE (l.log_date BETWEEN @d1 AND @d2) " &
                                     "AND l.action_type NOT IN ('SALE_DELETE', 'SALE_VOID', 'PRODUCT_DELETE') "

                If cmbUser.SelectedIndex > 0 Then sql &= " AND l.user_id=@uid"
                ' The keyword matches anywhere in either column, so 'LOGIN' finds an action_type
                ' such as 'USER_LOGIN'. A blank or spaces-only box adds no condition.
                If txtSearch.Text.Trim() <> "" Then sql &= " AND (l.description LIKE @k OR l.action_type LIKE @k)"
                sql &= " ORDER BY l.log_date DESC"

                Dim c As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)
                ' Only the date part of each picker is used. From becomes midnight, and a To value
                ' of day D at 14:20 becomes D 00:00 plus one day minus one second, giving D
                ' 23:59:59, so BETWEEN spans both whole days.
                c.Parameters.AddWithValue("@d1", dtpFrom.Value.Date)
                c.Parameters.AddWithValue("@d2", dtpTo.Value.Date.AddDays(1).AddSeconds(-1)) ' Ensures the whole end date is covered
                c.Parameters.AddWithValue("@k", "%" & txtSearch.Text.Trim() & "%")
                If cmbUser.SelectedIndex > 0 Then c.Parameters.AddWithValue("@uid", cmbUser.SelectedValue)

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(c)
                Dim dt As New DataTable
                da.Fill(dt)
                gridLog.DataSource = dt

                ' These lookups use the column names from the SELECT list, so renaming or aliasing
                ' a selected column there must be matched here.
                If gridLog.Columns.Count > 0 Then
                    gridLog.Columns("log_date").HeaderText = "Time" : gridLog.Columns("log_date").Width = 140
                    gridLog.Columns("log_date").DefaultCellStyle.Format = "dd-MM-yyyy HH:mm:ss"
                    gridLog.Columns("username").HeaderText = "User" : gridLog.Columns("username").Width = 100
                    gridLog.Columns("action_type").HeaderText = "Action" : gridLog.Columns("action_type").Width = 120
                    gridLog.Columns("description").HeaderText = "Details" : gridLog.Columns("description").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    gridLog.Columns("ip_address").HeaderText = "Computer" : gridLog.Columns("ip_address").Width = 120
                End If
            End If
        Catch ex As Exception : MsgBox("Error loading logs: " & ex.Message) : Finally : DisconnectDB() : End Try
    End Sub


End Class
