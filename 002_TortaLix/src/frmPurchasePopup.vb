''' <summary>
''' Builds every control in code from the constructor rather than through a designer, so the whole
''' layout uses absolute pixel positions inside a fixed 720 by 580 form and nothing resizes with the
''' window.
''' </summary>
Public Class frmPurchasePopup

    Public Sub New()
        Me.Text = "Upgrade License Plans"
        Me.Size = New Size(720, 580)
        ' With no system border there is no title bar or close box, so the custom header and its ✕
        ' button are the only ways to move or dismiss the form.
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.FromArgb(28, 30, 34)
        ' SetupUI reads the licence state once, here, so the pop-up shows a snapshot; if
        ' activation happens while it is open, the form closes rather than redrawing itself.
        SetupUI()
    End Sub

    Private Sub SetupUI()
        ' Both values are captured once and reused by the status box and all three columns, so
        ' every part of the layout agrees on the same licence state.
        Dim isActivated As Boolean = modLicense.IsAppActivated()
        Dim currentTier As Integer = modLicense.CurrentLicenseTier

        ' 1. Header Area (draggable title bar)
        Dim header As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 50,
            .BackColor = Color.FromArgb(36, 40, 47)
        }
        Me.Controls.Add(header)
        ' The header is passed to modTheme.MakeDraggable because it stands in for the title bar
        ' that the borderless style removes.
        modTheme.MakeDraggable(header)

        Dim lblTitle As New Label With {
            .Text = "✨ UPGRADE LICENSE PLANS",
            .ForeColor = Color.Orange,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Location = New Point(20, 15),
            .AutoSize = True
        }
        header.Controls.Add(lblTitle)

        Dim btnClose As New Button With {
            .Text = "✕",
            .Dock = DockStyle.Right,
            .Width = 50,
            .FlatStyle = FlatStyle.Flat,
            .ForeColor = Color.DarkGray,
            .Font = New Font("Segoe UI", 11)
        }
        btnClose.FlatAppearance.BorderSize = 0
        ' Closing with Cancel lets the caller tell a plain dismissal apart from the OK result that
        ' ActivateKey_Click sets after a successful activation.
        AddHandler btnClose.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        header.Controls.Add(btnClose)

        ' 2. Main Body background
        Dim panelMain As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20)
        }
        Me.Controls.Add(panelMain)
        ' Docking is laid out from the back of the z-order forward, and panelMain was added after
        ' the header, so it would otherwise fill the whole form first and sit under the header;
        ' bringing it to the front docks the header first and leaves Fill the remaining space.
        panelMain.BringToFront()

        ' Current Status Alert Box
        Dim panelStatus As New Panel With {
            .Size = New Size(680, 75),
            .Location = New Point(20, 15),
            .BorderStyle = BorderStyle.FixedSingle
        }
        panelMain.Controls.Add(panelStatus)

        Dim lblStatusTitle As New Label With {
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Location = New Point(15, 12),
            .Size = New Size(650, 20),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelStatus.Controls.Add(lblStatusTitle)

        Dim lblStatusDesc As New Label With {
            .Font = New Font("Segoe UI", 9, FontStyle.Regular),
            .Location = New Point(15, 35),
            .Size = New Size(650, 30),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelStatus.Controls.Add(lblStatusDesc)

        ' The status box has exactly two looks, lifetime or trial; whether a trial has already run
        ' out is not a separate branch here.
        If isActivated Then
            ' Color active status
            panelStatus.BackColor = Color.FromArgb(20, 50, 35)
            panelStatus.ForeColor = Color.White
            lblStatusTitle.Text = "✅ LIFETIME LICENSE ACTIVATED"
            lblStatusTitle.ForeColor = Color.LightGreen

            ' Tier 3 is the fallback, so any tier value other than 1 or 2, including 0 or an
            ' unexpected number, is shown as Tier 3.
            Dim tierString As String = "Tier 3: Restaurant Premium"
            If currentTier = 1 Then tierString = "Tier 1: Simple Billing"
            If currentTier = 2 Then tierString = "Tier 2: Standard POS"

            lblStatusDesc.Text = $"Your device is currently running on {tierString.ToUpper()}" & vbCrLf & "You have lifetime access. You can enter a new key below at any time to upgrade tiers."
            lblStatusDesc.ForeColor = Color.WhiteSmoke
        Else
            ' Color trial status
            panelStatus.BackColor = Color.FromArgb(50, 45, 30)
            panelStatus.ForeColor = Color.Gold
            lblStatusTitle.Text = "🎁 FREE 7-DAY TRIAL ACTIVE (COMPLETE PREMIUM ACCESS)"
            lblStatusTitle.ForeColor = Color.Gold

            ' The day count is inserted as returned, with no clamping in this method, so a zero or
            ' negative value appears in the text unchanged.
            Dim daysLeft As Integer = modLicense.GetTrialDaysRemaining()
            lblStatusDesc.Text = $"You have {daysLeft} trial days remaining. After the trial, the software falls back to a free Basic plan limited to 10 bills/day."
            lblStatusDesc.ForeColor = Color.LightGray
        End If

        ' Subtitle text
        Dim lblSub As New Label With {
            .Text = "Unlock permanent lifetime access by selecting one of our pricing plans below. No recurring renewals.",
            .ForeColor = Color.DarkGray,
            .Font = New Font("Segoe UI", 9.5, FontStyle.Regular),
            .Location = New Point(20, 105),
            .Size = New Size(680, 25),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelMain.Controls.Add(lblSub)

        ' ==========================================
        ' TIER PRICING COLUMNS CONFIGURATION
        ' ==========================================
        Dim colY As Integer = 140
        ' The three columns are 210 wide at x = 20, 255 and 490, which leaves 25-pixel gaps and
        ' ends at 700 inside the 720-wide form; 140 + 240 puts their bottom at 380, above the note
        ' at 395.
        Dim colHeight As Integer = 240
        Dim colWidth As Integer = 210

        ' --- TIER 1 Config Column ---
        Dim isT1 As Boolean = (isActivated AndAlso currentTier = 1)
        ' A column counts as current only when the app is activated, so during a trial no column
        ' gets the green current-plan styling, whatever CurrentLicenseTier holds.
        Dim panelT1 As New Panel With {
            .Size = New Size(colWidth, colHeight),
            .Location = New Point(20, colY),
            .BackColor = If(isT1, Color.FromArgb(30, 60, 40), Color.FromArgb(38, 48, 62)),
            .BorderStyle = BorderStyle.FixedSingle
        }
        panelMain.Controls.Add(panelT1)

        ' The badge is colWidth - 2 = 208 wide, the client width left inside the panel's 1-pixel
        ' FixedSingle border on each side.
        Dim lblT1Badge As New Label With {
            .BackColor = If(isT1, Color.SeaGreen, Color.DarkOrange),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .Size = New Size(colWidth - 2, 24),
            .Location = New Point(0, 0),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        ' When Tier 1 is not current, its badge advertises it as the cheapest plan instead of
        ' leaving the top strip empty.
        lblT1Badge.Text = If(isT1, "⭐ CURRENT PLAN", "🔥 CHEAPEST PLAN")
        panelT1.Controls.Add(lblT1Badge)

        Dim lblT1Name As New Label With {
            .Text = "TIER 1" & vbCrLf & "SIMPLE BILLING",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 10.5, FontStyle.Bold),
            .Location = New Point(10, 35),
            .Size = New Size(colWidth - 20, 40),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelT1.Controls.Add(lblT1Name)

        Dim lblT1Price As New Label With {
            .Text = "499 AED",
            .ForeColor = Color.Gold,
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .Location = New Point(10, 85),
            .Size = New Size(colWidth - 20, 35),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelT1.Controls.Add(lblT1Price)

        Dim lblT1Feat As New Label With {
            .Text = "✔ Basic Billing" & vbCrLf & "✔ Invoice Printouts" & vbCrLf & "✔ Sales History" & vbCrLf & "✔ Cash drawer support",
            .ForeColor = Color.LightGray,
            .Font = New Font("Segoe UI", 9, FontStyle.Regular),
            .Location = New Point(15, 130),
            .Size = New Size(colWidth - 30, 95),
            .TextAlign = ContentAlignment.TopLeft
        }
        panelT1.Controls.Add(lblT1Feat)

        ' --- TIER 2 Config Column ---
        Dim isT2 As Boolean = (isActivated AndAlso currentTier = 2)
        Dim panelT2 As New Panel With {
            .Size = New Size(colWidth, colHeight),
            .Location = New Point(255, colY),
            .BackColor = If(isT2, Color.FromArgb(30, 60, 40), Color.FromArgb(43, 45, 49)),
            .BorderStyle = BorderStyle.FixedSingle
        }
        panelMain.Controls.Add(panelT2)

        ' With no current plan, the badge background is transparent, so only the light blue tier
        ' label shows over the column colour.
        Dim lblT2Badge As New Label With {
            .BackColor = If(isT2, Color.SeaGreen, Color.Transparent),
            .ForeColor = If(isT2, Color.White, Color.LightSkyBlue),
            .Font = New Font("Segoe UI", 8.5, FontStyle.Bold),
            .Size = New Size(colWidth, 24),
            .Location = New Point(0, 0),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        lblT2Badge.Text = If(isT2, "⭐ CURRENT PLAN", "STANDARD POS")
        panelT2.Controls.Add(lblT2Badge)

        Dim lblT2Name As New Label With {
            .Text = "TIER 2" & vbCrLf & "STANDARD + KOT",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 10.5, FontStyle.Bold),
            .Location = New Point(10, 35),
            .Size = New Size(colWidth - 20, 40),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelT2.Controls.Add(lblT2Name)

        Dim lblT2Price As New Label With {
            .Text = "999 AED",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .Location = New Point(10, 85),
            .Size = New Size(colWidth - 20, 35),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelT2.Controls.Add(lblT2Price)

        Dim lblT2Feat As New Label With {
            .Text = "✔ All Tier 1 Features" & vbCrLf & "✔ Kitchen Order Tickets" & vbCrLf & "✔ KOT Printers routing" & vbCrLf & "✔ Tables management",
            .ForeColor = Color.LightGray,
            .Font = New Font("Segoe UI", 9, FontStyle.Regular),
            .Location = New Point(15, 130),
            .Size = New Size(colWidth - 30, 95),
            .TextAlign = ContentAlignment.TopLeft
        }
        panelT2.Controls.Add(lblT2Feat)

        ' --- TIER 3 Config Column ---
        Dim isT3 As Boolean = (isActivated AndAlso currentTier = 3)
        ' Tier 3 follows the same layout as Tier 2 and differs only in x position, text and price,
        ' so a layout change has to be made in all three blocks.
        Dim panelT3 As New Panel With {
            .Size = New Size(colWidth, colHeight),
            .Location = New Point(490, colY),
            .BackColor = If(isT3, Color.FromArgb(30, 60, 40), Color.FromArgb(43, 45, 49)),
            .BorderStyle = BorderStyle.FixedSingle
        }
        panelMain.Controls.Add(panelT3)

        Dim lblT3Badge As New Label With {
            .BackColor = If(isT3, Color.SeaGreen, Color.Transparent),
            .ForeColor = If(isT3, Color.White, Color.LightSkyBlue),
            .Font = New Font("Segoe UI", 8.5, FontStyle.Bold),
            .Size = New Size(colWidth, 24),
            .Location = New Point(0, 0),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        lblT3Badge.Text = If(isT3, "⭐ CURRENT PLAN", "RESTAURANT PREMIUM")
        panelT3.Controls.Add(lblT3Badge)

        Dim lblT3Name As New Label With {
            .Text = "TIER 3" & vbCrLf & "FULL RESTAURANT",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 10.5, FontStyle.Bold),
            .Location = New Point(10, 35),
            .Size = New Size(colWidth - 20, 40),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelT3.Controls.Add(lblT3Name)

        Dim lblT3Price As New Label With {
            .Text = "1499 AED",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .Location = New Point(10, 85),
            .Size = New Size(colWidth - 20, 35),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelT3.Controls.Add(lblT3Price)

        Dim lblT3Feat As New Label With {
            .Text = "✔ All Tier 2 Features" & vbCrLf & "✔ Shift Drawer management" & vbCrLf & "✔ End shift print & email" & vbCrLf & "✔ Full Z-reports",
            .ForeColor = Color.LightGray,
            .Font = New Font("Segoe UI", 9, FontStyle.Regular),
            .Location = New Point(15, 130),
            .Size = New Size(colWidth - 30, 95),
            .TextAlign = ContentAlignment.TopLeft
        }
        panelT3.Controls.Add(lblT3Feat)

        ' Info Text Note
        Dim lblNote As New Label With {
            .Text = "Immediate lifetime keys. Secure checkout. 24/7 technical support.",
            .ForeColor = Color.DarkGray,
            .Font = New Font("Segoe UI", 8.5, FontStyle.Italic),
            .Location = New Point(20, 395),
            .Size = New Size(680, 20),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        panelMain.Controls.Add(lblNote)

        ' ==========================================
        ' BOTTOM ACTION BUTTONS
        ' ==========================================
        ' Action to build and style clean buttons
        Dim createActionButton = Function(txt As String, bg As Color, xPos As Integer, clickHandler As EventHandler) As Button
                                     ' Both buttons sit at y = 430 and are 325 wide; at x = 20 and
                                     ' x = 375 they end at 345 and 700, with a 30-pixel gap, and
                                     ' their bottom at 480 stays inside the main panel.
                                     Dim btn As New Button With {
                                         .Text = txt,
                                         .Location = New Point(xPos, 430),
                                         .Size = New Size(325, 50),
                                         .BackColor = bg,
                                         .ForeColor = Color.White,
                                         .FlatStyle = FlatStyle.Flat,
                                         .Font = New Font("Segoe UI", 11, FontStyle.Bold),
                                         .Cursor = Cursors.Hand
                                     }
                                     btn.FlatAppearance.BorderSize = 0
                                     ' The caller's handler is attached before the button is added
                                     ' to panelMain, so the button is already wired when it
                                     ' appears.
                                     AddHandler btn.Click, clickHandler
                                     panelMain.Controls.Add(btn)
                                     Return btn
                                 End Function

        ' The returned Button is not kept; each button is reached only through panelMain's control
        ' collection and its click handler.
        createActionButton.Invoke("💳 PURCHASE PLAN ONLINE", Color.FromArgb(46, 204, 113), 20, AddressOf PurchaseOnline_Click)
        createActionButton.Invoke("🔑 ENTER ACTIVATION KEY", Color.FromArgb(52, 152, 219), 375, AddressOf ActivateKey_Click)
    End Sub

    Private Sub PurchaseOnline_Click(sender As Object, e As EventArgs)
        Try
            ' UseShellExecute = True makes the shell open the address with the default browser; on
            ' .NET it defaults to False, and Process.Start would then try to run the address as an
            ' executable and throw.
            Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("https://www.pos-vendor.example") With {.UseShellExecute = True})
        Catch ex As Exception
            ' A failure is reported in a message box and the pop-up stays open, so the user can
            ' still choose to enter a key.
            modTheme.MsgBox("Could not open browser: " & ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        End Try
    End Sub

    Private Sub ActivateKey_Click(sender As Object, e As EventArgs)
        ' ShowDialog blocks until the activation dialog closes, and Using disposes it afterward,
        ' because a form shown modally is hidden rather than disposed when it closes.
        Using frm As New frmActivation()
            frm.ShowDialog()
        End Using

        ' The dialog's own result is ignored; success is judged by asking modLicense again, so the
        ' outcome depends only on the licence state, however the dialog was closed.
        If modLicense.IsAppActivated() Then
            modTheme.MsgBox("✅ Software activated successfully!", MsgBoxStyle.Information, Nothing)
            ' OK tells the caller that activation succeeded; if the check fails, the pop-up stays
            ' open with its original trial or tier display.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        ' The base paint runs first so the border is drawn on top of anything it painted, which
        ' outlines the borderless window.
        Dim borderPen As New Pen(Color.FromArgb(60, 60, 60), 1)
        ' The rectangle uses Width - 1 and Height - 1 because a 1-pixel pen covers one pixel past
        ' the given size, so the full size would push the right and bottom edges off the form.
        e.Graphics.DrawRectangle(borderPen, 0, 0, Me.Width - 1, Me.Height - 1)
    End Sub
End Class
