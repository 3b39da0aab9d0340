Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing

Public Class frmShiftClose

    ''' <summary>
    ''' Running totals for the shift, all in AED. LoadShiftDetails fills everything except
    ''' _actualCash, which the count pad fills; UpdateVariance, ProcessCloseShift and the Z-report
    ''' all read these same fields. A field stays 0 if its query never runs or returns nothing.
    ''' </summary>
    Private _openingCash As Decimal = 0
    Private _cashSales As Decimal = 0
    Private _cardSales As Decimal = 0
    Private _creditSales As Decimal = 0
    Private _onlineSales As Decimal = 0
    Private _expenses As Decimal = 0
    Private _expectedCash As Decimal = 0
    Private _actualCash As Decimal = 0

    ''' <summary>
    ''' True until the first key press, so the first digit or dot replaces the preset "0.00" instead
    ''' of being appended to it.
    ''' </summary>
    Private isFirstInput As Boolean = True

    ''' <summary>
    ''' LoadShiftDetails runs before any label exists, so its label-update block is skipped here.
    ''' The rows below are then built straight from the fields it has already filled.
    ''' </summary>
    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.FromArgb(40, 44, 52)
        Me.Size = New Size(720, 540)
        Me.TopMost = True
        Me.KeyPreview = True

        ' Load current shift amounts
        LoadShiftDetails()

        ' Build Title Bar
        Dim pnlHeader As New Label With {
            .Text = "CLOSE SHIFT & DRAWER AUDIT",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .Dock = DockStyle.Top,
            .Height = 50,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Me.Controls.Add(pnlHeader)
        MakeDraggable(pnlHeader)

        ' Left Panel: Audit Breakdown Summary
        Dim leftPanel As New Panel With {
            .Location = New Point(20, 60),
            .Size = New Size(320, 460),
            .BackColor = Color.FromArgb(30, 33, 40)
        }
        Me.Controls.Add(leftPanel)

        Dim lblLeftTitle As New Label With {
            .Text = "SHIFT CASH SUMMARY",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = Color.FromArgb(0, 120, 215),
            .Location = New Point(10, 15),
            .Size = New Size(300, 25),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        leftPanel.Controls.Add(lblLeftTitle)

        Dim yOffset As Integer = 55
        Dim spacing As Integer = 40

        ' Only the value label of each row is kept, so later code can rewrite the amount while the
        ' title stays fixed.
        lblOpening = CreateDetailRow(leftPanel, "Opening Float:", _openingCash, yOffset, False)
        lblCashSales = CreateDetailRow(leftPanel, "Cash Sales (+):", _cashSales, yOffset + spacing, False)
        lblExpenses = CreateDetailRow(leftPanel, "Expenses (-):", _expenses, yOffset + (spacing * 2), False)

        ' Divider bar
        Dim pnlDivider As New Panel With {
            .BackColor = Color.Gray,
            .Location = New Point(15, yOffset + (spacing * 3)),
            .Size = New Size(290, 1)
        }
        leftPanel.Controls.Add(pnlDivider)

        ' Expected Cash and Variance are the bold rows. Variance starts at 0 and is overwritten by
        ' the UpdateVariance call at the end of the constructor.
        lblExpected = CreateDetailRow(leftPanel, "Expected Cash:", _expectedCash, yOffset + (spacing * 3) + 10, True)
        lblVariance = CreateDetailRow(leftPanel, "Variance (Diff):", 0, yOffset + (spacing * 4) + 10, True)
        lblVariance.ForeColor = Color.Gold

        ' Non-Cash Informational Display (Card/Credit)
        Dim lblNonCashTitle As New Label With {
            .Text = "Non-Cash Sales Info",
            .Font = New Font("Segoe UI", 9, FontStyle.Bold Or FontStyle.Underline),
            .ForeColor = Color.LightGray,
            .Location = New Point(15, 275),
            .Size = New Size(290, 20)
        }
        leftPanel.Controls.Add(lblNonCashTitle)

        ' Card, credit and online rows use fixed y positions rather than the yOffset/spacing
        ' steps. They are for display only and take no part in the expected-cash sum.
        lblCardSales = CreateDetailRow(leftPanel, "Card Sales:", _cardSales, 300, False)
        lblCreditSales = CreateDetailRow(leftPanel, "Credit Sales:", _creditSales, 325, False)
        lblOnlineSales = CreateDetailRow(leftPanel, "Online Platform:", _onlineSales, 350, False)

        ' Action Buttons
        Dim btnConfirmClose As New Button With {
            .Text = "💾 END SHIFT & PRINT",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New Size(290, 45),
            .Location = New Point(15, 395),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnConfirmClose.FlatAppearance.BorderSize = 0
        ' ProcessCloseShift takes no parameters; Visual Basic's relaxed delegate conversion lets
        ' it still handle Click.
        AddHandler btnConfirmClose.Click, AddressOf ProcessCloseShift
        leftPanel.Controls.Add(btnConfirmClose)

        Dim btnCancel As New Button With {
            .Text = "✖ CANCEL / EXIT",
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Size = New Size(120, 30),
            .Location = New Point(230, 10),
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnCancel.FlatAppearance.BorderSize = 0
        ' Cancel writes nothing to the database and leaves the shift as it was; the caller sees
        ' DialogResult.Cancel.
        AddHandler btnCancel.Click, Sub()
                                        Me.DialogResult = DialogResult.Cancel
                                        Me.Close()
                                    End Sub
        Me.Controls.Add(btnCancel)
        ' The header label was added to the form first and so sits in front in z-order. The button
        ' overlaps the header, so it must be brought forward to stay visible and clickable.
        btnCancel.BringToFront()

        ' Right Panel: Numeric Cash Counting Pad
        Dim rightPanel As New Panel With {
            .Location = New Point(360, 60),
            .Size = New Size(340, 460)
        }
        Me.Controls.Add(rightPanel)

        Dim lblCountTitle As New Label With {
            .Text = "Counted Actual Cash in Drawer",
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = Color.White,
            .Location = New Point(0, 0),
            .Size = New Size(340, 20),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        rightPanel.Controls.Add(lblCountTitle)

        txtDisplay = New TextBox With {
            .Font = New Font("Segoe UI", 24, FontStyle.Bold),
            .BackColor = Color.FromArgb(25, 28, 33),
            .ForeColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .TextAlign = HorizontalAlignment.Right,
            .Location = New Point(0, 25),
            .Width = 340,
            .Text = "0.00"
        }
        rightPanel.Controls.Add(txtDisplay)
        ' Any change to the text, whether from the pad or typed directly, re-parses the count and
        ' refreshes the variance.
        AddHandler txtDisplay.TextChanged, AddressOf ActualCashChanged

        Dim numpad As New FlowLayoutPanel With {
            .Location = New Point(0, 80),
            .Size = New Size(340, 380),
            .Padding = New Padding(0)
        }
        rightPanel.Controls.Add(numpad)

        ' Each key is 102 px wide plus 4 px margin on each side, so 110 px. Three keys fill 330 of
        ' the 340 px row, giving rows 7-8-9, 4-5-6, 1-2-3 and 0-.-⌫. The 166 px CLR key then wraps
        ' onto a row of its own.
        Dim btnLabels() As String = {"7", "8", "9", "4", "5", "6", "1", "2", "3", "0", ".", "⌫", "CLR"}
        For Each lbl In btnLabels
            Dim btn As New Button With {
                .Text = lbl,
                .Font = New Font("Segoe UI", 18, FontStyle.Bold),
                .Margin = New Padding(4),
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand,
                .ForeColor = Color.White
            }
            btn.FlatAppearance.BorderSize = 0
            If lbl = "CLR" Then
                btn.Size = New Size(158, 70)
            Else
                btn.Size = New Size(102, 70)
            End If

            If lbl = "CLR" Or lbl = "⌫" Then
                btn.BackColor = Color.IndianRed
            Else
                btn.BackColor = Color.FromArgb(70, 75, 85)
            End If

            AddHandler btn.Click, AddressOf Btn_Click
            numpad.Controls.Add(btn)
        Next

        ' This makes the variance label reflect the loaded expected cash against a count of zero
        ' before any key is pressed.
        UpdateVariance()
    End Sub

    ''' <summary>
    ''' The title and value labels sit side by side at the same y. The value is right-aligned and
    ''' formatted as N2 plus " AED"; for example 1250.5 shows as "1,250.50 AED" under a culture that
    ''' uses commas.
    ''' </summary>
    Private Function CreateDetailRow(parent As Panel, title As String, val As Decimal, y As Integer, Optional isBold As Boolean = False) As Label
        Dim lblT As New Label With {
            .Text = title,
            .Font = New Font("Segoe UI", 10, If(isBold, FontStyle.Bold, FontStyle.Regular)),
            .ForeColor = Color.White,
            .Location = New Point(15, y),
            .Size = New Size(140, 20)
        }
        parent.Controls.Add(lblT)

        Dim lblV As New Label With {
            .Text = val.ToString("N2") & " AED",
            .Font = New Font("Segoe UI", 10, If(isBold, FontStyle.Bold, FontStyle.Regular)),
            .ForeColor = Color.LightGray,
            .Location = New Point(160, y),
            .Size = New Size(140, 20),
            .TextAlign = ContentAlignment.MiddleRight
        }
        parent.Controls.Add(lblV)
        Return lblV
    End Function

    ''' <summary>
    ''' Four queries, all keyed on ActiveShiftID, fill the totals, and then _expectedCash is derived
    ''' from them. Any exception is reported through Alert, leaving later fields at 0, and the
    ''' connection is closed in Finally on every path.
    ''' </summary>
    Private Sub LoadShiftDetails()
        Try
            ' If the connection cannot be opened, nothing loads and every total stays 0.
            If ConnectDB() Then
                ' Get opening cash
                Dim sqlShift As String = "SELECT opening_cash FROM pos_shifts WHERE shift_id = @sid"
                Using cmd As New MySqlCommand(sqlShift, dbConn)
                    cmd.Parameters.AddWithValue("@sid", ActiveShiftID)
                    Dim res = cmd.ExecuteScalar()
                    ' A missing shift row or a NULL opening_cash leaves _openingCash at 0.
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                        _openingCash = Convert.ToDecimal(res)
                    End If
                End Using

                ' Fetch cashier sales breakdown
                Dim sqlSales As String = "SELECT IFNULL(SUM(grand_total), 0), IFNULL(SUM(card_amt), 0), IFNULL(SUM(credit_amt), 0) FROM sales_header WHERE shift_id = @sid AND is_return = 0"
                ' IFNULL makes a shift with no sales return zeros rather than NULLs, and is_return
                ' = 0 leaves returns out of every sum.
                Using cmd As New MySqlCommand(sqlSales, dbConn)
                    cmd.Parameters.AddWithValue("@sid", ActiveShiftID)
                    Using rdr As MySqlDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            Dim rawTotal As Decimal = Convert.ToDecimal(rdr(0))
                            _cardSales = Convert.ToDecimal(rdr(1))
                            _creditSales = Convert.ToDecimal(rdr(2))
                            ' Cash is whatever part of grand_total was not paid by card or credit.
                            ' For example, a grand total of 1,000 with 600 card and 100 credit
                            ' gives 300 cash.
                            _cashSales = rawTotal - _cardSales - _creditSales
                        End If
                    End Using
                End Using

                ' Online platform sales (independent of cash drawer cash liquidity)
                _onlineSales = 0
                ' This sums the same non-return rows, limited to those with a non-empty platform
                ' name. The result is shown and printed only; it is never subtracted from or added
                ' to _expectedCash.
                Using cmdOnline As New MySqlCommand("SELECT IFNULL(SUM(grand_total), 0) FROM sales_header WHERE shift_id = @sid AND is_return = 0 AND online_platform IS NOT NULL AND online_platform <> ''", dbConn)
                    cmdOnline.Parameters.AddWithValue("@sid", ActiveShiftID)
                    _onlineSales = Convert.ToDecimal(cmdOnline.ExecuteScalar())
                End Using

                ' Fetch cash expenses for this shift
                Dim sqlExp As String = "SELECT IFNULL(SUM(amount), 0) FROM expenses WHERE shift_id = @sid"
                ' Every expense row for the shift is counted as cash paid out of the drawer.
                Using cmd As New MySqlCommand(sqlExp, dbConn)
                    cmd.Parameters.AddWithValue("@sid", ActiveShiftID)
                    Dim res = cmd.ExecuteScalar()
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                        _expenses = Convert.ToDecimal(res)
                    End If
                End Using

                ' For example, a 200 float plus 300 cash sales minus 50 expenses gives 450
                ' expected in the drawer.
                _expectedCash = _openingCash + _cashSales - _expenses

                ' Update Labels
                If lblOpening IsNot Nothing Then
                    ' This block only runs when the method is called after the constructor has
                    ' built the labels. The guard also keeps UpdateVariance from touching a label
                    ' that does not yet exist.
                    lblOpening.Text = _openingCash.ToString("N2") & " AED"
                    lblCashSales.Text = _cashSales.ToString("N2") & " AED"
                    lblExpenses.Text = _expenses.ToString("N2") & " AED"
                    lblCardSales.Text = _cardSales.ToString("N2") & " AED"
                    lblCreditSales.Text = _creditSales.ToString("N2") & " AED"
                    lblOnlineSales.Text = _onlineSales.ToString("N2") & " AED"
                    lblExpected.Text = _expectedCash.ToString("N2") & " AED"

                    UpdateVariance()
                End If
            End If
        Catch ex As Exception
            Alert("Error loading shift statistics: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Every pad key shares this handler and is told apart by its caption, so a caption changed in
    ''' btnLabels must also change here.
    ''' </summary>
    Private Sub Btn_Click(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)
        Dim val As String = btn.Text

        ' Clearing sets "0" and ends first-input mode. The next digit replaces that zero through
        ' the leading-zero check below, while a dot gives "0.".
        If val = "CLR" Then
            txtDisplay.Text = "0"
            isFirstInput = False
        ElseIf val = "⌫" Then
            ' Backspace works on whatever is shown, including the preset "0.00". Deleting the last
            ' character puts "0" back, so the display never goes empty.
            If txtDisplay.Text.Length > 0 Then
                txtDisplay.Text = txtDisplay.Text.Substring(0, txtDisplay.Text.Length - 1)
            End If
            If txtDisplay.Text = "" Then txtDisplay.Text = "0"
            isFirstInput = False
        Else
            ' The first key wipes the preset text. For example, "0.00" followed by 5 becomes "5",
            ' not "0.005".
            If isFirstInput Then
                txtDisplay.Text = ""
                isFirstInput = False
            End If
            ' A lone "0" is replaced by the next digit ("0" then 7 gives "7"), but a dot is
            ' appended to make "0.".
            If txtDisplay.Text = "0" AndAlso val <> "." Then
                txtDisplay.Text = ""
            End If
            txtDisplay.Text &= val
        End If
    End Sub

    Private Sub ActualCashChanged(sender As Object, e As EventArgs)
        ' When the text does not parse, for example "1.2.", Decimal.TryParse sets _actualCash to
        ' 0, so the variance shows as if nothing were counted.
        Decimal.TryParse(txtDisplay.Text, _actualCash)
        UpdateVariance()
    End Sub

    ''' <summary>
    ''' The variance is counted cash minus expected cash. For example, 1,200 counted against 1,250
    ''' expected gives -50.00 AED (SHORT) in coral. Exactly zero shows "0.00 AED" with no sign, and
    ''' any surplus is prefixed "+" and marked OVER in green.
    ''' </summary>
    Private Sub UpdateVariance()
        Dim diff As Decimal = _actualCash - _expectedCash
        If diff = 0 Then
            lblVariance.Text = "0.00 AED"
            lblVariance.ForeColor = Color.LightGreen
        ElseIf diff > 0 Then
            lblVariance.Text = "+" & diff.ToString("N2") & " AED (OVER)"
            lblVariance.ForeColor = Color.LightGreen
        Else
            lblVariance.Text = diff.ToString("N2") & " AED (SHORT)"
            lblVariance.ForeColor = Color.LightCoral
        End If
    End Sub

    ''' <summary>
    ''' The variance is recomputed from the current fields, not read from the label. The form closes
    ''' with DialogResult.OK only after both the update and the print call have run; if the
    ''' connection fails, the form simply stays open.
    ''' </summary>
    Private Sub ProcessCloseShift()
        Dim diff As Decimal = _actualCash - _expectedCash
        Try
            If ConnectDB() Then
                ' The statement writes the stored totals and the count, marks the shift CLOSED and
                ' stamps end_time with the database's NOW().
                Dim sql As String = "UPDATE pos_shifts SET end_time = NOW(), expected_cash = @exp, actual_cash = @act, difference_cash = @diff, status = 'CLOSED', card_sales = @card, credit_sales = @cred, cash_sales = @cash, expenses = @expn WHERE shift_id = @sid"
                Using cmd As New MySqlCommand(sql, dbConn)
                    cmd.Parameters.AddWithValue("@exp", _expectedCash)
                    cmd.Parameters.AddWithValue("@act", _actualCash)
                    cmd.Parameters.AddWithValue("@diff", diff)
                    cmd.Parameters.AddWithValue("@card", _cardSales)
                    cmd.Parameters.AddWithValue("@cred", _creditSales)
                    cmd.Parameters.AddWithValue("@cash", _cashSales)
                    cmd.Parameters.AddWithValue("@expn", _expenses)
                    cmd.Parameters.AddWithValue("@sid", ActiveShiftID)
                    ' After the update, the Z-report prints before ActiveShiftID is cleared,
                    ' because the page handler reads ActiveShiftID for its header and its platform
                    ' query. Printer errors are caught inside PrintShiftSummary, so they do not
                    ' stop the close.
                    cmd.ExecuteNonQuery()
                End Using

                ' Send Z-Report to Hardware Thermal Printer
                PrintShiftSummary(ActiveShiftID)

                ' Reset Session Memory
                ActiveShiftID = 0
                Alert("Shift closed and Z-Report printed successfully!", "")
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            ' An error here, including one from the UPDATE itself, leaves the form open and
            ' ActiveShiftID unchanged.
            Alert("Error closing shift: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub PrintShiftSummary(shiftId As Integer)
        Try
            Dim pd As New PrintDocument()
            AddHandler pd.PrintPage, AddressOf PrintPageHandler
            ' An empty printer name keeps the system default printer.
            If Not String.IsNullOrEmpty(UserPrinter) Then
                pd.PrinterSettings.PrinterName = UserPrinter
            End If
            ' Print raises PrintPage for each page before it returns. Since the handler never sets
            ' HasMorePages, exactly one page is drawn.
            pd.Print()
        Catch ex As Exception
            Alert("Could not spool to printer: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' The report is drawn top-down at x = 5, with yPos stepped by fixed amounts (15 per line,
    ''' 20–25 around headings). The page never checks paper height, so a long platform list simply
    ''' continues down the page. Courier New is monospaced, so the padded labels line their colons
    ''' up.
    ''' </summary>
    Private Sub PrintPageHandler(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics
        Dim fontTitle As New Font("Courier New", 12, FontStyle.Bold)
        Dim fontNormal As New Font("Courier New", 10, FontStyle.Regular)
        Dim fontBold As New Font("Courier New", 10, FontStyle.Bold)
        Dim yPos As Integer = 10

        g.DrawString("GARRENOR RES-POS", fontTitle, Brushes.Black, 5, yPos)
        yPos += 20
        g.DrawString("SHIFT Z-REPORT SUMMARY", fontBold, Brushes.Black, 5, yPos)
        yPos += 25
        ' This reads the global ActiveShiftID rather than the shiftId parameter, which is why the
        ' caller clears it only after printing.
        g.DrawString("Shift ID: #" & ActiveShiftID, fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Cashier : " & CurrentUserName, fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        ' The date printed is the time the page is drawn, which is not the end_time stored by the
        ' database.
        g.DrawString("Date    : " & DateTime.Now.ToString("dd-MMM-yyyy hh:mm tt"), fontNormal, Brushes.Black, 5, yPos)
        yPos += 20
        g.DrawString("----------------------------", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Opening Float: " & _openingCash.ToString("N2") & " AED", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Cash Sales   : " & _cashSales.ToString("N2") & " AED", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Cash Expenses: " & _expenses.ToString("N2") & " AED", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("----------------------------", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Expected Cash: " & _expectedCash.ToString("N2") & " AED", fontBold, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Counted Cash : " & _actualCash.ToString("N2") & " AED", fontBold, Brushes.Black, 5, yPos)
        yPos += 15

        Dim diff As Decimal = _actualCash - _expectedCash
        ' Zero prints as "+0.00", while the on-screen variance shows "0.00" with no sign.
        Dim diffStr As String = If(diff >= 0, "+" & diff.ToString("N2"), diff.ToString("N2"))
        g.DrawString("Difference   : " & diffStr & " AED", fontBold, Brushes.Black, 5, yPos)
        yPos += 25

        g.DrawString("============================", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Card Sales   : " & _cardSales.ToString("N2") & " AED", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Credit Sales : " & _creditSales.ToString("N2") & " AED", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15
        g.DrawString("Online Sales : " & _onlineSales.ToString("N2") & " AED", fontNormal, Brushes.Black, 5, yPos)
        yPos += 15

        ' Fetch and append platform breakdown directly on the physical printed receipt
        Try
            ' This opens its own connection for the per-platform totals. A platform header is
            ' drawn only when at least one row comes back.
            If ConnectDB() Then
                Using cmdPlatform As New MySqlCommand("SELECT online_platform, SUM(grand_total) FROM sales_header WHERE shift_id = @sid AND is_return = 0 AND online_platform IS NOT NULL AND online_platform <> '' GROUP BY online_platform", dbConn)
                    cmdPlatform.Parameters.AddWithValue("@sid", ActiveShiftID)
                    Using rdr As MySqlDataReader = cmdPlatform.ExecuteReader()
                        Dim platformHeaderPrinted As Boolean = False
                        While rdr.Read()
                            If Not platformHeaderPrinted Then
                                yPos += 5
                                g.DrawString("----------------------------", fontNormal, Brushes.Black, 5, yPos)
                                yPos += 15
                                g.DrawString("  Platform Details:         ", fontBold, Brushes.Black, 5, yPos)
                                yPos += 15
                                platformHeaderPrinted = True
                            End If
                            Dim pName As String = rdr("online_platform").ToString()
                            Dim pTotal As Decimal = Convert.ToDecimal(rdr(1))
                            g.DrawString(String.Format(" * {0}: {1:N2} AED", pName, pTotal), fontNormal, Brushes.Black, 5, yPos)
                            yPos += 15
                        End While
                    End Using
                End Using
            End If
        Catch
        Finally
            ' The empty Catch means any database error just omits the breakdown, and the footer
            ' below is still drawn.
            DisconnectDB()
        End Try

        g.DrawString("============================", fontNormal, Brushes.Black, 5, yPos)
        yPos += 20
        g.DrawString("   Session Closed & Logged  ", fontBold, Brushes.Black, 5, yPos)
        fontTitle.Dispose()
        fontNormal.Dispose()
        fontBold.Dispose()
    End Sub

    ''' <summary>
    ''' Escape does the same as the Cancel button: nothing is written and the result is Cancel.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub
End Class
