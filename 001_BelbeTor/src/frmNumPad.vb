Public Class frmNumPad

    ''' <summary>
    ''' Holds the confirmed number once OK is used; it stays 0 after a cancel or if the display text
    ''' does not parse.
    ''' </summary>
    Public EnteredValue As Decimal = 0
    ''' <summary>
    ''' Starts False and is changed only by the toggle button, which is visible only when the title
    ''' is exactly "Edit Price".
    ''' </summary>
    Public SavePermanently As Boolean = False

    Private txtDisplay As TextBox
    Private btnToggleSave As Button
    ''' <summary>
    ''' True until the display's text first changes, so the first keypad digit replaces the initial
    ''' value instead of being appended to it.
    ''' </summary>
    Private isFirstInput As Boolean = True

    Public Sub New(title As String, initialValue As Decimal)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(40, 44, 52)
        Size = New Size(380, 620)
        TopMost = True

        ' Sleek Header
        Dim lbl As New Label With {
            .Text = title,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .Dock = DockStyle.Top,
            .Height = 60,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(lbl)
        MakeDraggable(lbl)

        ' Close Button
        Dim btnClose As New Button With {
            .Text = "✖",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.IndianRed,
            .FlatStyle = FlatStyle.Flat,
            .Size = New Size(60, 60),
            .Location = New Point(Width - 60, 0),
            .Cursor = Cursors.Hand
        }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        Controls.Add(btnClose)
        ' The header label is docked across the top, so the close button at x 320 (380 minus 60)
        ' must be raised above it to stay clickable.
        btnClose.BringToFront()

        ' Big Digital Screen
        txtDisplay = New TextBox With {
            .Font = New Font("Segoe UI", 32, FontStyle.Bold),
            .TextAlign = HorizontalAlignment.Right,
            .Location = New Point(20, 60),
            .Width = 340,
            .BackColor = Color.FromArgb(25, 28, 33),
            .ForeColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Text = initialValue.ToString()
        }
        Controls.Add(txtDisplay)

        ' Keypad Layout
        Dim keysPanel As New FlowLayoutPanel With {
            .Location = New Point(17, 135),
            .Size = New Size(350, 390),
            .Padding = New Padding(0)
        }
        Controls.Add(keysPanel)

        ' With a 350-wide panel, each 106-wide key plus 8 of margin takes 114, so three fit per
        ' row; CLR and OK take 171 each and share the fifth row, and five 78-high rows fill the
        ' 390 height.
        Dim labels As String() = {"7", "8", "9", "4", "5", "6", "1", "2", "3", "0", ".", "⌫", "CLR", "OK"}

        For Each label In labels
            Dim btn As New Button With {
                .Text = label,
                .Font = New Font("Segoe UI", 18, FontStyle.Bold),
                .Margin = New Padding(4),
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand,
                .ForeColor = Color.White
            }
            btn.FlatAppearance.BorderSize = 0

            If label = "CLR" Or label = "OK" Then
                btn.Size = New Size(163, 70)
            Else
                btn.Size = New Size(106, 70)
            End If

            If label = "OK" Then
                btn.BackColor = Color.SeaGreen
                ' Pressing Enter anywhere on the form clicks OK.
                AcceptButton = btn
            ElseIf label = "CLR" Or label = "⌫" Then
                btn.BackColor = Color.IndianRed
            Else
                btn.BackColor = Color.FromArgb(70, 75, 85)
            End If

            AddHandler btn.Click, AddressOf Btn_Click
            keysPanel.Controls.Add(btn)
        Next

        ' Toggle Button
        btnToggleSave = New Button With {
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
        Controls.Add(btnToggleSave)

        ' Only show save toggle if editing a price
        If title <> "Edit Price" Then
            ' The hidden toggle sits at y 535, so reducing the height from 620 to 540 removes its
            ' empty space.
            btnToggleSave.Visible = False
            Size = New Size(380, 540)
        End If

        ' Ensure TextBox handles keyboard input natively
        ActiveControl = txtDisplay
        ' Lets the form's KeyDown see Escape even while the text box has focus.
        KeyPreview = True
        ' Selecting the initial value means a first typed key replaces it, just as the first
        ' keypad digit does.
        AddHandler Shown, Sub() txtDisplay.SelectAll()
        ' Both typing and keypad edits clear the flag.
        AddHandler txtDisplay.TextChanged, Sub() isFirstInput = False

    End Sub

    Private Sub ToggleSave_Click(sender As Object, e As EventArgs)
        SavePermanently = Not SavePermanently
        If SavePermanently Then
            btnToggleSave.Text = "📌 SAVE PERMANENTLY"
            btnToggleSave.BackColor = Color.DarkOrange
        Else
            btnToggleSave.Text = "🕒 FOR THIS BILL ONLY"
            btnToggleSave.BackColor = Color.DimGray
        End If
        ' Moves focus back to the display so keyboard entry continues after the toggle is clicked.
        ActiveControl = txtDisplay
    End Sub

    Private Sub Btn_Click(sender As Object, e As EventArgs)
        ' Keys are told apart by their caption, so changing a caption in the labels array also
        ' requires changing the comparisons here.
        Dim txt = DirectCast(sender, Button).Text

        If txt = "OK" Then
            ConfirmAndClose()
        ElseIf txt = "CLR" Then
            txtDisplay.Text = "0"
            isFirstInput = False
        ElseIf txt = "⌫" Then
            If txtDisplay.Text.Length > 0 Then
                txtDisplay.Text = txtDisplay.Text.Substring(0, txtDisplay.Text.Length - 1)
            End If
            ' Backspace never leaves the display blank: "5" becomes "" and then "0".
            If txtDisplay.Text = "" Then txtDisplay.Text = "0"
            isFirstInput = False
        Else
            If isFirstInput Then
                txtDisplay.Text = ""
                isFirstInput = False
            End If
            ' A lone zero is replaced by a digit but kept before a point: "0" then "7" gives "7",
            ' while "0" then "." gives "0.".
            If txtDisplay.Text = "0" And txt <> "." Then txtDisplay.Text = ""
            txtDisplay.Text += txt
        End If
    End Sub

    Private Sub ConfirmAndClose()
        ' Text that does not parse, such as "." or "1.2.3", keeps the dialog open. The keypad
        ' point is read as the current culture's decimal separator.
        Dim culture = System.Globalization.CultureInfo.CurrentCulture
        Dim value As Decimal
        If Not Decimal.TryParse(txtDisplay.Text.Replace(".", culture.NumberFormat.NumberDecimalSeparator), System.Globalization.NumberStyles.Number, culture, value) Then
            txtDisplay.SelectAll()
            ActiveControl = txtDisplay
            Return
        End If
        EnteredValue = value
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub frmNumPad_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Escape closes the dialog with Cancel, as the close button does.
        If e.KeyCode = Keys.Escape Then
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub

End Class
