Public Class frmDeliveryBoySummary
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' gridSummary, dtpDate, btnRefresh and lblTotalCollected stay Nothing until SetupLayout runs
    ''' on Load, so LoadReport and btnSettle_Click only work after the form has loaded.
    ''' </summary>
    Private gridSummary As DataGridView
    Private dtpDate As DateTimePicker
    Private btnRefresh As Button
    Private lblTotalCollected As Label

    Private Sub frmDeliveryBoySummary_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Delivery Collection Summary"
        Me.Size = New Size(800, 600)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke

        ' The layout has to come first, because LoadReport reads dtpDate and writes to gridSummary
        ' and lblTotalCollected.
        SetupLayout()
        LoadReport()
    End Sub

    Private Sub SetupLayout()
        ' 1. Header Panel
        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.FromArgb(45, 45, 48)}
        Me.Controls.Add(pnlHeader)

        Dim lblTitle As New Label With {
            .Text = "DRIVER COLLECTIONS",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(20, 20)
        }
        pnlHeader.Controls.Add(lblTitle)

        ' Shift Date Picker
        Dim lblDate As New Label With {.Text = "Shift Date:", .ForeColor = Color.White, .Location = New Point(350, 28), .AutoSize = True}
        pnlHeader.Controls.Add(lblDate)

        dtpDate = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 120, .Location = New Point(420, 25)}
        ' Any date change reloads the report at once, so the grid always matches the picker;
        ' Refresh re-runs the same query for an unchanged date.
        AddHandler dtpDate.ValueChanged, Sub() LoadReport()
        pnlHeader.Controls.Add(dtpDate)

        ' Refresh Button
        btnRefresh = New Button With {
            .Text = "↻ Refresh",
            .Size = New Size(100, 35),
            .Location = New Point(560, 22),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnRefresh.Click, Sub() LoadReport()
        pnlHeader.Controls.Add(btnRefresh)

        ' 2. Summary Grid
        gridSummary = New DataGridView With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = Color.White,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Font = New Font("Segoe UI", 10)
        }
        gridSummary.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 250)
        Me.Controls.Add(gridSummary)
        gridSummary.BringToFront()

        ' 3. Footer Panel
        Dim pnlFooter As New Panel With {.Dock = DockStyle.Bottom, .Height = 60, .BackColor = Color.LightGray}
        Me.Controls.Add(pnlFooter)

        lblTotalCollected = New Label With {
            .Text = "Total Collection: 0.00 AED",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(20, 18)
        }
        pnlFooter.Controls.Add(lblTotalCollected)

        Dim btnSettle As New Button With {
            .Text = "✅ Mark Collected",
            .Size = New Size(180, 40),
            .Location = New Point(pnlFooter.Width - 200, 10),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Anchor = AnchorStyles.Right
        }
        AddHandler btnSettle.Click, AddressOf btnSettle_Click
        pnlFooter.Controls.Add(btnSettle)
    End Sub

    Private Sub LoadReport()
        Try
            If Not ConnectDB() Then Exit Sub

            ' Only the calendar day of the picker is sent, as a yyyy-MM-dd string; its time part
            ' is dropped.
            Dim d As String = dtpDate.Value.ToString("yyyy-MM-dd")
            ' The SQL expression built from h.invoice_date is pasted into the query text and
            ' compared with @d1; the settle query builds it the same way from invoice_date, so
            ' both pick the same bills.
            Dim f As String = GetBusinessDaySQL("h.invoice_date")

            ' 1. Calculate Running/Settled Summary per Driver
            Dim sSummary As String = "SELECT db.db_id, db.name AS 'Delivery Boy', COUNT(h.invoice_id) AS 'Bills', SUM(CASE WHEN h.delivery_status = 'Pending' THEN h.grand_total ELSE 0 END) AS 'Pending Collection', SUM(CASE WHEN h.delivery_status = 'Collected' THEN h.grand_total ELSE 0 END) AS 'Already Collected', SUM(h.grand_total) AS 'Total' FROM sales_header h JOIN delivery_boys db ON h.delivery_boy_id = db.db_id WHERE " & f & " = @d1 AND h.is_return=0 GROUP BY db.db_id, db.name ORDER BY db.name ASC"

            ' Each non-return bill adds its grand_total to Pending Collection when 'Pending', to
            ' Already Collected when 'Collected', and always to Total; e.g. a 50 pending and a 30
            ' collected bill give Bills 2, 50.00, 30.00, 80.00. Other statuses count only in Bills
            ' and Total, and the inner join leaves out bills without a driver and drivers without
            ' bills.
            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sSummary, dbConn)
            cmd.Parameters.AddWithValue("@d1", d)

            Dim dt As New DataTable()
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            da.Fill(dt)
            gridSummary.DataSource = dt

            ' db_id is only hidden, not removed, because btnSettle_Click reads it from the
            ' selected row; the Contains checks skip formatting for any column the result lacks.
            If gridSummary.Columns.Contains("db_id") Then gridSummary.Columns("db_id").Visible = False
            If gridSummary.Columns.Contains("Pending Collection") Then gridSummary.Columns("Pending Collection").DefaultCellStyle.Format = "N2"
            If gridSummary.Columns.Contains("Already Collected") Then gridSummary.Columns("Already Collected").DefaultCellStyle.Format = "N2"
            If gridSummary.Columns.Contains("Total") Then gridSummary.Columns("Total").DefaultCellStyle.Format = "N2"

            ' Update Simple Total
            Dim grandTotal As Decimal = 0
            ' The label sums every driver's Total, pending and collected alike; e.g. totals 120.50
            ' and 79.50 show "200.00 AED", and a day with no rows keeps 0 and shows "0.00 AED".
            For Each r As DataRow In dt.Rows
                grandTotal += Convert.ToDecimal(r("Total"))
            Next
            lblTotalCollected.Text = "Total Collection (All Drivers): " & grandTotal.ToString("N2") & " AED"

        Catch ex As Exception
            MsgBox("Error loading delivery report: " & ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            ' Finally also runs when ConnectDB fails and Exit Sub leaves the Try.
            DisconnectDB()
        End Try
    End Sub

    Private Sub btnSettle_Click(sender As Object, e As EventArgs)
        ' With FullRowSelect, clicking any cell selects its row, so this only exits when nothing
        ' is selected at all.
        If gridSummary.SelectedRows.Count = 0 Then Exit Sub

        Dim dbid = gridSummary.SelectedRows(0).Cells("db_id").Value
        Dim name = gridSummary.SelectedRows(0).Cells("Delivery Boy").Value
        ' This is the same day the grid shows, since any date change reloads it.
        Dim d = dtpDate.Value.ToString("yyyy-MM-dd")

        If Confirm("Mark all pending deliveries for " & name & " as COLLECTED?", "") Then
            Try
                If ConnectDB() Then
                    Dim f As String = GetBusinessDaySQL("invoice_date")
                    ' Only that driver's pending, non-return bills for the day change, so settling
                    ' the same driver again updates 0 invoices.
                    Dim sSettle As String = "UPDATE sales_header SET delivery_status = 'Collected' WHERE delivery_boy_id = @dbid AND " & f & " = @d1 AND is_return=0 AND delivery_status='Pending'"
                    Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sSettle, dbConn)
                    cmd.Parameters.AddWithValue("@dbid", dbid)
                    cmd.Parameters.AddWithValue("@d1", d)

                    ' ExecuteNonQuery returns the number of updated invoices, which is shown to
                    ' the user before the report reloads and moves those amounts into Already
                    ' Collected.
                    Dim rows = cmd.ExecuteNonQuery()
                    Alert(rows & " invoices marked as Collected.", "")
                    ' LoadReport connects and disconnects by itself, so the reload runs after the
                    ' update has finished.
                    LoadReport()
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

End Class
