Imports System.Windows.Forms

''' <summary>
''' The caller fills the public fields before showing this form and reads FinalPaymentMode,
''' PrintEnabled and IsA4Request after a DialogResult of OK. The tendered cash, card and change
''' amounts are not kept here; they are written into frmPOS's Final fields on confirm.
''' </summary>
Public Class frmPaymentPopup
    Inherits Form

    ''' <summary>
    ''' Read during Load to build the labels and prefill the box, and again by CalculateChange and
    ''' confirm, so it must be set before the form is shown.
    ''' </summary>
    Public BillTotal As Decimal = 0D
    ''' <summary>
    ''' A value of 1 or less is treated as the walk-in case: no previous balance is shown and a
    ''' short payment is refused.
    ''' </summary>
    Public CustID As Integer = 0
    Public CustBalance As Decimal = 0D
    ''' <summary>
    ''' Only the exact string "CARD" prefills the card box; any other value, including lowercase
    ''' "card", prefills the cash box.
    ''' </summary>
    Public PreselectedMode As String = "CASH"

    ''' <summary>
    ''' Set only by a successful confirm to SPLIT, CARD, CREDIT or CASH, so it stays "CASH" after a
    ''' cancel.
    ''' </summary>
    Public FinalPaymentMode As String = "CASH"
    Public PrintEnabled As Boolean = True
    Public IsA4Request As Boolean = False

    Private lblTotal As Label
    Private lblBalance As Label
    Private WithEvents txtCash As TextBox
    Private WithEvents txtCard As TextBox
    Private lblChange As Label
    Private WithEvents btnConfirm, btnConfirmA4, btnCancel, btnTogglePrint As Button

    ''' <summary>
    ''' Target of the on-screen keypad, updated whenever a box gains focus or is clicked. It stays
    ''' Nothing until the user first touches a box.
    ''' </summary>
    Private activeTextBox As TextBox

    Private Sub frmPaymentPopup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = New Size(850, 620)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.White
        Me.KeyPreview = True ' Allows the form to intercept keyboard events

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        Me.Controls.Add(pnlTop)
        MakeDraggable(pnlTop) ' Make header draggable

        Dim lblTitle As New Label With {.Text = "Checkout / Payment", .ForeColor = Color.White, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlTop.Controls.Add(lblTitle)
        MakeDraggable(lblTitle) ' Make title draggable

        Dim btnX As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnX.FlatAppearance.BorderSize = 0
        AddHandler btnX.Click, Sub()
                                   Me.DialogResult = DialogResult.Cancel
                                   Me.Close()
                               End Sub
        pnlTop.Controls.Add(btnX)

        ' SetupLayout must run first because CalculateChange reads txtCash, txtCard and lblChange,
        ' which only exist once the layout is built.
        SetupLayout()
        CalculateChange()
    End Sub

    Private Sub SetupLayout()
        Dim pnlMain As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(20)}
        Me.Controls.Add(pnlMain)
        ' Brought to front so it docks after the top header panel and fills only the area below it.
        pnlMain.BringToFront()

        ' Running vertical cursor: total label at 50, input panel and keypad at 120, change row at
        ' 250, buttons at 370.
        Dim yPos = 20

        Dim lblTitle1 As New Label With {.Text = "Total Due (AED):", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Location = New Point(20, yPos)}
        pnlMain.Controls.Add(lblTitle1)

        lblTotal = New Label With {.Text = BillTotal.ToString("N2"), .Font = New Font("Segoe UI", 36, FontStyle.Bold), .ForeColor = Color.DarkBlue, .AutoSize = True, .Location = New Point(20, yPos + 30)}
        pnlMain.Controls.Add(lblTotal)

        yPos += 100

        ' --- BALANCE DISPLAY LEFT OF CASH BOX ---
        lblBalance = New Label With {.AutoSize = True, .Location = New Point(300, yPos - 70), .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.Red}
        ' The balance is shown only for a real customer with a positive balance, e.g. CustID 5 and
        ' balance 40 shows "PREV BALANCE: 40.00". A zero or negative balance leaves the label
        ' empty.
        If CustID > 1 And CustBalance > 0 Then
            lblBalance.Text = "PREV BALANCE: " & CustBalance.ToString("N2")
        Else
            lblBalance.Text = ""
        End If
        pnlMain.Controls.Add(lblBalance)

        Dim pnlIn As New Panel With {.Size = New Size(540, 100), .Location = New Point(20, yPos), .BackColor = Color.WhiteSmoke}
        pnlMain.Controls.Add(pnlIn)

        Dim lblP1 As New Label With {.Text = "CASH GIVEN:", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(10, 10), .AutoSize = True}
        pnlIn.Controls.Add(lblP1)
        txtCash = New TextBox With {.Font = New Font("Segoe UI", 24, FontStyle.Bold), .Location = New Point(10, 35), .Width = 200, .TextAlign = HorizontalAlignment.Center}
        ' Handlers are attached before the prefill near the end of SetupLayout, so setting that
        ' text already raises TextChanged and refreshes the change label.
        AddHandler txtCash.TextChanged, AddressOf Input_TextChanged
        AddHandler txtCash.KeyPress, AddressOf Input_KeyPress
        AddHandler txtCash.Enter, AddressOf Input_Enter
        ' A click re-records the target even when the box already had focus, so the keypad follows
        ' the box the user last touched.
        AddHandler txtCash.MouseClick, AddressOf Input_Enter
        pnlIn.Controls.Add(txtCash)

        Dim lblP2 As New Label With {.Text = "CARD (POS):", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(250, 10), .AutoSize = True}
        pnlIn.Controls.Add(lblP2)
        txtCard = New TextBox With {.Font = New Font("Segoe UI", 24, FontStyle.Bold), .Location = New Point(250, 35), .Width = 200, .TextAlign = HorizontalAlignment.Center}
        AddHandler txtCard.TextChanged, AddressOf Input_TextChanged
        AddHandler txtCard.KeyPress, AddressOf Input_KeyPress
        AddHandler txtCard.Enter, AddressOf Input_Enter
        AddHandler txtCard.MouseClick, AddressOf Input_Enter
        pnlIn.Controls.Add(txtCard)

        Dim pnlNum As New Panel With {.Size = New Size(240, 320), .Location = New Point(600, yPos)}
        pnlMain.Controls.Add(pnlNum)

        ' Laid out row by row as a 3-wide phone-style grid, so "C" and "." sit either side of "0"
        ' on the last row.
        Dim btns = {"7", "8", "9", "4", "5", "6", "1", "2", "3", "C", "0", "."}
        Dim cx = 0 : Dim cy = 0
        For i = 0 To btns.Length - 1
            Dim btn As New Button With {.Text = btns(i), .Size = New Size(70, 70), .Location = New Point(cx, cy), .Font = New Font("Segoe UI", 18, FontStyle.Bold), .BackColor = Color.WhiteSmoke, .FlatStyle = FlatStyle.Flat}
            AddHandler btn.Click, AddressOf Numpad_Click
            pnlNum.Controls.Add(btn)
            ' Both statements after Then belong to the single-line If, so on wrap the column
            ' resets and the row advances. Columns are 0, 80 and 160; the 12 keys fill rows at 0,
            ' 80, 160 and 240, within the 320-high panel.
            cx += 80 : If cx > 160 Then cx = 0 : cy += 80
        Next

        yPos += 130

        Dim lblCh As New Label With {.Text = "CHANGE REFUND:", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Location = New Point(20, yPos)}
        pnlMain.Controls.Add(lblCh)

        lblChange = New Label With {.Text = "0.00", .Font = New Font("Segoe UI", 48, FontStyle.Bold), .ForeColor = Color.SeaGreen, .AutoSize = True, .Location = New Point(20, yPos + 30)}
        pnlMain.Controls.Add(lblChange)

        yPos += 120

        btnCancel = New Button With {.Text = "CANCEL", .Size = New Size(110, 60), .Location = New Point(20, yPos), .BackColor = Color.DimGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        pnlMain.Controls.Add(btnCancel)

        btnTogglePrint = New Button With {.Text = "🖨️ PRINT: ON", .Size = New Size(110, 60), .Location = New Point(140, yPos), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        pnlMain.Controls.Add(btnTogglePrint)

        btnConfirm = New Button With {.Text = "SAVE / PRINT", .Size = New Size(180, 60), .Location = New Point(260, yPos), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        pnlMain.Controls.Add(btnConfirm)

        btnConfirmA4 = New Button With {.Text = "SAVE & A4 (F11)", .Size = New Size(150, 60), .Location = New Point(450, yPos), .BackColor = Color.Teal, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        pnlMain.Controls.Add(btnConfirmA4)

        ' --- AUTO-FOCUS LOGIC ---
        If PreselectedMode = "CARD" Then
            ' The full amount is prefilled and selected so that a typed or keypad digit replaces
            ' it instead of being appended.
            txtCard.Text = BillTotal.ToString("N2")
            txtCard.SelectAll()
            txtCard.Focus()
        Else
            txtCash.Text = BillTotal.ToString("N2")
            txtCash.SelectAll()
            txtCash.Focus()
        End If
    End Sub

    ' --- STRICT INPUT VALIDATION ---
    Private Sub Input_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' Allow only numbers, backspace, and one decimal point
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> "." Then e.Handled = True
        ' KeyPress sees the text before the key lands, so any dot already present rejects a second
        ' one.
        If e.KeyChar = "."c AndAlso CType(sender, TextBox).Text.Contains(".") Then e.Handled = True
    End Sub

    Private Sub Input_Enter(sender As Object, e As EventArgs)
        ' Safely track the focused textbox
        activeTextBox = CType(sender, TextBox)
    End Sub

    Private Sub Numpad_Click(sender As Object, e As EventArgs)
        ' Ensure we have a valid target for the virtual keypad
        If activeTextBox Is Nothing Then activeTextBox = If(PreselectedMode = "CARD", txtCard, txtCash)

        Dim v = CType(sender, Button).Text
        ' Clicking a keypad button takes focus from the box, so focus is handed back before the
        ' edit. This also lets Enter and typing continue in that box.
        activeTextBox.Focus()

        If v = "C" Then
            activeTextBox.Text = ""
        ElseIf v = "." Then
            If Not activeTextBox.Text.Contains(".") Then activeTextBox.AppendText(".")
        Else
            ' With the prefilled "250.00" still selected, pressing 3 leaves "3" with the caret at
            ' the end. Without a selection, digits are always added at the end of the text,
            ' whatever the caret position.
            If activeTextBox.SelectionLength > 0 Then
                activeTextBox.Text = v
                activeTextBox.SelectionStart = activeTextBox.Text.Length
                activeTextBox.SelectionLength = 0
            Else
                activeTextBox.AppendText(v)
            End If
        End If
    End Sub

    Private Sub Input_TextChanged(sender As Object, e As EventArgs)
        CalculateChange()
    End Sub

    ''' <summary>
    ''' Called on every text change in either box. For a bill of 100, cash 50 and card 30 give q =
    ''' -20, shown as "SHORT: 20.00" in red, while cash 120 alone shows 20.00 in green. An exact
    ''' payment shows 0.00.
    ''' </summary>
    Private Sub CalculateChange()
        Dim c = modHelpers.GetSafeDec(txtCash.Text)
        Dim k = modHelpers.GetSafeDec(txtCard.Text)
        Dim q = (c + k) - BillTotal
        If q >= 0 Then
            lblChange.Text = q.ToString("N2")
            lblChange.ForeColor = Color.SeaGreen
        Else
            lblChange.Text = "SHORT: " & Math.Abs(q).ToString("N2")
            lblChange.ForeColor = Color.Red
        End If
    End Sub

    Private Sub btnConfirm_Click(sender As Object, e As EventArgs) Handles btnConfirm.Click
        Dim c = modHelpers.GetSafeDec(txtCash.Text)
        Dim k = modHelpers.GetSafeDec(txtCard.Text)
        Dim q = c + k
        ' Over-payment is allowed for anyone, but a walk-in short payment shows the alert and
        ' returns with the dialog still open.
        If q < BillTotal AndAlso CustID <= 1 Then
            modTheme.Alert("Walking customers cannot have short payments (Credit). Please collect the full amount.", "") : Return
        End If

        ' Change counts overpayment from either source and is never negative. For example, card
        ' 120 on a bill of 100 stores 20, and a customer's short credit sale stores 0.
        frmPOS.FinalCashTendered = c : frmPOS.FinalCardTendered = k : frmPOS.FinalChangeAmount = If((q - BillTotal) > 0, (q - BillTotal), 0D)
        ' Branch order matters. Any cash plus any card is SPLIT even if short. Card alone covering
        ' the bill is CARD. A shortfall for a customer is CREDIT, e.g. card 60 on 100 with CustID
        ' 5. Everything else is CASH.
        If c > 0 AndAlso k > 0 Then
            FinalPaymentMode = "SPLIT"
        ElseIf k >= BillTotal Then
            FinalPaymentMode = "CARD"
        ElseIf q < BillTotal AndAlso CustID > 1 Then
            FinalPaymentMode = "CREDIT"
        Else
            FinalPaymentMode = "CASH"
        End If

        Me.DialogResult = DialogResult.OK : Me.Close()
    End Sub

    Private Sub btnConfirmA4_Click(sender As Object, e As EventArgs) Handles btnConfirmA4.Click
        ' A4 output always enables printing, overriding the toggle, and then runs the same
        ' validation and mode logic as the normal confirm.
        Dim prevPrint = PrintEnabled
        PrintEnabled = True : IsA4Request = True : btnConfirm_Click(Nothing, Nothing)
        If Me.DialogResult <> DialogResult.OK Then PrintEnabled = prevPrint : IsA4Request = False
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel : Me.Close()
    End Sub

    Private Sub btnTogglePrint_Click(sender As Object, e As EventArgs) Handles btnTogglePrint.Click
        ' Only flips the flag returned to the caller; nothing is printed from this form.
        PrintEnabled = Not PrintEnabled
        If PrintEnabled Then
            btnTogglePrint.Text = "🖨️ PRINT: ON"
            btnTogglePrint.BackColor = Color.SeaGreen
        Else
            btnTogglePrint.Text = "🖨️ PRINT: OFF"
            btnTogglePrint.BackColor = Color.IndianRed
        End If
    End Sub

    ''' <summary>
    ''' KeyPreview lets these keys reach the form even while a text box has focus.
    ''' </summary>
    Private Sub frmPaymentPopup_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            btnCancel.PerformClick()
        ElseIf e.KeyCode = Keys.Enter Then
            ' Stops the Enter key from also reaching the focused text box's KeyPress handler
            ' before the confirm runs.
            e.SuppressKeyPress = True
            btnConfirm.PerformClick()
        ElseIf e.KeyCode = Keys.F11 Then
            e.SuppressKeyPress = True
            btnConfirmA4.PerformClick()
        End If
    End Sub
End Class
