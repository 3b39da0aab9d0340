Option Strict On

Partial Public Class frmNumPad
    ''' <summary>
    ''' Set only by OK, so after Cancel or Escape it holds 0, not initialValue; callers should check
    ''' DialogResult first.
    ''' </summary>
    Public EnteredValue As Decimal = 0
    Private txtDisplay As TextBox
    ''' <summary>
    ''' Changed only by the toggle button, which is hidden unless the title is exactly "Edit Price",
    ''' so in every other mode it stays False.
    ''' </summary>
    Public SavePermanently As Boolean = False
    Private btnToggleSave As Button
    ''' <summary>
    ''' True until the display text changes, so the first digit or "." pressed replaces the shown
    ''' initial value instead of appending to it.
    ''' </summary>
    Private isFirstInput As Boolean = True ' State memory for auto-clearing

    ''' <summary>
    ''' title is both the caption and the mode switch; initialValue is shown through
    ''' Decimal.ToString, which keeps its scale, so 12.50 shows "12.50".
    ''' </summary>
    Public Sub New(ByVal title As String, ByVal initialValue As Decimal)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.FromArgb(40, 44, 52)
        Me.Size = New Size(380, 620)
        Me.TopMost = True

        ' --- 1. HEADER & CLOSE BUTTON ---
        Dim lblTitle As New Label() With {.Text = title, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.White, .Dock = DockStyle.Top, .Height = 60, .TextAlign = ContentAlignment.MiddleCenter}
        Me.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        ' Me.Width is already 380 here, so the 60-wide button sits at x = 320, flush with the
        ' right edge; only the height changes later, so it stays there.
        Dim btnClose As New Button() With {
            .Text = "✖",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.IndianRed,
            .FlatStyle = FlatStyle.Flat,
            .Size = New Size(60, 60),
            .Location = New Point(Me.Width - 60, 0),
            .Cursor = Cursors.Hand
        }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        Me.Controls.Add(btnClose)
        ' Controls added later sit behind earlier ones, so without this the full-width docked
        ' title label would cover the close button.
        btnClose.BringToFront()

        ' --- 2. DISPLAY BOX ---
        txtDisplay = New TextBox() With {
            .Font = New Font("Segoe UI", 32, FontStyle.Bold),
            .TextAlign = HorizontalAlignment.Right,
            .Location = New Point(20, 60), .Width = 340,
            .BackColor = Color.FromArgb(25, 28, 33),
            .ForeColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Text = initialValue.ToString()
        }
        Me.Controls.Add(txtDisplay)

        ' --- 3. NUMPAD BUTTONS ---
        Dim fp As New FlowLayoutPanel() With {.Location = New Point(17, 135), .Size = New Size(350, 390), .Padding = New Padding(0)}
        Me.Controls.Add(fp)

        ' Each key is 106 wide plus 8 of margin, so three fit in the 350-wide panel (342); CLR and
        ' OK at 163 + 8 fill a row as a pair, giving five rows of 78 that exactly fill the 390
        ' height.
        Dim keys As String() = {"7", "8", "9", "4", "5", "6", "1", "2", "3", "0", ".", "⌫", "CLR", "OK"}

        For Each k In keys
            Dim btn As New Button() With {
                .Text = k, .Font = New Font("Segoe UI", 18, FontStyle.Bold),
                .Margin = New Padding(4), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
                .ForeColor = Color.White
            }
            btn.FlatAppearance.BorderSize = 0

            If k = "CLR" Or k = "OK" Then btn.Size = New Size(163, 70) Else btn.Size = New Size(106, 70)
            ' Both statements belong to the single-line If, so only OK becomes the AcceptButton,
            ' and Enter anywhere in the form confirms.
            If k = "OK" Then btn.BackColor = Color.SeaGreen : Me.AcceptButton = btn
            ' The Else If is part of the same single line, so keys other than CLR, ⌫ and OK get
            ' the neutral grey while OK keeps its green.
            If k = "CLR" Or k = "⌫" Then btn.BackColor = Color.IndianRed Else If k <> "OK" Then btn.BackColor = Color.FromArgb(70, 75, 85)

            AddHandler btn.Click, AddressOf Btn_Click
            fp.Controls.Add(btn)
        Next

        ' --- 4. SAVE PERMANENTLY TOGGLE (Only for Price Editing) ---
        btnToggleSave = New Button() With {
            .Text = "🕒 FOR THIS BILL ONLY",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New Size(340, 60),
            .Location = New Point(20, 535),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.DimGray,
            .ForeColor = Color.White,
            .Cursor = Cursors.Hand
        }
        btnToggleSave.FlatAppearance.BorderSize = 0
        AddHandler btnToggleSave.Click, AddressOf ToggleSave_Click
        Me.Controls.Add(btnToggleSave)

        ' If not editing a price, hide the save button and shrink the form
        If title <> "Edit Price" Then
            btnToggleSave.Visible = False
            ' Without the toggle the form is cut to 540 high, which still clears the key panel
            ' ending at 135 + 390 = 525.
            Me.Size = New Size(380, 540)
        End If

        ' --- Make the cursor appear and allow typing
        Me.ActiveControl = txtDisplay
        ' KeyPreview lets the form's KeyDown see Escape even while the display box has focus.
        Me.KeyPreview = True

        ' Auto-highlight the existing text when opened for easy overwrite
        AddHandler Me.Shown, Sub() txtDisplay.SelectAll()

        ' --- TRACK MANUAL EDITS ---
        AddHandler txtDisplay.TextChanged, Sub() isFirstInput = False
    End Sub

    ' --- TOGGLE SAVE PERMANENTLY ---
    Private Sub ToggleSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        SavePermanently = Not SavePermanently
        If SavePermanently Then
            btnToggleSave.Text = "📌 SAVE PERMANENTLY"
            btnToggleSave.BackColor = Color.DarkOrange
        Else
            btnToggleSave.Text = "🕒 FOR THIS BILL ONLY"
            btnToggleSave.BackColor = Color.DimGray
        End If
        ' Clicking the toggle takes focus, so it is handed back to the display for further
        ' keyboard typing.
        Me.ActiveControl = txtDisplay ' Keep focus on display
    End Sub

    ' --- NUMPAD ENGINE (With Auto-Clear Feature) ---
    Private Sub Btn_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim val As String = CType(sender, Button).Text

        If val = "OK" Then
            ConfirmAndClose()
        ElseIf val = "CLR" Then
            ' CLR leaves "0" rather than empty and counts as an edit, so the next digit goes
            ' through the leading-zero rule instead of the first-input clear.
            txtDisplay.Text = "0"
            isFirstInput = False
        ElseIf val = "⌫" Then
            If txtDisplay.Text.Length > 0 Then txtDisplay.Text = txtDisplay.Text.Substring(0, txtDisplay.Text.Length - 1)
            ' An emptied display falls back to "0", e.g. backspacing "7" gives "0", never "".
            If txtDisplay.Text = "" Then txtDisplay.Text = "0"
            isFirstInput = False
        Else
            If isFirstInput Then
                txtDisplay.Text = ""
                isFirstInput = False
            End If
            ' A lone "0" is dropped before a digit but kept before ".", so "0" then "5" gives "5",
            ' while "0" then "." gives "0.".
            If txtDisplay.Text = "0" And val <> "." Then txtDisplay.Text = ""
            txtDisplay.Text &= val
        End If
    End Sub

    Private Sub ConfirmAndClose()
        ' TryParse writes 0 into EnteredValue when the text doesn't parse, e.g. a lone ".", and
        ' the dialog still closes with OK.
        Decimal.TryParse(txtDisplay.Text, EnteredValue)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub frmNumPad_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Both statements sit in the single-line If, so Escape both cancels and closes; other keys
        ' pass on to the display.
        If e.KeyCode = Keys.Escape Then Me.DialogResult = DialogResult.Cancel : Me.Close()
    End Sub
End Class
