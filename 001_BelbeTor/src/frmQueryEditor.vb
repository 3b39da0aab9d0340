Imports MySql.Data.MySqlClient

Public Class frmQueryEditor

    ''' <summary>
    ''' SetupLayout must run before LoadDatabaseSchema, because it creates tvSchema and lblStatus,
    ''' and LoadDatabaseSchema writes to both, including lblStatus in its error handler.
    ''' </summary>
    Private Sub frmQueryEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "MySQL Developer Terminal"
        Me.Size = New Size(1000, 600)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke

        SetupLayout()
        LoadDatabaseSchema()
    End Sub

    ''' <summary>
    ''' Builds every visible control in code and assigns the fields declared in the designer
    ''' partial, so those fields stay Nothing until this runs.
    ''' </summary>
    Private Sub SetupLayout()
        ' 1. Main Split (Tree View left, Editor/Grid right)
        splitMain = New SplitContainer With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1}
        Me.Controls.Add(splitMain)
        splitMain.SplitterDistance = 250

        ' 2. Setup the Left Panel (Tree View)
        Dim pnlTree As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        splitMain.Panel1.Controls.Add(pnlTree)
        Dim lblSchema As New Label With {.Text = "Database Schema", .Dock = DockStyle.Top, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Height = 25}
        tvSchema = New TreeView With {.Dock = DockStyle.Fill, .Font = New Font("Consolas", 10)}
        ' The Fill control is added before the Top label because docking gives the label its strip
        ' first and the tree fills the remaining space; reversing the order would let the label
        ' cover the tree.
        pnlTree.Controls.Add(tvSchema)
        pnlTree.Controls.Add(lblSchema)

        ' Bind Double-Click on Schema name to paste it into the textbox
        AddHandler tvSchema.NodeMouseDoubleClick, AddressOf Tree_DoubleClick

        ' 3. Setup the Right Panel (Top: Query Editor, Bottom: Results Grid)
        splitRight = New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal, .SplitterDistance = 200}
        splitMain.Panel2.Controls.Add(splitRight)

        ' Editor Panel
        Dim pnlEditor As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        splitRight.Panel1.Controls.Add(pnlEditor)

        ' Run Button
        btnExecute = New Button With {.Text = "▶ EXECUTE (F5)", .Dock = DockStyle.Bottom, .Height = 40, .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Cursor = Cursors.Hand}
        AddHandler btnExecute.Click, AddressOf ExecuteQuery

        ' SQL Input Box
        txtQuery = New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Font = New Font("Consolas", 12), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White}
        AddHandler txtQuery.KeyDown, AddressOf Query_KeyDown

        ' Same order rule: txtQuery fills whatever space the bottom-docked button leaves.
        pnlEditor.Controls.Add(txtQuery)
        pnlEditor.Controls.Add(btnExecute)

        ' Results Panel
        Dim pnlResults As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        splitRight.Panel2.Controls.Add(pnlResults)

        lblStatus = New Label With {.Text = "Ready.", .Dock = DockStyle.Bottom, .Height = 25, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray}

        gridResults = New DataGridView With {.Dock = DockStyle.Fill, .BackgroundColor = Color.White, .AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells}
        ' The grid is added before the bottom status label so the label keeps its 25-pixel strip
        ' below the grid.
        pnlResults.Controls.Add(gridResults)
        pnlResults.Controls.Add(lblStatus)
    End Sub

    ''' <summary>
    ''' Each empty setting falls back to a default, so db_server "" becomes "localhost". The
    ''' password is used as stored, with no fallback.
    ''' </summary>
    Private Function GetConnString() As String
        Dim server As String = If(My.Settings.db_server = "", "localhost", My.Settings.db_server)
        Dim dbname As String = If(My.Settings.db_name = "", "inventory_db", My.Settings.db_name)
        Dim user As String = If(My.Settings.db_user = "", "root", My.Settings.db_user)
        Dim port As String = If(My.Settings.db_port = "", "3309", My.Settings.db_port)
        Return $"Server={server};Port={port};Database={dbname};Uid={user};Pwd={My.Settings.db_pass};Charset=utf8;"
    End Function

    Private Sub LoadDatabaseSchema()
        Try
            tvSchema.Nodes.Clear()
            ' The root label uses the same database-name fallback as GetConnString, so it matches
            ' the database actually queried.
            Dim rootNode = tvSchema.Nodes.Add("📊 " & If(My.Settings.db_name = "", "inventory_db", My.Settings.db_name))
            rootNode.Expand()

            Using conn As New MySqlConnection(GetConnString())
                conn.Open()
                ' All table names are read into a list and the reader is closed before any
                ' DESCRIBE runs, because a MySQL connection allows only one open reader at a time.
                Dim dtTables As MySqlDataReader = New MySqlCommand("SHOW TABLES", conn).ExecuteReader()
                Dim tables As New List(Of String)

                While dtTables.Read()
                    tables.Add(dtTables(0).ToString())
                End While
                dtTables.Close()

                For Each tbl In tables
                    Dim tblNode = rootNode.Nodes.Add("📁 " & tbl)
                    ' Backticks in the name are doubled so the whole name stays inside the quoted
                    ' identifier.
                    Dim dtCols As MySqlDataReader = New MySqlCommand($"DESCRIBE `{tbl.Replace("`", "``")}`", conn).ExecuteReader()
                    While dtCols.Read()
                        ' The node text has the form "📄 name [type]". Tree_DoubleClick depends on
                        ' this format when it splits the text on the first space.
                        tblNode.Nodes.Add("📄 " & dtCols("Field").ToString() & " [" & dtCols("Type").ToString() & "]")
                    End While
                    dtCols.Close()
                Next
            End Using
        Catch ex As Exception
            ' Any failure leaves the root node and any tables already added in the tree.
            lblStatus.Text = "Could not load schema. Please check DB Setup."
            lblStatus.ForeColor = Color.IndianRed
        End Try
    End Sub

    Private Sub ExecuteQuery(sender As Object, e As EventArgs)
        ' Text that is empty or only whitespace does nothing and leaves the status unchanged.
        If txtQuery.Text.Trim() = "" Then Return

        lblStatus.Text = "Executing..."
        lblStatus.ForeColor = Color.DarkOrange
        Me.Cursor = Cursors.WaitCursor
        ' Clearing the grid first means a failed statement leaves no earlier results on screen.
        gridResults.DataSource = Nothing

        Try
            Using conn As New MySqlConnection(GetConnString())
                conn.Open()
                Dim sql As String = txtQuery.Text.Trim()

                ' Only the trimmed prefix picks the path. For example, "  select * from items"
                ' becomes "SELECT…" and fills the grid, while "update items set qty=0" goes to
                ' ExecuteNonQuery.
                If sql.ToUpper().StartsWith("SELECT") Or sql.ToUpper().StartsWith("SHOW") Or sql.ToUpper().StartsWith("DESCRIBE") Or sql.ToUpper().StartsWith("DESC") Or sql.ToUpper().StartsWith("EXPLAIN") Or sql.ToUpper().StartsWith("WITH") Then
                    Dim cmd As New MySqlCommand(sql, conn)
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    gridResults.DataSource = dt
                    lblStatus.Text = $"Success! Returned {dt.Rows.Count} rows."
                    lblStatus.ForeColor = Color.SeaGreen
                Else
                    ' ExecuteNonQuery returns the driver's count of affected rows.
                    Dim rowsAffected As Integer = New MySqlCommand(sql, conn).ExecuteNonQuery()
                    lblStatus.Text = $"Command Executed Successfully. ({rowsAffected} rows affected)"
                    lblStatus.ForeColor = Color.SeaGreen

                    ' If they created or altered a table, reload the schema to show changes
                    If sql.ToUpper().Contains("ALTER") Or sql.ToUpper().Contains("CREATE") Or sql.ToUpper().Contains("DROP") Then
                        ' The keywords are matched anywhere in the uppercased text.
                        ' LoadDatabaseSchema opens its own second connection while this one is
                        ' still open.
                        LoadDatabaseSchema()
                    End If
                End If
            End Using
        Catch ex As Exception
            ' The server's message goes to the status bar, and the grid stays cleared.
            lblStatus.Text = "Error: " & ex.Message
            lblStatus.ForeColor = Color.IndianRed
        Finally
            ' This runs on both success and error, so the wait cursor never stays on screen.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Tree_DoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs)
        ' Basic code completion: inserts the table/column name into the textbox where cursor is
        If e.Node.Text.StartsWith("📁") Then
            ' SelectedText replaces the selection or inserts at the caret. For example, "📁 items"
            ' inserts " items ".
            txtQuery.SelectedText = " " & e.Node.Text.Replace("📁 ", "") & " "
        ElseIf e.Node.Text.StartsWith("📄") Then
            ' "📄 qty [int]" becomes "qty [int]", then "qty". The root "📊" node matches neither
            ' branch and inserts nothing.
            Dim colName = e.Node.Text.Replace("📄 ", "").Split(" "c)(0)
            txtQuery.SelectedText = " " & colName & " "
        End If
    End Sub

    Private Sub Query_KeyDown(sender As Object, e As KeyEventArgs)
        ' Allow executing via F5 inside the textbox
        If e.KeyCode = Keys.F5 Then
            ' Marking the key as handled stops the textbox from processing F5 further.
            ' PerformClick sends it through the same ExecuteQuery handler as the button.
            e.Handled = True
            btnExecute.PerformClick()
        End If
    End Sub

End Class
