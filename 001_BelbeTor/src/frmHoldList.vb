Imports MySql.Data.MySqlClient

Partial Public Class frmHoldList
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stays 0 until a bill is recalled. The caller reads it after the dialog returns OK.
    ''' </summary>
    Public SelectedHoldID As Integer = 0
    Private gridHolds As DataGridView
    Private btnRecall As Button
    Private btnClearAll As Button
    Private btnClose As Button
    Private Sub frmHoldList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Setup Form Style
        Me.Size = New Size(700, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        ' Without a border the form has no title bar, so the header panel below is made draggable
        ' and carries its own close button.
        Me.FormBorderStyle = FormBorderStyle.None

        ' 2. Custom Header
        Dim pnlHead As New Panel() With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        Me.Controls.Add(pnlHead)
        modTheme.MakeDraggable(pnlHead)

        Dim lblT As New Label() With {.Text = "Held Transactions", .ForeColor = Color.White, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlHead.Controls.Add(lblT)
        ' The label fills the header panel, so mouse presses land on the label rather than the
        ' panel; both are made draggable.
        modTheme.MakeDraggable(lblT)

        Dim btnClose = New Button() With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnClose.FlatAppearance.BorderSize = 0
        ' Closing a modal form this way gives the caller Cancel, and SelectedHoldID stays 0.
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlHead.Controls.Add(btnClose)

        SetupLayout()
        modTheme.ApplyTheme(Me)
        LoadHeldBills()
    End Sub

    Private Sub SetupLayout()
        Dim pnlTop As New Panel()
        pnlTop.Dock = DockStyle.Top
        pnlTop.Height = 50
        pnlTop.BackColor = Color.White
        Me.Controls.Add(pnlTop)
        pnlTop.BringToFront()

        Dim lblTitle As New Label()
        lblTitle.Text = "HELD TRANSACTIONS"
        lblTitle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        lblTitle.Location = New Point(15, 15)
        lblTitle.AutoSize = True
        pnlTop.Controls.Add(lblTitle)

        ' "CLEAR ALL" BUTTON
        btnClearAll = New Button()
        btnClearAll.Text = "🗑 CLEAR ALL"
        btnClearAll.BackColor = Color.IndianRed
        btnClearAll.ForeColor = Color.White
        btnClearAll.Size = New Size(100, 30)
        btnClearAll.Location = New Point(550, 10)
        btnClearAll.FlatStyle = FlatStyle.Flat
        ' The lambda drops sender and e so that the parameterless ClearAllBills can serve as the
        ' click handler.
        AddHandler btnClearAll.Click, Sub() ClearAllBills()
        pnlTop.Controls.Add(btnClearAll)

        ' 3. Grid
        gridHolds = New DataGridView()
        gridHolds.Dock = DockStyle.Fill
        gridHolds.ReadOnly = True
        gridHolds.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridHolds.RowHeadersVisible = False
        gridHolds.BackgroundColor = Color.White
        gridHolds.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' A double-click and the recall button share SelectAndClose, so both return the selected
        ' bill in the same way.
        AddHandler gridHolds.CellDoubleClick, Sub() SelectAndClose()
        Me.Controls.Add(gridHolds)
        gridHolds.BringToFront()

        ' 4. Big Recall Button at Bottom
        btnRecall = New Button()
        btnRecall.Text = "RECALL SELECTED"
        btnRecall.Height = 40
        btnRecall.Dock = DockStyle.Bottom
        btnRecall.BackColor = Color.SeaGreen
        btnRecall.ForeColor = Color.White
        btnRecall.FlatStyle = FlatStyle.Flat
        btnRecall.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        AddHandler btnRecall.Click, Sub() SelectAndClose()
        Me.Controls.Add(btnRecall)
    End Sub

    Public Sub LoadHeldBills()
        Try
            If ConnectDB() Then
                ' We select the note so you can see WHY it was held
                Dim sql As String = "SELECT hold_id, " &
                                    "DATE_FORMAT(hold_date, '%d-%m %h:%i %p') as 'Date', " &
                                    "cust_name as 'Customer', " &
                                    "total_amount as 'Amount', " &
                                    "note as 'Reason / Note' " &
                                    "FROM sales_hold_header " &
                                    "ORDER BY hold_id DESC"
                ' The aliases in this query must match the column names used by the formatting
                ' lines below and by SelectAndClose. The date shows as day-month and 12-hour time,
                ' so a bill held at 14:07 on 5 March appears as "05-03 02:07 PM".
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(sql, dbConn)
                Dim dt As New DataTable()
                da.Fill(dt)
                gridHolds.DataSource = dt

                ' Formatting
                gridHolds.Columns("hold_id").Visible = False
                gridHolds.Columns("Reason / Note").Width = 200
                gridHolds.Columns("Amount").DefaultCellStyle.Format = "N2"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the first selected row, which with FullRowSelect is the highlighted bill. With nothing
    ''' selected the form stays open.
    ''' </summary>
    Public Sub SelectAndClose()
        If gridHolds.SelectedRows.Count > 0 Then
            ' Return the selected ID back to POS
            SelectedHoldID = CInt(gridHolds.SelectedRows(0).Cells("hold_id").Value)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation first because the single DELETE has no WHERE clause and removes every
    ''' row of sales_hold_header.
    ''' </summary>
    Public Sub ClearAllBills()
        ' 1. Confirm with the user
        Dim result = MsgBox("Are you sure you want to DELETE ALL held bills?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical)
        If result = MsgBoxResult.Yes Then
            Try
                If ConnectDB() Then
                    Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("DELETE FROM sales_hold_header", dbConn)
                    cmd.ExecuteNonQuery()
                    ' The log entry is written only after the delete succeeds; an exception skips
                    ' the logging, the message and the refresh.
                    LogActivity("HOLD_CLEAR_ALL", "User cleared all held transactions.")
                    MsgBox("All held bills cleared.")
                    ' LoadHeldBills reconnects and calls DisconnectDB in its Finally, which also
                    ' closes the connection opened here.
                    LoadHeldBills() ' Refresh the grid
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub
End Class
