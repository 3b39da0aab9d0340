''' <summary>
''' Touch keypad dialog that collects an opening float and records a new open shift. It closes with
''' OK only after the insert returns an id, and with Cancel on Escape.
''' </summary>
Public Class frmShiftOpen
    Inherits Form

    Private txtDisplay As TextBox
    ''' <summary>
    ''' This stays True until the first keypad action, so the first digit or point replaces the
    ''' preset "0.00" instead of being appended to it.
    ''' </summary>
    Private isFirstInput As Boolean = True

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.FromArgb(40, 44, 52) ' Dark Theme
        Me.Size = New Size(380, 540)
        Me.TopMost = True

        ' --- 1. TITLE BAR ---
        Dim lblHeader As New Label With {
            .Text = "START SHIFT",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .Dock = DockStyle.Top,
            .Height = 50,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Me.Controls.Add(lblHeader)
        MakeDraggable(lblHeader)

        ' --- 2. LABEL & DISPLAY ---
        Dim lblCaption As New Label With {
            .Text = "Enter Opening Cash Float (AED)",
            .Font = New Font("Segoe UI", 10, FontStyle.Regular),
            .ForeColor = Color.LightGray,
            .Location = New Point(20, 50),
            .Width = 340,
            .Height = 25,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Me.Controls.Add(lblCaption)

        txtDisplay = New TextBox With {
            .Font = New Font("Segoe UI", 28, FontStyle.Bold),
            .TextAlign = HorizontalAlignment.Right,
            .Location = New Point(20, 80),
            .Width = 340
        }
        txtDisplay.BackColor = Color.FromArgb(25, 28, 33)
        txtDisplay.ForeColor = Color.White
        txtDisplay.BorderStyle = BorderStyle.FixedSingle
        txtDisplay.Text = "0.00"
        Me.Controls.Add(txtDisplay)

        ' --- 3. BUTTONS GRID ---
        Dim pnlButtons As New FlowLayoutPanel With {
            .Location = New Point(17, 145),
            .Size = New Size(350, 380),
            .Padding = New Padding(0)
        }
        Me.Controls.Add(pnlButtons)

        ' The panel is 350 wide. Three 106-wide keys with 4-pixel margins on each side take 3 ×
        ' 114 = 342, giving four rows of three, and CLR and START at 163 + 8 = 171 each share the
        ' last row.
        Dim btnKeys As String() = {"7", "8", "9", "4", "5", "6", "1", "2", "3", "0", ".", "⌫", "CLR", "START"}

        For Each k In btnKeys
            Dim btn As New Button With {
                .Text = k,
                .Font = New Font("Segoe UI", 18, FontStyle.Bold),
                .Margin = New Padding(4),
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand,
                .ForeColor = Color.White
            }
            btn.FlatAppearance.BorderSize = 0

            If k = "CLR" Or k = "START" Then
                btn.Size = New Size(163, 70)
            Else
                btn.Size = New Size(106, 70)
            End If

            If k = "START" Then
                btn.BackColor = Color.SeaGreen
                ' With START as AcceptButton, Enter raises its Click and runs the same path as a
                ' tap on START.
                Me.AcceptButton = btn
            ElseIf k = "CLR" Or k = "⌫" Then
                btn.BackColor = Color.IndianRed
            Else
                btn.BackColor = Color.FromArgb(70, 75, 85)
            End If

            AddHandler btn.Click, AddressOf Btn_Click
            pnlButtons.Controls.Add(btn)
        Next

        Me.ActiveControl = txtDisplay
        ' KeyPreview lets OnKeyDown see Escape even while the text box has focus.
        Me.KeyPreview = True
        ' Selecting the text on Shown means typing on a physical keyboard overwrites the preset
        ' value.
        AddHandler Me.Shown, Sub() txtDisplay.SelectAll()
    End Sub

    Private Sub Btn_Click(sender As Object, e As EventArgs)
        Dim btn = DirectCast(sender, Button)
        Dim t = btn.Text

        If t = "START" Then
            ConfirmAndOpen()
        ElseIf t = "CLR" Then
            ' Clearing to "0" also ends first-input mode, so the next digit goes through the
            ' leading-zero check below.
            txtDisplay.Text = "0"
            isFirstInput = False
        ElseIf t = "⌫" Then
            If txtDisplay.Text.Length > 0 Then
                txtDisplay.Text = txtDisplay.Text.Substring(0, txtDisplay.Text.Length - 1)
            End If
            ' Backspacing "5" leaves an empty string, which is shown as "0" so the display is
            ' never blank.
            If txtDisplay.Text = "" Then txtDisplay.Text = "0"
            isFirstInput = False
        Else
            If isFirstInput Then
                txtDisplay.Text = ""
                isFirstInput = False
            End If

            ' A lone "0" is dropped before a digit ("0" then "7" gives "7") but kept before a
            ' point ("0" then "." gives "0.").
            If txtDisplay.Text = "0" AndAlso t <> "." Then
                txtDisplay.Text = ""
            End If
            txtDisplay.Text &= t
        End If
    End Sub

    Private Sub ConfirmAndOpen()
        Dim val As Decimal = 0
        ' When the text does not parse, the user is warned and no shift is inserted.
        If Not Decimal.TryParse(txtDisplay.Text, val) Then
            Alert("Invalid opening cash amount: " & txtDisplay.Text, "")
            Exit Sub
        End If
        ' The dialog stays open when the insert throws or returns no id.
        If InsertShift(val) Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Function InsertShift(floatAmt As Decimal) As Boolean
        Try
            If ConnectDB() Then
                ' Set the expected_cash to equal the opening float initially

                Dim sql As String = "INSERT INTO pos_shifts (user_id, start_time, opening_cash, expected_cash, status) " &
                                    "VALUES (@uid, NOW(), @float, @float, 'OPEN'); SELECT LAST_INSERT_ID();"

                ' The statement inserts the row and then selects LAST_INSERT_ID() on the same
                ' connection. ExecuteScalar returns the first column of the first row, which is
                ' the new shift id. The single @float parameter fills both cash columns.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)
                    cmd.Parameters.AddWithValue("@uid", CurrentUserID)
                    cmd.Parameters.AddWithValue("@float", floatAmt)

                    Dim res = cmd.ExecuteScalar()
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                        ' ActiveShiftID is set only when an id comes back.
                        ActiveShiftID = Convert.ToInt32(res)
                        Return True
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Errors are shown through Alert and swallowed, so execution falls through to Return
            ' False.
            Alert("Error opening shift: " & ex.Message, "")
        Finally
            ' This runs on every path, including after Return True.
            DisconnectDB()
        End Try
        Return False
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub
End Class


''' <summary>
''' Confirmation dialog whose OK button, Enter, Escape and Space all close it with DialogResult.OK.
''' </summary>
Public Class frmSuccessModal
    Inherits Form

    ' Message to show (defaults to generic success if not set)
    Public SuccessMessage As String = "Operation Completed Successfully"

    ' UI Components
    Private lblMsg As Label
    ''' <summary>
    ''' The button is shared by its own click handler, the form's key handler and OnLoad.
    ''' </summary>
    Private btnOk As Button
    Private pbIcon As PictureBox

    ''' <summary>
    ''' InitializeComponent must run first because it creates lblMsg. The label first shows the
    ''' default message and is then overwritten with msg.
    ''' </summary>
    Public Sub New(msg As String)
        InitializeComponent()
        SuccessMessage = msg
        lblMsg.Text = SuccessMessage
    End Sub

    Private Sub InitializeComponent()
        ' --- Form Properties ---
        Me.Size = New Drawing.Size(500, 300)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.None ' Borderless for modern look
        Me.BackColor = Color.White
        Me.TopMost = True

        ' --- Outer Border Panel (Simulates a drop shadow/dark border) ---
        Dim pnlContainer As New Panel With {
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Me.Controls.Add(pnlContainer)

        ' --- Header Bar (SeaGreen Success Theme) ---
        Dim pnlHead As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 60,
            .BackColor = Color.SeaGreen
        }
        pnlContainer.Controls.Add(pnlHead)

        ' Header Text
        Dim lblHeadText As New Label With {
            .Text = "✓ SUCCESS",
            .ForeColor = Color.White,
            .Font = New Drawing.Font("Segoe UI", 18, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        pnlHead.Controls.Add(lblHeadText)

        ' --- Message Label ---
        lblMsg = New Label With {
            .Text = SuccessMessage,
            .Font = New Drawing.Font("Segoe UI", 14),
            .ForeColor = Color.FromArgb(64, 64, 64), ' Dark Gray
            .TextAlign = ContentAlignment.TopCenter,
            .Location = New Point(20, 80),
            .Size = New Size(460, 100)
        }
        pnlContainer.Controls.Add(lblMsg)

        ' --- OK Button (Themed) ---
        btnOk = New Button With {
            .Text = "READY FOR NEXT (ENTER)",
            .Font = New Drawing.Font("Segoe UI", 14, FontStyle.Bold),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Location = New Point(100, 200),
            .Size = New Size(300, 70)
        }
        btnOk.FlatAppearance.BorderSize = 0

        AddHandler btnOk.Click, Sub()
                                    Me.DialogResult = DialogResult.OK
                                    Me.Close()
                                End Sub
        pnlContainer.Controls.Add(btnOk)

        ' --- Keyboard Logic (Enter/Esc to close) ---
        Me.KeyPreview = True
        AddHandler Me.KeyDown, Sub(s, e)
                                   If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Escape Or e.KeyCode = Keys.Space Then
                                       btnOk.PerformClick()
                                   End If
                               End Sub
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Moves focus to the button once the form loads, so it is the focused control when the
        ' dialog appears.
        btnOk.Focus()
    End Sub
End Class
