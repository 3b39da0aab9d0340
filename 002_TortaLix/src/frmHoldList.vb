Imports MySql.Data.MySqlClient
Public Class frmHoldList

    ''' <summary>
    ''' Callers read SelectedHoldID after the dialog returns OK. It stays 0 when the form closes
    ''' without a row being chosen.
    ''' </summary>
    Public SelectedHoldID As Integer = 0
    Private gridHolds As DataGridView
    Private btnRecall As Button
    Private btnClearAll As Button
    Private btnClose As Button

    Private Sub frmHoldList_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Size = New Size(700, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None

        Dim pnlTitle As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        Me.Controls.Add(pnlTitle)
        ' FormBorderStyle is set to None just above, so there is no system caption to drag by;
        ' both the title panel and the label filling it are passed to MakeDraggable.
        modTheme.MakeDraggable(pnlTitle)

        Dim lblTitle As New Label With {.Text = "Held Transactions", .ForeColor = Color.White, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlTitle.Controls.Add(lblTitle)
        modTheme.MakeDraggable(lblTitle)

        Dim btnClose As New Button With {
            .Text = "✖", .Dock = DockStyle.Right, .Width = 60,
            .BackColor = Color.IndianRed, .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        ' The close button only calls Close without setting DialogResult, so a ShowDialog caller
        ' gets Cancel and SelectedHoldID stays 0.
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlTitle.Controls.Add(btnClose)

        ' SetupLayout must run before LoadHeldBills, because the load binds to gridHolds and looks
        ' up its columns.
        SetupLayout()
        modTheme.ApplyTheme(Me)
        LoadHeldBills()
    End Sub

    Private Sub SetupLayout()
        Dim pnlButtons As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.White}
        Me.Controls.Add(pnlButtons)
        pnlButtons.BringToFront()

        Dim lblTitle As New Label With {.Text = "HELD TRANSACTIONS", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(15, 15), .AutoSize = True}
        pnlButtons.Controls.Add(lblTitle)

        btnClearAll = New Button With {.Text = "🗑 CLEAR ALL", .BackColor = Color.IndianRed, .ForeColor = Color.White, .Size = New Size(100, 30), .Location = New Point(550, 10), .FlatStyle = FlatStyle.Flat}
        AddHandler btnClearAll.Click, AddressOf ClearAllBills
        pnlButtons.Controls.Add(btnClearAll)

        gridHolds = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .BackgroundColor = Color.White, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Me.Controls.Add(gridHolds)
        gridHolds.BringToFront()

        btnRecall = New Button With {.Text = "RECALL SELECTED", .Height = 40, .Dock = DockStyle.Bottom, .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        ' SelectAndClose and ClearAllBills take no parameters; VB's relaxed delegate conversion
        ' lets AddressOf wire them to Click and CellDoubleClick events.
        AddHandler btnRecall.Click, AddressOf SelectAndClose
        Me.Controls.Add(btnRecall)

        AddHandler gridHolds.CellDoubleClick, AddressOf SelectAndClose
    End Sub

    Public Sub LoadHeldBills()
        Try
            If ConnectDB() Then
                ' The column aliases become the DataTable and grid column names, so the Columns
                ' lookups below depend on them exactly. DATE_FORMAT gives day-month and 12-hour
                ' time with no year, such as 05-03 02:30 PM. Rows come highest hold_id first.
                Dim q As String = "SELECT hold_id, DATE_FORMAT(hold_date, '%d-%m %h:%i %p') as 'Date', " &
                                  "cust_name as 'Customer', total_amount as 'Amount', " &
                                  "note as 'Reason / Note' " &
                                  "FROM sales_hold_header ORDER BY hold_id DESC"
                Dim da As New MySqlDataAdapter(q, dbConn)
                Dim dt As New DataTable
                da.Fill(dt)
                gridHolds.DataSource = dt

                ' hold_id is hidden but stays in the bound table, which is where SelectAndClose
                ' reads the id from. N2 shows an amount such as 1234.5 as 1,234.50.
                gridHolds.Columns("hold_id").Visible = False
                gridHolds.Columns("Reason / Note").Width = 200
                gridHolds.Columns("Amount").DefaultCellStyle.Format = "N2"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Runs on success and on failure, so every load leaves the shared connection closed.
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' With no selected row it does nothing, leaving the dialog open. Otherwise DialogResult is set
    ''' to OK before Close, so ShowDialog returns OK.
    ''' </summary>
    Public Sub SelectAndClose()
        If gridHolds.SelectedRows.Count > 0 Then
            SelectedHoldID = CInt(gridHolds.SelectedRows(0).Cells("hold_id").Value)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Public Sub ClearAllBills()
        ' The DELETE has no WHERE clause, so one Yes removes every row of sales_hold_header. The
        ' action is logged, and then LoadHeldBills refreshes the grid and closes the connection in
        ' its Finally. Choosing No does nothing.
        If MsgBox("Are you sure you want to DELETE ALL held bills?", vbYesNo Or vbCritical) = vbYes Then
            Try
                If ConnectDB() Then
                    Dim cmd As New MySqlCommand("DELETE FROM sales_hold_header", dbConn)
                    cmd.ExecuteNonQuery()
                    LogActivity("HOLD_CLEAR_ALL", "User cleared all held transactions.")
                    MsgBox("All held bills cleared.")
                    LoadHeldBills()
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                DisconnectDB()
            End Try
        End If
    End Sub

End Class
