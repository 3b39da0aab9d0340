Imports MySql.Data.MySqlClient

''' <summary>
''' Receivables screen that rebuilds its layout in code, then fills the grid and three totals from
''' MySQL each time the search text, a date picker, Enter or the search button changes the filter.
''' SetupModernLayout must run before LoadData, because LoadData reads the pickers, the search box
''' and the stat labels it creates.
''' </summary>
Public Class frmCreditReport
    ' Controls created in code
    Private txtSearch As TextBox
    Private btnSearch As Button
    Private lblCustCount As Label
    Private lblTotalCreditPeriod As Label
    ''' <summary>
    ''' The two pickers bound the period for "Credit In Period". LoadData reads their values on
    ''' every call, so the range is never cached.
    ''' </summary>
    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker

    ''' <summary>
    ''' Clearing the controls removes everything the designer placed, including the designer's grid
    ''' and total label. SetupModernLayout then puts new instances into the same fields.
    ''' </summary>
    Private Sub frmCreditReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Clear existing controls from Designer
        Dim oldControls(Me.Controls.Count - 1) As Control
        Me.Controls.CopyTo(oldControls, 0)
        Me.Controls.Clear()
        For Each oldControl As Control In oldControls
            oldControl.Dispose()
        Next

        ' 2. Setup Layout (Adds gridCredit back)
        SetupModernLayout()

        ' 3. Apply Theme
        Call modTheme.ApplyTheme(Me)

        ' Restore the stat colours after theming
        If lblTotalDue IsNot Nothing Then lblTotalDue.ForeColor = Color.IndianRed
        If lblCustCount IsNot Nothing Then lblCustCount.ForeColor = Color.DodgerBlue
        If lblTotalCreditPeriod IsNot Nothing Then lblTotalCreditPeriod.ForeColor = Color.LimeGreen

        ' 4. Load Data
        LoadData("")
    End Sub

    ''' <summary>
    ''' Builds a top filter panel, a bottom stats panel and a fill-docked grid between them.
    ''' Handlers are attached after each control's initial values are set, so building the layout
    ''' does not trigger a query.
    ''' </summary>
    Private Sub SetupModernLayout()
        Me.Text = "Outstanding Credit Report"
        Me.Size = New Size(1000, 600)
        Me.StartPosition = FormStartPosition.CenterParent

        ' --- TOP SEARCH PANEL ---
        Dim pnlSearch As New Panel With {.Dock = DockStyle.Top, .Height = 110, .BackColor = Color.WhiteSmoke}
        Me.Controls.Add(pnlSearch)

        ' Search Label
        Dim lblS As New Label With {.Text = "Search Customer / Mobile:", .Location = New Point(20, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlSearch.Controls.Add(lblS)

        ' Search Box
        txtSearch = New TextBox With {.Location = New Point(210, 18), .Width = 300, .Font = New Font("Segoe UI", 11)}
        AddHandler txtSearch.KeyDown, AddressOf Search_KeyDown
        ' Every keystroke re-queries the database, so Enter and the button only repeat a load that
        ' has already run.
        AddHandler txtSearch.TextChanged, Sub(s, e) LoadData(txtSearch.Text) ' Live search
        pnlSearch.Controls.Add(txtSearch)

        ' Search Button
        btnSearch = New Button With {.Text = "🔍 SEARCH", .Location = New Point(530, 15), .Size = New Size(120, 35), .BackColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
        AddHandler btnSearch.Click, Sub(s, e) LoadData(txtSearch.Text)
        pnlSearch.Controls.Add(btnSearch)

        ' --- DATE FILTERS ---
        Dim lblFrom As New Label With {.Text = "From:", .Location = New Point(20, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlSearch.Controls.Add(lblFrom)

        dtpFrom = New DateTimePicker With {.Location = New Point(75, 63), .Width = 130, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 10)}
        ' Changing either date reloads with the current search text, which keeps the grid and
        ' totals in step with the range.
        AddHandler dtpFrom.ValueChanged, Sub(s, e) LoadData(txtSearch.Text)
        pnlSearch.Controls.Add(dtpFrom)

        Dim lblTo As New Label With {.Text = "To:", .Location = New Point(230, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlSearch.Controls.Add(lblTo)

        dtpTo = New DateTimePicker With {.Location = New Point(265, 63), .Width = 130, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 10)}
        AddHandler dtpTo.ValueChanged, Sub(s, e) LoadData(txtSearch.Text)
        pnlSearch.Controls.Add(dtpTo)

        ' --- BOTTOM STATS PANEL ---
        Dim pnlStats As New Panel With {.Dock = DockStyle.Bottom, .Height = 110, .BackColor = Color.FromArgb(244, 249, 255)}
        Me.Controls.Add(pnlStats)

        ' 1. Total Due Amount
        lblTotalDue = New Label()
        Dim lblT1 As New Label With {.Text = "TOTAL RECEIVABLE AMOUNT", .ForeColor = Color.Gray, .Location = New Point(40, 20), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        pnlStats.Controls.Add(lblT1)
        
        ' This new label is what LoadData writes the summed outstanding balance into.
        lblTotalDue.Text = "AED 0.00"
        lblTotalDue.ForeColor = Color.IndianRed
        lblTotalDue.Location = New Point(40, 45)
        lblTotalDue.AutoSize = True
        lblTotalDue.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        pnlStats.Controls.Add(lblTotalDue)

        ' 2. New Credit In Period Amount
        Dim lblT2 As New Label With {.Text = "NEW CREDIT IN PERIOD", .ForeColor = Color.Gray, .Location = New Point(380, 20), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        pnlStats.Controls.Add(lblT2)

        lblTotalCreditPeriod = New Label()
        lblTotalCreditPeriod.Text = "AED 0.00"
        lblTotalCreditPeriod.ForeColor = Color.LimeGreen
        lblTotalCreditPeriod.Location = New Point(380, 45)
        lblTotalCreditPeriod.AutoSize = True
        lblTotalCreditPeriod.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        pnlStats.Controls.Add(lblTotalCreditPeriod)

        ' 3. Customer Count
        Dim lblT3 As New Label With {.Text = "TOTAL CREDIT CUSTOMERS", .ForeColor = Color.Gray, .Location = New Point(720, 20), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        pnlStats.Controls.Add(lblT3)

        lblCustCount = New Label()
        lblCustCount.Text = "0 Customers"
        lblCustCount.ForeColor = Color.DodgerBlue
        lblCustCount.Location = New Point(720, 45)
        lblCustCount.AutoSize = True
        lblCustCount.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        pnlStats.Controls.Add(lblCustCount)

        ' --- GRID ---
        gridCredit = New DataGridView()
        gridCredit.Dock = DockStyle.Fill
        gridCredit.ReadOnly = True
        gridCredit.RowHeadersVisible = False
        gridCredit.AllowUserToAddRows = False
        gridCredit.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(gridCredit)
        ' WinForms docks controls from the back of the z-order to the front. Bringing the grid to
        ' the front makes it dock last, so Fill takes only the space left between the two panels.
        gridCredit.BringToFront()
    End Sub

    Private Sub Search_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            LoadData(txtSearch.Text)
        End If
    End Sub

    ''' <summary>
    ''' Every exit runs DisconnectDB in Finally, including when ConnectDB returns False or the query
    ''' fails. The query's period figure is invoice debits in the range minus credits from returns
    ''' and from entries whose description starts with "Upfront Payment". For example, invoices of
    ''' 500 and 300 and a return of 100 give 700; the figure can go negative. IFNULL turns an empty
    ''' side into 0. Customers with cust_id 1 or lower are skipped. A customer is listed if their
    ''' balance is above zero or they have any ledger entry in the range.
    ''' </summary>
    Public Sub LoadData(keyword As String)
        Try
            If modDatabase.ConnectDB() = True Then
                ' 1. BASE QUERY
                ' Shows all customers with credit in period OR current balance
                Dim sql As String = "SELECT c.cust_id, c.name, c.phone, c.address, c.credit_limit, c.current_balance as 'Total Outstanding', " & _
                                  "(IFNULL((SELECT SUM(cl.debit) FROM customer_ledger cl WHERE cl.cust_id = c.cust_id AND cl.txn_type = 'Invoice' AND DATE(cl.txn_date) BETWEEN @d1 AND @d2), 0) - " & _
                                  " IFNULL((SELECT SUM(cl2.credit) FROM customer_ledger cl2 WHERE cl2.cust_id = c.cust_id AND (cl2.description LIKE 'Upfront Payment%' OR cl2.txn_type = 'Return') AND DATE(cl2.txn_date) BETWEEN @d1 AND @d2), 0)) as 'Credit In Period' " & _
                                  "FROM customers c " & _
                                  "WHERE c.cust_id > 1 AND (c.current_balance > 0 OR EXISTS (SELECT 1 FROM customer_ledger cl3 WHERE cl3.cust_id = c.cust_id AND DATE(cl3.txn_date) BETWEEN @d1 AND @d2)) "

                ' Only a non-blank keyword adds the filter. The single @k parameter serves both
                ' the name and the phone comparisons.
                If keyword.Trim() <> "" Then
                    sql &= "AND (c.name LIKE @k OR c.phone LIKE @k) "
                End If

                ' Customers with the most new credit in the period come first; equal amounts are
                ' ordered by the larger current balance.
                sql &= "ORDER BY `Credit In Period` DESC, c.current_balance DESC"

                Dim cmd As MySqlCommand = New MySqlCommand(sql, modDatabase.dbConn)
                ' Dates go in as yyyy-MM-dd strings, which drops the picker's time of day. Because
                ' the SQL also applies DATE() to txn_date, entries from the whole end day fall
                ' inside BETWEEN. If From is later than To, nothing matches, so only customers
                ' with a positive balance remain and their period credit is 0.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))
                
                If keyword.Trim() <> "" Then
                    ' Wrapping the text in % on both sides matches it anywhere. For example, "050"
                    ' matches any name or phone containing 050.
                    cmd.Parameters.AddWithValue("@k", "%" & keyword & "%")
                End If

                Dim adapter As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                Dim table As DataTable = New DataTable()
                adapter.Fill(table)

                ' Binding generates the columns from the SQL aliases, so the column formatting
                ' below works only after this line.
                gridCredit.DataSource = table

                ' UI Formatting
                If gridCredit.Columns.Contains("cust_id") Then gridCredit.Columns("cust_id").Visible = False
                
                If gridCredit.Columns.Contains("Total Outstanding") Then
                    gridCredit.Columns("Total Outstanding").DefaultCellStyle.Format = "N2"
                    gridCredit.Columns("Total Outstanding").DefaultCellStyle.ForeColor = Color.DarkRed
                    gridCredit.Columns("Total Outstanding").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                End If

                If gridCredit.Columns.Contains("Credit In Period") Then
                    gridCredit.Columns("Credit In Period").DefaultCellStyle.Format = "N2"
                    gridCredit.Columns("Credit In Period").DefaultCellStyle.ForeColor = Color.DarkBlue
                End If

                ' These two lines index the columns directly, unlike the Contains checks above.
                gridCredit.Columns("credit_limit").HeaderText = "Limit"
                gridCredit.Columns("name").Width = 250

                ' Calculate Totals
                Dim totOutstanding As Decimal = 0
                Dim totCreditInPeriod As Decimal = 0
                ' Totals are summed from the DataTable rather than from the grid, so they cover
                ' every returned row whatever order the user sorts into. For example, balances
                ' 1200.50 and 300 show "AED 1,500.50" under an en-US culture.
                For Each row As DataRow In table.Rows
                    totOutstanding += Convert.ToDecimal(row("Total Outstanding"))
                    totCreditInPeriod += Convert.ToDecimal(row("Credit In Period"))
                Next

                lblTotalDue.Text = "AED " & totOutstanding.ToString("N2")
                lblTotalCreditPeriod.Text = "AED " & totCreditInPeriod.ToString("N2")
                ' The count is the number of customers matching the current search and range, not
                ' every credit customer.
                lblCustCount.Text = table.Rows.Count.ToString() & " Customers"
            End If
        Catch ex As Exception
            ' A failure shows its message and leaves the grid and labels as they were after the
            ' last successful load.
            MsgBox("Error: " & ex.Message)
        Finally
            modDatabase.DisconnectDB()
        End Try
    End Sub

End Class
