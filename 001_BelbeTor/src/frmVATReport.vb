Imports MySql.Data.MySqlClient
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Builds its whole screen in code at load time, then fills two grids and four summary cards from
''' the database. The Refresh button and both export buttons all work from the grids and pickers
''' created in SetupLayout.
''' </summary>
Public Class frmVATReport
    Private loadedFrom, loadedTo As Date

    ''' <summary>
    ''' The order matters here. SetupLayout creates dtpFrom and dtpTo, so the picker values can only
    ''' be set after it runs. LoadData can only run after that, because it reads both pickers and
    ''' writes to the grids and labels.
    ''' </summary>
    Private Sub frmVATReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Clear any generic controls created in the Designer
        Me.Controls.Clear()

        ' 2. Set Form Properties for Dashboard look
        Me.Text = "Comprehensive VAT Return Report"
        Me.Size = New Size(800, 700) ' Fallback size
        ' With a manual start position at (0, 0), restoring the window from maximized puts it in
        ' the top-left corner at the 800 x 700 size.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.WhiteSmoke

        ' 3. Initialize UI and Data
        SetupLayout()
        ApplyTheme(Me)

        ' The default period runs from day 1 of the current month to today's date with no time
        ' part, so the first load covers month-to-date.
        dtpFrom.Value = New DateTime(Now.Year, Now.Month, 1)
        dtpTo.Value = Now.Date

        ' Initial LoadData
        LoadData()
    End Sub

    ''' <summary>
    ''' Builds three areas with docking instead of the designer. The plain Panel and Label locals
    ''' are owned only through the Controls collections they are added to. The pickers, buttons,
    ''' grids and card labels are kept in fields because LoadData and the exports use them later.
    ''' </summary>
    Private Sub SetupLayout()
        ' === 1. TOP FILTER PANEL ===
        Dim pnlTop As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 70,
            .BackColor = Color.White
        }
        Me.Controls.Add(pnlTop)

        Dim lblFrom As New Label() With {.Text = "From:", .Location = New Point(10, 25), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        ' dtpFrom and dtpTo stay Nothing until this line runs. Any code that reads them before
        ' SetupLayout would fail.
        dtpFrom = New DateTimePicker() With {.Location = New Point(70, 21), .Width = 120, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 12)}
        Dim lblTo As New Label() With {.Text = "To:", .Location = New Point(200, 25), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        dtpTo = New DateTimePicker() With {.Location = New Point(240, 21), .Width = 120, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 12)}

        btnLoad = New Button() With {.Text = "REFRESH", .Location = New Point(380, 18), .Size = New Size(90, 38), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Regular)}
        ' LoadData's optional parameters let it match the Click handler signature and also be
        ' called directly, with no arguments, from the Load handler.
        AddHandler btnLoad.Click, AddressOf LoadData

        btnExportDetailed = New Button() With {.Text = "DETAILED", .Location = New Point(475, 18), .Size = New Size(105, 38), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Regular)}
        AddHandler btnExportDetailed.Click, AddressOf ExportToCSV

        btnExportSimple = New Button() With {.Text = "SUMMARY", .Location = New Point(585, 18), .Size = New Size(100, 38), .BackColor = Color.DarkSlateBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Regular)}
        AddHandler btnExportSimple.Click, AddressOf ExportSimpleReport

        pnlTop.Controls.AddRange({lblFrom, dtpFrom, lblTo, dtpTo, btnLoad, btnExportDetailed, btnExportSimple})

        ' === 2. SUMMARY SECTION (4 CARDS) ===
        Dim pnlSum As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 130,
            .BackColor = Color.WhiteSmoke,
            .Padding = New Padding(15)
        }
        Me.Controls.Add(pnlSum)

        ' Each card has a fixed width of 240, and the narrow spacer panels keep a 15-pixel gap
        ' between cards.
        Dim pnlSales As New Panel() With {
            .Width = 240,
            .Dock = DockStyle.Left,
            .BackColor = Color.FromArgb(235, 245, 255),
            .BorderStyle = BorderStyle.FixedSingle
        }
        Dim lblT1 As New Label() With {.Text = "OUTPUT VAT (SALES)", .Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 215)}
        lblSalesExcl = New Label() With {.Text = "Excl VAT: AED 0.00", .Location = New Point(10, 40), .AutoSize = True, .Font = New Font("Segoe UI", 11)}
        lblSalesVat = New Label() With {.Text = "VAT Total: AED 0.00", .Location = New Point(10, 75), .AutoSize = True, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 215)}
        pnlSales.Controls.AddRange({lblT1, lblSalesExcl, lblSalesVat})

        Dim pnlM1 As New Panel With {.Width = 15, .Dock = DockStyle.Left}

        Dim pnlPurch As New Panel() With {
            .Width = 240,
            .Dock = DockStyle.Left,
            .BackColor = Color.FromArgb(255, 245, 235),
            .BorderStyle = BorderStyle.FixedSingle
        }
        Dim lblT2 As New Label() With {.Text = "INPUT VAT (PURCHASES)", .Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.DarkOrange}
        lblPurchExcl = New Label() With {.Text = "Excl VAT: AED 0.00", .Location = New Point(10, 40), .AutoSize = True, .Font = New Font("Segoe UI", 11)}
        lblPurchVat = New Label() With {.Text = "VAT Total: AED 0.00", .Location = New Point(10, 75), .AutoSize = True, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.DarkOrange}
        pnlPurch.Controls.AddRange({lblT2, lblPurchExcl, lblPurchVat})

        Dim pnlM2 As New Panel With {.Width = 15, .Dock = DockStyle.Left}

        Dim pnlNet As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(235, 255, 240),
            .BorderStyle = BorderStyle.FixedSingle
        }
        ' lblNetStatus starts with generic text. LoadData later replaces its text and colour
        ' depending on whether the net is payable or refundable.
        lblNetStatus = New Label() With {.Text = "NET VAT PAYABLE", .Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.SeaGreen}
        lblNetPayable = New Label() With {.Text = "AED 0.00", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 24, FontStyle.Bold), .ForeColor = Color.SeaGreen}
        pnlNet.Controls.AddRange({lblNetStatus, lblNetPayable})

        ' The cards are added in reverse order because the last control docked to the Left is laid
        ' out first. pnlSales ends up leftmost, then a spacer, the purchases card and another
        ' spacer. pnlNet is added first, so it docks last and fills whatever width is left.
        pnlSum.Controls.Add(pnlNet)
        pnlSum.Controls.Add(pnlM2)
        pnlSum.Controls.Add(pnlPurch)
        pnlSum.Controls.Add(pnlM1)
        pnlSum.Controls.Add(pnlSales)

        ' === 3. GRIDS (Tabbed Interface) ===
        tabControl = New TabControl() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
        }
        Me.Controls.Add(tabControl)
        ' BringToFront moves the Fill-docked tab control to the front of the z-order, so it is
        ' docked after the Top panels and takes only the remaining space instead of lying
        ' underneath them.
        tabControl.BringToFront()

        ' Sales Tab
        Dim tabSales As New TabPage("🧾 OUTPUT VAT DETAILS (SALES)")
        ' Each CreateDataGrid call returns a new grid, so the two tabs never share an instance,
        ' but both get the same styling and the same formatting handler.
        gridSales = CreateDataGrid()
        tabSales.Controls.Add(gridSales)
        tabControl.TabPages.Add(tabSales)

        ' Purchases Tab
        Dim tabPurch As New TabPage("📦 INPUT VAT DETAILS (PURCHASES)")
        gridPurchases = CreateDataGrid()
        tabPurch.Controls.Add(gridPurchases)
        tabControl.TabPages.Add(tabPurch)
    End Sub

    ''' <summary>
    ''' Returns a read-only, full-row-select grid with FormatGridRows attached. Its columns come
    ''' from whatever DataTable is bound to it later.
    ''' </summary>
    Private Function CreateDataGrid() As DataGridView
        Dim grid As New DataGridView()
        With grid
            .Dock = DockStyle.Fill
            ' With no placeholder new row, the IsNewRow checks in both exports never skip
            ' anything, and every grid row is a real result row.
            .AllowUserToAddRows = False
            .ReadOnly = True
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .BackgroundColor = Color.White
            .BorderStyle = BorderStyle.None
            .RowHeadersVisible = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .RowTemplate.Height = 35
            .DefaultCellStyle.Font = New Font("Segoe UI", 11)
            .AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
            .EnableHeadersVisualStyles = False
            .ColumnHeadersHeight = 45
            .ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            .ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        End With
        AddHandler grid.CellFormatting, AddressOf FormatGridRows
        Return grid
    End Function

    ''' <summary>
    ''' Queries sales and purchase lines for the chosen range, binds them to the grids, and sums
    ''' them into the cards. It does this only when ConnectDB returns True; otherwise grids and
    ''' labels keep their previous contents. Any exception is reported in a message box, and
    ''' DisconnectDB runs in every case.
    ''' </summary>
    Private Sub LoadData(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                ' Both dates are sent as yyyy-MM-dd text and compared against DATE() of the stored
                ' value. The time of day is ignored and both ends are inclusive, so a line late on
                ' the To day is included. If From is after To, BETWEEN matches nothing and all
                ' totals become 0.
                Dim d1 As String = dtpFrom.Value.ToString("yyyy-MM-dd")
                Dim d2 As String = dtpTo.Value.ToString("yyyy-MM-dd")

                ' === DATA SALES ===
                Dim sqlSales As String = "SELECT " &
                "IFNULL(h.invoice_no, 'N/A') AS 'Invoice No', " &
                "DATE_FORMAT(h.invoice_date, '%d-%m-%Y') AS 'Date', " &
                "IFNULL(c.name, 'Walking Customer') AS 'Customer/TRN', " &
                "IFNULL(p.item_name, 'General Item') AS 'Item Name', " &
                "IFNULL(d.qty, 0) AS 'Qty', " &
                "(IFNULL(d.total_amt, 0) - IFNULL(d.vat_amt, 0)) AS 'Excl VAT', " &
                "IFNULL(d.vat_amt, 0) AS 'VAT Amount', " &
                "IFNULL(d.total_amt, 0) AS 'Total' " &
                "FROM sales_details d " &
                "JOIN sales_header h ON d.invoice_id = h.invoice_id " &
                "LEFT JOIN products p ON d.prod_id = p.prod_id " &
                "LEFT JOIN customers c ON h.cust_id = c.cust_id " &
                "WHERE DATE(h.invoice_date) BETWEEN @d1 AND @d2 " &
                "AND IFNULL(h.remarks, '') != 'VAT_HIDDEN' " &
                "ORDER BY h.invoice_date"

                ' The query returns one row per sales detail line. Excl VAT is derived as
                ' total_amt minus vat_amt: a line with total 105.00 and VAT 5.00 shows 100.00.
                ' NULL amounts become 0. Headers whose remarks are exactly VAT_HIDDEN are left
                ' out, and NULL remarks are kept through IFNULL. The column aliases are the names
                ' that FormatGridRows and both exports look up.
                Dim cmdS As New MySqlCommand(sqlSales, dbConn)
                cmdS.Parameters.AddWithValue("@d1", d1)
                cmdS.Parameters.AddWithValue("@d2", d2)
                Dim daS As New MySqlDataAdapter(cmdS)
                Dim dtS As New DataTable()
                daS.Fill(dtS)
                ' Binding the DataTable creates grid columns named after the SQL aliases, such as
                ' "Excl VAT" and "Total".
                gridSales.DataSource = dtS

                ' Calculate Sales Totals
                Dim sEx As Decimal = 0
                Dim sVat As Decimal = 0
                ' The totals are summed from the DataTable, not the grid. IFNULL in the query
                ' means these amount columns never hold DBNull, so Convert.ToDecimal always gets a
                ' number.
                For Each r As DataRow In dtS.Rows
                    sEx += Convert.ToDecimal(r("Excl VAT"))
                    sVat += Convert.ToDecimal(r("VAT Amount"))
                Next
                ' The N2 format adds the culture's group separator: 1234.5 becomes "1,234.50"
                ' under an English culture.
                lblSalesExcl.Text = "Excl VAT: AED " & sEx.ToString("N2")
                lblSalesVat.Text = "VAT Total: AED " & sVat.ToString("N2")

                ' === DATA PURCHASES ===
                Dim sqlPurch As String = "SELECT " &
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
                "WHERE DATE(h.txn_date) BETWEEN @d1 AND @d2 ORDER BY h.txn_date"

                ' The purchase query mirrors the sales query, with supplier and purchase-date
                ' columns. It has no VAT_HIDDEN filter, so every purchase header in range is
                ' counted.
                Dim cmdP As New MySqlCommand(sqlPurch, dbConn)
                cmdP.Parameters.AddWithValue("@d1", d1)
                cmdP.Parameters.AddWithValue("@d2", d2)
                Dim daP As New MySqlDataAdapter(cmdP)
                Dim dtP As New DataTable()
                daP.Fill(dtP)
                gridPurchases.DataSource = dtP

                ' Calculate Purchase Totals
                Dim pEx As Decimal = 0
                Dim pVat As Decimal = 0
                For Each r As DataRow In dtP.Rows
                    pEx += Convert.ToDecimal(r("Excl VAT"))
                    pVat += Convert.ToDecimal(r("VAT Amount"))
                Next
                lblPurchExcl.Text = "Excl VAT: AED " & pEx.ToString("N2")
                lblPurchVat.Text = "VAT Total: AED " & pVat.ToString("N2")

                ' FINAL CALCULATION
                Dim net As Decimal = sVat - pVat
                ' Net is output VAT minus input VAT. The amount label always shows the absolute
                ' value, and the sign is carried only by the status text. For example, sales VAT
                ' 500 and purchase VAT 650 give -150, shown as "AED 150.00" with the refundable
                ' status.
                lblNetPayable.Text = "AED " & Math.Abs(net).ToString("N2")

                ' A net of exactly zero counts as payable.
                If net >= 0 Then
                    lblNetStatus.Text = "NET VAT PAYABLE (TO GOVT)"
                    lblNetStatus.ForeColor = Color.IndianRed
                    lblNetPayable.ForeColor = Color.IndianRed
                Else
                    lblNetStatus.Text = "NET VAT REFUNDABLE (FROM GOVT)"
                    lblNetStatus.ForeColor = Color.SeaGreen
                    lblNetPayable.ForeColor = Color.SeaGreen
                End If
                loadedFrom = dtpFrom.Value
                loadedTo = dtpTo.Value

            End If
        Catch ex As Exception
            MsgBox("Error loading VAT Report: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            ' DisconnectDB also runs when ConnectDB returned False or a query threw.
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Runs for each cell as it is formatted for display. Header cells (RowIndex -1) are skipped.
    ''' Money columns are shown with N2 and right-aligned, Qty is centred, and rows with a negative
    ''' Total turn red.
    ''' </summary>
    Private Sub FormatGridRows(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        Dim grid = CType(sender, DataGridView)
        If e.RowIndex >= 0 Then
            Dim colName = grid.Columns(e.ColumnIndex).Name
            If colName = "Excl VAT" Or colName = "VAT Amount" Or colName = "Total" Then
                If IsNumeric(e.Value) Then
                    ' Only the displayed text changes; the bound DataTable keeps the decimal.
                    ' Setting FormattingApplied stops the grid from formatting the string further.
                    ' The exports read Cell.Value, so they see the raw number, not this text.
                    e.Value = Convert.ToDecimal(e.Value).ToString("N2")
                    e.FormattingApplied = True
                    ' The alignment is set on the whole column's style. Repeating it on every cell
                    ' event gives the same result each time.
                    grid.Columns(e.ColumnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                ' Highlight rows with a negative Total
                Dim totalVal = Convert.ToDecimal(grid.Rows(e.RowIndex).Cells("Total").Value)
                ' This check runs only while a money column is being formatted. A return line with
                ' Total -105.00 gets its whole row styled red, including the text columns.
                If totalVal < 0 Then
                    grid.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Color.IndianRed
                End If
            End If
            If colName = "Qty" Then grid.Columns(e.ColumnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If
    End Sub

    ''' <summary>
    ''' Writes the detailed CSV from the rows currently in the grids, so it reflects the last
    ''' LoadData and does not run a new query. The Period line shows the range of that load.
    ''' </summary>
    Private Sub ExportToCSV(ByVal sender As Object, ByVal e As EventArgs)
        Dim sfd As New SaveFileDialog()
        sfd.Filter = "CSV File|*.csv"
        ' The suggested file name carries today's date as yyyyMMdd. The user can change it in the
        ' dialog.
        sfd.FileName = "VAT_Report_" & Now.ToString("yyyyMMdd") & ".csv"

        If sfd.ShowDialog() = DialogResult.OK Then
            Try
                Dim sb As New System.Text.StringBuilder()

                ' 1. FETCH LATEST COMPANY DATA DIRECTLY
                Dim latestCName As String = If(String.IsNullOrEmpty(GlobalCompanyName), "Your Company Name", GlobalCompanyName)
                ' The TRN stays empty unless the company lookup below returns a row. The name
                ' falls back to GlobalCompanyName, or to placeholder text when that is empty.
                Dim latestTRN As String = ""

                ' Errors in the company lookup are caught and ignored, so the export continues
                ' with the fallback name and empty TRN. The Finally block disconnects either way.
                Try
                    If ConnectDB() Then
                        Dim cmdComp As New MySqlCommand("SELECT company_name, trn_number FROM company_info LIMIT 1", dbConn)
                        Dim r As MySqlDataReader = cmdComp.ExecuteReader()
                        ' Only the first company_info row is used. A NULL column turns into an
                        ' empty string through DBNull's ToString.
                        If r.Read() Then
                            latestCName = r("company_name").ToString()
                            latestTRN = r("trn_number").ToString()
                        End If
                        r.Close()
                    End If
                Catch
                Finally
                    DisconnectDB()
                End Try

                ' 2. HEADER SECTION
                sb.AppendLine("DETAILED VAT TRANSACTION REPORT")
                sb.AppendLine("Company: " & latestCName)
                sb.AppendLine("TRN: " & latestTRN)
                sb.AppendLine("Period: " & loadedFrom.ToString("dd-MMM-yyyy") & " to " & loadedTo.ToString("dd-MMM-yyyy"))
                sb.AppendLine()

                ' 3. OUTPUT VAT (SALES)
                sb.AppendLine("--- OUTPUT VAT (SALES) ---")
                ' This header row lists the same eight fields, in the same order, as each data
                ' line written below.
                sb.AppendLine("Invoice No,Date,Customer/TRN,Item Name,Qty,Excl VAT,VAT Amount,Total")

                Dim sQty As Decimal = 0, sEx As Decimal = 0, sVat As Decimal = 0, sNet As Decimal = 0
                For Each r As DataGridViewRow In gridSales.Rows
                    ' Rows are read with GetSafeDec, so a NULL or unparsable cell counts as 0 in
                    ' both the line and the running totals.
                    If r.IsNewRow Then Continue For

                    Dim rowQty As Decimal = GetSafeDec(r.Cells("Qty").Value)
                    Dim rowEx As Decimal = GetSafeDec(r.Cells("Excl VAT").Value)
                    Dim rowVat As Decimal = GetSafeDec(r.Cells("VAT Amount").Value)
                    Dim rowNet As Decimal = GetSafeDec(r.Cells("Total").Value)

                    sQty += rowQty : sEx += rowEx : sVat += rowVat : sNet += rowNet

                    ' Customer and item names go through CleanCSV so commas inside them do not
                    ' split the line into extra fields. Amounts use F2, with no group separator:
                    ' 1234.5 is written as "1234.50", which stays in one column, whereas N2 would
                    ' insert a comma.
                    Dim csvLine As String = $"{r.Cells("Invoice No").Value},{r.Cells("Date").Value},{CleanCSV(r.Cells("Customer/TRN").Value)},{CleanCSV(r.Cells("Item Name").Value)},{rowQty.ToString("F2")},{rowEx.ToString("F2")},{rowVat.ToString("F2")},{rowNet.ToString("F2")}"
                    sb.AppendLine(csvLine)
                Next
                ' Three empty fields plus "TOTALS:" in the Item Name column line the four sums up
                ' under Qty, Excl VAT, VAT Amount and Total.
                sb.AppendLine($",,,TOTALS:,{sQty.ToString("F2")},{sEx.ToString("F2")},{sVat.ToString("F2")},{sNet.ToString("F2")}")
                sb.AppendLine()

                ' 4. INPUT VAT (PURCHASES)
                sb.AppendLine("--- INPUT VAT (PURCHASES) ---")
                sb.AppendLine("Invoice No,Date,Supplier/TRN,Item Name,Qty,Excl VAT,VAT Amount,Total")

                ' The purchase section repeats the sales layout with its own running totals, which
                ' start from 0 and are independent of the sales sums.
                Dim pQty As Decimal = 0, pEx As Decimal = 0, pVat As Decimal = 0, pNet As Decimal = 0
                For Each r As DataGridViewRow In gridPurchases.Rows
                    If r.IsNewRow Then Continue For

                    Dim rowQty As Decimal = GetSafeDec(r.Cells("Qty").Value)
                    Dim rowEx As Decimal = GetSafeDec(r.Cells("Excl VAT").Value)
                    Dim rowVat As Decimal = GetSafeDec(r.Cells("VAT Amount").Value)
                    Dim rowNet As Decimal = GetSafeDec(r.Cells("Total").Value)

                    pQty += rowQty : pEx += rowEx : pVat += rowVat : pNet += rowNet

                    Dim csvLine As String = $"{r.Cells("Invoice No").Value},{r.Cells("Date").Value},{CleanCSV(r.Cells("Supplier/TRN").Value)},{CleanCSV(r.Cells("Item Name").Value)},{rowQty.ToString("F2")},{rowEx.ToString("F2")},{rowVat.ToString("F2")},{rowNet.ToString("F2")}"
                    sb.AppendLine(csvLine)
                Next
                sb.AppendLine($",,,TOTALS:,{pQty.ToString("F2")},{pEx.ToString("F2")},{pVat.ToString("F2")},{pNet.ToString("F2")}")
                sb.AppendLine()

                ' 5. FINAL SUMMARY
                sb.AppendLine("--- FINAL SUMMARY ---")
                ' The last line copies the on-screen label texts, so it carries LoadData's N2
                ' formatting and AED prefix, as in "NET VAT PAYABLE (TO GOVT): AED 1,250.00".
                sb.AppendLine("""" & lblNetStatus.Text & ": " & lblNetPayable.Text & """")

                ' WriteAllText replaces any existing file at that path and writes UTF-8 without a
                ' byte-order mark.
                IO.File.WriteAllText(sfd.FileName, sb.ToString())
                MsgBox("Full Detailed Export Successful!", MsgBoxStyle.Information)
                ' Passing the file path to explorer.exe opens the file with whatever program is
                ' associated with .csv.
                Process.Start("explorer.exe", """" & sfd.FileName & """")
            Catch ex As Exception
                MsgBox("Export Failed: " & ex.Message, MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes a three-column summary. It recomputes the sales and purchase totals from the grid
    ''' rows instead of reading the card labels, and uses the same company lookup and fallbacks as
    ''' the detailed export.
    ''' </summary>
    Private Sub ExportSimpleReport(ByVal sender As Object, ByVal e As EventArgs)
        Dim sfd As New SaveFileDialog()
        sfd.Filter = "CSV File|*.csv"
        sfd.FileName = "VAT_Summary_" & Now.ToString("yyyyMMdd") & ".csv"
        If sfd.ShowDialog() = DialogResult.OK Then
            Try
                ' 1. FETCH LATEST COMPANY DATA DIRECTLY
                Dim latestCName As String = If(String.IsNullOrEmpty(GlobalCompanyName), "Your Company Name", GlobalCompanyName)
                Dim latestTRN As String = ""

                Try
                    If ConnectDB() Then
                        Dim cmdComp As New MySqlCommand("SELECT company_name, trn_number FROM company_info LIMIT 1", dbConn)
                        Dim r As MySqlDataReader = cmdComp.ExecuteReader()
                        If r.Read() Then
                            latestCName = r("company_name").ToString()
                            latestTRN = r("trn_number").ToString()
                        End If
                        r.Close()
                    End If
                Catch
                Finally
                    DisconnectDB()
                End Try

                ' 2. HEADERS - Using values fetched from the table
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine("VAT RETURN SUMMARY (AUTHORITY SUBMISSION)")
                sb.AppendLine("Company: " & latestCName)
                sb.AppendLine("TRN: " & latestTRN)
                sb.AppendLine("Period: " & loadedFrom.ToString("dd-MMM-yyyy") & " to " & loadedTo.ToString("dd-MMM-yyyy"))
                sb.AppendLine()

                ' 3. CALCULATE TOTALS FROM GRID ROWS
                Dim totalSalesEx As Decimal = 0
                Dim totalSalesVat As Decimal = 0
                For Each r As DataGridViewRow In gridSales.Rows
                    If r.IsNewRow Then Continue For
                    ' Convert.ToDecimal is used directly here. The query's IFNULL keeps these
                    ' cells non-null, and they hold the raw bound decimals, not formatted text.
                    totalSalesEx += Convert.ToDecimal(r.Cells("Excl VAT").Value)
                    totalSalesVat += Convert.ToDecimal(r.Cells("VAT Amount").Value)
                Next

                Dim totalPurchEx As Decimal = 0
                Dim totalPurchVat As Decimal = 0
                For Each r As DataGridViewRow In gridPurchases.Rows
                    If r.IsNewRow Then Continue For
                    totalPurchEx += Convert.ToDecimal(r.Cells("Excl VAT").Value)
                    totalPurchVat += Convert.ToDecimal(r.Cells("VAT Amount").Value)
                Next

                ' 4. TABLE CONTENT
                sb.AppendLine("DESCRIPTION,AMOUNT (EXCL VAT),VAT AMOUNT")
                ' Each line is description, amount excluding VAT, then VAT, matching the header
                ' row above.
                sb.AppendLine("Standard Rated Supplies (Sales)," & totalSalesEx.ToString("F2") & "," & totalSalesVat.ToString("F2"))
                sb.AppendLine("Standard Rated Expenses (Purchases)," & totalPurchEx.ToString("F2") & "," & totalPurchVat.ToString("F2"))
                sb.AppendLine()

                ' 5. FINAL NET CALCULATION
                sb.AppendLine("TOTALS,,")
                ' The two commas leave the middle column empty, so these values sit under the VAT
                ' AMOUNT heading.
                sb.AppendLine("Total Output VAT (Due),," & totalSalesVat.ToString("F2"))
                sb.AppendLine("Total Input VAT (Recoverable),," & totalPurchVat.ToString("F2"))
                ' The net uses the same formula as LoadData: 500 - 650 = -150 writes the
                ' refundable line with 150.00. A zero net writes the payable line with 0.00.
                Dim finalNet As Decimal = totalSalesVat - totalPurchVat

                If finalNet >= 0 Then
                    sb.AppendLine("NET VAT PAYABLE TO AUTHORITY,," & finalNet.ToString("F2"))
                Else
                    sb.AppendLine("NET VAT REFUNDABLE FROM AUTHORITY,," & Math.Abs(finalNet).ToString("F2"))
                End If

                IO.File.WriteAllText(sfd.FileName, sb.ToString())
                MsgBox("Simple Summary Export Successful!", MsgBoxStyle.Information)
                Process.Start("explorer.exe", """" & sfd.FileName & """")
            Catch ex As Exception
                MsgBox("Export Failed: " & ex.Message, MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Nothing and DBNull become an empty string. Otherwise commas become spaces and the ends are
    ''' trimmed, so "Steel bolts, M8 " becomes "Steel bolts  M8".
    ''' </summary>
    Function CleanCSV(input As Object) As String
        If input Is Nothing OrElse IsDBNull(input) Then Return ""
        Return input.ToString().Replace(",", " ").Trim()
    End Function

    ' Helper for safely converting grid values to decimal
    Function GetSafeDec(val As Object) As Decimal
        ' Nothing, DBNull and blank text give 0 without attempting a parse.
        If val Is Nothing OrElse IsDBNull(val) OrElse String.IsNullOrWhiteSpace(val.ToString()) Then Return 0
        ' Removing "AED" and commas lets display-style text such as "AED 1,234.50" parse as
        ' 1234.50.
        Dim s = val.ToString().Replace("AED", "").Replace(",", "").Trim()
        Dim parsed As Decimal = 0
        ' When parsing fails, TryParse sets parsed to 0, so unreadable text adds nothing to the
        ' totals. Parsing uses the current culture.
        Decimal.TryParse(s, parsed)
        Return parsed
    End Function


End Class
