Imports MySql.Data.MySqlClient

Partial Public Class frmDailySummary

    ' --- GLOBAL VARIABLES ---
    Private dtExpenses As New DataTable

    ' Totals
    Dim TotalSales As Decimal = 0, CountSales As Integer = 0
    ''' <summary>
    ''' These fields hold the figures for the most recently loaded date and are shared by LoadData,
    ''' which fills them, and by DrawScreenReport and the print and email handlers, which only read
    ''' them. CardSales comes from upfront card entries in the customer ledger, and CashSales is
    ''' worked out as a remainder in LoadData.
    ''' </summary>
    Dim CreditSales, CardSales, CashSales As Decimal

    Dim TotalReturn As Decimal = 0, CountReturn As Integer = 0
    ''' <summary>
    ''' Return amounts are kept as positive numbers because the query wraps each sum in ABS, so they
    ''' can be subtracted directly in the sales and cash figures.
    ''' </summary>
    Dim CashReturn, CardReturn, CreditReturn As Decimal

    ''' <summary>
    ''' TotalCashReceived and TotalCardReceived each add that day's sales to that day's customer
    ''' collections for one payment type. CountReceived has no initializer, so it keeps its previous
    ''' value when the collections query returns no row.
    ''' </summary>
    Dim TotalReceived, TotalCashReceived, TotalCardReceived As Decimal
    Dim CountReceived As Integer
    Dim CashCollections, CardCollections As Decimal

    Dim TotalPurchase As Decimal = 0, CountPurchase As Integer = 0
    Dim CreditPurchase, CashPurchase, CardPurchase As Decimal

    Dim TotalExpenses As Decimal = 0, CountExpenses As Integer = 0
    Dim CashExpenses, CardExpenses As Decimal

    Dim TotalSupPayments As Decimal = 0, CountSupPayments As Integer = 0
    Dim CashSupPayments, CardSupPayments As Decimal

    ''' <summary>
    ''' Net cash for the day; it can go negative because nothing clamps it.
    ''' </summary>
    Dim CashInHand As Decimal = 0


    ''' <summary>
    ''' The whole UI is built here at runtime because the designer adds no controls. The filter
    ''' panel must be the first control added, since LoadData and the handlers find the date picker
    ''' through Me.Controls(0).
    ''' </summary>
    Private Sub frmDailySummary_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Daily Transaction Summary"
        Me.Size = New Size(550, 600)
        Me.BackColor = Color.White
        ApplyTheme(Me)

        ' 1. FILTER PANEL
        Dim pFilter As New Panel With {.Dock = DockStyle.Top, .Height = 50}
        Me.Controls.Add(pFilter)

        Dim lblDate As New Label With {.Text = "Select Date:", .Location = New Point(20, 20), .AutoSize = True}
        pFilter.Controls.Add(lblDate)

        Dim dtpDate As New DateTimePicker With {.Name = "dtpDate", .Format = DateTimePickerFormat.Short, .Location = New Point(100, 18)}
        ' LoadData matches the EventHandler signature, so every date change re-queries all totals
        ' and redraws the report.
        AddHandler dtpDate.ValueChanged, AddressOf LoadData
        pFilter.Controls.Add(dtpDate)

        ' BUTTON 1: PRINT (Standard) - Now calls the Direct Prompt Handler
        Dim btnPrint As New Button With {
            .Text = "📄 PRINT Z-REPORT",
            .Location = New Point(320, 15),
            .Size = New Size(110, 30),
            .BackColor = Color.DarkOrange,
            .ForeColor = Color.White
        }
        AddHandler btnPrint.Click, AddressOf PrintZReportHandler
        pFilter.Controls.Add(btnPrint)

        ' BUTTON 2: EMAIL
        Dim btnEmail As New Button With {
            .Text = "📧 EMAIL SUMMARY",
            .Location = New Point(430, 15),
            .Size = New Size(90, 30),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White
        }
        AddHandler btnEmail.Click, AddressOf SendEmailReportHandler
        pFilter.Controls.Add(btnEmail)

        ' 2. REPORT PANEL
        Dim pReport As New Panel With {.Name = "pReport", .Dock = DockStyle.Fill, .AutoScroll = True}
        Me.Controls.Add(pReport)

        LogActivity("VIEW_DAILY_SUMMARY", "User accessed the Daily Transaction Summary report.")
        ' Runs the first load straight away, using the picker's initial value, which is the
        ' current date.
        LoadData(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Runs every query for the chosen day in a fixed order and stores the results in the form
    ''' fields. It then derives cash sales and net cash and redraws the report. Later steps depend
    ''' on earlier ones: CashSales needs TotalSales, CreditSales and CardSales, and
    ''' CashInHand needs TotalCashReceived.
    ''' </summary>
    Sub LoadData(sender As Object, e As EventArgs)
        ' The date is formatted as yyyy-MM-dd so that it compares as text against DATE(...) in
        ' each query, and the time part is dropped.
        Dim RepDate As String = CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value.ToString("yyyy-MM-dd")
        Dim cmd As MySqlCommand = Nothing
        Dim dr As MySqlDataReader = Nothing

        Try
            ' Exit Sub inside Try still runs the Finally block, so DisconnectDB is called even
            ' when the connection fails.
            If ConnectDB() = False Then Exit Sub

            ' --- SALES CALCULATION ---
            'sales.
            Dim sqlS As String = "SELECT COUNT(*), SUM(grand_total) FROM sales_header WHERE DATE(invoice_date) = @d AND is_return = 0"
            ' This one command, with its @d parameter, is reused by changing only CommandText for
            ' every query up to the collections query.
            cmd = New MySqlCommand(sqlS, dbConn)
            cmd.Parameters.AddWithValue("@d", RepDate)
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                ' COUNT is never NULL, but SUM is NULL when no rows match, so each NULL becomes 0.
                ' The direct assignment from Object relies on implicit conversion.
                CountSales = If(IsDBNull(dr(0)), 0, dr(0))
                TotalSales = If(IsDBNull(dr(1)), 0, dr(1))
            End If
            dr.Close()

            'returns.
            Dim sqlR As String = "SELECT COUNT(*), ABS(SUM(grand_total)), " &
                                 "ABS(SUM(IF(payment_type='CREDIT', grand_total, 0))), " &
                                 "ABS(SUM(IF(payment_type='CASH', grand_total, 0))), " &
                                 "ABS(SUM(IF(payment_type='CARD', grand_total, 0))) " &
                                 "FROM sales_header WHERE DATE(invoice_date) = @d AND is_return = 1"
            ' ABS is applied to the whole sum. For example, return rows of -150 and -50 sum to
            ' -200, which is reported as 200.
            cmd.CommandText = sqlR
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                CountReturn = If(IsDBNull(dr(0)), 0, dr(0))
                TotalReturn = If(IsDBNull(dr(1)), 0, dr(1))
                CreditReturn = If(IsDBNull(dr(2)), 0, dr(2))
                CashReturn = If(IsDBNull(dr(3)), 0, dr(3))
                CardReturn = If(IsDBNull(dr(4)), 0, dr(4)) ' Fetch Card Return
            End If
            dr.Close()

            'upfront sales
            Dim quCash As String = "SELECT SUM(credit) FROM customer_ledger " &
                              "WHERE DATE(txn_date) = @d " &
                              "AND description LIKE '%Upfront%CASH%'"
            cmd.CommandText = quCash
            CashSales = If(IsDBNull(cmd.ExecuteScalar()), 0, Convert.ToDecimal(cmd.ExecuteScalar()))

            'Upfront (Direct Card Sale)
            Dim quCard As String = "SELECT SUM(credit) FROM customer_ledger " &
                          "WHERE DATE(txn_date) = @d " &
                          "AND description LIKE '%Upfront%CARD%'"
            cmd.CommandText = quCard
            ' Sums the ledger credits whose description contains "Upfront" followed later by
            ' "CARD".
            CardSales = If(IsDBNull(cmd.ExecuteScalar()), 0, Convert.ToDecimal(cmd.ExecuteScalar()))

            'Credit Sales (From Ledger)
            Dim quCredit As String = "SELECT (IFNULL(SUM(debit), 0) - IFNULL((SELECT SUM(credit) FROM customer_ledger cl2 " &
                              "WHERE cl2.txn_type='Payment' AND cl2.description LIKE 'Upfront%' AND DATE(cl2.txn_date) = @d), 0)) " &
                              "FROM customer_ledger " &
                              "WHERE txn_type='Invoice' AND DATE(txn_date) = @d"
            cmd.CommandText = quCredit
            ' The credit figure is the day's invoice debits minus the day's upfront payments. For
            ' example, invoices of 1000 less upfront payments of 600 give 400. Both sides are
            ' wrapped in IFNULL, so an empty day yields 0.
            CreditSales = If(IsDBNull(cmd.ExecuteScalar()), 0, Convert.ToDecimal(cmd.ExecuteScalar()))


            ' Cash sales are whatever is left of the sales after credit and card. For example,
            ' 5000 - 1500 - 1000 = 2500. Returns come off net sales, and only cash returns off the
            ' cash in hand below. A negative result is clamped to 0.
            CashSales = TotalSales - CreditSales - CardSales
            If CashSales < 0 Then CashSales = 0

            ' --- PURCHASE CALCULATION ---
            Dim sqlP As String = "SELECT COUNT(*), SUM(grand_total), " &
                                 "SUM(IF(payment_type='CREDIT', grand_total, 0)), " &
                                 "SUM(IF(payment_type='CARD', grand_total, 0)), " &
                                 "SUM(IF(payment_type='CASH', grand_total, 0)) " &
                                 "FROM purchase_header WHERE DATE(txn_date) = @d"

            ' The column order here is CREDIT, CARD, CASH, which differs from the returns query.
            ' The reader indexes 2 to 4 below must follow this order.
            cmd.CommandText = sqlP
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                CountPurchase = If(IsDBNull(dr(0)), 0, dr(0))
                TotalPurchase = If(IsDBNull(dr(1)), 0, dr(1))
                CreditPurchase = If(IsDBNull(dr(2)), 0, dr(2))
                CardPurchase = If(IsDBNull(dr(3)), 0, dr(3))
                CashPurchase = If(IsDBNull(dr(4)), 0, dr(4)) ' Index shifted to 4
            End If
            dr.Close()

            ' --- COLLECTIONS (RECEIVED) CALCULATION ---
            Dim sqlRec As String = "SELECT COUNT(*), SUM(amount) FROM customer_payments " &
                                   "WHERE DATE(payment_date) = @d"

            ' A new command object has no parameters, so @d is added again. Every query after this
            ' one shares this second command.
            cmd = New MySqlCommand(sqlRec, dbConn)
            cmd.Parameters.AddWithValue("@d", RepDate)
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                ' Customer payments as they stand: an edit changes the amount and a void removes
                ' the payment, as the Collection report reads them. Upfront sale payments are not
                ' in this table, so they are not counted twice as collections.
                CountReceived = If(IsDBNull(dr(0)), 0, Convert.ToInt32(dr(0)))
                TotalReceived = If(IsDBNull(dr(1)), 0, Convert.ToDecimal(dr(1)))
            End If
            dr.Close()

            ' Calculate Cash and Card Collections breakdown
            Dim cashRecSql As String = "SELECT SUM(amount) FROM customer_payments WHERE DATE(payment_date) = @d AND payment_mode = 'CARD'"
            ' This query matches the CARD mode and its result goes to CardCollections.
            ' Collections in another mode count toward TotalReceived but toward neither
            ' breakdown.
            cmd.CommandText = cashRecSql
            CardCollections = If(IsDBNull(cmd.ExecuteScalar()), 0, Convert.ToDecimal(cmd.ExecuteScalar()))

            Dim cardRecSql As String = "SELECT SUM(amount) FROM customer_payments WHERE DATE(payment_date) = @d AND payment_mode = 'CASH'"
            ' This query matches the CASH mode and its result goes to CashCollections.
            cmd.CommandText = cardRecSql
            CashCollections = If(IsDBNull(cmd.ExecuteScalar()), 0, Convert.ToDecimal(cmd.ExecuteScalar()))

            ' For example, cash sales of 2300 plus cash collections of 700 give 3000 in cash
            ' received.
            TotalCashReceived = CashSales + CashCollections
            TotalCardReceived = CardSales + CardCollections

            ' --- EXPENSES CALCULATION ---
            Dim sqlE As String = "SELECT COUNT(*), SUM(amount), " &
                                 "SUM(IF(payment_mode='CASH', amount, 0)), " &
                                 "SUM(IF(payment_mode='CARD', amount, 0)) " &
                                 "FROM expenses WHERE DATE(exp_date) = @d"
            cmd.CommandText = sqlE
            ' Expenses use the payment_mode column, while supplier payments below use pay_mode.
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                CountExpenses = If(IsDBNull(dr(0)), 0, dr(0))
                TotalExpenses = If(IsDBNull(dr(1)), 0, dr(1))
                CashExpenses = If(IsDBNull(dr(2)), 0, dr(2))
                CardExpenses = If(IsDBNull(dr(3)), 0, dr(3))
            End If
            dr.Close()

            ' --- SUPPLIER PAYMENTS CALCULATION ---
            Dim sqlSupP As String = "SELECT COUNT(*), SUM(amount), " &
                                    "SUM(IF(pay_mode='CASH', amount, 0)), " &
                                    "SUM(IF(pay_mode='CARD', amount, 0)) " &
                                    "FROM supplier_payments WHERE DATE(pay_date) = @d"
            cmd.CommandText = sqlSupP
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                CountSupPayments = If(IsDBNull(dr(0)), 0, dr(0))
                TotalSupPayments = If(IsDBNull(dr(1)), 0, dr(1))
                CashSupPayments = If(IsDBNull(dr(2)), 0, dr(2))
                CardSupPayments = If(IsDBNull(dr(3)), 0, dr(3))
            End If
            dr.Close()

            ' FETCH EXPENSE DETAILS
            dtExpenses.Clear()
            ' The LEFT JOIN keeps expenses that have no category and labels them 'Uncategorized'.
            ' IFNULL turns a missing description into an empty string, which DrawScreenReport
            ' tests for.
            Dim sqlExp As String = "SELECT IFNULL(c.cat_name, 'Uncategorized') as cat_name, " &
                                   "IFNULL(e.description, '') as description, e.amount " &
                                   "FROM expenses e LEFT JOIN expense_categories c ON e.cat_id = c.cat_id " &
                                   "WHERE DATE(e.exp_date) = @d"
            Dim daE As New MySqlDataAdapter(sqlExp, dbConn)
            daE.SelectCommand.Parameters.AddWithValue("@d", RepDate)
            daE.Fill(dtExpenses)


            ' Only cash movements count here. For example, 3000 - 200 - 500 - 300 - 400 = 1600.
            ' Card and credit amounts never reach this figure.
            CashInHand = TotalCashReceived - CashReturn - CashPurchase - CashExpenses - CashSupPayments

            ' The report is redrawn only when every query succeeds. If a query throws partway
            ' through, the fields hold a mix of new and previous values, and print and email will
            ' use them as they are.
            DrawScreenReport()
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Sub DrawScreenReport()
        ' The report panel is found by its Name key, so it must keep the name "pReport" set in the
        ' Load handler.
        Dim pReport As Panel = CType(Me.Controls("pReport"), Panel)
        pReport.Controls.Clear()
        Dim Y As Integer = 20

        ' The lambda captures Y, so each call places a label pair at the current Y and moves it
        ' down 30 pixels. The Y += steps between sections add extra spacing.
        Dim AddRow = Sub(title As String, val As String, isBold As Boolean, color As Color)
                         Dim l1 As New Label With {.Text = title, .Location = New Point(20, Y), .AutoSize = True, .Font = New Font("Segoe UI", 11, If(isBold, FontStyle.Bold, FontStyle.Regular))}
                         Dim l2 As New Label With {.Text = val, .Location = New Point(250, Y), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = color}
                         pReport.Controls.Add(l1) : pReport.Controls.Add(l2)
                         Y += 30
                     End Sub

        AddRow("-------------------", "", True, Color.Black)
        AddRow("SALES SUMMARY", "", True, Color.Black)
        AddRow("Total Sales:", TotalSales.ToString("N2"), False, Color.Black)
        AddRow("Sales Returns:", TotalReturn.ToString("N2"), False, Color.Red)
        ' Net sales is worked out only for display and is not stored in a field.
        AddRow("Net Sales:", (TotalSales - TotalReturn).ToString("N2"), True, Color.Black)
        AddRow("Bills Count:", CountSales.ToString(), False, Color.Black)

        AddRow("Credit Sales:", CreditSales.ToString("N2"), False, Color.Red)
        AddRow("Cash Sales:", CashSales.ToString("N2"), False, Color.Green)
        AddRow("Card Sales:", CardSales.ToString("N2"), False, Color.DodgerBlue) ' New Row

        Y += 15
        AddRow("COLLECTIONS (Customer Payments)", "", True, Color.Black)
        AddRow("Total Received:", TotalReceived.ToString("N2"), False, Color.Black)
        AddRow("Cash Received / Collections:", CashCollections.ToString("N2"), False, Color.Green)
        AddRow("Card Received / Collections:", CardCollections.ToString("N2"), False, Color.DodgerBlue)

        Y += 15
        AddRow("PURCHASE", "", True, Color.Black)
        AddRow("Total Purchase:", TotalPurchase.ToString("N2"), False, Color.Black)
        AddRow("Bill Count:", CountPurchase.ToString(), False, Color.Black)
        AddRow("Cash Paid:", CashPurchase.ToString("N2"), False, Color.Red)
        AddRow("Card Paid:", CardPurchase.ToString("N2"), False, Color.DodgerBlue)

        Y += 10
        AddRow("EXPENSES & SUP. PAYMENTS", "", True, Color.Black)
        AddRow("Expenses (Total):", TotalExpenses.ToString("N2"), False, Color.Red)
        AddRow("Sup. Payments (Total):", TotalSupPayments.ToString("N2"), False, Color.Red)

        Y += 10
        AddRow("NET CASH TODAY:", CashInHand.ToString("N2"), True, Color.Blue)

        ' --- EXPENSE LOG SECTION ---
        Y += 20
        AddRow("--- EXPENSE LOG ---", "", True, Color.DarkSlateGray)

        ' The method exits early here, so nothing is drawn below the empty-log message.
        If dtExpenses.Rows.Count = 0 Then
            AddRow("No expenses recorded today.", "", False, Color.Gray)
            Exit Sub
        End If

        For Each row As DataRow In dtExpenses.Rows
            Dim catName As String = row("cat_name").ToString()
            Dim desc As String = row("description").ToString()

            ' Combine Category and Description for the title
            Dim title As String = catName
            ' A category of "Transport" with the description "Fuel" is shown as "Transport
            ' (Fuel)". An empty description leaves just the category name.
            If desc <> "" Then title &= " (" & desc & ")"

            AddRow(title, Convert.ToDecimal(row("amount")).ToString("N2"), False, Color.DimGray)
        Next
    End Sub

    ''' <summary>
    ''' Copies the current fields into the shared Rep_ values read by the printing routine, then
    ''' prints the daily report. Rep_ExpTable receives a reference to the same DataTable, so a later
    ''' LoadData clears and refills what it points to.
    ''' </summary>
    Sub PrintReport(sender As Object, e As EventArgs)
        ' Pass data to printing module (Standard version)
        ReportDate = CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value

        Rep_Sales = TotalSales : Rep_CountSales = CountSales
        Rep_CreditSales = CreditSales : Rep_CashSales = CashSales : Rep_CardSales = CardSales

        Rep_Return = TotalReturn : Rep_CountReturn = CountReturn
        Rep_CashReturn = CashReturn : Rep_CardReturn = CardReturn : Rep_CreditReturn = CreditReturn

        Rep_Rec = TotalReceived : Rep_CountRec = CountReceived
        Rep_CashRec = CashCollections : Rep_CardRec = CardCollections

        Rep_Purch = TotalPurchase : Rep_CountPurch = CountPurchase
        Rep_CredPurch = CreditPurchase : Rep_CashPurch = CashPurchase : Rep_CardPurch = CardPurchase

        Rep_Exp = TotalExpenses : Rep_CountExp = CountExpenses
        Rep_CashExp = CashExpenses : Rep_CardExp = CardExpenses

        Rep_SupPay = TotalSupPayments : Rep_CountSupPay = CountSupPayments
        Rep_CashSup = CashSupPayments : Rep_CardSup = CardSupPayments

        Rep_Net = CashInHand
        Rep_ExpTable = dtExpenses

        PrintDailyReport()
    End Sub

    ' New Sub to handle the direct Z-Report prompt
    Sub PrintZReportHandler(sender As Object, e As EventArgs)
        ' The values printed are those from the last LoadData; nothing is re-queried, and the
        ' picker date is read only for the heading value.
        ReportDate = CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value

        Rep_Sales = TotalSales : Rep_CountSales = CountSales
        Rep_CreditSales = CreditSales : Rep_CashSales = CashSales : Rep_CardSales = CardSales

        Rep_Return = TotalReturn : Rep_CountReturn = CountReturn
        Rep_CashReturn = CashReturn : Rep_CardReturn = CardReturn : Rep_CreditReturn = CreditReturn

        Rep_Rec = TotalReceived : Rep_CountRec = CountReceived
        Rep_CashRec = CashCollections : Rep_CardRec = CardCollections
        Rep_Purch = TotalPurchase : Rep_CountPurch = CountPurchase
        Rep_CredPurch = CreditPurchase : Rep_CashPurch = CashPurchase : Rep_CardPurch = CardPurchase

        Rep_Exp = TotalExpenses : Rep_CountExp = CountExpenses
        Rep_CashExp = CashExpenses : Rep_CardExp = CardExpenses

        Rep_SupPay = TotalSupPayments : Rep_CountSupPay = CountSupPayments
        Rep_CashSup = CashSupPayments : Rep_CardSup = CardSupPayments

        ' Unlike PrintReport, this path does not pass the expense table.
        Rep_Net = CashInHand

        PrintZReport()
    End Sub

    ''' <summary>
    ''' Sends a subset of the day's totals to the email routine and reports the result. Both the
    ''' SMTP host and the owner address list must be set first.
    ''' </summary>
    Private Sub SendEmailReportHandler(sender As Object, e As EventArgs)
        ' Check if SMTP credentials are configured
        If SmtpHost = "" Or OwnerEmails = "" Then
            MsgBox("Email settings are not configured. Please go to Settings to set them up.", vbExclamation)
            Return
        End If

        Try
            Me.Cursor = Cursors.WaitCursor
            ' Only the fields the email needs are copied; the counts other than CountSales, the
            ' card and credit breakdowns of returns and purchases, and the expense table are left
            ' out.
            Dim totalsData As New modEmail.TotalsData With {
                .TotalSales = TotalSales,
                .CountSales = CountSales,
                .CreditSales = CreditSales,
                .CashSales = CashSales,
                .CardSales = CardSales,
                .TotalReturn = TotalReturn,
                .TotalReceived = TotalReceived,
                .CashCollections = CashCollections,
                .CardCollections = CardCollections,
                .TotalExpenses = TotalExpenses,
                .TotalSupPayments = TotalSupPayments,
                .CashPurchase = CashPurchase,
                .CashInHand = CashInHand
            }
            ' The routine signals success only through the exact string "Success"; any other text
            ' is shown as the failure reason.
            Dim res As String = modEmail.SendZReportEmail(CType(Me.Controls(0).Controls("dtpDate"), DateTimePicker).Value, totalsData)
            ' The cursor is reset before the message box appears, and the Catch block resets it
            ' too, so it never stays as a wait cursor.
            Me.Cursor = Cursors.Default
            If res = "Success" Then
                MsgBox("Z-Report Summary emailed successfully to owners!", vbInformation)
            Else
                MsgBox("Email failed: " & res, vbCritical)
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox("Error: " & ex.Message, vbCritical)
        End Try
    End Sub
End Class
