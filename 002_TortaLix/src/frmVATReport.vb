Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.IO

Public Class frmVATReport

    ' Declare controls globally
    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker
    Private btnLoad, btnExportDetailed, btnExportSimple As Button
    Private tabControl As TabControl
    Private gridSales, gridPurchases As DataGridView
    Private lblSalesExcl, lblSalesVat, lblPurchExcl, lblPurchVat As Label
    Private lblNetPayable, lblNetStatus As Label
    Private loadedFrom, loadedTo As Date

    ''' <summary>
    ''' Clearing the control collection first means SetupLayout builds the only controls on the
    ''' form, so the docking order it sets up is the whole layout. The date defaults further down
    ''' must come after SetupLayout, because the pickers do not exist until it creates them. On 17
    ''' March, for example, the range becomes 1 March to 17 March, and LoadData then fills both
    ''' grids and all cards for that span.
    ''' </summary>
    Private Sub frmVATReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Controls.Clear() ' Fresh start
        
        ' Professional Window Setup
        Me.Text = "Comprehensive VAT Return Report"
        ' This size only applies if the window is later restored, because the form opens maximised
        ' at the top-left corner.
        Me.Size = New Size(800, 700) 
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.WhiteSmoke

        ' 1. SETUP MODERN LAYOUT
        SetupLayout()
        ' ApplyTheme receives the form only after SetupLayout has added every panel, grid and
        ' label, so it can reach all of them.
        ApplyTheme(Me) 
        
        ' 2. DEFAULT DATE RANGE (Current Month)
        dtpFrom.Value = New DateTime(Now.Year, Now.Month, 1)
        dtpTo.Value = Now.Date

        ' 3. PERFORM INITIAL DATA LOAD
        LoadData()
    End Sub

    ''' <summary>
    ''' Builds the whole screen in code. The controls kept in fields are the ones LoadData and the
    ''' export routines read or write later; the rest are local because nothing touches them again.
    ''' </summary>
    Private Sub SetupLayout()
        ' --- TOP HEADER: DATE PICKERS AND BUTTONS ---
        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.White}
        Me.Controls.Add(pnlHeader)

        Dim lblFrom As New Label With {.Text = "From:", .Location = New Point(10, 25), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        dtpFrom = New DateTimePicker With {.Location = New Point(70, 21), .Width = 120, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 12)}

        Dim lblTo As New Label With {.Text = "To:", .Location = New Point(200, 25), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        dtpTo = New DateTimePicker With {.Location = New Point(240, 21), .Width = 120, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 12)}

        btnLoad = New Button With {.Text = "REFRESH", .Location = New Point(380, 18), .Size = New Size(90, 38), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Regular)}
        ' LoadData has optional sender and EventArgs parameters, so the same routine serves both
        ' as this Click handler and as the direct call from the Load event.
        AddHandler btnLoad.Click, AddressOf LoadData

        ' Detailed Export (CSV)
        btnExportDetailed = New Button With {.Text = "DETAILED", .Location = New Point(475, 18), .Size = New Size(105, 38), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Regular)}
        AddHandler btnExportDetailed.Click, AddressOf ExportToCSV

        ' Summary Export (CSV)
        btnExportSimple = New Button With {.Text = "SUMMARY", .Location = New Point(585, 18), .Size = New Size(100, 38), .BackColor = Color.DarkSlateBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Regular)}
        AddHandler btnExportSimple.Click, AddressOf ExportSimpleReport

        ' The header children use fixed pixel positions rather than docking, so their
        ' left-to-right order comes from the Location values, not from the order they are added
        ' here.
        pnlHeader.Controls.AddRange({lblFrom, dtpFrom, lblTo, dtpTo, btnLoad, btnExportDetailed, btnExportSimple})

        ' --- METRICS DISPLAY (TOP CARDS) ---
        Dim pnlMetrics As New Panel With {
            .Dock = DockStyle.Top, 
            .Height = 130, 
            .BackColor = Color.WhiteSmoke, 
            .Padding = New Padding(15)
        }
        ' The metrics cards dock inside this panel, and its Padding of 15 keeps them that far from
        ' its edges.
        Me.Controls.Add(pnlMetrics)
        pnlHeader.SendToBack()

        ' Card 1: Output VAT (Sales)
        Dim pnlSales As New Panel With {.Width = 240, .Dock = DockStyle.Left, .BackColor = Color.FromArgb(235, 245, 255), .BorderStyle = BorderStyle.FixedSingle}
        Dim lblSalesHead As New Label With {.Text = "OUTPUT VAT (SALES)", .Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 215)}
        ' The card title is docked Top at 30 pixels high, so the two value labels start at y=40
        ' and y=75 to sit below it.
        lblSalesExcl = New Label With {.Text = "Excl VAT: AED 0.00", .Location = New Point(10, 40), .AutoSize = True, .Font = New Font("Segoe UI", 11)}
        lblSalesVat = New Label With {.Text = "VAT Total: AED 0.00", .Location = New Point(10, 75), .AutoSize = True, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 215)}
        pnlSales.Controls.AddRange({lblSalesHead, lblSalesExcl, lblSalesVat})
        
        ' Spacer
        Dim spc1 As New Panel With {.Width = 15, .Dock = DockStyle.Left}

        ' Card 2: Input VAT (Purchases)
        Dim pnlPurchases As New Panel With {.Width = 240, .Dock = DockStyle.Left, .BackColor = Color.FromArgb(255, 245, 235), .BorderStyle = BorderStyle.FixedSingle}
        Dim lblPurchHead As New Label With {.Text = "INPUT VAT (PURCHASES)", .Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.DarkOrange}
        lblPurchExcl = New Label With {.Text = "Excl VAT: AED 0.00", .Location = New Point(10, 40), .AutoSize = True, .Font = New Font("Segoe UI", 11)}
        lblPurchVat = New Label With {.Text = "VAT Total: AED 0.00", .Location = New Point(10, 75), .AutoSize = True, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.DarkOrange}
        pnlPurchases.Controls.AddRange({lblPurchHead, lblPurchExcl, lblPurchVat})
        
        ' Spacer
        Dim spc2 As New Panel With {.Width = 15, .Dock = DockStyle.Left}

        ' Card 3: NET VAT PAYABLE/REFUNDABLE
        Dim pnlNet As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(235, 255, 240), .BorderStyle = BorderStyle.FixedSingle}
        ' LoadData rewrites this label's text and colour to show whether the net figure is payable
        ' or refundable.
        lblNetStatus = New Label With {.Text = "NET VAT PAYABLE", .Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.SeaGreen}
        lblNetPayable = New Label With {.Text = "AED 0.00", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 24, FontStyle.Bold), .ForeColor = Color.SeaGreen}
        pnlNet.Controls.AddRange({lblNetStatus, lblNetPayable})

        ' Add to pnlMetrics in reverse order for Z-index dock stacking
        pnlMetrics.Controls.Add(pnlNet)
        pnlMetrics.Controls.Add(spc2)
        pnlMetrics.Controls.Add(pnlPurchases)
        pnlMetrics.Controls.Add(spc1)
        pnlMetrics.Controls.Add(pnlSales)

        ' --- TAB CONTROL FOR DATA GRIDS ---
        tabControl = New TabControl With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        Me.Controls.Add(tabControl)
        ' BringToFront moves the Fill-docked tab control to the front of the z-order, so it is
        ' docked last and takes only the space left below the Top panels instead of covering them.
        tabControl.BringToFront()

        ' 1. Sales Tab
        Dim tabSales As New TabPage("🧾 OUTPUT VAT DETAILS (SALES)")
        ' Each tab gets its own grid instance. Both grids share the same styling and the same
        ' CellFormatting handler.
        gridSales = CreateDataGrid()
        tabSales.Controls.Add(gridSales)
        tabControl.TabPages.Add(tabSales)

        ' 2. Purchases Tab
        Dim tabPurch As New TabPage("📦 INPUT VAT DETAILS (PURCHASES)")
        gridPurchases = CreateDataGrid()
        tabPurch.Controls.Add(gridPurchases)
        tabControl.TabPages.Add(tabPurch)
    End Sub

    ''' <summary>
    ''' Produces a read-only grid with whole-row selection, intended for binding to a DataTable.
    ''' Column names are not defined here; they come from the column aliases in LoadData's queries.
    ''' </summary>
    Private Function CreateDataGrid() As DataGridView
        Dim grd As New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        grd.RowTemplate.Height = 35
        grd.DefaultCellStyle.Font = New Font("Segoe UI", 11)
        grd.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        grd.EnableHeadersVisualStyles = False
        grd.ColumnHeadersHeight = 45
        grd.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        grd.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grd.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        ' FormatGridRows is attached to both grids and uses its sender to tell which grid is
        ' painting.
        AddHandler grd.CellFormatting, AddressOf FormatGridRows
        Return grd
    End Function

    ''' <summary>
    ''' Runs two parameterised queries, binds the results to the grids, and sums each table to fill
    ''' the cards. The final net figure depends on both sums being ready. Whatever happens, Finally
    ''' calls DisconnectDB, even when ConnectDB returned False. If anything fails, the grids and
    ''' labels keep their previous contents and a message is shown.
    ''' </summary>
    Private Sub LoadData(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                ' Both dates are passed as yyyy-MM-dd strings. BETWEEN includes both ends, so a
                ' single-day range works when From and To are the same day.
                Dim d1 As String = dtpFrom.Value.ToString("yyyy-MM-dd")
                Dim d2 As String = dtpTo.Value.ToString("yyyy-MM-dd")

                ' --------------------------------------------------------
                ' 1. LOAD SALES (OUTPUT VAT) - Using mandatory 'Excl VAT' + 'VAT Amount' = 'Total' structure
                ' --------------------------------------------------------
                Dim salesDayExpr As String = GetBusinessDaySQL("h.invoice_date")
                ' Each quoted alias becomes a DataTable column name, which FormatGridRows and both
                ' exports look up by exact text, so renaming an alias means changing those lookups
                ' too. The POS keeps VAT and discount on the header, so each line takes the header's
                ' amounts in proportion to its share of the bill. Every
                ' amount is wrapped in IFNULL so no cell is ever DBNull. The inner join drops
                ' detail lines that have no header, while the left joins keep lines whose product
                ' or customer is missing and label them instead. Headers marked VAT_HIDDEN are
                ' left out.
                Dim sqlSales As String = "SELECT " &
                                         "IFNULL(h.invoice_no, 'N/A') AS 'Invoice No', " &
                                         "DATE_FORMAT(h.invoice_date, '%d-%m-%Y') AS 'Date', " &
                                         "IFNULL(c.name, 'Walking Customer') AS 'Customer/TRN', " &
                                         "IFNULL(p.item_name, 'General Item') AS 'Item Name', " &
                                         "IFNULL(d.qty, 0) AS 'Qty', " &
                                         "IFNULL(ROUND(h.total_amount_excl_vat * d.total_amt / s.st, 2), 0) AS 'Excl VAT', " &
                                         "IFNULL(ROUND(h.total_vat_amount * d.total_amt / s.st, 2), 0) AS 'VAT Amount', " &
                                         "IFNULL(ROUND(h.grand_total * d.total_amt / s.st, 2), 0) AS 'Total' " &
                                         "FROM sales_details d " &
                                         "JOIN (SELECT invoice_id, NULLIF(SUM(total_amt), 0) AS st FROM sales_details GROUP BY invoice_id) s ON s.invoice_id = d.invoice_id " &
                                         "JOIN sales_header h ON d.invoice_id = h.invoice_id " &
                                         "LEFT JOIN products p ON d.prod_id = p.prod_id " &
                                         "LEFT JOIN customers c ON h.cust_id = c.cust_id " &
                                         "WHERE " & salesDayExpr & " BETWEEN @d1 AND @d2 AND IFNULL(h.remarks, '') != 'VAT_HIDDEN' " &
                                         "ORDER BY h.invoice_date"

                ' The day expression is spliced into the SQL text, whereas the dates travel as the
                ' @d1 and @d2 parameters.
                Dim cmdSales As New MySqlCommand(sqlSales, dbConn)
                cmdSales.Parameters.AddWithValue("@d1", d1)
                cmdSales.Parameters.AddWithValue("@d2", d2)
                Dim daSales As New MySqlDataAdapter(cmdSales)
                Dim dtSales As New DataTable()
                daSales.Fill(dtSales)
                gridSales.DataSource = dtSales

                Dim totalSalesEx As Decimal = 0
                Dim totalSalesVat As Decimal = 0
                ' Because of IFNULL in the query, Convert.ToDecimal never receives DBNull here.
                ' Negative lines, such as returns, reduce the totals.
                For Each r As DataRow In dtSales.Rows
                    totalSalesEx += Convert.ToDecimal(r("Excl VAT"))
                    totalSalesVat += Convert.ToDecimal(r("VAT Amount"))
                Next
                lblSalesExcl.Text = "Excl VAT: AED " & totalSalesEx.ToString("N2")
                lblSalesVat.Text = "VAT Total: AED " & totalSalesVat.ToString("N2")

                ' --------------------------------------------------------
                ' 2. LOAD PURCHASES (INPUT VAT) - Using mandatory 'Excl VAT' + 'VAT Amount' = 'Total' structure
                ' --------------------------------------------------------
                Dim purchaseDayExpr As String = GetBusinessDaySQL("h.txn_date")
                ' This query has the same column layout and alias names as the sales query apart
                ' from Supplier/TRN, so the grid formatting and the exports treat both tables
                ' alike. It has no remarks filter.
                Dim sqlPurchases As String = "SELECT " &
                                             "IFNULL(h.supp_inv_no, 'N/A') AS 'Invoice No', " &
                                             "DATE_FORMAT(h.txn_date, '%d-%m-%Y') AS 'Date', " &
                                             "IFNULL(s.company_name, 'Cash Supplier') AS 'Supplier/TRN', " &
                                             "IFNULL(p.item_name, 'General Purchase') AS 'Item Name', " &
                                             "IFNULL(d.qty, 0) AS 'Qty', " &
                                             "(IFNULL(d.total_amt, 0) - IFNULL(d.vat_amt, 0)) AS 'Excl VAT', " &
                                             "IFNULL(d.vat_amt, 0) AS 'VAT Amount', " &
                                             "IFNULL(d.total_amt, 0) AS 'Total' " &
                                             "FROM purchase_details d " &
                                             "JOIN purchase_header h ON d.purchase_id = h.purchase_id " &
                                             "LEFT JOIN products p ON d.prod_id = p.prod_id " &
                                             "LEFT JOIN suppliers s ON h.supp_id = s.supp_id " &
                                             "WHERE " & purchaseDayExpr & " BETWEEN @d1 AND @d2 " &
                                             "ORDER BY h.txn_date"

                Dim cmdPurch As New MySqlCommand(sqlPurchases, dbConn)
                cmdPurch.Parameters.AddWithValue("@d1", d1)
                cmdPurch.Parameters.AddWithValue("@d2", d2)
                Dim daPurch As New MySqlDataAdapter(cmdPurch)
                Dim dtPurch As New DataTable()
                daPurch.Fill(dtPurch)
                gridPurchases.DataSource = dtPurch

                Dim totalPurchEx As Decimal = 0
                Dim totalPurchVat As Decimal = 0
                For Each r As DataRow In dtPurch.Rows
                    totalPurchEx += Convert.ToDecimal(r("Excl VAT"))
                    totalPurchVat += Convert.ToDecimal(r("VAT Amount"))
                Next
                lblPurchExcl.Text = "Excl VAT: AED " & totalPurchEx.ToString("N2")
                lblPurchVat.Text = "VAT Total: AED " & totalPurchVat.ToString("N2")

                ' --------------------------------------------------------
                ' 3. NET VAT PAYABLE/REFUNDABLE CALCULATION: SALES VAT - PURCHASE VAT
                ' --------------------------------------------------------
                Dim netVat As Decimal = totalSalesVat - totalPurchVat
                ' The amount is shown without a sign; the heading text and the colour are what
                ' tell payable from refundable. ExportToCSV copies both labels as they stand.
                lblNetPayable.Text = "AED " & Math.Abs(netVat).ToString("N2")
                
                If netVat >= 0 Then
                    lblNetStatus.Text = "NET VAT PAYABLE (TO GOVT)"
                    lblNetStatus.ForeColor = Color.IndianRed
                    lblNetPayable.ForeColor = Color.IndianRed
                Else
                    ' Refund path
                    lblNetStatus.Text = "NET VAT REFUNDABLE (FROM GOVT)"
                    lblNetStatus.ForeColor = Color.SeaGreen
                    lblNetPayable.ForeColor = Color.SeaGreen
                End If
                loadedFrom = dtpFrom.Value
                loadedTo = dtpTo.Value
            End If
        Catch ex As Exception
            MsgBox("Error loading VAT Report: " & ex.Message, vbCritical, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Runs for every cell each time it is painted. It changes only the displayed text, so the
    ''' underlying cell Value, which the exports read, stays a raw number.
    ''' </summary>
    Private Sub FormatGridRows(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim grd As DataGridView = CType(sender, DataGridView)
        ' A negative RowIndex refers to the header row, which has no data to format.
        If e.RowIndex >= 0 Then
            Dim colName As String = grd.Columns(e.ColumnIndex).Name
            If colName = "Excl VAT" Or colName = "VAT Amount" Or colName = "Total" Then
                If IsNumeric(e.Value) Then
                    ' N2 follows the current culture, so 1234.5 shows as "1,234.50" under an
                    ' English culture.
                    e.Value = Convert.ToDecimal(e.Value).ToString("N2")
                    e.FormattingApplied = True
                    ' This sets the whole column's style and is repeated for every cell, which
                    ' leaves the column right-aligned regardless of which cell triggered it.
                    grd.Columns(e.ColumnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                
                ' Colour Returns (Negative Total) in Red 
                If Convert.ToDecimal(grd.Rows(e.RowIndex).Cells("Total").Value) < 0 Then
                    grd.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Color.IndianRed
                End If
            End If
            If colName = "Qty" Then grd.Columns(e.ColumnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If
    End Sub

    ''' <summary>
    ''' Writes both grids line by line, each section followed by a totals row, and ends with the net
    ''' line copied from the cards. The rows reflect the most recent LoadData rather than a fresh
    ''' query. Company details come from a separate short database lookup made before the file is
    ''' built.
    ''' </summary>
    Private Sub ExportToCSV(sender As Object, e As EventArgs)
        Dim sfd As New SaveFileDialog With {.Filter = "CSV File|*.csv", .FileName = "VAT_Report_" & Now.ToString("yyyyMMdd") & ".csv"}
        If sfd.ShowDialog() = DialogResult.OK Then
            Try
                Dim sb As New StringBuilder()
                ' The fallback name is used whenever GlobalCompanyName is empty and the
                ' company_info lookup below returns no row or fails.
                Dim compName As String = If(String.IsNullOrEmpty(GlobalCompanyName), "Your Company Name", GlobalCompanyName)
                Dim trnNum As String = ""

                ' Any error in this inner block is caught and ignored, so a failed lookup still
                ' produces a file, with the fallback name and an empty TRN. Finally releases the
                ' connection in every case.
                Try
                    If ConnectDB() Then
                        Dim cmdComp As New MySqlCommand("SELECT company_name, trn_number FROM company_info LIMIT 1", dbConn)
                        Dim rdr = cmdComp.ExecuteReader()
                        If rdr.Read() Then
                            compName = rdr("company_name").ToString()
                            trnNum = rdr("trn_number").ToString()
                        End If
                        rdr.Close()
                    End If
                Catch
                Finally
                    DisconnectDB()
                End Try

                sb.AppendLine("DETAILED VAT TRANSACTION REPORT")
                sb.AppendLine("Company: " & compName)
                sb.AppendLine("TRN: " & trnNum)
                ' The period line shows the range of the most recent load, in dd-MMM-yyyy form.
                sb.AppendLine("Period: " & loadedFrom.ToString("dd-MMM-yyyy") & " to " & loadedTo.ToString("dd-MMM-yyyy"))
                sb.AppendLine()

                ' --- EXPORT SALES (OUTPUT VAT) ---
                sb.AppendLine("--- OUTPUT VAT (SALES) ---")
                sb.AppendLine("Invoice No,Date,Customer/TRN,Item Name,Qty,Excl VAT,VAT Amount,Total")

                Dim sTotalQty As Decimal = 0, sTotalEx As Decimal = 0, sTotalVat As Decimal = 0, sTotalTot As Decimal = 0
                For Each row As DataGridViewRow In gridSales.Rows
                    ' AllowUserToAddRows is False, so IsNewRow is never true in practice; the
                    ' check just keeps the loop independent of that setting.
                    If Not row.IsNewRow Then
                        ' GetSafeDec turns missing or unparsable values into 0, so one bad cell
                        ' cannot stop the export.
                        Dim rQty As Decimal = GetSafeDec(row.Cells("Qty").Value)
                        Dim rEx As Decimal = GetSafeDec(row.Cells("Excl VAT").Value)
                        Dim rVat As Decimal = GetSafeDec(row.Cells("VAT Amount").Value)
                        Dim rNet As Decimal = GetSafeDec(row.Cells("Total").Value)

                        sTotalQty += rQty : sTotalEx += rEx : sTotalVat += rVat : sTotalTot += rNet

                        ' F2 produces no grouping commas, so a number like 1234.5 is written as
                        ' 1234.50 and stays in one CSV column. The name columns go through
                        ' CleanCSV for the same reason, while Invoice No and Date are written as
                        ' they are.
                        Dim line As String = $"{row.Cells("Invoice No").Value},{row.Cells("Date").Value},{CleanCSV(row.Cells("Customer/TRN").Value)},{CleanCSV(row.Cells("Item Name").Value)},{rQty.ToString("F2")},{rEx.ToString("F2")},{rVat.ToString("F2")},{rNet.ToString("F2")}"
                        sb.AppendLine(line)
                    End If
                Next
                ' The three empty leading fields place TOTALS: under Item Name and each sum under
                ' its own column.
                sb.AppendLine($",,,TOTALS:,{sTotalQty.ToString("F2")},{sTotalEx.ToString("F2")},{sTotalVat.ToString("F2")},{sTotalTot.ToString("F2")}")
                sb.AppendLine()

                ' --- EXPORT PURCHASES (INPUT VAT) ---
                sb.AppendLine("--- INPUT VAT (PURCHASES) ---")
                sb.AppendLine("Invoice No,Date,Supplier/TRN,Item Name,Qty,Excl VAT,VAT Amount,Total")

                Dim pTotalQty As Decimal = 0, pTotalEx As Decimal = 0, pTotalVat As Decimal = 0, pTotalTot As Decimal = 0
                For Each row As DataGridViewRow In gridPurchases.Rows
                    If Not row.IsNewRow Then
                        Dim rQty As Decimal = GetSafeDec(row.Cells("Qty").Value)
                        Dim rEx As Decimal = GetSafeDec(row.Cells("Excl VAT").Value)
                        Dim rVat As Decimal = GetSafeDec(row.Cells("VAT Amount").Value)
                        Dim rNet As Decimal = GetSafeDec(row.Cells("Total").Value)

                        pTotalQty += rQty : pTotalEx += rEx : pTotalVat += rVat : pTotalTot += rNet

                        Dim line As String = $"{row.Cells("Invoice No").Value},{row.Cells("Date").Value},{CleanCSV(row.Cells("Supplier/TRN").Value)},{CleanCSV(row.Cells("Item Name").Value)},{rQty.ToString("F2")},{rEx.ToString("F2")},{rVat.ToString("F2")},{rNet.ToString("F2")}"
                        sb.AppendLine(line)
                    End If
                Next
                sb.AppendLine($",,,TOTALS:,{pTotalQty.ToString("F2")},{pTotalEx.ToString("F2")},{pTotalVat.ToString("F2")},{pTotalTot.ToString("F2")}")
                sb.AppendLine()

                ' Final Net Balance
                sb.AppendLine("--- FINAL SUMMARY ---")
                ' This line depends on LoadData having set the labels. Before any successful load
                ' they still hold their initial placeholder text.
                sb.AppendLine("""" & lblNetStatus.Text & ": " & lblNetPayable.Text & """")

                File.WriteAllText(sfd.FileName, sb.ToString())
                MsgBox("Full Detailed Export Successful!", vbInformation, Nothing)
                ' Passing the file path to explorer.exe lets Windows open it with whatever program
                ' handles .csv files.
                Process.Start("explorer.exe", """" & sfd.FileName & """")

            Catch ex As Exception
                MsgBox("Export Failed: " & ex.Message, vbCritical, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Produces a short two-line summary plus totals, recalculated from the grid contents rather
    ''' than from the card labels. The company lookup and its silent fallback work the same way as
    ''' in ExportToCSV.
    ''' </summary>
    Private Sub ExportSimpleReport(sender As Object, e As EventArgs)
        Dim sfd As New SaveFileDialog With {.Filter = "CSV File|*.csv", .FileName = "VAT_Summary_" & Now.ToString("yyyyMMdd") & ".csv"}
        If sfd.ShowDialog() = DialogResult.OK Then
            Try
                ' 1. Get Company Info (Name & TRN)
                Dim compName As String = If(String.IsNullOrEmpty(GlobalCompanyName), "Your Company Name", GlobalCompanyName)
                Dim trnNum As String = ""
                
                Try
                    If ConnectDB() Then
                        Dim cmdComp As New MySqlCommand("SELECT company_name, trn_number FROM company_info LIMIT 1", dbConn)
                        Dim rdr = cmdComp.ExecuteReader()
                        If rdr.Read() Then
                            compName = rdr("company_name").ToString()
                            trnNum = rdr("trn_number").ToString()
                        End If
                        rdr.Close()
                    End If
                Catch 
                Finally
                    DisconnectDB()
                End Try

                Dim sb As New StringBuilder()
                sb.AppendLine("VAT RETURN SUMMARY (AUTHORITY SUBMISSION)")
                sb.AppendLine("Company: " & compName)
                sb.AppendLine("TRN: " & trnNum)
                sb.AppendLine("Period: " & loadedFrom.ToString("dd-MMM-yyyy") & " to " & loadedTo.ToString("dd-MMM-yyyy"))
                sb.AppendLine()
                
                ' 2. Calculate Totals from Grid (Values already CLEAN with current filters)
                Dim totalSalesEx As Decimal = 0
                Dim totalSalesVat As Decimal = 0
                For Each row As DataGridViewRow In gridSales.Rows
                    If Not row.IsNewRow Then 
                        ' This uses Convert.ToDecimal instead of GetSafeDec, which is fine only
                        ' because the query's IFNULL keeps every money cell a number.
                        totalSalesEx += Convert.ToDecimal(row.Cells("Excl VAT").Value)
                        totalSalesVat += Convert.ToDecimal(row.Cells("VAT Amount").Value)
                    End If
                Next

                Dim totalPurchEx As Decimal = 0
                Dim totalPurchVat As Decimal = 0
                For Each row As DataGridViewRow In gridPurchases.Rows
                    If Not row.IsNewRow Then 
                        totalPurchEx += Convert.ToDecimal(row.Cells("Excl VAT").Value)
                        totalPurchVat += Convert.ToDecimal(row.Cells("VAT Amount").Value)
                    End If
                Next

                ' 3. Create Simple Table
                sb.AppendLine("DESCRIPTION,AMOUNT (EXCL VAT),VAT AMOUNT")
                ' Amounts are written with F2, without grouping commas, so each value fills
                ' exactly one CSV field.
                sb.AppendLine("Standard Rated Supplies (Sales)," & totalSalesEx.ToString("F2") & "," & totalSalesVat.ToString("F2"))
                sb.AppendLine("Standard Rated Expenses (Purchases)," & totalPurchEx.ToString("F2") & "," & totalPurchVat.ToString("F2"))
                sb.AppendLine()
                
                ' The trailing commas keep these rows at the same three-column width as the table
                ' above them.
                sb.AppendLine("TOTALS,,")
                sb.AppendLine("Total Output VAT (Due),," & totalSalesVat.ToString("F2"))
                sb.AppendLine("Total Input VAT (Recoverable),," & totalPurchVat.ToString("F2"))
                
                Dim netVat As Decimal = totalSalesVat - totalPurchVat
                ' The same sign rule applies as on the screen: a net VAT of 0 is reported as
                ' payable, and a negative value is written as a positive refundable amount. For
                ' example, -150 becomes 150.00 on the refundable line.
                If netVat >= 0 Then
                    sb.AppendLine("NET VAT PAYABLE TO AUTHORITY,," & netVat.ToString("F2"))
                Else
                    sb.AppendLine("NET VAT REFUNDABLE FROM AUTHORITY,," & Math.Abs(netVat).ToString("F2"))
                End If

                File.WriteAllText(sfd.FileName, sb.ToString())
                MsgBox("Simple Summary Export Successful!", vbInformation, Nothing)
                Process.Start("explorer.exe", """" & sfd.FileName & """")

            Catch ex As Exception
                MsgBox("Export Failed: " & ex.Message, vbCritical, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull. Otherwise it replaces each comma with a space
    ''' and trims, so "Al Noor, LLC" becomes "Al Noor  LLC" and stays in a single CSV field.
    ''' </summary>
    Public Function CleanCSV(input As Object) As String
        If input Is Nothing OrElse IsDBNull(input) Then Return ""
        Return input.ToString().Replace(",", " ").Trim()
    End Function

    ''' <summary>
    ''' Accepts a raw number or a displayed string. "AED 1,234.50" loses its currency text and
    ''' commas, becoming "1234.50" and then 1234.50. Nothing, DBNull, blank text and anything
    ''' TryParse rejects all return 0, because d starts at 0 and TryParse also leaves it at 0 when
    ''' parsing fails.
    ''' </summary>
    Public Function GetSafeDec(val As Object) As Decimal
        If val Is Nothing OrElse IsDBNull(val) OrElse String.IsNullOrWhiteSpace(val.ToString()) Then Return 0
        Dim str As String = val.ToString().Replace("AED", "").Replace(",", "").Trim()
        Dim d As Decimal = 0
        Decimal.TryParse(str, d)
        Return d
    End Function
End Class
