Imports MySql.Data.MySqlClient

Public Class frmCollectionReport
    Inherits Form

    ''' <summary>
    ''' The steps must run in this order. The controls have to exist before the theme and the status
    ''' colours touch them, and the colours come after ApplyTheme so they win. The collector list
    ''' must be bound before LoadReport reads its selected value.
    ''' </summary>
    Private Sub frmCollectionReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Clean slate
        Me.Controls.Clear()

        ' 2. Build the Modern UI
        SetupModernLayout()

        ' 3. Apply global theme
        modTheme.ApplyTheme(Me)

        ' 4. Set specific status colors (overriding Theme if needed)
        lblTotalCash.ForeColor = Color.SeaGreen
        lblTotalCheque.ForeColor = Color.DodgerBlue
        lblGrandTotal.ForeColor = Color.Gold

        ' 5. Initialize Data
        LoadCollectors()
        ' Both pickers start on today, so the first report covers only today's payments.
        dtpFrom.Value = DateTime.Now
        dtpTo.Value = DateTime.Now

        ' 6. Load Data
        LoadReport()
    End Sub

    ''' <summary>
    ''' The order of docking matters. Top and bottom panels are added first, and BringToFront puts
    ''' the Fill grid at the front of the z-order so it is docked last. The grid then fills the
    ''' space between the panels instead of sliding under them.
    ''' </summary>
    Private Sub SetupModernLayout()
        Me.Text = "Daily Collection & Shift Report"
        Me.Size = New Size(1000, 600)
        Me.StartPosition = FormStartPosition.CenterParent

        ' --- FILTER PANEL ---
        Dim pnlFilter As New Panel With {.Dock = DockStyle.Top, .Height = 80}
        Me.Controls.Add(pnlFilter)

        ' Dates
        Dim lblFrom As New Label With {.Text = "From:", .Location = New Point(20, 25), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        dtpFrom = New DateTimePicker With {.Location = New Point(70, 22), .Width = 120, .Format = DateTimePickerFormat.Short}

        Dim lblTo As New Label With {.Text = "To:", .Location = New Point(210, 25), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        dtpTo = New DateTimePicker With {.Location = New Point(240, 22), .Width = 120, .Format = DateTimePickerFormat.Short}

        pnlFilter.Controls.AddRange({lblFrom, dtpFrom, lblTo, dtpTo})

        ' Collector
        Dim lblCol As New Label With {.Text = "Collector:", .Location = New Point(380, 25), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        cmbCollector = New ComboBox With {.Location = New Point(460, 22), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList}
        pnlFilter.Controls.AddRange({lblCol, cmbCollector})

        btnShow = New Button With {.Text = "SEARCH", .Location = New Point(680, 20), .Size = New Size(120, 35)}
        AddHandler btnShow.Click, Sub() LoadReport()
        pnlFilter.Controls.Add(btnShow)

        ' --- SUMMARY PANEL ---
        Dim pnlSummary As New Panel With {.Dock = DockStyle.Bottom, .Height = 100, .BackColor = Color.FromArgb(40, 44, 52)}
        Me.Controls.Add(pnlSummary)

        ' Cards for totals
        lblTotalCash = CreateTotalCard(pnlSummary, 50, "CASH IN HAND")
        lblTotalCheque = CreateTotalCard(pnlSummary, 350, "CHEQUE / BANK")
        lblGrandTotal = CreateTotalCard(pnlSummary, 650, "TOTAL COLLECTED")

        ' --- GRID ---
        gridReport = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .RowHeadersVisible = False, .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Me.Controls.Add(gridReport)
        gridReport.BringToFront()
    End Sub

    ''' <summary>
    ''' The value label is returned so that LoadReport can later write totals into it. The title
    ''' sits at y 20 and the value at y 45, both at the given x.
    ''' </summary>
    Public Function CreateTotalCard(p As Panel, x As Integer, title As String) As Label
        Dim lblTitle As New Label With {.Text = title, .Location = New Point(x, 20), .ForeColor = Color.LightGray, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .AutoSize = True}
        Dim lblValue As New Label With {.Text = "AED 0.00", .Location = New Point(x, 45), .Font = New Font("Segoe UI", 16, FontStyle.Bold), .AutoSize = True}
        p.Controls.AddRange({lblTitle, lblValue})
        Return lblValue
    End Function

    ''' <summary>
    ''' If ConnectDB returns False or anything throws, the combo stays unbound and no message
    ''' appears. LoadReport then converts a Nothing SelectedValue to 0, which means no collector
    ''' filter.
    ''' </summary>
    Public Sub LoadCollectors()
        Try
            If modDatabase.ConnectDB() Then
                ' Fetch all staff who could be collectors
                Dim sql = "SELECT user_id, full_name FROM users WHERE role IN ('DRIVER', 'SALESMAN', 'CASHIER') OR is_active=1"
                Dim da As New MySqlDataAdapter(sql, modDatabase.dbConn)
                Dim dt As New DataTable
                da.Fill(dt)

                ' The row with user_id 0 is inserted at index 0, so it is the default selection.
                ' LoadReport treats 0 as "no collector filter" because it only filters when id >
                ' 0.
                Dim newRow = dt.NewRow()
                newRow("user_id") = 0
                newRow("full_name") = "-- ALL COLLECTORS --"
                dt.Rows.InsertAt(newRow, 0)

                cmbCollector.DataSource = dt
                cmbCollector.DisplayMember = "full_name"
                cmbCollector.ValueMember = "user_id"
            End If
        Catch
        End Try
    End Sub

    Public Sub LoadReport()
        ' The dates are sent as yyyy-MM-dd strings and compared with DATE(payment_date). BETWEEN
        ' includes both ends, so the same From and To give that whole day. A From later than To
        ' returns no rows.
        Dim dFrom = dtpFrom.Value.ToString("yyyy-MM-dd")
        Dim dTo = dtpTo.Value.ToString("yyyy-MM-dd")
        Dim id = Convert.ToInt32(cmbCollector.SelectedValue)

        Try
            If modDatabase.ConnectDB() Then
                ' Joined customer_payments with users (the Who)
                Dim sql As String = "SELECT p.receipt_no AS 'Receipt #', " &
                                   "DATE_FORMAT(p.payment_date, '%Y-%m-%d') AS 'Date', " &
                                   "c.name AS 'Customer Name', " &
                                   "p.amount AS 'Amount', " &
                                   "p.payment_mode AS 'Mode', " &
                                   "u.full_name AS 'Collected By', " &
                                   "u.vehicle_no AS 'Vehicle', " &
                                   "p.remarks AS 'Notes' " &
                                   "FROM customer_payments p " &
                                   "JOIN customers c ON p.cust_id = c.cust_id " &
                                   "JOIN users u ON p.received_by_user_id = u.user_id " &
                                   "WHERE DATE(p.payment_date) BETWEEN @dFrom AND @dTo "

                If id > 0 Then
                    ' The WHERE text ends with a space so this AND joins cleanly, and the ORDER BY
                    ' text starts with one for the same reason.
                    sql &= "AND p.received_by_user_id = @id"
                End If

                sql &= " ORDER BY p.payment_id DESC"

                Dim da As New MySqlDataAdapter(sql, modDatabase.dbConn)
                da.SelectCommand.Parameters.AddWithValue("@dFrom", dFrom)
                da.SelectCommand.Parameters.AddWithValue("@dTo", dTo)
                ' @id is added only when its placeholder was appended, keeping parameters and SQL
                ' text in step.
                If id > 0 Then
                    da.SelectCommand.Parameters.AddWithValue("@id", id)
                End If
                Dim dt As New DataTable
                da.Fill(dt)

                ' The grid headers come from the SQL aliases. The totals loop below also reads the
                ' "Amount" and "Mode" columns by those alias names, so renaming an alias breaks
                ' the totals.
                gridReport.DataSource = dt

                ' Simple Totals Logic
                Dim cash As Decimal = 0
                Dim cheque As Decimal = 0
                ' Any mode containing CASH in any letter case counts as cash, and every other
                ' mode, including an empty one, counts as cheque. Example: Cash 100 and Cheque 250
                ' give cash 100, cheque 250 and grand total "AED 350.00". A null Amount makes
                ' Convert.ToDecimal throw, which ends up in the message box.
                For Each row As DataRow In dt.Rows
                    Dim amt As Decimal = Convert.ToDecimal(row("Amount"))
                    If row("Mode").ToString().ToUpper().Contains("CASH") Then cash += amt Else cheque += amt
                Next

                ' N2 rounds to two decimals with the current culture's grouping. Under a
                ' comma-grouping culture, 1234.5 shows as "1,234.50".
                lblTotalCash.Text = "AED " & cash.ToString("N2")
                lblTotalCheque.Text = "AED " & cheque.ToString("N2")
                lblGrandTotal.Text = "AED " & (cash + cheque).ToString("N2")
            End If
        Catch ex As Exception
            ' After an error the grid and the total labels keep whatever they showed before.
            MsgBox("Error: " & ex.Message)
        Finally
            ' The Finally block runs DisconnectDB on every path, including when ConnectDB returned
            ' False.
            DisconnectDB()
        End Try
    End Sub
End Class
