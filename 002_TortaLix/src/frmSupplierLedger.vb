Imports MySql.Data.MySqlClient

Public Class frmSupplierLedger
    ''' <summary>
    ''' These control fields are created in code by SetupLayout rather than by the designer, so they
    ''' stay Nothing until the Load handler has run.
    ''' </summary>
    Dim cmbSupplier As ComboBox
    Dim gridLedger As DataGridView
    Dim btnShow As Button, btnPrint As Button, btnShare As Button, btnSearch As Button, btnRepair As Button
    Dim dtpFrom As DateTimePicker, dtpTo As DateTimePicker
    Dim lblBalanceDisplay As Label, lblTotalPurchase As Label

    ''' <summary>
    ''' Builds the whole screen at runtime: the layout is created first, then the theme is applied,
    ''' then suppliers are loaded into the combo.
    ''' </summary>
    Private Sub frmSupplierLedger_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Clearing first means only the controls made in SetupLayout remain on the form.
        Me.Controls.Clear()
        Me.Text = "Supplier Ledger / Statement"
        Me.Size = New Size(1000, 700)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' SetupLayout must run before LoadSuppliers, because LoadSuppliers binds data to
        ' cmbSupplier, which SetupLayout creates.
        SetupLayout()
        ApplyTheme(Me)
        LoadSuppliers()
    End Sub

    ''' <summary>
    ''' Uses fixed pixel positions inside a 120 px top panel. Row one sits near y 18 and row two
    ''' near y 60, where the 45 px tall buttons end at y 105.
    ''' </summary>
    Private Sub SetupLayout()
        ' --- PANEL TALL ENOUGH FOR THE SEARCH ROW ---
        Dim pnlFilter As New Panel With {.Dock = DockStyle.Top, .Height = 120, .BackColor = Color.White}
        Me.Controls.Add(pnlFilter)

        ' SUPPLIER SEARCH & DROPDOWN (ROW 1)
        Dim lblSupp As New Label With {.Text = "Select Supplier:", .Location = New Point(20, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlFilter.Controls.Add(lblSupp)

        ' DropDownList lets the user pick only suppliers that LoadSuppliers bound, so
        ' SelectedValue is always a supp_id or nothing.
        cmbSupplier = New ComboBox With {.Location = New Point(150, 18), .Width = 300, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 11)}
        pnlFilter.Controls.Add(cmbSupplier)

        btnSearch = New Button With {.Text = "🔍", .Location = New Point(460, 18), .Size = New Size(40, 28), .BackColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
        pnlFilter.Controls.Add(btnSearch)
        AddHandler btnSearch.Click, AddressOf OpenSearch

        ' These starting texts are placeholders; LoadLedger overwrites both labels each time it
        ' runs.
        lblBalanceDisplay = New Label With {.Text = "Current Balance: AED 0.00", .Location = New Point(510, 18), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.DarkRed}
        pnlFilter.Controls.Add(lblBalanceDisplay)

        lblTotalPurchase = New Label With {.Text = "Total Purchase: AED 0.00", .Location = New Point(510, 35), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.DarkBlue}
        pnlFilter.Controls.Add(lblTotalPurchase)

        ' DATES & BUTTONS (ROW 2)
        Dim lblFrom As New Label With {.Text = "From:", .Location = New Point(20, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlFilter.Controls.Add(lblFrom)
        dtpFrom = New DateTimePicker With {.Location = New Point(70, 63), .Format = DateTimePickerFormat.Short, .Width = 130, .Font = New Font("Segoe UI", 11)}
        pnlFilter.Controls.Add(dtpFrom)
        ' The range defaults to the first day of the current month through today. For example,
        ' opened on 15 March, it covers 1 to 15 March.
        dtpFrom.Value = New DateTime(Now.Year, Now.Month, 1)

        Dim lblTo As New Label With {.Text = "To:", .Location = New Point(220, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlFilter.Controls.Add(lblTo)
        dtpTo = New DateTimePicker With {.Location = New Point(270, 63), .Format = DateTimePickerFormat.Short, .Width = 130, .Font = New Font("Segoe UI", 11)}
        pnlFilter.Controls.Add(dtpTo)

        btnShow = New Button With {.Text = "👁 Show", .Location = New Point(420, 60), .Size = New Size(70, 45), .BackColor = BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlFilter.Controls.Add(btnShow)
        ' The handlers are wired with AddHandler because these buttons are created at runtime, not
        ' declared WithEvents.
        AddHandler btnShow.Click, AddressOf LoadLedger

        btnPrint = New Button With {.Text = "📄 Generate", .Location = New Point(495, 60), .Size = New Size(70, 45), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlFilter.Controls.Add(btnPrint)
        AddHandler btnPrint.Click, AddressOf SaveReport

        btnShare = New Button With {.Text = "📱 Share", .Location = New Point(570, 60), .Size = New Size(70, 45), .BackColor = Color.FromArgb(37, 211, 102), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlFilter.Controls.Add(btnShare)
        AddHandler btnShare.Click, AddressOf ShareLedger

        btnRepair = New Button With {.Text = "🛠️ Repair", .Location = New Point(645, 60), .Size = New Size(70, 45), .BackColor = Color.FromArgb(220, 53, 69), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        pnlFilter.Controls.Add(btnRepair)
        AddHandler btnRepair.Click, AddressOf RepairLedger

        ' GRID
        gridLedger = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .RowHeadersVisible = False, .BackgroundColor = Color.WhiteSmoke, .EnableHeadersVisualStyles = False}
        gridLedger.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridLedger.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridLedger.ColumnHeadersHeight = 40
        gridLedger.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        ' The grid is read-only and has no row headers; its columns come only from whatever
        ' DataTable LoadLedger binds.
        Me.Controls.Add(gridLedger)
        ' Fill docking lays out controls in reverse z-order. Bringing the grid to the front makes
        ' it take only the space below the top panel instead of sliding under it.
        gridLedger.BringToFront()

        ' With no placeholder row, Rows.Count is zero exactly when there is no data, which the
        ' export and share checks rely on.
        gridLedger.AllowUserToAddRows = False
    End Sub

    ''' <summary>
    ''' Fills the supplier combo from the suppliers table, sorted by name, showing company_name and
    ''' using supp_id as the value.
    ''' </summary>
    Sub LoadSuppliers()
        Dim dt As New DataTable
        ' Any failure here is shown in a message, and the combo keeps its previous contents.
        Try
            If ConnectDB() Then
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter("SELECT supp_id, company_name FROM suppliers ORDER BY company_name", dbConn)
                da.Fill(dt)
                ' Binding a new DataTable replaces the whole list and resets the selection, which
                ' is why OpenSearch sets SelectedValue again after reloading.
                cmbSupplier.DataSource = dt
                cmbSupplier.DisplayMember = "company_name"
                cmbSupplier.ValueMember = "supp_id"
            End If
        Catch ex As Exception
            MsgBox("Error loading suppliers: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the supplier list as a modal dialog and, on OK, selects its SelectedID in the combo.
    ''' Nothing here loads the ledger; that waits for the Show button.
    ''' </summary>
    Private Sub OpenSearch(sender As Object, e As EventArgs)
        Using s As New frmSupplierList()
            If s.ShowDialog() = DialogResult.OK Then
                ' Reloading before selecting lets SelectedID match a row that was not yet in the
                ' combo's list.
                LoadSuppliers()
                cmbSupplier.SelectedValue = s.SelectedID
            End If
        End Using
    End Sub

    ' No MessageBox for 'No Transactions'
    Sub LoadLedger(sender As Object, e As EventArgs)
        ' Runs three queries for the selected supplier and date range: the grouped statement rows
        ' for the grid, the stored current balance, and the period purchase total. With no
        ' supplier selected, it exits silently.
        If cmbSupplier.SelectedIndex = -1 Then Exit Sub
        Try
            If ConnectDB() Then
                ' Groups by Purchase ID (for bills) or Ledger ID (for payments).
                ' Dates use '-' in the format string ('%d-%m-%Y').
                Dim sql As String = "SELECT " &
                                     "DATE_FORMAT(MAX(txn_date), '%d-%m-%Y') AS 'Date', " &
                                     "MAX(CASE " & ' Consolidates duplicate descriptions to "Quick Purchase"
                                     "  WHEN description LIKE 'Purchase (CASH)%' OR description LIKE 'CASH Payment%' THEN 'Quick Purchase (CASH)' " &
                                     "  WHEN description LIKE 'Purchase (CARD)%' OR description LIKE 'CARD Payment%' THEN 'Quick Purchase (CARD)' " &
                                     "  WHEN description LIKE 'Purchase (CREDIT)%' THEN 'Quick Purchase (CREDIT)' " &
                                     "  WHEN description LIKE 'Quick Cash Purchase%' OR description LIKE 'Cash Paid for Inv:%' THEN 'Quick Purchase (CASH)' " &
                                     "  ELSE description END) AS 'Description', " &
                                     "SUM(debit) AS 'Debit (Paid)', " &
                                     "SUM(CASE WHEN description LIKE 'Purchase (CASH)%' OR description LIKE 'Purchase (CARD)%' OR description LIKE 'Quick Cash Purchase%' THEN 0 ELSE credit END) AS 'Credit (Purchased)', " &
                                     "SUBSTRING_INDEX(GROUP_CONCAT(balance ORDER BY ledger_id DESC), ',', 1) AS 'Balance' " &
                                     "FROM supplier_ledger " &
                                     "WHERE supp_id=@sid " &
                                     "AND DATE(txn_date) >= @d1 " &
                                     "AND DATE(txn_date) <= @d2 " &
                                     "GROUP BY " &
                                     "  CASE " &
                                     "    WHEN purchase_id > 0 THEN purchase_id " &
                                     "    ELSE ledger_id " &
                                     "  END " &
                                     "ORDER BY MAX(txn_date), MAX(ledger_id)"

                ' The query groups ledger rows by purchase_id when it is positive, otherwise by
                ' ledger_id, so a bill and its payment collapse into one line. A NULL purchase_id
                ' also falls to ledger_id. Description takes the alphabetically greatest mapped
                ' text in each group. Credit is zeroed for cash, card and quick-cash purchase
                ' lines. Balance takes the value from the group's highest ledger_id: GROUP_CONCAT
                ' lists balances newest first, and SUBSTRING_INDEX keeps the first. For example,
                ' "1200.00,700.00" becomes "1200.00".
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                ' Both dates are sent as yyyy-MM-dd strings and compared with DATE(txn_date), so
                ' time of day is ignored and both ends are inclusive. If From is later than To, no
                ' rows are returned.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable : da.Fill(dt)
                ' Grid column names come from the SQL aliases, such as 'Debit (Paid)'. The styling
                ' below and the checks in SaveReport look columns up by those exact names.
                gridLedger.DataSource = dt

                ' Fill still creates the aliased columns when no rows match, so the styling also
                ' applies to an empty result.
                If gridLedger.Columns.Count > 0 Then
                    gridLedger.Columns("Debit (Paid)").DefaultCellStyle.ForeColor = Color.Green
                    gridLedger.Columns("Credit (Purchased)").DefaultCellStyle.ForeColor = Color.Red
                    gridLedger.Columns("Balance").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                End If

                ' --- Display Current Balance from the suppliers table ---
                Dim balCmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT balance FROM suppliers WHERE supp_id=@sid", dbConn)
                balCmd.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                ' The balance shown is the supplier's whole stored balance, not limited to the
                ' chosen period.
                Dim sBal = balCmd.ExecuteScalar
                ' ExecuteScalar gives Nothing when no supplier row exists and DBNull when the
                ' column is NULL; both show as 0.00.
                Dim dBal As Decimal = If(IsDBNull(sBal) OrElse sBal Is Nothing, 0D, Convert.ToDecimal(sBal))
                lblBalanceDisplay.Text = "Current Balance: AED " & dBal.ToString("N2")

                ' --- Calculate Total Purchase for the selected period ---
                Dim totalSql As String = "SELECT SUM(grand_total) FROM purchase_header WHERE supp_id=@sid AND DATE(txn_date) BETWEEN @d1 AND @d2 AND (status = 'Active' OR status = 'Completed' OR status IS NULL)"
                ' The period total comes from purchase_header, not from the grid. Both dates are
                ' inclusive, and statuses other than Active, Completed or NULL are left out. It
                ' can differ from the grid's Credit column, where cash and card purchase lines are
                ' zeroed.
                Dim totalCmd As New MySql.Data.MySqlClient.MySqlCommand(totalSql, dbConn)
                totalCmd.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                totalCmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                totalCmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))
                Dim tpVal = totalCmd.ExecuteScalar
                ' SUM over no matching rows yields NULL, which is shown as 0.00.
                Dim tp As Decimal = If(IsDBNull(tpVal) OrElse tpVal Is Nothing, 0D, Convert.ToDecimal(tpVal))
                lblTotalPurchase.Text = "Total Purchase (Period): AED " & tp.ToString("N2")

            End If
        Catch ex As Exception
            ' Any error is shown as a message. Finally disconnects whether or not the queries
            ' succeeded.
            MsgBox(ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the grid as it is currently shown to an HTML file and opens it. Nothing is
    ''' re-queried, so the report matches the last LoadLedger run.
    ''' </summary>
    Sub SaveReport(sender As Object, e As EventArgs)
        If gridLedger.Rows.Count = 0 Then
            MsgBox("No data to export.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try
            ' 1. Define folder and file path
            Dim safeName = System.Text.RegularExpressions.Regex.Replace(cmbSupplier.Text, "[\\/:*?""<>|]", "").Trim()
            Dim baseFolder As String = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder)
            ' Trimming the trailing backslash avoids a doubled separator. For example,
            ' "C:\POS_Bills\" becomes "C:\POS_Bills\Suppliers\AB Traders".
            Dim dir As String = baseFolder.TrimEnd("\"c) & "\Suppliers\" & safeName
            ' CreateDirectory also creates any missing parent folders, such as Suppliers.
            If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)

            ' The file name is timestamped to the second, so earlier statements in the folder are
            ' kept.
            Dim fileName As String = dir & "\Statement_" & Now.ToString("yyyyMMdd_HHmmss") & ".html"
            Dim html As String = "<html><head><title>Supplier Statement: " & cmbSupplier.Text & "</title>"

            ' CSS Styling for the Final Report
            html &= "<style>"
            html &= "body { font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif; padding: 20px; color: #333; }"
            html &= "h1 { color: #0078D7; border-bottom: 2px solid #eee; padding-bottom: 10px; }"
            html &= "table { width: 100%; border-collapse: collapse; margin-top: 20px; }"
            html &= "th, td { border: 1px solid #ddd; padding: 10px; text-align: left; }"
            html &= "th { background-color: #f4f4f4; color: #333; }"
            html &= ".red { color: #D32F2F; } .green { color: #388E3C; font-weight: bold; } .bal { font-weight: bold; background: #fdfdfd; }"
            html &= ".summary { font-size: 1.2em; font-weight: bold; margin-top: 20px; padding: 15px; background: #f8f9fa; border-radius: 5px; }"
            ' The print rule hides the no-print button div when the page is printed or saved as
            ' PDF.
            html &= "@media print { .no-print { display: none !important; } }"
            html &= "</style></head><body>"

            ' Print Button for HTML
            html &= "<div class='no-print' style='margin-bottom: 20px;'><button onclick='window.print()' style='padding: 10px 20px; font-size: 16px; background: #28a745; color: white; border: none; border-radius: 5px; cursor: pointer;'>🖨️ Print / Save as PDF</button></div>"

            html &= "<h1>Supplier Statement: " & cmbSupplier.Text & "</h1>"
            ' The period heading reads the pickers as they are now, while the table and summary
            ' reflect the last time Show was pressed.
            html &= "<p><strong>Period:</strong> " & dtpFrom.Value.ToString("dd-MMM-yyyy") & " to " & dtpTo.Value.ToString("dd-MMM-yyyy") & "</p>"

            html &= "<table><tr>"
            For Each col As DataGridViewColumn In gridLedger.Columns
                html &= "<th>" & col.HeaderText & "</th>"
            Next
            html &= "</tr>"

            For Each row As DataGridViewRow In gridLedger.Rows
                If row.IsNewRow Then Continue For
                html &= "<tr>"
                For Each cell As DataGridViewCell In row.Cells
                    ' A cell with no value becomes an empty string.
                    Dim v As String = If(cell.Value IsNot Nothing, cell.Value.ToString(), "")
                    ' Non-numeric text counts as 0, so only positive amounts are coloured. For
                    ' example, a credit of "500.00" gets the red class, while "0" stays plain.
                    If gridLedger.Columns(cell.ColumnIndex).Name = "Credit (Purchased)" AndAlso CDbl(If(IsNumeric(v), v, 0)) > 0 Then
                        html &= "<td class='red'>" & v & "</td>"
                    ElseIf gridLedger.Columns(cell.ColumnIndex).Name = "Debit (Paid)" AndAlso CDbl(If(IsNumeric(v), v, 0)) > 0 Then
                        html &= "<td class='green'>" & v & "</td>"
                    ElseIf gridLedger.Columns(cell.ColumnIndex).Name = "Balance" Then
                        html &= "<td class='bal'>" & v & "</td>"
                    Else
                        html &= "<td>" & v & "</td>"
                    End If
                Next
                html &= "</tr>"
            Next

            html &= "</table>"
            ' The summary copies the two label texts exactly as LoadLedger last set them.
            html &= "<div class='summary'>" & lblBalanceDisplay.Text & " | " & lblTotalPurchase.Text & "</div>"
            html &= "</body></html>"
            IO.File.WriteAllText(fileName, html)
            MsgBox("Report generated successfully!" & vbCrLf & "Path: " & fileName, MsgBoxStyle.Information)
            ' UseShellExecute is needed to open the file with its default program; without it,
            ' Process.Start would try to run the .html file as an executable.
            Process.Start(New ProcessStartInfo(fileName) With {.UseShellExecute = True})
        Catch ex As Exception
            MsgBox("Error Exporting: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the grid to a bitmap, puts a 100 px header band with title, supplier and period
    ''' above it, and copies the result to the clipboard.
    ''' </summary>
    Private Sub ShareLedger(sender As Object, e As EventArgs)
        If gridLedger.Rows.Count = 0 Then
            MsgBox("No data to share.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try
            ' The image width adds the visible column widths, RowHeadersWidth and a 20 px margin.
            ' For example, columns totalling 760 px with a 40 px RowHeadersWidth give 820 px.
            Dim gridWidth As Integer = gridLedger.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Sum(Function(c) c.Width) + gridLedger.RowHeadersWidth + 20
            ' The height is all visible row heights plus the 40 px header row and a 20 px margin.
            Dim gridHeight As Integer = gridLedger.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + gridLedger.ColumnHeadersHeight + 20

            Using gridBmp As New Bitmap(gridWidth, gridHeight)
                ' DrawToBitmap paints the grid control into gridBmp, clipped to the computed
                ' rectangle. The grid is sized to that rectangle while drawing so all rows are
                ' painted.
                Dim oldDock As DockStyle = gridLedger.Dock
                Dim oldSize As Size = gridLedger.Size
                Try
                    gridLedger.Dock = DockStyle.None
                    gridLedger.Size = New Size(gridWidth, gridHeight)
                    gridLedger.DrawToBitmap(gridBmp, New Rectangle(0, 0, gridWidth, gridHeight))
                Finally
                    gridLedger.Size = oldSize
                    gridLedger.Dock = oldDock
                End Try

                ' The 100 px band holds the three text lines drawn at y 20, 50 and 75, above the grid
                ' image.
                Dim textHeight As Integer = 100
                ' The clipboard keeps this image itself under Mono, so it stays undisposed.
                Dim finalBmp As New Bitmap(gridWidth, gridHeight + textHeight)

                Using g As Graphics = Graphics.FromImage(finalBmp), fTitle As New Font("Segoe UI", 16, FontStyle.Bold), fSupp As New Font("Segoe UI", 12), fPeriod As New Font("Segoe UI", 10)
                    ' The background is filled first so the text band is not left transparent in the
                    ' copied image.
                    g.Clear(Color.WhiteSmoke)
                    g.DrawString("SUPPLIER STATEMENT", fTitle, Brushes.Black, 20, 20)
                    g.DrawString("Supplier: " & cmbSupplier.Text, fSupp, Brushes.Black, 20, 50)
                    g.DrawString("Period: " & dtpFrom.Value.ToString("dd MMM yyyy") & " to " & dtpTo.Value.ToString("dd MMM yyyy"), fPeriod, Brushes.Gray, 20, 75)
                    ' Drawing the grid at y 100 places it directly below the text band.
                    g.DrawImage(gridBmp, 0, textHeight)
                End Using

                ' Clipboard access needs an STA thread; this runs on the Windows Forms UI thread.
                Clipboard.SetImage(finalBmp)
            End Using
            MsgBox("Statement image copied to clipboard. You can now paste it into WhatsApp or Email.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("Error sharing Ledger: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the selected supplier's quick-purchase ledger entries inside one transaction: it
    ''' deletes them, posts each qualifying quick purchase again, then recomputes the stored balance
    ''' from the ledger.
    ''' </summary>
    Private Sub RepairLedger(sender As Object, e As EventArgs)
        If cmbSupplier.SelectedIndex = -1 Then Exit Sub
        ' Choosing No leaves everything untouched; nothing below runs.
        Dim confirm = MsgBox("Are you sure you want to REPAIR this Supplier's Ledger?" & vbCrLf & vbCrLf &
                         "- This will remove all duplicate 'Quick Purchase' entries." & vbCrLf &
                         "- It will re-synchronize the ledger with the Purchase History." & vbCrLf &
                         "- It will recalculate the current balance." & vbCrLf & vbCrLf &
                         "This action is permanent.", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Repair Tool")

        If confirm = MsgBoxResult.Yes Then
            Try
                If ConnectDB() Then
                    ' SelectedValue holds the bound supp_id and is converted implicitly to
                    ' Integer.
                    Dim sid As Integer = cmbSupplier.SelectedValue

                    ' Begin transaction for safety
                    Dim tx As MySqlTransaction = dbConn.BeginTransaction()

                    ' Every command below is given tx, so any exception rolls back the deletes,
                    ' the postings and the balance changes together.
                    Try
                        ' Get list of all quick purchases for this supplier (non-cancelled)
                        Dim dtHeaders As New DataTable
                        ' The qualifying headers are read before the delete, so the list of
                        ' purchases to re-post is fixed before any ledger rows go.
                        Dim sqlH As String = "SELECT purchase_id, grand_total, payment_type, supp_inv_no, txn_date FROM purchase_header WHERE supp_id=@sid AND remarks='QUICK PURCHASE' AND (status='Active' OR status='Completed' OR status IS NULL)"
                        Dim cmdH As New MySqlCommand(sqlH, dbConn, tx)
                        cmdH.Parameters.AddWithValue("@sid", sid)
                        Dim daH As New MySqlDataAdapter(cmdH)
                        daH.Fill(dtHeaders)

                        ' 1. DELETE ALL QUICK PURCHASE ENTRIES
                        ' Removes explicit 'Quick Purchase' based on purchase_id OR quick cash payment text
                        Dim sqlDel As String = "DELETE FROM supplier_ledger WHERE supp_id=@sid AND (" &
                                               " purchase_id IN (SELECT h.purchase_id FROM purchase_header h WHERE h.supp_id=@sid AND h.remarks='QUICK PURCHASE')" &
                                               "  OR description LIKE 'Quick Purchase%'" &
                                               "  OR description LIKE 'Purchase (%) Inv:%'" &
                                               "  OR description LIKE '%Payment for Inv:%'" &
                                               "  OR description LIKE 'Quick Cash Purchase%'" &
                                               "  OR description LIKE 'Cash Paid for Inv:%'" &
                                               ")"

                        ' The delete removes rows tied to any quick-purchase header, plus any row
                        ' for this supplier whose description matches these patterns, even without
                        ' a purchase_id. Unlike dtHeaders, the subquery has no status filter, so
                        ' rows of cancelled quick purchases are removed and not rebuilt.
                        Dim cmdDel As New MySqlCommand(sqlDel, dbConn, tx)
                        cmdDel.Parameters.AddWithValue("@sid", sid)
                        cmdDel.ExecuteNonQuery()

                        ' Reset balance for rebuilding
                        For Each r As DataRow In dtHeaders.Rows
                            ' Only CREDIT purchases reduce the stored balance here. A NULL
                            ' payment_type becomes "" and is skipped. Step 3 later replaces the
                            ' balance outright, so this change matters only to code that reads
                            ' suppliers.balance before then.
                            If r("payment_type").ToString().ToUpper() = "CREDIT" Then
                                Dim gt As Decimal = Convert.ToDecimal(r("grand_total"))
                                Dim cmdSub As New MySqlCommand("UPDATE suppliers SET balance = balance - @amt WHERE supp_id=@sid", dbConn, tx)
                                cmdSub.Parameters.AddWithValue("@amt", gt)
                                cmdSub.Parameters.AddWithValue("@sid", sid)
                                cmdSub.ExecuteNonQuery()
                            End If
                        Next

                        ' 2. RE-SYNC PURCHASES
                        For Each r As DataRow In dtHeaders.Rows
                            Dim pid As Integer = Convert.ToInt32(r("purchase_id"))
                            Dim gt As Decimal = Convert.ToDecimal(r("grand_total"))
                            Dim pt As String = r("payment_type").ToString()
                            Dim inv As String = r("supp_inv_no").ToString()
                            Dim dt As Date = Convert.ToDateTime(r("txn_date"))
                            ' PostSupplierLedger receives dbConn and tx, so each re-posting is
                            ' part of the same transaction. A NULL grand_total or txn_date makes
                            ' the conversions above throw, which rolls the repair back.
                            PostSupplierLedger(sid, gt, pt, inv, pid, dt, dbConn, tx)
                        Next

                        ' 3. RECALCULATE FINAL BALANCE using a single efficient query

                        Dim sqlBal As String = "UPDATE suppliers SET balance = (SELECT IFNULL(SUM(credit)-SUM(debit), 0) FROM supplier_ledger WHERE supp_id=@sid) WHERE supp_id=@sid"
                        ' The balance becomes total credit minus total debit across all of the
                        ' supplier's ledger rows. For example, credits of 1500 and debits of 600
                        ' give 900. With no ledger rows, IFNULL yields 0.
                        Dim cmdBal As New MySqlCommand(sqlBal, dbConn, tx)
                        cmdBal.Parameters.AddWithValue("@sid", sid)
                        cmdBal.ExecuteNonQuery()

                        ' Nothing above is permanent until this commit.
                        tx.Commit()
                        MsgBox("Ledger Repaired Successfully!" & vbCrLf & "Duplicates removed and balance re-synchronized.", MsgBoxStyle.Information)
                        ' Reloading shows the repaired rows and the new balance. LoadLedger runs
                        ' its own ConnectDB and DisconnectDB.
                        LoadLedger(Nothing, Nothing)
                    Catch exInner As Exception
                        ' Rollback undoes the delete, the balance subtraction and any postings
                        ' already made.
                        tx.Rollback()
                        MsgBox("Repair Error: " & exInner.Message, MsgBoxStyle.Critical)
                    End Try
                End If
            Catch ex As Exception
                MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                ' This disconnect runs whether the repair committed, rolled back or never
                ' connected.
                DisconnectDB()
            End Try
        End If
    End Sub

End Class
