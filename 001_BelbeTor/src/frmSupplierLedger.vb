Imports MySql.Data.MySqlClient
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports System.Math

Partial Public Class frmSupplierLedger
    Inherits System.Windows.Forms.Form

#Region " Logic Code "

    ''' <summary>
    ''' Builds a supplier statement window entirely in code and drives it from its buttons. On load,
    ''' SetupLayout creates the controls, the theme is applied, and the supplier list is filled, in
    ''' that order because each step uses controls made by the one before. LoadLedger fills the grid
    ''' with one row per purchase or standalone ledger entry in the date range and sets the balance
    ''' and purchase labels. SaveReport and ShareLedger only read what the grid and labels currently
    ''' show, turning it into an HTML file or a clipboard image. RepairLedger rewrites a supplier's
    ''' quick-purchase ledger rows and balance in one transaction, then reruns LoadLedger.
    ''' </summary>
    Private Sub frmSupplierLedger_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Removes any controls already on the form, so the layout comes only from SetupLayout and
        ' a second load does not stack duplicates.
        Controls.Clear()

        Text = "Supplier Ledger / Statement"
        Size = New Size(1000, 700)
        StartPosition = FormStartPosition.CenterScreen

        SetupLayout()
        ' Runs after SetupLayout so the controls exist when the theme call reaches the form.
        modTheme.ApplyTheme(Me)
        ' Needs cmbSupplier, which SetupLayout has just created.
        LoadSuppliers()
    End Sub

    ''' <summary>
    ''' Creates every control in code and assigns it to the fields declared in the designer partial.
    ''' The other methods rely on those fields being set here, and on the Click handlers wired here.
    ''' </summary>
    Private Sub SetupLayout()
        ' Panel
        Dim pnl As New Panel()
        pnl.Dock = DockStyle.Top
        pnl.Height = 120
        pnl.BackColor = Color.White
        Controls.Add(pnl)

        ' Supplier Search
        Dim lblSupp As New Label() With {.Text = "Select Supplier:", .Location = New Point(20, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnl.Controls.Add(lblSupp)
        cmbSupplier = New ComboBox() With {.Location = New Point(150, 18), .Width = 300, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 11)}
        pnl.Controls.Add(cmbSupplier)
        btnSearch = New Button() With {.Text = "🔍", .Location = New Point(460, 18), .Size = New Size(40, 28), .BackColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
        pnl.Controls.Add(btnSearch)
        AddHandler btnSearch.Click, AddressOf OpenSearch

        ' --- Current Balance Display ---
        lblBalanceDisplay = New Label() With {
            .Text = "Current Balance: AED 0.00",
            .Location = New Point(510, 18),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = Color.DarkRed
        }
        pnl.Controls.Add(lblBalanceDisplay)

        ' --- Total Purchase Display ---
        lblTotalPurchase = New Label() With {
            .Text = "Total Purchase: AED 0.00",
            .Location = New Point(510, 35),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = Color.DarkBlue
        }
        pnl.Controls.Add(lblTotalPurchase)

        ' Dates
        Dim lblFrom As New Label() With {.Text = "From:", .Location = New Point(20, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnl.Controls.Add(lblFrom)
        dtpFrom = New DateTimePicker() With {.Location = New Point(70, 63), .Format = DateTimePickerFormat.Short, .Width = 130, .Font = New Font("Segoe UI", 11)}
        pnl.Controls.Add(dtpFrom)
        ' The start date defaults to the first day of the current month, while dtpTo keeps the
        ' picker's default of today, so the first Show covers month-to-date.
        dtpFrom.Value = New Date(Now.Year, Now.Month, 1)

        Dim lblTo As New Label() With {.Text = "To:", .Location = New Point(220, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnl.Controls.Add(lblTo)
        dtpTo = New DateTimePicker() With {.Location = New Point(270, 63), .Format = DateTimePickerFormat.Short, .Width = 130, .Font = New Font("Segoe UI", 11)}
        pnl.Controls.Add(dtpTo)

        ' Buttons
        btnShow = New Button() With {.Text = "👁 Show", .Location = New Point(420, 60), .Size = New Size(70, 45), .BackColor = modTheme.BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnl.Controls.Add(btnShow)
        AddHandler btnShow.Click, AddressOf LoadLedger

        btnPrint = New Button() With {.Text = "📄 Generate", .Location = New Point(495, 60), .Size = New Size(70, 45), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnl.Controls.Add(btnPrint)
        AddHandler btnPrint.Click, AddressOf SaveReport

        btnShare = New Button() With {.Text = "📱 Share", .Location = New Point(570, 60), .Size = New Size(70, 45), .BackColor = Color.FromArgb(37, 211, 102), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnl.Controls.Add(btnShare)
        AddHandler btnShare.Click, AddressOf ShareLedger

        btnRepair = New Button() With {
            .Text = "🛠️ Repair",
            .Location = New Point(645, 60),
            .Size = New Size(70, 45),
            .BackColor = Color.FromArgb(220, 53, 69),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        pnl.Controls.Add(btnRepair)
        AddHandler btnRepair.Click, AddressOf RepairLedger

        ' Grid
        gridLedger = New DataGridView()
        gridLedger.Dock = DockStyle.Fill
        gridLedger.ReadOnly = True
        gridLedger.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridLedger.RowHeadersVisible = False
        gridLedger.BackgroundColor = Color.WhiteSmoke
        gridLedger.EnableHeadersVisualStyles = False
        gridLedger.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridLedger.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridLedger.ColumnHeadersHeight = 40
        gridLedger.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        Controls.Add(gridLedger)
        ' Docking is laid out in reverse z-order, so bringing the Fill grid to the front makes it
        ' take only the space left below the top panel.
        gridLedger.BringToFront()
        ' With no placeholder new row, Rows.Count is zero when nothing is loaded, which the empty
        ' checks in SaveReport and ShareLedger depend on.
        gridLedger.AllowUserToAddRows = False

    End Sub

    ''' <summary>
    ''' Fills the supplier combo with id and company name, sorted by name. Any error is swallowed,
    ''' leaving the combo as it was with no message.
    ''' </summary>
    Public Sub LoadSuppliers()
        Dim dt As New DataTable
        Try
            If ConnectDB() = True Then
                Dim da As New MySqlDataAdapter("SELECT supp_id, company_name FROM suppliers ORDER BY company_name", dbConn)
                da.Fill(dt)
                ' The bound DataTable provides the supp_id values that LoadLedger and RepairLedger
                ' read through SelectedValue.
                cmbSupplier.DataSource = dt
                cmbSupplier.DisplayMember = "company_name"
                cmbSupplier.ValueMember = "supp_id"
            End If
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Shows the supplier list as a dialog and, on OK, selects the returned supplier in the combo.
    ''' </summary>
    Private Sub OpenSearch(sender As Object, e As EventArgs)
        Dim frm As New frmSupplierList
        If frm.ShowDialog() = DialogResult.OK Then
            ' Reloads the list first, so the SelectedValue assignment is matched against the
            ' current supplier rows.
            LoadSuppliers()
            cmbSupplier.SelectedValue = frm.SelectedID
        End If
    End Sub

    ''' <summary>
    ''' Loads the grouped ledger rows into the grid, then runs two more queries on the same
    ''' connection for the header labels. RepairLedger also calls it with Nothing arguments to
    ''' refresh after a commit.
    ''' </summary>
    Public Sub LoadLedger(sender As Object, e As EventArgs)
        ' Nothing is queried until a supplier is selected.
        If cmbSupplier.SelectedIndex = -1 Then Exit Sub

        Try
            If ConnectDB() = True Then

                ' Rows sharing a positive purchase_id collapse into one line, and every other
                ' entry stays on its own ledger_id line. MAX picks a single mapped description per
                ' group. Credits for cash or card purchases count as zero, so if a purchase has a
                ' credit of 500 described 'Purchase (CASH)...' and a debit of 500 described 'CASH
                ' Payment...', the line shows Debit 500 and Credit 0. Balance is the first item of
                ' a list ordered by ledger_id descending, so it is the group's newest running
                ' balance, returned as text. Date is also text (dd-mm-yyyy).
                Dim sql As String = "SELECT " &
                    "DATE_FORMAT(MAX(txn_date), '%d-%m-%Y') AS 'Date', " &
                    "MAX(CASE " &
                    "  WHEN description LIKE 'Purchase (CASH)%' OR description LIKE 'CASH Payment%' THEN 'Quick Purchase (CASH)' " &
                    "  WHEN description LIKE 'Purchase (CARD)%' OR description LIKE 'CARD Payment%' THEN 'Quick Purchase (CARD)' " &
                    "  WHEN description LIKE 'Purchase (CREDIT)%' THEN 'Quick Purchase (CREDIT)' " &
                    "  WHEN description LIKE 'Quick Cash Purchase%' OR description LIKE 'Cash Paid for Inv:%' THEN 'Quick Purchase (CASH)' " &
                    "  ELSE description " &
                    "END) AS 'Description', " &
                    "SUM(debit) AS 'Debit (Paid)', " &
                    "SUM(CASE WHEN description LIKE 'Purchase (CASH)%' OR description LIKE 'Purchase (CARD)%' OR description LIKE 'Quick Cash Purchase%' THEN 0 ELSE credit END) AS 'Credit (Purchased)', " &
                    "SUBSTRING_INDEX(GROUP_CONCAT(balance ORDER BY ledger_id DESC), ',', 1) AS 'Balance' " &
                    "FROM supplier_ledger WHERE supp_id=@sid " &
                    "AND DATE(txn_date) >= @d1 " &
                    "AND DATE(txn_date) <= @d2 " &
                    "GROUP BY " &
                    "  CASE " &
                    "    WHEN purchase_id > 0 THEN purchase_id " &
                    "    ELSE ledger_id " &
                    "  END " &
                    "ORDER BY MAX(txn_date), MAX(ledger_id)"

                Dim cmd As MySqlCommand = New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                ' Dates are passed as yyyy-MM-dd and compared with DATE(txn_date), so both ends
                ' are inclusive and the pickers' time of day is ignored.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))
                Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                gridLedger.DataSource = dt


                ' Columns are found by the SQL aliases, which the grid uses as column names;
                ' renaming an alias breaks these lookups and the ones in SaveReport.
                If gridLedger.Columns.Count > 0 Then
                    gridLedger.Columns("Debit (Paid)").DefaultCellStyle.ForeColor = Color.Green
                    gridLedger.Columns("Credit (Purchased)").DefaultCellStyle.ForeColor = Color.Red
                    gridLedger.Columns("Balance").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                End If

                ' This balance comes from the suppliers table, so it is the overall figure
                ' regardless of the chosen date range.
                Dim balCmd As New MySqlCommand("SELECT balance FROM suppliers WHERE supp_id=@sid", dbConn)
                balCmd.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                Dim bObj As Object = balCmd.ExecuteScalar()
                ' A missing supplier row (Nothing) or a NULL balance shows as 0.00.
                Dim bal As Decimal = If(IsDBNull(bObj) OrElse bObj Is Nothing, 0, Convert.ToDecimal(bObj))
                lblBalanceDisplay.Text = "Current Balance: AED " + bal.ToString("N2")

                ' Sums purchase header totals in the same inclusive range, counting only Active,
                ' Completed or unset status. With no matching rows SUM returns NULL, which becomes
                ' 0 below.
                Dim purchSql As String = "SELECT SUM(grand_total) FROM purchase_header " &
                                         "WHERE supp_id=@sid AND DATE(txn_date) BETWEEN @d1 AND @d2 " &
                                         "AND (status = 'Active' OR status = 'Completed' OR status IS NULL)"

                Dim purchCmd As New MySqlCommand(purchSql, dbConn)
                purchCmd.Parameters.AddWithValue("@sid", cmbSupplier.SelectedValue)
                purchCmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                purchCmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))

                Dim purchObj As Object = purchCmd.ExecuteScalar()
                Dim purchAmt As Decimal = If(IsDBNull(purchObj) OrElse purchObj Is Nothing, 0, Convert.ToDecimal(purchObj))
                ' This label text replaces the initial "Total Purchase" caption and is later
                ' copied verbatim into the HTML summary.
                lblTotalPurchase.Text = "Total Purchase (Period): AED " + purchAmt.ToString("N2")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Runs whether the queries succeeded or not, so the shared connection is released
            ' after every attempt.
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the grid as a timestamped HTML file under the bill folder's Suppliers subfolder and
    ''' opens it in the default handler. The page includes a print button hidden in print output.
    ''' </summary>
    Public Sub SaveReport(sender As Object, e As EventArgs)
        If gridLedger.Rows.Count = 0 Then
            MsgBox("No data to export.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try
            ' Get Supplier Name for folder and file name
            Dim supName As String = Regex.Replace(cmbSupplier.Text, "[\\/:*?""<>|]", "").Trim()
            Dim baseFolder As String
            ' An unset BillSaveFolder setting falls back to a fixed folder on the C drive.
            If String.IsNullOrEmpty(My.Settings.BillSaveFolder) Then
                baseFolder = "C:\POS_Bills"
            Else
                baseFolder = My.Settings.BillSaveFolder
            End If

            ' Trimming the trailing backslash keeps the joined path from containing a doubled
            ' separator.
            Dim supFolder As String = baseFolder.TrimEnd("\"c) & "\Suppliers\" & supName
            If Not Directory.Exists(supFolder) Then Directory.CreateDirectory(supFolder)

            ' The timestamp is to the second, so two exports within the same second share a name
            ' and the later write replaces the earlier file.
            Dim filePath As String = supFolder & "\Statement_" & Now.ToString("yyyyMMdd_HHmmss") & ".html"
            Dim sb As New System.Text.StringBuilder

            ' HTML Structure
            sb.Append("<html><head><title>Supplier Statement: " & cmbSupplier.Text & "</title>")
            sb.Append("<style>")
            sb.Append("body { font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif; padding: 20px; color: #333; }")
            sb.Append("h1 { color: #0078D7; border-bottom: 2px solid #eee; padding-bottom: 10px; }")
            sb.Append("table { width: 100%; border-collapse: collapse; margin-top: 20px; }")
            sb.Append("th, td { border: 1px solid #ddd; padding: 10px; text-align: left; }")
            sb.Append("th { background-color: #f4f4f4; color: #333; }")
            sb.Append(".red { color: #D32F2F; } .green { color: #388E3C; font-weight: bold; } .bal { font-weight: bold; background: #fdfdfd; }")
            sb.Append(".summary { font-size: 1.2em; font-weight: bold; margin-top: 20px; padding: 15px; background: #f8f9fa; border-radius: 5px; }")
            ' Hides anything marked no-print, such as the button below, when the page is printed
            ' or saved as PDF.
            sb.Append("@media print { .no-print { display: none !important; } }")
            sb.Append("</style></head><body>")

            sb.Append("<div class='no-print' style='margin-bottom: 20px;'><button onclick='window.print()' style='padding: 10px 20px; font-size: 16px; background: #28a745; color: white; border: none; border-radius: 5px; cursor: pointer;'>🖨️ Print / Save as PDF</button></div>")

            sb.Append("<h1>Supplier Statement: " & cmbSupplier.Text & "</h1>")
            sb.Append("<p><strong>Period:</strong> " & dtpFrom.Value.ToString("dd-MMM-yyyy") & " to " & dtpTo.Value.ToString("dd-MMM-yyyy") & "</p>")

            sb.Append("<table><tr>")
            ' Header
            For Each col As DataGridViewColumn In gridLedger.Columns
                sb.Append("<th>" & col.HeaderText & "</th>")
            Next
            sb.Append("</tr>")

            ' Rows
            For Each row As DataGridViewRow In gridLedger.Rows
                ' Guards against a placeholder row, though AllowUserToAddRows is off.
                If Not row.IsNewRow Then
                    sb.Append("<tr>")
                    For Each cell As DataGridViewCell In row.Cells
                        Dim txt As String = If(cell.Value IsNot Nothing, cell.Value.ToString(), "")
                        ' Only positive numeric amounts get a colour class; blank, zero or
                        ' non-numeric text counts as 0 and falls through to a plain cell. Continue
                        ' For skips that plain append once a styled cell is written.
                        If gridLedger.Columns(cell.ColumnIndex).Name = "Credit (Purchased)" Then
                            ' Credit is debt we owe
                            If CDbl(If(IsNumeric(txt), txt, 0)) > 0 Then sb.Append("<td class='red'>" & txt & "</td>") : Continue For
                        ElseIf gridLedger.Columns(cell.ColumnIndex).Name = "Debit (Paid)" Then
                            ' Debit is a payment we made
                            If CDbl(If(IsNumeric(txt), txt, 0)) > 0 Then sb.Append("<td class='green'>" & txt & "</td>") : Continue For
                        ElseIf gridLedger.Columns(cell.ColumnIndex).Name = "Balance" Then
                            sb.Append("<td class='bal'>" & txt & "</td>") : Continue For
                        End If
                        sb.Append("<td>" & txt & "</td>")
                    Next
                    sb.Append("</tr>")
                End If
            Next
            sb.Append("</table>")

            ' Summary footer
            sb.Append("<div class='summary'>" & lblBalanceDisplay.Text & " | " & lblTotalPurchase.Text & "</div>")

            sb.Append("</body></html>")

            File.WriteAllText(filePath, sb.ToString())
            MsgBox("Report generated successfully!" & vbCrLf & "Path: " & filePath, MsgBoxStyle.Information)
            ' UseShellExecute must be true on modern .NET to open a document file with its
            ' associated program.
            Process.Start(New ProcessStartInfo(filePath) With {.UseShellExecute = True})

        Catch ex As Exception
            MsgBox("Error Exporting: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the grid to a bitmap, adds a 100-pixel title band above it, and puts the combined
    ''' image on the clipboard.
    ''' </summary>
    Private Sub ShareLedger(sender As Object, e As EventArgs)
        If gridLedger.Rows.Count = 0 Then
            MsgBox("No data to share.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try
            ' Width is the visible columns plus RowHeadersWidth plus a 20-pixel margin; height is
            ' the visible rows plus the column header plus 20.
            Dim totalWidth = gridLedger.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Sum(Function(c) c.Width) + gridLedger.RowHeadersWidth + 20
            Dim totalHeight = gridLedger.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + gridLedger.ColumnHeadersHeight + 20

            Using bmp As New Bitmap(totalWidth, totalHeight)
                ' The grid only paints what fits its current size, so it is undocked and sized to
                ' hold every row while drawing, then restored.
                Dim oldDock As DockStyle = gridLedger.Dock
                Dim oldSize As Size = gridLedger.Size
                gridLedger.Dock = DockStyle.None
                gridLedger.Size = New Size(totalWidth, totalHeight)
                Try
                    gridLedger.DrawToBitmap(bmp, New Rectangle(0, 0, totalWidth, totalHeight))
                Finally
                    gridLedger.Size = oldSize
                    gridLedger.Dock = oldDock
                End Try

                ' The band holds three text lines drawn at y 20, 50 and 75, so the grid image is
                ' placed at y 100 beneath them.
                Dim headerHeight As Integer = 100
                ' The clipboard keeps this image itself under Mono, so it stays undisposed.
                Dim finalBmp As New Bitmap(totalWidth, totalHeight + headerHeight)
                Using g As Graphics = Graphics.FromImage(finalBmp),
                      titleFont As New Font("Segoe UI", 16, FontStyle.Bold),
                      suppFont As New Font("Segoe UI", 12),
                      periodFont As New Font("Segoe UI", 10)
                    g.Clear(Color.WhiteSmoke)
                    g.DrawString("SUPPLIER STATEMENT", titleFont, Brushes.Black, 20, 20)
                    g.DrawString("Supplier: " & cmbSupplier.Text, suppFont, Brushes.Black, 20, 50)
                    g.DrawString("Period: " & dtpFrom.Value.ToString("dd MMM yyyy") & " to " & dtpTo.Value.ToString("dd MMM yyyy"), periodFont, Brushes.Gray, 20, 75)
                    g.DrawImage(bmp, 0, headerHeight)
                End Using

                Clipboard.SetImage(finalBmp)
            End Using
            MsgBox("Statement image copied to clipboard. You can now paste it into WhatsApp or Email.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("Error sharing Ledger: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, and inside one transaction, it deletes the supplier's purchase-related
    ''' ledger rows and reposts each valid purchase through PostSupplierLedger. It then sets
    ''' the stored balance to the ledger's credit minus debit.
    ''' </summary>
    Private Sub RepairLedger(sender As Object, e As EventArgs)
        If cmbSupplier.SelectedIndex = -1 Then Exit Sub

        If MsgBox("Are you sure you want to REPAIR this Supplier's Ledger?" & vbCrLf & vbCrLf &
                  "- This will remove all duplicate 'Quick Purchase' entries." & vbCrLf &
                  "- It will re-synchronize the ledger with the Purchase History." & vbCrLf &
                  "- It will recalculate the current balance." & vbCrLf & vbCrLf &
                  "This action is permanent.", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Repair Tool") = MsgBoxResult.No Then Exit Sub

        Try
            If ConnectDB() = True Then
                ' SelectedValue holds the bound supp_id and is converted to Integer here.
                Dim sid As Integer = cmbSupplier.SelectedValue
                ' Every delete, update and repost below uses this transaction, so either all of
                ' them commit together or the rollback undoes them all.
                Dim tx As MySqlTransaction = dbConn.BeginTransaction()

                Try
                    ' 1. Identify all valid purchase records
                    Dim dtP As New DataTable()
                    ' Stock and quick purchase headers with Active, Completed or unset status
                    ' are reposted later.
                    Dim sqlP As String = "SELECT purchase_id, grand_total, payment_type, supp_inv_no, txn_date FROM purchase_header WHERE supp_id=@sid AND (status='Active' OR status='Completed' OR status IS NULL)"
                    Dim cmdP As New MySqlCommand(sqlP, dbConn, tx)
                    cmdP.Parameters.AddWithValue("@sid", sid)
                    Dim daP As New MySqlDataAdapter(cmdP)
                    daP.Fill(dtP)

                    ' 2. Purge purchase-related ledger entries (both by linkage and by keywords)
                    Dim sqlDel As String = "DELETE FROM supplier_ledger WHERE supp_id=@sid AND (" &
                                           "  purchase_id IN (SELECT h.purchase_id FROM purchase_header h WHERE h.supp_id=@sid AND h.remarks='QUICK PURCHASE') " &
                                           "  OR description LIKE 'Quick Purchase%' " &
                                           "  OR description LIKE 'Purchase (%) Inv:%' " &
                                           "  OR description LIKE 'Voided Purchase Reversal%' " &
                                           "  OR description LIKE '%Payment for Inv:%' " &
                                           "  OR description LIKE 'Quick Cash Purchase%' " &
                                           "  OR description LIKE 'Cash Paid for Inv:%')"
                    Dim cmdD As New MySqlCommand(sqlDel, dbConn, tx)
                    cmdD.Parameters.AddWithValue("@sid", sid)
                    cmdD.ExecuteNonQuery()

                    ' 3. Take credit purchases back out of the balance
                    For Each rowP As DataRow In dtP.Rows
                        ' Only CREDIT purchases reduce the stored balance here; cash and card ones
                        ' are left alone.
                        If rowP("payment_type").ToString().ToUpper() = "CREDIT" Then
                            Dim amt As Decimal = Convert.ToDecimal(rowP("grand_total"))
                            Dim cmdU As New MySqlCommand("UPDATE suppliers SET balance = balance - @amt WHERE supp_id=@sid", dbConn, tx)
                            cmdU.Parameters.AddWithValue("@amt", amt)
                            cmdU.Parameters.AddWithValue("@sid", sid)
                            cmdU.ExecuteNonQuery()
                        End If
                    Next

                    ' 4. Re-apply purchases
                    For Each rowP As DataRow In dtP.Rows
                        Dim pid As Integer = Convert.ToInt32(rowP("purchase_id"))
                        Dim amt As Decimal = Convert.ToDecimal(rowP("grand_total"))
                        Dim ptype As String = rowP("payment_type").ToString()
                        Dim invNo As String = rowP("supp_inv_no").ToString()
                        Dim txDate As Date = Convert.ToDateTime(rowP("txn_date"))
                        ' PostSupplierLedger receives the open connection and transaction along
                        ' with each purchase's amount, type, invoice number, id and date.
                        PostSupplierLedger(sid, amt, ptype, invNo, pid, txDate, dbConn, tx)
                    Next

                    ' 5. Final Balance Cross-Check
                    Dim sqlSync As String = "UPDATE suppliers SET balance = (SELECT IFNULL(SUM(credit)-SUM(debit), 0) FROM supplier_ledger WHERE supp_id=@sid) WHERE supp_id=@sid"
                    Dim cmdS As New MySqlCommand(sqlSync, dbConn, tx)
                    cmdS.Parameters.AddWithValue("@sid", sid)
                    cmdS.ExecuteNonQuery()

                    tx.Commit()
                    MsgBox("Ledger Repaired Successfully!" & vbCrLf & "Duplicates removed and balance re-synchronized.", MsgBoxStyle.Information)
                    ' The refresh opens and closes the connection itself, so the Finally below
                    ' disconnects a second time.
                    LoadLedger(Nothing, Nothing)
                Catch ex As Exception
                    ' Undoes the delete and all balance and ledger writes, leaving the supplier as
                    ' it was before Repair.
                    tx.Rollback()
                    MsgBox("Repair Error: " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception
            MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

#End Region

End Class
