Public Class frmKeyboard
    Inherits Form

    ''' <summary>
    ''' Holds the constructor's text until SEARCH replaces it with the trimmed preview. A keyboard
    ''' closed by the ✕ button therefore hands back the original text unchanged.
    ''' </summary>
    Public ResultText As String = ""
    ''' <summary>
    ''' Called with the current text after every on-screen key press and may be left Nothing. Typing
    ''' straight into the preview box does not call it.
    ''' </summary>
    Public OnTextChanged As Action(Of String) ' Callback for live search

    Private txtPreview As TextBox
    Private fpKeyboard As FlowLayoutPanel

    ''' <summary>
    ''' SetupUI must run first because it creates txtPreview. The caret is then moved past the
    ''' initial text so that keys append at the end.
    ''' </summary>
    Public Sub New(initialText As String)
        ResultText = initialText
        SetupUI()
        txtPreview.Text = initialText
        txtPreview.SelectionStart = txtPreview.Text.Length
    End Sub

    Private Sub SetupUI()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
        Me.Text = ""
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(800, 450)
        Me.BackColor = Color.FromArgb(40, 44, 52)
        Me.TopMost = True

        ApplyTheme(Me)

        ' Header
        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.FromArgb(30, 33, 40)}
        Me.Controls.Add(pnlHeader)

        Dim lblTitle As New Label With {.Text = "⌨ VIRTUAL KEYBOARD", .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlHeader.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {.Text = "✕", .Dock = DockStyle.Right, .Width = 50, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.IndianRed, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        pnlHeader.Controls.Add(btnClose)

        ' Left Container (Full Width Panel)
        Dim pnlLeft As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        Me.Controls.Add(pnlLeft)
        pnlLeft.BringToFront()

        ' Display (Now goes at the TOP of the left area)
        txtPreview = New TextBox With {.Dock = DockStyle.Top, .Height = 50, .Font = New Font("Segoe UI", 20), .BackColor = Color.White, .ForeColor = Color.Black, .BorderStyle = BorderStyle.FixedSingle, .TextAlign = HorizontalAlignment.Center}
        pnlLeft.Controls.Add(txtPreview)

        ' Keyboard (fills the rest of the left area)
        fpKeyboard = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 15, 0, 0), .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True}
        ' BringToFront puts the keyboard at the front of pnlLeft's z-order. Docking is laid out
        ' back to front, so the Top-docked preview is placed first and the keyboard fills only the
        ' space below it.
        pnlLeft.Controls.Add(fpKeyboard)
        ' Fill must be added first or second depending on order to avoid overlap issues in WinForms
        fpKeyboard.BringToFront()

        CreateKeyboard()
    End Sub

    Private Sub CreateKeyboard()
        Dim keysLayout As String() = {
            "1 2 3 4 5 6 7 8 9 0",
            "Q W E R T Y U I O P",
            "A S D F G H J K L",
            "Z X C V B N M",
            "CLEAR BACKSPACE SPACE ENTER"
        }

        ' Each string only sets the order of keys, because the FlowLayoutPanel wraps by width, not
        ' by row. A normal key takes 70 plus 4+4 margin = 78 px, so ten keys need 780 px. That is
        ' the 800 px form minus pnlLeft's 10 px padding on each side.
        For Each row In keysLayout
            For Each key In row.Split(" "c)
                Dim w As Integer = 70
                Dim dTxt As String = key
                Dim bClr As Color = Color.FromArgb(60, 65, 75)

                If key = "SPACE" Then w = 280
                If key = "BACKSPACE" Then w = 140 : dTxt = "⌫ BACK" : bClr = Color.FromArgb(80, 70, 70)
                If key = "CLEAR" Then w = 100 : bClr = Color.FromArgb(80, 70, 70)
                If key = "ENTER" Then w = 180 : dTxt = "🔍 SEARCH" : bClr = Color.SeaGreen

                ' Tag keeps the raw key name that KeyboardButton_Click switches on, while Text can
                ' show a different label such as ⌫ BACK.
                Dim btn As New Button With {
                    .Text = dTxt, .Tag = key, .Size = New Size(w, 60), .Margin = New Padding(4),
                    .FlatStyle = FlatStyle.Flat, .BackColor = bClr, .ForeColor = Color.White,
                    .Font = New Font("Segoe UI", 11, FontStyle.Bold)
                }
                btn.FlatAppearance.BorderSize = 0
                AddHandler btn.Click, AddressOf KeyboardButton_Click
                fpKeyboard.Controls.Add(btn)
            Next
        Next
    End Sub

    Private Sub KeyboardButton_Click(sender As Object, e As EventArgs)
        Dim k As String = CType(sender, Button).Tag.ToString()

        Select Case k
            Case "SPACE" : txtPreview.AppendText(" ")
            ' Backspace removes the last character, which matches the caret because the handler
            ' moves the caret to the end after every key.
            Case "BACKSPACE" : If txtPreview.Text.Length > 0 Then txtPreview.Text = txtPreview.Text.Substring(0, txtPreview.Text.Length - 1)
            Case "CLEAR" : txtPreview.Clear()
            ' Close does not end this handler, so for SEARCH the callback below still runs with
            ' the final text.
            Case "ENTER" : ResultText = txtPreview.Text.Trim() : Me.DialogResult = DialogResult.OK : Me.Close()
            Case Else : txtPreview.AppendText(k)
        End Select

        OnTextChanged?.Invoke(txtPreview.Text)
        txtPreview.Focus()
        txtPreview.SelectionStart = txtPreview.Text.Length
    End Sub

End Class
