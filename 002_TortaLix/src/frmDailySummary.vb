Imports MySql.Data.MySqlClient

Partial Public Class frmDailySummary
    ''' <summary>
    ''' Expense rows for the chosen business day, with columns cat_name, description and amount.
    ''' LoadData empties and refills this table, then DrawScreenReport lists its rows and
    ''' PrintReport passes it on as Rep_ExpTable.
    ''' </summary>
    Dim dtExpenses As New DataTable
    ' Report Totals
    Private TotalSales As Decimal = 0, CountSales As Integer = 0
    Private CreditSales As Decimal = 0
    Private CardSales As Decimal = 0
    Private CashSales As Decimal = 0

    ' Variables to store separated Return splits
    Private TotalReturn As Decimal = 0, OnlineSales As Decimal = 0
    Private CountReturn As Integer = 0
    Private CashReturn As Decimal = 0, CardReturn As Decimal = 0, CreditReturn As Decimal = 0
    ''' <summary>
    ''' TotalReceived sums the day's customer payments as they stand (voided ones are removed).
    ''' TotalCashReceived and TotalCardReceived add the derived sales figures to the
    ''' collections.
    ''' </summary>
    Private TotalReceived As Decimal, TotalCashReceived As Decimal, TotalCardReceived As Decimal, CountReceived As Integer
    Private CashCollections As Decimal
    Private CardCollections As Decimal
    Private TotalPurchase As Decimal = 0, CountPurchase As Integer = 0

    ' Purchase Splits
    Private CreditPurchase As Decimal = 0
    Private CashPurchase As Decimal = 0
    Private CardPurchase As Decimal = 0

    Private TotalExpenses As Decimal = 0, CountExpenses As Integer = 0

    ' Finance Splits
    Private CashExpenses As Decimal = 0
    Private CardExpenses As Decimal = 0

    Private TotalSupPayments As Decimal = 0, CountSupPayments As Integer = 0

    ' Finance Splits
    Private CashSupPayments As Decimal = 0
    Private CardSupPayments As Decimal = 0

    ''' <summary>
    ''' Worked example: cash sales 350 plus cash collections 150 gives 500. Subtracting cash returns
    ''' 50, cash purchases 100, cash expenses 30 and cash supplier payments 20 leaves 300. Card and
    ''' credit amounts never enter this figure.
    ''' </summary>
    Private CashInHand As Decimal = 0

    Private Sub frmDailySummary_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Daily Transaction Summary"
        Me.Size = New Size(550, 600)
        Me.BackColor = Color.White
        ' The theme is applied before the runtime controls below exist, so only the form itself is
        ' themed at this point.
        modTheme.ApplyTheme(Me)
        ' Controls
        Dim pTop As New Panel With {.Dock = DockStyle.Top, .Height = 50}
        ' The top panel is added first so that it stays at Controls(0). LoadData and all the print
        ' and email handlers find the date picker through Me.Controls(0).Controls("dtpDate").
        Me.Controls.Add(pTop)

        Dim lblDate As New Label With {.Text = "Select Date:", .Location = New Point(20, 20), .AutoSize = True}
        pTop.Controls.Add(lblDate)

        Dim dtp As New DateTimePicker With {.Name = "dtpDate", .Format = DateTimePickerFormat.Short, .Location = New Point(100, 18)}
        ' Every date change reruns LoadData, which reloads all totals and redraws the report for
        ' the newly selected day.
        AddHandler dtp.ValueChanged, AddressOf LoadData
        pTop.Controls.Add(dtp)

        Dim btnPrint As New Button With {
            .Text = "📄 PRINT Z-REPORT",
            .Location = New Point(320, 15),
            .Size = New Size(110, 30),
            .BackColor = Color.DarkOrange,
            .ForeColor = Color.White
        }
        AddHandler btnPrint.Click, AddressOf PrintZReportHandler
        pTop.Controls.Add(btnPrint)

        Dim btnEmail As New Button With {
            .Text = "📧 EMAIL SUMMARY",
            .Location = New Point(430, 15),
            .Size = New Size(90, 30),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White
        }
        AddHandler btnEmail.Click, AddressOf SendEmailReportHandler
        pTop.Controls.Add(btnEmail)

        ' The name "pReport" is how DrawScreenReport finds this panel again. AutoScroll lets a
        ' long expense log scroll instead of being cut off.
        Dim pReport As New Panel With {.Name = "pReport", .Dock = DockStyle.Fill, .AutoScroll = True}
        Me.Controls.Add(pReport)

        modDatabase.LogActivity("VIEW_DAILY_SUMMARY", "User accessed the Daily Transaction Summary report.")
        ' This first load uses the picker's starting value, which is the current date.
        LoadData(Nothing, Nothing)
    End Sub

    Sub LoadData(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Every query compares the SQL expression from GetBusinessDaySQL with this yyyy-MM-dd
        ' text, so the picker's time part is dropped.
        Dim dStr As String = CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value.ToString("yyyy-MM-dd")

        Dim cmd As MySqlCommand = Nothing
        Dim rs As MySqlDataReader = Nothing

        Try
            ' If the connection fails, nothing is queried or redrawn and the fields keep their
            ' previous values. The Finally block still calls DisconnectDB.
            If modDatabase.ConnectDB() Then
                Dim bizDaySql As String

                ' --- 1. SALES TOTALS ---
                ' Calculate Total Sales (including upfront)
                bizDaySql = modHelpers.GetBusinessDaySQL("invoice_date")
                ' COUNT(*) with SUM always returns exactly one row. SUM is NULL when the day has
                ' no matching rows, and the IsDBNull checks turn that into 0.
                Dim qs As String = "SELECT COUNT(*), SUM(grand_total) FROM sales_header WHERE " & bizDaySql & " = '" & dStr & "' AND is_return = 0"

                ' CREATE COMMAND AND ASSIGN TO OUTER CMD
                cmd = New MySqlCommand(qs, dbConn)
                rs = cmd.ExecuteReader()

                If rs.Read() Then
                    CountSales = If(IsDBNull(rs(0)), 0, rs(0))
                    TotalSales = If(IsDBNull(rs(1)), 0, rs(1))
                End If
                ' The reader must be closed before the same connection runs its next command,
                ' because Connector/NET allows only one open reader per connection.
                rs.Close()

                ' --- Reset Online Sales Variable ---
                OnlineSales = 0

                ' --- Calculate Online Platform Sales FIRST ---
                Dim qOnline As String = "SELECT IFNULL(SUM(grand_total), 0) FROM sales_header WHERE " & bizDaySql & " = '" & dStr & "' AND is_return = 0 AND online_platform IS NOT NULL AND online_platform <> ''"
                ' Online platform sales are a subset of the non-return sales already in
                ' TotalSales. The code displays and emails this figure but never subtracts it from
                ' another total.
                cmd.CommandText = qOnline
                OnlineSales = Convert.ToDecimal(cmd.ExecuteScalar())

                ' --- 1.5 RETURN SPLITS (OFFICE RULE: NEVER USE UPFRONT LEDGER LOGIC FOR RETURNS) ---
                ' Calculate Total Returns and instantly split by payment_type to prevent data loss!
                Dim qReturn As String = "SELECT COUNT(*), ABS(SUM(grand_total)), " &
                                        "ABS(SUM(IF(payment_type='CREDIT', grand_total, 0))), " &
                                        "ABS(SUM(IF(payment_type='CASH', grand_total, 0))), " &
                                        "ABS(SUM(IF(payment_type='CARD', grand_total, 0))) " &
                                        "FROM sales_header WHERE " & bizDaySql & " = '" & dStr & "' AND is_return = 1"
                ' The IF(payment_type=...) columns split the returns in a single pass. Returns
                ' with any other payment_type count in TotalReturn only, not in the three parts.
                cmd.CommandText = qReturn
                rs = cmd.ExecuteReader()
                If rs.Read() Then
                    CountReturn = If(IsDBNull(rs(0)), 0, rs(0))
                    TotalReturn = If(IsDBNull(rs(1)), 0, rs(1))
                    ' Extract the split values for the report and EOD print
                    CreditReturn = If(IsDBNull(rs(2)), 0, rs(2))
                    CashReturn = If(IsDBNull(rs(3)), 0, rs(3))
                    CardReturn = If(IsDBNull(rs(4)), 0, rs(4))
                End If
                rs.Close()

                ' Sales by pay mode: card and credit from the bills, cash is what remains (below).
                Dim txBizDaySql As String = modHelpers.GetBusinessDaySQL("txn_date")

                ' 1. Cash Sales (Physical Cash)
                Dim qSalesCash As String = "SELECT SUM(credit) FROM customer_ledger WHERE " & txBizDaySql & " = '" & dStr & "' AND description LIKE '%Upfront%CASH%'"
                cmd.CommandText = qSalesCash
                CashSales = If(IsDBNull(cmd.ExecuteScalar()), 0D, Convert.ToDecimal(cmd.ExecuteScalar()))

                ' 2./3. Card and credit sales: the POS keeps each bill's split in sales_header.
                cmd.CommandText = "SELECT IFNULL(SUM(card_amt), 0), IFNULL(SUM(credit_amt), 0) FROM sales_header WHERE " & bizDaySql & " = @d AND is_return = 0"
                cmd.Parameters.AddWithValue("@d", dStr)
                rs = cmd.ExecuteReader()
                If rs.Read() Then CardSales = rs(0) : CreditSales = rs(1)
                rs.Close()


                ' --- RE-VERIFICATION GUARANTEE ---
                ' Cash Sales = Net Sales - Credit - Card (never below zero)
                CashSales = TotalSales - TotalReturn - CreditSales - CardSales
                ' Cash sales are derived from net sales less credit and card. For example, 1000
                ' sales, 100 returns, 300 credit and 250 card give 350. With 900 credit the result
                ' would be -250, which is clamped to 0 here.
                If CashSales < 0 Then
                    CashSales = 0
                End If

                ' --- 2. PURCHASE SPLIT ---
                Dim bizDaySqlPur As String = modHelpers.GetBusinessDaySQL("txn_date")
                ' The columns come back in the order credit, card, cash, and the reads below use
                ' indexes 2, 3 and 4 in that same order. Reordering the SELECT without changing
                ' those indexes would swap the splits.
                Dim qPur As String = "SELECT COUNT(*), SUM(grand_total), SUM(IF(payment_type='CREDIT', grand_total, 0)), " &
                             "SUM(IF(payment_type='CARD', grand_total, 0)), " &
                             "SUM(IF(payment_type='CASH', grand_total, 0)) " &
                             "FROM purchase_header WHERE " & bizDaySqlPur & " = '" & dStr & "'"
                cmd.CommandText = qPur
                rs = cmd.ExecuteReader()

                If rs.Read() Then
                    CountPurchase = If(IsDBNull(rs(0)), 0, rs(0))
                    TotalPurchase = If(IsDBNull(rs(1)), 0, rs(1))
                    CreditPurchase = If(IsDBNull(rs(2)), 0, rs(2))
                    CardPurchase = If(IsDBNull(rs(3)), 0, rs(3))
                    CashPurchase = If(IsDBNull(rs(4)), 0, rs(4))
                End If
                rs.Close()

                ' --- 3. PAYMENTS RECEIVED (customer payments as they stand, as the Collection report reads them) ---
                Dim qRec As String = "SELECT COUNT(*), SUM(amount) FROM customer_payments WHERE " & modHelpers.GetBusinessDaySQL("payment_date") & " = @d"
                ' An edit changes a payment's amount and a void removes it; upfront sale payments
                ' are not in this table, so they never overlap with the sales figures above.
                cmd = New MySqlCommand(qRec, dbConn)
                cmd.Parameters.AddWithValue("@d", dStr)
                rs = cmd.ExecuteReader()

                If rs.Read() Then
                    CountReceived = If(IsDBNull(rs(0)), 0, Convert.ToInt32(rs(0)))
                    TotalReceived = If(IsDBNull(rs(1)), 0D, Convert.ToDecimal(rs(1)))
                End If
                rs.Close()

                ' Calculate Card Collections (Excluding Upfront)
                Dim qColCard As String = "SELECT SUM(amount) FROM customer_payments WHERE " & modHelpers.GetBusinessDaySQL("payment_date") & " = @d AND payment_mode = 'CARD'"
                ' Only the CARD and CASH modes are split. A collection in another mode counts
                ' toward TotalReceived but appears in neither split.
                cmd.CommandText = qColCard
                CardCollections = If(IsDBNull(cmd.ExecuteScalar()), 0D, Convert.ToDecimal(cmd.ExecuteScalar()))

                ' Calculate Cash Collections (Excluding Upfront)
                Dim qColCash As String = "SELECT SUM(amount) FROM customer_payments WHERE " & modHelpers.GetBusinessDaySQL("payment_date") & " = @d AND payment_mode = 'CASH'"
                cmd.CommandText = qColCash
                CashCollections = If(IsDBNull(cmd.ExecuteScalar()), 0D, Convert.ToDecimal(cmd.ExecuteScalar()))

                ' Calculate Total Cash Inflow = Cash Sales + Cash Collections
                TotalCashReceived = CashSales + CashCollections
                ' Total cash and card inflows each add the day's sales in that mode to the
                ' customer collections in that mode. CashInHand then works from TotalCashReceived.
                TotalCardReceived = CardSales + CardCollections

                ' --- 4. EXPENSES (SPLIT) ---
                Dim bizDaySqlExp As String = modHelpers.GetBusinessDaySQL("exp_date")
                ' Only the CASH and CARD payment modes are split out. Expenses in any other mode
                ' count in TotalExpenses alone and do not reduce CashInHand.
                Dim qExp As String = "SELECT COUNT(*), SUM(amount), " &
                             "SUM(IF(payment_mode='CASH', amount, 0)), " &
                             "SUM(IF(payment_mode='CARD', amount, 0)) " &
                             "FROM expenses WHERE " & bizDaySqlExp & " = '" & dStr & "'"
                cmd.CommandText = qExp
                rs = cmd.ExecuteReader()
                If rs.Read() Then
                    CountExpenses = If(IsDBNull(rs(0)), 0, rs(0))
                    TotalExpenses = If(IsDBNull(rs(1)), 0, rs(1))
                    CashExpenses = If(IsDBNull(rs(2)), 0, rs(2))
                    CardExpenses = If(IsDBNull(rs(3)), 0, rs(3))
                End If
                rs.Close()

                ' --- 5. SUPPLIER PAYMENTS (SPLIT) ---
                Dim bizDaySqlSup As String = modHelpers.GetBusinessDaySQL("pay_date")
                ' Supplier payments follow the same rule: only CASH and CARD are split, and only
                ' the cash part is subtracted in the EOD figure below.
                Dim qSup As String = "SELECT COUNT(*), SUM(amount), " &
                             "SUM(IF(pay_mode='CASH', amount, 0)), " &
                             "SUM(IF(pay_mode='CARD', amount, 0)) " &
                             "FROM supplier_payments WHERE " & bizDaySqlSup & " = '" & dStr & "'"
                cmd.CommandText = qSup
                rs = cmd.ExecuteReader()
                If rs.Read() Then
                    CountSupPayments = If(IsDBNull(rs(0)), 0, rs(0))
                    TotalSupPayments = If(IsDBNull(rs(1)), 0, rs(1))
                    CashSupPayments = If(IsDBNull(rs(2)), 0, rs(2))
                    CardSupPayments = If(IsDBNull(rs(3)), 0, rs(3))
                End If
                rs.Close()

                ' --- 6. GET ALL EXPENSES FOR GRID ---
                dtExpenses.Clear()
                ' The LEFT JOIN keeps expenses that have no matching category, showing them as
                ' 'Uncategorized'. A null description becomes an empty string, so the grid loop
                ' can test it against "".
                Dim bizDaySqlExpList As String = modHelpers.GetBusinessDaySQL("e.exp_date")
                Dim qExpList As String = "SELECT IFNULL(c.cat_name, 'Uncategorized') as cat_name, IFNULL(e.description, '') as description, e.amount " &
                                 "FROM expenses e LEFT JOIN expense_categories c ON e.cat_id = c.cat_id " &
                                 "WHERE " & bizDaySqlExpList & " = '" & dStr & "'"
                Dim adp As New MySqlDataAdapter(qExpList, dbConn)
                ' Fill adds rows to whatever the table already holds, which is why dtExpenses is
                ' cleared first. Without the Clear, every date change would stack up old rows.
                adp.Fill(dtExpenses)

                '--------------Do EOD-----------------
                CashInHand = TotalCashReceived - CashReturn - CashPurchase - CashExpenses - CashSupPayments

                ' --- DISPLAY REPORT DYNAMICALLY ---
                DrawScreenReport()

            End If
        Catch ex As Exception : modTheme.MsgBox("Error: " & ex.Message)
        Finally : DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole report from the current field values. It holds no data of its own and
    ''' must run after LoadData has filled the totals and dtExpenses.
    ''' </summary>
    Sub DrawScreenReport()
        Dim pReport As Panel = CType(Me.Controls("pReport"), Panel)
        ' Old labels are removed first so that a reload for a new date does not draw on top of the
        ' previous report.
        pReport.Controls.Clear()
        ' yPos is captured by the AddRow lambda. Each row moves it down 30 pixels, and the extra
        ' additions between sections make the gaps.
        Dim yPos As Integer = 20

        ' Helper to add a row
        Dim AddRow = Sub(title As String, val As String, isBold As Boolean, color As Color)
                         ' Titles sit at x 20 and values at x 250. Only the title's boldness
                         ' changes; values are always bold and take the given colour.
                         Dim lblTitle As New Label With {.Text = title, .Location = New Point(20, yPos), .AutoSize = True, .Font = New Font("Segoe UI", 11, If(isBold, FontStyle.Bold, FontStyle.Regular))}
                         Dim lblVal As New Label With {.Text = val, .Location = New Point(250, yPos), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = color}
                         pReport.Controls.Add(lblTitle) : pReport.Controls.Add(lblVal)
                         yPos += 30
                     End Sub

        AddRow("-------------------", "", True, Color.Black)

        AddRow("SALES SUMMARY", "", True, Color.Black)
        AddRow("Total Sales:", TotalSales.ToString("N2"), False, Color.Black)
        AddRow("Sales Returns:", TotalReturn.ToString("N2"), False, Color.Red)
        ' Net sales are computed here rather than stored. For example, 1000 sales less 100 returns
        ' shows 900.
        AddRow("Net Sales:", (TotalSales - TotalReturn).ToString("N2"), True, Color.Black)
        AddRow("Bills Count:", CountSales.ToString(), False, Color.Black)
        AddRow("Credit Sales:", CreditSales.ToString("N2"), False, Color.Red)
        AddRow("Cash Sales:", CashSales.ToString("N2"), False, Color.Green)
        AddRow("Card Sales:", CardSales.ToString("N2"), False, Color.DodgerBlue)
        AddRow("Online Platform Sales:", OnlineSales.ToString("N2"), False, Color.DarkOrange)

        ' --- Collections ---
        yPos += 15
        AddRow("COLLECTIONS (Customer Payments)", "", True, Color.Black)
        AddRow("Total Received:", TotalReceived.ToString("N2"), False, Color.Black)
        AddRow("Cash Received / Collections:", CashCollections.ToString("N2"), False, Color.Green)
        AddRow("Card Received / Collections:", CardCollections.ToString("N2"), False, Color.DodgerBlue)

        ' --- Purchase Section ---
        yPos += 15
        AddRow("PURCHASE", "", True, Color.Black)
        AddRow("Total Purchase:", TotalPurchase.ToString("N2"), False, Color.Black)
        AddRow("Bill Count:", CountPurchase.ToString(), False, Color.Black)
        AddRow("Cash Paid:", CashPurchase.ToString("N2"), False, Color.Red)
        AddRow("Card Paid:", CardPurchase.ToString("N2"), False, Color.DodgerBlue)

        ' --- Expenses Section ---
        yPos += 10
        AddRow("EXPENSES & SUP. PAYMENTS", "", True, Color.Black)
        AddRow("Expenses (Total):", TotalExpenses.ToString("N2"), False, Color.Red)
        AddRow("Sup. Payments (Total):", TotalSupPayments.ToString("N2"), False, Color.Red)

        ' --- Net Calculation ---
        yPos += 10
        AddRow("NET CASH TODAY:", CashInHand.ToString("N2"), True, Color.Blue)

        ' --- Expense Details List ---
        yPos += 20
        AddRow("--- EXPENSE LOG ---", "", True, Color.DarkSlateGray)

        ' An empty table shows a single placeholder row instead of the log.
        If dtExpenses.Rows.Count = 0 Then
            AddRow("No expenses recorded today.", "", False, Color.Gray)
        Else
            For Each row As DataRow In dtExpenses.Rows
                Dim desc As String = row("cat_name").ToString()
                ' The description is appended in brackets only when it is non-empty. For example,
                ' "Utilities (Electric bill)" is shown, or just "Utilities".
                If row("description").ToString() <> "" Then desc &= " (" & row("description").ToString() & ")"
                AddRow(desc, Convert.ToDecimal(row("amount")).ToString("N2"), False, Color.DimGray)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the loaded totals and the expense table into the Rep_ members before calling
    ''' PrintDailyReport, so the printout uses the same figures as the screen.
    ''' </summary>
    Sub PrintReport(ByVal sender As Object, ByVal e As EventArgs)
        ReportDate = CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value
        Rep_Sales = TotalSales
        Rep_CountSales = CountSales

        ' Sales Splits
        Rep_CreditSales = CreditSales
        Rep_CashSales = CashSales
        Rep_CardSales = CardSales

        Rep_Return = TotalReturn
        ' Return Splits for EOD
        Rep_CountReturn = CountReturn
        Rep_CashReturn = CashReturn
        Rep_CardReturn = CardReturn
        Rep_CreditReturn = CreditReturn

        Rep_Rec = TotalReceived
        Rep_CountRec = CountReceived
        Rep_CashRec = CashCollections ' Passing the split value to Modul
        Rep_CardRec = CardCollections ' Passing the split value to Modul

        ' --- Purchase Summary Assignments ---
        Rep_Purch = TotalPurchase
        Rep_CountPurch = CountPurchase
        ' Purchase Splits
        Rep_CredPurch = CreditPurchase
        Rep_CashPurch = CashPurchase
        Rep_CardPurch = CardPurchase


        Rep_Exp = TotalExpenses
        Rep_CountExp = CountExpenses
        ' Expense Splits
        Rep_CashExp = CashExpenses
        Rep_CardExp = CardExpenses

        Rep_SupPay = TotalSupPayments
        Rep_CountSupPay = CountSupPayments
        ' Sup Split
        Rep_CashSup = CashSupPayments
        Rep_CardSup = CardSupPayments

        Rep_Net = CashInHand
        ' Only the daily print passes the expense table; the Z-report path does not set
        ' Rep_ExpTable.
        Rep_ExpTable = dtExpenses
        modPrinting.PrintDailyReport()
    End Sub

    ''' <summary>
    ''' Fills the same Rep_ members as PrintReport, without the expense table, prints the Z-report,
    ''' and then emails the owners when email is configured.
    ''' </summary>
    Public Sub PrintZReportHandler(ByVal sender As Object, ByVal e As EventArgs)
        ReportDate = CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value
        Rep_Sales = TotalSales
        Rep_CountSales = CountSales

        ' Sales Splits
        Rep_CreditSales = CreditSales
        Rep_CashSales = CashSales
        Rep_CardSales = CardSales

        Rep_Return = TotalReturn
        ' Return Splits for EOD
        Rep_CountReturn = CountReturn
        Rep_CashReturn = CashReturn
        Rep_CardReturn = CardReturn
        Rep_CreditReturn = CreditReturn

        Rep_Rec = TotalReceived
        Rep_CountRec = CountReceived
        Rep_CashRec = CashCollections
        Rep_CardRec = CardCollections

        ' --- Purchase Summary Assignments ---
        Rep_Purch = TotalPurchase
        Rep_CountPurch = CountPurchase
        ' Purchase Splits
        Rep_CredPurch = CreditPurchase
        Rep_CashPurch = CashPurchase
        Rep_CardPurch = CardPurchase


        Rep_Exp = TotalExpenses
        Rep_CountExp = CountExpenses
        ' Expense Splits
        Rep_CashExp = CashExpenses
        Rep_CardExp = CardExpenses

        Rep_SupPay = TotalSupPayments
        Rep_CountSupPay = CountSupPayments
        ' Sup Split
        Rep_CashSup = CashSupPayments
        Rep_CardSup = CardSupPayments

        Rep_Net = CashInHand

        ' Printing runs on the calling thread and finishes before any email work starts.
        modPrinting.PrintZReport()

        ' The email is sent only when both the SMTP host and the owner addresses are non-empty.
        ' Otherwise the Z-report is printed with no message at all.
        If modSettings.SmtpHost <> "" AndAlso modSettings.OwnerEmails <> "" Then
            ' The email runs on a thread-pool task so that the form does not wait for it. Any
            ' exception inside is caught and ignored, so a failed send is silent on this path.
            Task.Run(Sub()
                         Try
                             ' Gather calculated data FIRST to send to email
                             Dim summaryData As New modEmail.TotalsData With {
                                .TotalSales = Me.TotalSales,
                                .CountSales = Me.CountSales,
                                .CreditSales = Me.CreditSales,
                                .CashSales = Me.CashSales,
                                .CardSales = Me.CardSales,
                                .OnlineSales = Me.OnlineSales,
                                .TotalReturn = Me.TotalReturn,
                                .TotalReceived = Me.TotalReceived,
                                .CashCollections = Me.CashCollections,
                                .CardCollections = Me.CardCollections,
                                .TotalExpenses = Me.TotalExpenses,
                                .TotalSupPayments = Me.TotalSupPayments,
                                .CashPurchase = Me.CashPurchase,
                                .CashInHand = Me.CashInHand
                            }

                             ' Unlike the manual email button, this path ignores the result string
                             ' from SendZReportEmail.
                             modEmail.SendZReportEmail(CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value, summaryData)
                         Catch ex As Exception
                         End Try
                     End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Sends the same summary as the Z-report email, but synchronously, and reports the outcome to
    ''' the user. It refuses to run when either setting is empty.
    ''' </summary>
    Private Sub SendEmailReportHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' 1. Validate Email Settings in Database
        If modSettings.SmtpHost = "" Or modSettings.OwnerEmails = "" Then
            modTheme.MsgBox("Email settings are not configured. Please go to Settings to set them up.", vbExclamation)
            Return
        End If

        Try
            ' The wait cursor is reset both after a normal return and in the Catch block, so an
            ' exception does not leave it showing.
            Me.Cursor = Cursors.WaitCursor ' Show loading icon

            ' 2. Package screen variables into seamless transfer object
            Dim summaryData As New modEmail.TotalsData With {
                .TotalSales = Me.TotalSales,
                .CountSales = Me.CountSales,
                .CreditSales = Me.CreditSales,
                .CashSales = Me.CashSales,
                .CardSales = Me.CardSales,
                .OnlineSales = Me.OnlineSales,
                .TotalReturn = Me.TotalReturn,
                .TotalReceived = Me.TotalReceived,
                .CashCollections = Me.CashCollections,
                .CardCollections = Me.CardCollections,
                .TotalExpenses = Me.TotalExpenses,
                .TotalSupPayments = Me.TotalSupPayments,
                .CashPurchase = Me.CashPurchase,
                .CashInHand = Me.CashInHand
            }

            ' 3. Send the email passing the object
            Dim resMsg As String = modEmail.SendZReportEmail(CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value, summaryData)

            Me.Cursor = Cursors.Default ' Hide loading icon

            ' Only the exact text "Success" counts as sent. Any other returned text is shown to
            ' the user as the failure reason.
            If resMsg = "Success" Then
                modTheme.MsgBox("Z-Report Summary emailed successfully to owners!", vbInformation)
            Else
                modTheme.MsgBox("Email failed: " & resMsg, vbCritical)
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            modTheme.MsgBox("Error: " & ex.Message, vbCritical)
        End Try
    End Sub
End Class
