Public Class frmAdminPIN
    Inherits Form
    ''' <summary>
    ''' Backing field for ActionTitle; its default text is what lblAction shows when no caller sets
    ''' a title.
    ''' </summary>
    Private _ActionTitle As String = "Security Level: High"
    ''' The parent form sets this to change the text 
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ActionTitle As String
        Get
            Return _ActionTitle
        End Get
        Set(value As String)
            ' SetupUI runs in the constructor and builds lblAction from this field. A title set
            ' after construction, before the dialog is shown, updates the visible label; the
            ' Nothing check covers a set made before SetupUI.
            _ActionTitle = value
            If lblAction IsNot Nothing Then lblAction.Text = value
        End Set
    End Property
    ''' <summary>
    ''' Digits typed so far, kept as text and never longer than four characters; emptied by C and
    ''' after every failed check.
    ''' </summary>
    Private pinValue As String = ""
    Private Const MAX_PIN_LENGTH As Integer = 4
    Private pnlDots As Panel
    Private lblHead, lblAction As Label

    Public Sub New()
        Me.Text = "Admin Authorization"
        Me.FormBorderStyle = FormBorderStyle.None
        Me.Size = New Size(350, 530)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.FromArgb(32, 34, 37)
        SetupUI()
    End Sub


    Private Sub SetupUI()
        ' ---  TOP BAR---
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(40, 44, 52)}
        Me.Controls.Add(pnlTop)
        MakeDraggable(pnlTop)
        Dim btnClose As New Button With {.Text = "✕", .Dock = DockStyle.Right, .Width = 40, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.DarkGray, .Font = New Font("Segoe UI", 10)}
        btnClose.FlatAppearance.BorderSize = 0
        ' Closing here without a PIN match leaves this code's DialogResult unset, so a caller
        ' using ShowDialog gets Cancel.
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlTop.Controls.Add(btnClose)
        ' ---  HEADERS  ---
        lblHead = New Label With {.Text = "ADMIN AUTHORIZATION", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleCenter, .Dock = DockStyle.Top, .Height = 45, .ForeColor = Color.White, .Padding = New Padding(0, 15, 0, 0)}
        Me.Controls.Add(lblHead)
        ' ACTION LABEL 
        lblAction = New Label With {.Text = ActionTitle, .Font = New Font("Segoe UI", 9), .TextAlign = ContentAlignment.MiddleCenter, .Dock = DockStyle.Top, .Height = 25, .ForeColor = Color.LightGray}
        Me.Controls.Add(lblAction)

        ' --- PIN DOTS INDICATOR ---
        pnlDots = New Panel With {.Height = 60, .Width = 160, .Location = New Point((Me.ClientSize.Width - 160) \ 2, 110)}
        AddHandler pnlDots.Paint, AddressOf DrawDots 'max dots on screen 
        Me.Controls.Add(pnlDots)

        ' ---  NUMBER PAD  ---
        Dim pnlKeys As New Panel With {.Size = New Size(280, 300), .Location = New Point((Me.ClientSize.Width - 280) \ 2, 180)}
        Me.Controls.Add(pnlKeys)

        ' The key text doubles as its identity: Key_Click tests Text for 'C' and 'OK', so changing
        ' these strings changes behaviour.
        Dim keyLabels() As String = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "C", "0", "OK"}
        Dim startX As Integer = 0, startY As Integer = 0, btnSize As Integer = 65, gap As Integer = 20

        For i As Integer = 0 To keyLabels.Length - 1
            Dim k = keyLabels(i)
            Dim btn As New Button With {.Text = k, .Size = New Size(btnSize, btnSize), .Location = New Point(startX, startY), .FlatStyle = FlatStyle.Flat}
            btn.FlatAppearance.BorderSize = 0
            btn.Cursor = Cursors.Hand
            btn.Font = New Font("Segoe UI Semibold", 14)

            ' Styling specific keys
            If k = "C" Then
                btn.BackColor = Color.FromArgb(200, 60, 60) : btn.ForeColor = Color.White
            ElseIf k = "OK" Then
                btn.BackColor = Color.FromArgb(60, 160, 100) : btn.ForeColor = Color.White : btn.Font = New Font("Segoe UI Bold", 11)
            Else
                btn.BackColor = Color.FromArgb(47, 49, 54) : btn.ForeColor = Color.White
            End If

            ' Round corners
            Dim gp As New Drawing2D.GraphicsPath() : gp.AddEllipse(0, 0, btnSize, btnSize) : btn.Region = New Region(gp)

            AddHandler btn.Click, AddressOf Key_Click
            pnlKeys.Controls.Add(btn)

            ' Keys go three per row: columns at x 0, 85 and 170 (65 plus a 20 gap), rows at y 0,
            ' 75, 150 and 225, because rows step by only half the gap.
            startX += btnSize + gap
            If (i + 1) Mod 3 = 0 Then startX = 0 : startY += btnSize + (gap \ 2)
        Next
    End Sub

    Private Sub DrawDots(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim g = e.Graphics : g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias : Dim dSize = 14, gap = 25
        ' Four 14-pixel dots with 25-pixel gaps span 131 pixels, so on the 160-wide panel they sit
        ' at x 14, 53, 92 and 131, each at y 23, which is (60 - 14) \ 2.
        Dim startX = (pnlDots.Width - (4 * dSize + 3 * gap)) \ 2
        For i = 0 To 3
            If i < pinValue.Length Then
                Using b As New SolidBrush(Color.FromArgb(0, 176, 255))
                    g.FillEllipse(b, startX + i * (dSize + gap), (pnlDots.Height - dSize) \ 2, dSize, dSize) 'on screen DOts size and color 
                End Using
            Else
                Using b As New SolidBrush(Color.FromArgb(60, 60, 60))
                    g.FillEllipse(b, startX + i * (dSize + gap), (pnlDots.Height - dSize) \ 2, dSize, dSize)
                End Using
            End If
        Next
    End Sub

    Private Sub Key_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Every key shares this handler. C clears, OK checks whatever has been typed even if it is
        ' under four digits, and any digit after the fourth is dropped.
        Dim keyText = CType(sender, Button).Text
        If keyText = "C" Then
            pinValue = "" ',keyText = "C" delete (the new PIN which we typed) 
        ElseIf keyText = "OK" Then
            ValidatePIN()
            Return
        Else
            If pinValue.Length < MAX_PIN_LENGTH Then pinValue &= keyText ', if the pin typed <4 accept (keyText = numbers we press in buttons )
        End If
        pnlDots.Invalidate()
        ' On the fourth digit, DoEvents lets the repaint show the last dot and the 150 ms sleep
        ' keeps it visible before the automatic check, so a full PIN needs no OK press.
        If pinValue.Length = MAX_PIN_LENGTH And keyText <> "C" Then Application.DoEvents() : Threading.Thread.Sleep(150) : ValidatePIN() 'if enterd PIN is right or wrong , <> mean NOT ,didnot press C to delete
    End Sub

    Private Sub ValidatePIN()
        ' A match sets DialogResult OK for the caller that opened the dialog. A miss shows the
        ' alert, empties the entry and repaints the dots, leaving the dialog open for another try.
        If pinValue = AdminOverridePIN Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            Call modTheme.Alert("ACCESS DENIED: Master PIN Incorrect.", "")
            pinValue = "" : pnlDots.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using p As New Pen(Color.FromArgb(60, 60, 60), 1)
            ' Width - 1 and Height - 1 keep the right and bottom edges of the one-pixel outline inside
            ' the drawable area of the borderless form.
            e.Graphics.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
        End Using
    End Sub
End Class
