Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing

Public Class frmPnLReport

    ''' <summary>
    ''' WithEvents lets pd_PrintPage handle this document's PrintPage event, and the preview dialog
    ''' reuses this one instance each time Print is pressed.
    ''' </summary>
    Private WithEvents pd As New PrintDocument()
    Private ppd As New PrintPreviewDialog()
    ''' <summary>
    ''' Totals from the last calculation are kept at form level because the grid styling and the
    ''' printed page both read dNet to choose green or red, instead of parsing the formatted amount
    ''' text.
    ''' </summary>
    Private dSales As Decimal = 0, dCogs As Decimal = 0, dExpenses As Decimal = 0, dNet As Decimal = 0
    Private dAssetValue As Decimal = 0
    Private ReadOnly fontGridBold As New Font("Segoe UI", 11, FontStyle.Bold)
    Private ReadOnly fontGridNet As New Font("Segoe UI", 14, FontStyle.Bold)

    Private Sub frmPnLReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.DoubleBuffered = True
        ' Removes whatever controls the designer added so that SetupLayout builds the whole screen
        ' in code. dtpFrom, btnGenerate and the other fields can only be used after SetupLayout
        ' has run. Because the buttons and grid are WithEvents fields, assigning new instances to
        ' them re-attaches their Handles clauses.
        Me.Controls.Clear()
        Me.Text = "Precision Profit & Stock Valuation"
        Me.Size = New Size(1024, 768)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke
        SetupLayout()
        ApplyTheme(Me)

        ' The button colours are set again after ApplyTheme, so these values are the ones shown
        ' whatever the theme pass assigned.
        btnGenerate.BackColor = Color.FromArgb(0, 120, 215)
        btnGenerate.ForeColor = Color.White
        btnPrint.BackColor = Color.SeaGreen
        btnPrint.ForeColor = Color.White
        btnRefresh.BackColor = Color.FromArgb(40, 44, 52)
        btnRefresh.ForeColor = Color.White
        ' The default range is the current month to date: opening the form on the 17th selects the
        ' 1st through the 17th.
        dtpFrom.Value = New Date(Now.Year, Now.Month, 1)
        dtpTo.Value = Now.Date
        LogActivity("VIEW_PNL", "User accessed the Profit & Loss statement.")
    End Sub

    Private Sub frmPnLReport_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Lets pending paint messages run so the form appears before the database queries in the
        ' Click handler block the UI thread.
        Application.DoEvents()
        ' Raises btnGenerate's Click, so the report for the default range is calculated as soon as
        ' the form is first shown.
        btnGenerate.PerformClick()
    End Sub

    Private Sub SetupLayout()
        ' 1. Header
        Dim pnlHeader As New Panel With {
        .Dock = DockStyle.Top, .Height = 85, .BackColor = Color.White
    }
        Me.Controls.Add(pnlHeader)
        Dim lblMainTitle As New Label With {
        .Text = "PROFIT & STOCK VALUATION", .Font = New Font("Segoe UI", 18, FontStyle.Bold),
        .ForeColor = Color.FromArgb(40, 44, 52), .Location = New Point(20, 25), .AutoSize = True
    }
        pnlHeader.Controls.Add(lblMainTitle)

        ' 2. Controls Row
        Dim pnlControls As New Panel With {
        .Dock = DockStyle.Top, .Height = 110, .BackColor = Color.FromArgb(245, 245, 250)
    }
        Me.Controls.Add(pnlControls)

        Dim lblFrom As New Label With {
        .Text = "From Date:", .Location = New Point(20, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)
    }
        dtpFrom = New DateTimePicker With {
        .Format = DateTimePickerFormat.Short, .Location = New Point(105, 17), .Width = 130
    }

        Dim lblTo As New Label With {
        .Text = "To Date:", .Location = New Point(255, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)
    }
        dtpTo = New DateTimePicker With {
        .Format = DateTimePickerFormat.Short, .Location = New Point(325, 17), .Width = 130
    }

        btnGenerate = New Button With {
        .Text = "⚙️ CALCULATE", .Location = New Point(20, 58), .Size = New Size(140, 38),
        .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 10, FontStyle.Bold)
    }

        btnPrint = New Button With {
        .Text = "🖨️ PRINT / PDF", .Location = New Point(175, 58), .Size = New Size(150, 38),
        .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 10, FontStyle.Bold)
    }

        btnRefresh = New Button With {
        .Text = "🔄 REFRESH", .Location = New Point(340, 58), .Size = New Size(140, 38),
        .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 10, FontStyle.Bold)
    }

        pnlControls.Controls.AddRange(New Control() {lblFrom, dtpFrom, lblTo, dtpTo, btnGenerate, btnPrint, btnRefresh})

        ' 3. Main Grid
        Dim pnlGridHolder As New Panel With {
        .Dock = DockStyle.Fill, .Padding = New Padding(20)
    }
        Me.Controls.Add(pnlGridHolder)

        ' The grid is read-only and has no new-row line, so it only ever holds the rows
        ' btnGenerate_Click binds.
        gridPnL = New DataGridView With {
        .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .ReadOnly = True,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .BackgroundColor = Color.White, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
        .AllowUserToResizeRows = False
    }

        pnlGridHolder.Controls.Add(gridPnL)
        pnlControls.BringToFront()
        ' Brings the Fill-docked holder to the front of the z-order so docking lays it out last.
        ' It then takes only the space left below the two top-docked panels instead of sliding
        ' under them.
        pnlGridHolder.BringToFront()
    End Sub

    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        Try
            ' The whole calculation runs only when ConnectDB reports success, but the Finally
            ' calls DisconnectDB in either case. Any query failure is shown in a message box and
            ' leaves the previous grid in place.
            If ConnectDB() Then
                ' Dates are sent as yyyy-MM-dd text and compared against DATE(...) of the stored
                ' timestamp, so BETWEEN includes both end days in full. An invoice stamped late in
                ' the evening of the To date still counts.
                Dim strFromDate As String = dtpFrom.Value.ToString("yyyy-MM-dd")
                Dim strToDate As String = dtpTo.Value.ToString("yyyy-MM-dd")

                ' dNet is not reset here; it is recomputed from the other totals once all four
                ' queries have run.
                dSales = 0 : dCogs = 0 : dExpenses = 0 : dAssetValue = 0

                ' --- 1. Revenue (Total Sales Excl. VAT, excluding Posting Noise) ---
                ' We filter out 'VAT_HIDDEN' so any "NET ZERO" posting entries do not inflate your Top-Level Sales
                Dim cmdSales As New MySqlCommand("SELECT SUM(total_amount_excl_vat) FROM sales_header " &
                                                 "WHERE DATE(invoice_date) BETWEEN @d1 AND @d2 " &
                                                 "AND IFNULL(remarks, '') != 'VAT_HIDDEN'", dbConn)
                cmdSales.Parameters.AddWithValue("@d1", strFromDate)
                cmdSales.Parameters.AddWithValue("@d2", strToDate)
                Dim objS = cmdSales.ExecuteScalar()
                ' SUM returns NULL when no rows match, and that arrives as DBNull, so an empty
                ' period leaves the total at 0 instead of failing the conversion.
                If Not IsDBNull(objS) AndAlso objS IsNot Nothing Then dSales = Convert.ToDecimal(objS)

                ' --- 2. COGS (Exclusively from real items sold in the chosen date range) ---
                Dim sqlCogs As String = "SELECT SUM(sd.qty * sd.cost_price) " &
                                    "FROM sales_details sd " &
                                    "JOIN sales_header sh ON sd.invoice_id = sh.invoice_id " &
                                    "WHERE DATE(sh.invoice_date) BETWEEN @d1 AND @d2"

                ' Cost comes from the cost_price stored on each sold line, summed over invoices
                ' dated in the range. This query does not apply the VAT_HIDDEN filter used for
                ' revenue.
                Dim cmdCogs As New MySqlCommand(sqlCogs, dbConn)
                cmdCogs.Parameters.AddWithValue("@d1", strFromDate)
                cmdCogs.Parameters.AddWithValue("@d2", strToDate)
                Dim objC = cmdCogs.ExecuteScalar()
                If Not IsDBNull(objC) AndAlso objC IsNot Nothing Then dCogs = Convert.ToDecimal(objC)

                ' --- 3. Operating Expenses (Transaction log of manual expense vouchers) ---
                Dim cmdExp As New MySqlCommand("SELECT SUM(amount) FROM expenses WHERE DATE(exp_date) BETWEEN @d1 AND @d2", dbConn)
                cmdExp.Parameters.AddWithValue("@d1", strFromDate)
                cmdExp.Parameters.AddWithValue("@d2", strToDate)
                Dim objE = cmdExp.ExecuteScalar()
                If Not IsDBNull(objE) AndAlso objE IsNot Nothing Then dExpenses = Convert.ToDecimal(objE)

                ' --- 4. Balance Sheet Asset Valuation (Current Stock Assets) ---
                Dim cmdAsset As New MySqlCommand("SELECT SUM(rem_qty * cost_price) FROM purchase_details", dbConn)
                ' The stock value has no date filter: it sums remaining quantity times cost over
                ' every purchase line. It therefore reflects stock at the moment of calculation,
                ' whatever range is chosen.
                Dim objA = cmdAsset.ExecuteScalar()
                If Not IsDBNull(objA) AndAlso objA IsNot Nothing Then dAssetValue = Convert.ToDecimal(objA)

                ' --- Build the UI Statement ---
                Dim dt As New DataTable
                dt.Columns.Add("Description", GetType(String))
                ' Amounts are stored as preformatted N2 text, so the grid shows grouped
                ' two-decimal figures, but sorting them or reading them back as numbers would need
                ' parsing.
                dt.Columns.Add("Amount (AED)", GetType(String))

                ' Row order and exact label text matter, because gridPnL_CellFormatting and
                ' pd_PrintPage both recognise header and total rows by comparing this text. A
                ' renamed label must be changed in all three places. Blank rows are spacers.
                dt.Rows.Add("REVENUE & INCOME", "")
                dt.Rows.Add("   Total Sales (Excl. VAT)", dSales.ToString("N2"))
                dt.Rows.Add("TOTAL REVENUE", dSales.ToString("N2"))
                dt.Rows.Add("", "")
                dt.Rows.Add("COST OF GOODS SOLD (COGS)", "")
                dt.Rows.Add("   Cost of Items Sold (Excl. VAT)", dCogs.ToString("N2"))
                dt.Rows.Add("TOTAL COGS", dCogs.ToString("N2"))
                dt.Rows.Add("", "")

                ' Worked example: sales of 10,000.00 and COGS of 6,500.00 give a gross margin of
                ' 3,500.00.
                Dim dGross As Decimal = dSales - dCogs
                dt.Rows.Add("GROSS MARGIN (Sales - COGS)", dGross.ToString("N2"))
                dt.Rows.Add("", "")

                ' Inventory Valuation Row for the current stock asset snapshot
                dt.Rows.Add("INVENTORY VALUATION (ASSETS)", "")
                ' The stock value is shown for reference only and takes no part in gross margin or
                ' net income.
                dt.Rows.Add("   Current Stock Asset Value (Total Inventory)", dAssetValue.ToString("N2"))
                dt.Rows.Add("", "")

                dt.Rows.Add("OPERATING EXPENSES", "")
                dt.Rows.Add("   Total Business Expenses (Salaries, Utility, VAT etc)", dExpenses.ToString("N2"))
                dt.Rows.Add("TOTAL OPERATING EXPENSES", dExpenses.ToString("N2"))
                dt.Rows.Add("", "")

                ' Continuing the example, expenses of 1,200.00 give a net income of 2,300.00. A
                ' negative result turns the net row red on screen and in print.
                dNet = dGross - dExpenses
                dt.Rows.Add("NET INCOME FOR THE PERIOD", dNet.ToString("N2"))

                gridPnL.DataSource = dt
                ' With AutoSizeColumnsMode set to Fill, these weights are relative: the
                ' description gets about 70 percent of the width and the amount 30 percent.
                gridPnL.Columns(0).FillWeight = 70.0
                gridPnL.Columns(1).FillWeight = 30.0
                gridPnL.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                ' Rebinding creates fresh rows, so the height is reapplied after every
                ' calculation.
                For Each row As DataGridViewRow In gridPnL.Rows
                    row.Height = 35
                Next
            End If
        Catch ex As Exception
            MsgBox("Error generating P&L: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub gridPnL_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles gridPnL.CellFormatting
        ' Before the first calculation the grid has no Description column, and this check skips
        ' that case. Every bound value is a String, including the blank spacer rows, so ToString
        ' gives text for each row.
        If e.RowIndex >= 0 AndAlso gridPnL.Columns.Contains("Description") Then
            Dim rowText As String = gridPnL.Rows(e.RowIndex).Cells("Description").Value.ToString()

            ' Section headers are matched by their exact labels. This event fires once per cell,
            ' so both cells of a matching row get the style.
            If rowText = "REVENUE & INCOME" Or rowText = "COST OF GOODS SOLD (COGS)" Or rowText = "OPERATING EXPENSES" Or rowText = "INVENTORY VALUATION (ASSETS)" Then
                e.CellStyle.Font = fontGridBold
                e.CellStyle.ForeColor = Color.FromArgb(0, 120, 215)
                e.CellStyle.BackColor = Color.WhiteSmoke
            ElseIf rowText = "TOTAL REVENUE" Or rowText = "TOTAL COGS" Or rowText = "TOTAL OPERATING EXPENSES" Or rowText = "GROSS MARGIN (Sales - COGS)" Then
                e.CellStyle.Font = fontGridBold
                e.CellStyle.BackColor = Color.FromArgb(240, 240, 245)
            ElseIf rowText = "NET INCOME FOR THE PERIOD" Then
                e.CellStyle.Font = fontGridNet
                ' The colour comes from dNet, the value of the last calculation, rather than from
                ' the cell text.
                If dNet >= 0 Then
                    e.CellStyle.BackColor = Color.LightGreen
                    e.CellStyle.ForeColor = Color.DarkGreen
                Else
                    e.CellStyle.BackColor = Color.LightCoral
                    e.CellStyle.ForeColor = Color.DarkRed
                End If
            End If
        End If
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        btnGenerate.PerformClick()
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        ' Rows.Count is zero until a calculation has bound the table, since the grid cannot add
        ' rows by itself.
        If gridPnL.Rows.Count = 0 Then

            MsgBox("Generate the report first.", MsgBoxStyle.Exclamation)
            Return
        End If

        ' The preview dialog renders pd by raising PrintPage, and printing from the preview raises
        ' it again for the printer.
        ppd.Document = pd
        ppd.WindowState = FormWindowState.Maximized
        ppd.ShowDialog()
    End Sub

    Private Sub pd_PrintPage(sender As Object, e As PrintPageEventArgs) Handles pd.PrintPage
        FixPrinterUnits(sender, e.Graphics)
        Dim gX As Integer = 50
        Dim gY As Integer = 50
        ' The printable width is the page width less a 50-unit margin on each side. On a page 850
        ' units wide that leaves 750, so right-aligned amounts end at x = 800.
        Dim tWidth As Integer = e.PageBounds.Width - (gX * 2)

        Dim fHuge As New Font("Segoe UI", 18, FontStyle.Bold)
        Dim fNormal As New Font("Segoe UI", 12, FontStyle.Regular)
        Dim fBold As New Font("Segoe UI", 11, FontStyle.Bold)
        Dim fItem As New Font("Segoe UI", 11, FontStyle.Regular)

        e.Graphics.DrawString("PROFIT & STOCK VALUATION", fHuge, Brushes.Black, gX, gY)
        gY += 35
        e.Graphics.DrawString("Period: " & dtpFrom.Value.ToString("dd-MMM-yyyy") & " to " & dtpTo.Value.ToString("dd-MMM-yyyy"), fNormal, Brushes.DarkGray, gX, gY)
        gY += 40

        e.Graphics.DrawLine(Pens.Black, gX, gY, gX + tWidth, gY)
        gY += 20

        ' Each row is classified by its description text, using the same labels as the screen
        ' styling. Every branch ends with the shared 25-unit step below.
        For Each drv As DataGridViewRow In gridPnL.Rows
            Dim sDesc As String = If(drv.Cells(0).Value IsNot Nothing, drv.Cells(0).Value.ToString(), "")
            Dim sAmt As String = If(drv.Cells(1).Value IsNot Nothing, drv.Cells(1).Value.ToString(), "")

            If sDesc = "REVENUE & INCOME" Or sDesc = "COST OF GOODS SOLD (COGS)" Or sDesc = "OPERATING EXPENSES" Or sDesc = "INVENTORY VALUATION (ASSETS)" Then
                gY += 10
                e.Graphics.DrawString(sDesc, fBold, Brushes.MidnightBlue, gX, gY)
            ElseIf sDesc = "TOTAL REVENUE" Or sDesc = "TOTAL COGS" Or sDesc = "TOTAL OPERATING EXPENSES" Or sDesc = "GROSS MARGIN (Sales - COGS)" Then
                e.Graphics.DrawString(sDesc, fBold, Brushes.Black, gX, gY)
                ' Right-aligns the amount by starting it at the right edge minus its measured
                ' width.
                e.Graphics.DrawString(sAmt, fBold, Brushes.Black, (gX + tWidth) - e.Graphics.MeasureString(sAmt, fBold).Width, gY)
                ' Moves down 5 and draws a light rule 20 below that, so a total row takes 30 units
                ' in all, with the rule between it and the next row.
                gY += 5
                e.Graphics.DrawLine(Pens.LightGray, gX, gY + 20, gX + tWidth, gY + 20)
            ElseIf sDesc = "NET INCOME FOR THE PERIOD" Then
                gY += 20
                ' The box colour is taken from dNet rather than from the printed amount text.
                Dim boxBrush = If(dNet >= 0, Brushes.LightGreen, Brushes.LightCoral)
                ' The box starts 5 above gY and is 35 tall, framing the label and amount drawn 2
                ' below gY and inset 10 from each side.
                e.Graphics.FillRectangle(boxBrush, gX, gY - 5, tWidth, 35)
                e.Graphics.DrawRectangle(Pens.Black, gX, gY - 5, tWidth, 35)
                e.Graphics.DrawString(sDesc, fBold, Brushes.Black, gX + 10, gY + 2)
                e.Graphics.DrawString(sAmt, fBold, Brushes.Black, (gX + tWidth) - e.Graphics.MeasureString(sAmt, fBold).Width - 10, gY + 2)
            Else
                ' Detail lines and blank spacer rows land here. Detail text is indented 20, and
                ' spacers draw empty strings, which leaves a 25-unit gap.
                e.Graphics.DrawString(sDesc, fItem, Brushes.Black, gX + 20, gY)
                e.Graphics.DrawString(sAmt, fItem, Brushes.Black, (gX + tWidth) - e.Graphics.MeasureString(sAmt, fItem).Width, gY)
            End If
            gY += 25
        Next

        ' Everything is drawn on a single page because HasMorePages is never set, so the footer
        ' follows the last row wherever it falls.
        gY += 50
        e.Graphics.DrawString("Printed on: " & Now.ToString("dd-MMM-yyyy hh:mm tt"), fNormal, Brushes.Gray, gX, gY)
        fHuge.Dispose() : fNormal.Dispose() : fBold.Dispose() : fItem.Dispose()
    End Sub

End Class
