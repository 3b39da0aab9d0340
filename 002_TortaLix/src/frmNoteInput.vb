Option Strict On
Option Explicit On
''' <summary>
''' Modal dialog that edits a kitchen note. Callers should check DialogResult, because NoteResult is
''' assigned only on DONE and stays empty on cancel; it does not fall back to the initial note.
''' </summary>
Public Class frmNoteInput
    Inherits Form

    Public NoteResult As String = ""
    Private txtNote As TextBox
    Private fpQuickNotes As FlowLayoutPanel
    Private fpKeyboard As FlowLayoutPanel

    ''' <summary>
    ''' initialNote is loaded into the text box so an existing note can be edited rather than
    ''' retyped.
    ''' </summary>
    Public Sub New(Optional ByVal initialNote As String = "")
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
        Me.Text = ""
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.FromArgb(45, 50, 60)
        Me.Size = New Size(800, 650)

        ApplyTheme(Me)

        ' --- HEADER ---
        Dim pHead As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.FromArgb(30, 33, 40)}
        Me.Controls.Add(pHead)
        Dim lblTitle As New Label With {.Text = "Kitchen Instructions", .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
        pHead.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 50, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.IndianRed}
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        ' lblTitle was added first, so it sits in front and is docked last, filling whatever width
        ' the right-docked close button leaves.
        pHead.Controls.Add(btnClose)

        ' --- FOOTER ---
        Dim pFoot As New Panel With {.Dock = DockStyle.Bottom, .Height = 70, .Padding = New Padding(10)}
        Me.Controls.Add(pFoot)
        Dim btnDone As New Button With {.Text = "DONE (Enter)", .Dock = DockStyle.Fill, .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 14, FontStyle.Bold)}
        btnDone.FlatAppearance.BorderSize = 0
        AddHandler btnDone.Click, Sub(s, e) ConfirmSelection()
        pFoot.Controls.Add(btnDone)
        ' txtNote leaves AcceptsReturn false, so pressing Enter inside the multiline box clicks
        ' DONE instead of starting a new line.
        Me.AcceptButton = btnDone

        ' --- CENTER CONTENT ---
        Dim pContent As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(15)}
        Me.Controls.Add(pContent)
        ' WinForms docks controls in reverse z-order, so the Fill panel must be in front to take
        ' only the space left between header and footer; otherwise it would extend beneath them.
        pContent.BringToFront()

        txtNote = New TextBox With {.Multiline = True, .Dock = DockStyle.Top, .Height = 80, .Font = New Font("Segoe UI", 14), .BackColor = Color.White}
        txtNote.Text = initialNote
        pContent.Controls.Add(txtNote)

        fpQuickNotes = New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 120, .AutoScroll = True, .Padding = New Padding(0, 10, 0, 10)}
        pContent.Controls.Add(fpQuickNotes)

        Dim commonNotes As String() = {"No Spicy", "Very Spicy", "No Salt", "Less Oil", "Parcel", "No Mayo", "Add Cheese", "No Onion"}
        For Each note In commonNotes
            Dim btnNote As New Button With {.Text = note, .Size = New Size(120, 45), .Margin = New Padding(4), .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(70, 75, 85), .ForeColor = Color.White, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
            btnNote.FlatAppearance.BorderSize = 0
            ' The button caption is the text inserted, read from sender; e.g. "No Salt" then
            ' "Parcel" gives "No Salt, Parcel".
            AddHandler btnNote.Click, Sub(sender, e) AppendToNote(CType(sender, Button).Text)
            fpQuickNotes.Controls.Add(btnNote)
        Next

        ' --- BUILT-IN KEYBOARD ---
        fpKeyboard = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 10, 0, 0), .BackColor = Color.FromArgb(40, 44, 52)}
        pContent.Controls.Add(fpKeyboard)
        ' Brought to front for the same docking reason, so the keyboard fills only the space the
        ' two top-docked controls leave.
        fpKeyboard.BringToFront()

        CreateKeyboard()
    End Sub

    ''' <summary>
    ''' Each token becomes one key, and keys flow and wrap by panel width, so the row strings set
    ''' only the key order, not where the lines break.
    ''' </summary>
    Private Sub CreateKeyboard()
        ' Simple QWERTY layout
        Dim qwertyRows As String() = {"Q W E R T Y U I O P", "A S D F G H J K L", "Z X C V B N M , .", "SPACE BACKSPACE"}

        For Each row In qwertyRows
            Dim keys As String() = row.Split(" "c)
            For Each k In keys
                Dim w As Integer = 70
                Dim displayText As String = k

                If k = "SPACE" Then
                    w = 350
                    displayText = "SPACE"
                ElseIf k = "BACKSPACE" Then
                    w = 150
                    displayText = "⌫ BACK"
                End If

                ' Tag keeps the raw token while Text may differ (BACKSPACE is captioned "⌫ BACK"),
                ' so the click handler must read Tag, not Text.
                Dim btnKey As New Button With {
                    .Text = displayText,
                    .Tag = k,
                    .Size = New Size(w, 60),
                    .Margin = New Padding(3),
                    .FlatStyle = FlatStyle.Flat,
                    .BackColor = Color.FromArgb(60, 65, 75),
                    .ForeColor = Color.White,
                    .Font = New Font("Segoe UI", 12, FontStyle.Bold)
                }
                btnKey.FlatAppearance.BorderSize = 0
                AddHandler btnKey.Click, AddressOf KeyboardButton_Click
                fpKeyboard.Controls.Add(btnKey)
            Next
        Next
    End Sub

    Private Sub KeyboardButton_Click(sender As Object, e As EventArgs)
        Dim b As Button = CType(sender, Button)
        Dim key As String = b.Tag.ToString()

        If key = "SPACE" Then
            txtNote.AppendText(" ")
        ElseIf key = "BACKSPACE" Then
            ' Removes the last character of the whole text whatever the caret position, and does
            ' nothing on an empty note.
            If txtNote.Text.Length > 0 Then txtNote.Text = txtNote.Text.Substring(0, txtNote.Text.Length - 1)
        Else
            txtNote.AppendText(key)
        End If

        ' Clicking a key moves focus to the button, and replacing Text resets the caret to the
        ' start, so focus and caret are put back at the end for continued physical typing.
        txtNote.Focus()
        txtNote.SelectionStart = txtNote.Text.Length
    End Sub

    Private Sub AppendToNote(ByVal text As String)
        ' A ", " separator is added only after non-empty text that doesn't already end in a space:
        ' "" plus "Parcel" gives "Parcel", and "Extra " plus "Parcel" gives "Extra Parcel".
        If txtNote.Text.Length > 0 AndAlso Not txtNote.Text.EndsWith(" ") Then txtNote.AppendText(", ")
        txtNote.AppendText(text)
        txtNote.Focus()
        txtNote.SelectionStart = txtNote.Text.Length
    End Sub

    Private Sub ConfirmSelection()
        ' Trim drops leading and trailing spaces, such as a final SPACE press, before the note is
        ' handed back.
        Me.NoteResult = txtNote.Text.Trim()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Focus is set here rather than in the constructor because the box can take focus only once
    ''' the form is visible; the caret lands after any initial note.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        txtNote.Focus()
        txtNote.SelectionStart = txtNote.Text.Length
    End Sub
End Class
