Partial Class frmPOS
    Inherits Form

    'pay modes

    ''' <summary>
    ''' Builds the whole screen in code. It clears the form, then docks the sidebar right, the
    ''' footer bottom and the header top, and finally lets the new grid fill what remains. Calling
    ''' it again creates fresh buttons and attaches their handlers again.
    ''' </summary>
    Private Sub SetupResponsiveLayout()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.WhiteSmoke
        ' Clearing first removes every control already on the form, including designer-built ones,
        ' so only what this routine adds is shown.
        Me.Controls.Clear()

        ' A 280-pixel panel with 5 pixels of padding on each side leaves 270 pixels, which is the
        ' button width set below. The buttons therefore stack one per row in a single column.
        Dim ButtonPanel As New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 280, .BackColor = Color.FromArgb(45, 45, 48), .Padding = New Padding(5), .FlowDirection = FlowDirection.TopDown}
        Me.Controls.Add(ButtonPanel)

        ' === CONFIGURE BUTTONS ===
        Dim StyleAndAddButton = Function(btn As Button, txt As String, col As Color)
                                    btn.Text = txt : btn.Size = New Size(270, 50) : btn.FlatStyle = FlatStyle.Flat : btn.BackColor = col
                                    btn.ForeColor = Color.White : btn.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                                    btn.FlatAppearance.BorderSize = 0 : btn.Margin = New Padding(0, 0, 0, 5) : ButtonPanel.Controls.Add(btn)
                                    Return btn
                                End Function

        btnCustSearch = New Button() : AddHandler btnCustSearch.Click, AddressOf btnCustSearch_Click : StyleAndAddButton(btnCustSearch, "🔍 Search Cust (V)", Color.Gray)
        btnQuickPay = New Button() : AddHandler btnQuickPay.Click, AddressOf btnQuickPay_Click : StyleAndAddButton(btnQuickPay, "⚡ Cust Reciept (F3)", Color.Goldenrod) 'change 17 feb 
        ' btnRecall gets no click handler attached in this routine, unlike its neighbours.
        btnRecall = New Button() : StyleAndAddButton(btnRecall, "📂 Recall Bill (F5)", Color.SteelBlue)
        btnHold = New Button() : AddHandler btnHold.Click, AddressOf btnHold_Click : StyleAndAddButton(btnHold, "✋ Hold Bill (F6)", Color.Chocolate)
        btnHistory = New Button() : AddHandler btnHistory.Click, AddressOf OpenHistory : StyleAndAddButton(btnHistory, "🕒 History (F7)", Color.Teal)
        btnSalesReturn = New Button() : AddHandler btnSalesReturn.Click, AddressOf OpenSalesReturn : StyleAndAddButton(btnSalesReturn, "♻ Sales Return", Color.DarkMagenta)
        btnMarkItem = New Button() : AddHandler btnMarkItem.Click, AddressOf btnMarkItem_Click : StyleAndAddButton(btnMarkItem, "⭐ Mark Item", Color.Indigo)
        btnRemove = New Button() : StyleAndAddButton(btnRemove, "❌ Remove Item (Del)", Color.IndianRed)
        btnClear = New Button() : StyleAndAddButton(btnClear, "♻ Clear All (ESC)", Color.DimGray)
        btnOtherCharges = New Button() : AddHandler btnOtherCharges.Click, AddressOf btnOtherCharges_Click : StyleAndAddButton(btnOtherCharges, "➕ Other Charges", Color.DarkSlateBlue)
        btncashdrawer = New Button() : AddHandler btncashdrawer.Click, AddressOf btncashdrawer_Click : StyleAndAddButton(btncashdrawer, "Open Drawer", Color.DarkSlateBlue)
        ' Quick Purch and Delete Bill are added to the sidebar but hidden. A FlowLayoutPanel skips
        ' invisible controls, so they take no space until made visible and then appear at the
        ' bottom of the list.
        btnQuickPurch = New Button() : AddHandler btnQuickPurch.Click, AddressOf btnQuickPurch_Click : StyleAndAddButton(btnQuickPurch, "📦 Quick Purch (Shift+P)", Color.DarkCyan) : btnQuickPurch.Visible = False
        btnDeleteBill = New Button() : AddHandler btnDeleteBill.Click, AddressOf DeleteInvoice_Click : StyleAndAddButton(btnDeleteBill, "🗑 DELETE BILL", Color.Red) : btnDeleteBill.Visible = False


        ' === FOOTER ===
        Dim footer = New Panel With {.Dock = DockStyle.Bottom, .Height = 110, .BackColor = Color.FromArgb(230, 230, 230)}
        Me.Controls.Add(footer)
        lblSubTotal = New Label With {.Parent = footer, .Location = New Point(10, 10), .Text = "Sub: 0.00", .Font = New Font("Segoe UI", 9), .AutoSize = True}
        lblVAT = New Label With {.Parent = footer, .Location = New Point(10, 30), .Text = "VAT: 0.00", .Font = New Font("Segoe UI", 9), .AutoSize = True}
        lblRoundOff = New Label With {.Parent = footer, .Location = New Point(10, 50), .Text = "Round Off: 0.00", .Font = New Font("Segoe UI", 9), .AutoSize = True, .ForeColor = Color.DarkOrange}

        ' The grand total sits to the right of the small labels in a 24-point font.
        lblGrandTotal = New Label With {.Parent = footer, .Location = New Point(110, 15), .Text = "AED 0.00", .ForeColor = Color.DarkBlue, .Font = New Font("Segoe UI", 24, FontStyle.Bold), .AutoSize = True}
        'additional
        lblOtherCharges = New Label With {.Parent = footer, .Location = New Point(10, 75), .Text = "Other: 0.00", .Font = New Font("Segoe UI", 9), .AutoSize = True}
        lblAdjustedTotal = New Label With {.Parent = footer, .Location = New Point(80, 70), .Text = "Total Pay: 0.00", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .AutoSize = True, .ForeColor = Color.Crimson}


        ' === PAY ACTIONS ===
        Dim pnlPayActions = New FlowLayoutPanel() With {.Parent = footer, .Dock = DockStyle.Right, .Width = 680, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Padding = New Padding(0, 10, 10, 0)}

        ' --- CREDIT BUTTON ---
        btnModeCredit = New Button With {
            .Text = "CREDIT",
            .Size = New Size(75, 45),
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        ' All three mode buttons share Mode_Click and get no colours here.
        AddHandler btnModeCredit.Click, AddressOf Mode_Click
        pnlPayActions.Controls.Add(btnModeCredit)

        ' --- CARD BUTTON ---
        btnModeCard = New Button With {
            .Text = "CARD",
            .Size = New Size(75, 45),
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        AddHandler btnModeCard.Click, AddressOf Mode_Click
        pnlPayActions.Controls.Add(btnModeCard)

        ' --- CASH BUTTON ---
        btnModeCash = New Button With {
            .Text = "CASH",
            .Size = New Size(75, 45),
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        AddHandler btnModeCash.Click, AddressOf Mode_Click
        pnlPayActions.Controls.Add(btnModeCash)

        ' Refresh Button 
        btnRefreshCache = New Button With {
            .Text = "↻ Sync",
            .Size = New Size(60, 45),
            .BackColor = Color.DimGray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold)
        }
        ' btnRefreshCache and btnAddRemark get no AddHandler here. Their clicks reach the methods
        ' below through Handles clauses on these WithEvents fields.
        pnlPayActions.Controls.Add(btnRefreshCache)

        ' the remark section
        btnAddRemark = New Button With {
            .Text = "📝 Remark",
            .Size = New Size(70, 45),
            .BackColor = Color.DarkOrchid,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold)
        }
        pnlPayActions.Controls.Add(btnAddRemark)

        ' --- SAVE BUTTON ---
        btnSave = New Button With {
            .Text = "✅ QUICK SAVE" & vbCrLf & "(Space)",
            .Size = New Size(95, 65),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        pnlPayActions.Controls.Add(btnSave)
        ' The doubled ampersand shows as a single "&", because a lone "&" in button text marks a
        ' mnemonic key in Windows Forms.
        btnSaveShare = New Button With {
        .Text = "💬 Save && Share",
        .Size = New Size(100, 65),
        .BackColor = Color.FromArgb(37, 211, 102),
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 9, FontStyle.Bold)
    }
        AddHandler btnSaveShare.Click, AddressOf btnSaveShare_Click
        pnlPayActions.Controls.Add(btnSaveShare)
        ' --- btnPayment ---
        btnPayment = New Button With {
            .Text = "💳 SAVE_BILL" & vbCrLf & "(F9)",
            .Size = New Size(95, 65),
            .BackColor = Color.FromArgb(0, 120, 215),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        AddHandler btnPayment.Click, AddressOf btnPayment_Click
        pnlPayActions.Controls.Add(btnPayment)

        ' UpdateModeVisuals runs only after all three mode buttons have been created, so the
        ' pay-mode styling is applied before the header and grid are built.
        UpdateModeVisuals()
        ' === HEADER ===
        Dim header = New Panel With {.Dock = DockStyle.Top, .Height = 130, .BackColor = Color.White}
        Me.Controls.Add(header)
        lblInvoiceNo = New Label With {.Parent = header, .Location = New Point(15, 10), .Text = "NEW BILL", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .AutoSize = True}
        lblDate = New Label With {.Parent = header, .Location = New Point(15, 35), .Text = Now.ToString("dd-MMM-yyyy"), .ForeColor = Color.Gray, .Font = New Font("Segoe UI", 9), .AutoSize = True}
        ' 1. Logged-in User Display (At x=160, Y=10)
        Dim lblUser As New Label With {
            .Parent = header,
            .Text = "👤 " & CurrentUserName,
            .Location = New Point(160, 10),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .AutoSize = True
        }
        ' 2. Connected Printer Type display (At x=160, Y=35)
        Dim paperTypeText As String = If(String.IsNullOrEmpty(UserPaperType), "Default Printer", UserPaperType)
        Dim lblPrinter As New Label With {
            .Parent = header,
            .Text = "🖨 " & paperTypeText,
            .Location = New Point(160, 35),
            .ForeColor = Color.DimGray,
            .Font = New Font("Segoe UI", 9),
            .AutoSize = True
        }
        ' === CLOSED BUTTON IN POS HEADER ===
        Dim btnPosClose As New Button With {
            .Parent = header,
            .Text = "✖ CLOSE",
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .Size = New Size(80, 35),
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Location = New Point(header.Width - 95, 28),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        AddHandler btnPosClose.Click, Sub(s, ev) Me.Close()
        ' row1Y is the shared baseline for the barcode box, search button, customer combo and
        ' balance label. Their captions sit 20 pixels above it.
        Dim row1Y As Integer = 90
        lblClock = New Label With {.Text = "00:00:00", .Font = New Font("Consolas", 14), .Location = New Point(600, 20), .AutoSize = True}
        header.Controls.Add(lblClock)

        ' The combo starts at x 440 and is 280 wide, so it ends at 720. The balance label at 730
        ' sits just after it on the same row.
        lblCustBalance = New Label With {
        .Parent = header,
        .Text = "Bal: 0.00",
        .Font = New Font("Segoe UI", 16, FontStyle.Bold),
        .ForeColor = Color.DarkRed,
        .AutoSize = True,
        .Location = New Point(730, row1Y),
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        ' --- 2. THE CUSTOMER COMBO BOX (Completing the Row) ---
        Dim lblCust As New Label With {.Parent = header, .Text = "Customer:", .Location = New Point(440, row1Y - 20), .ForeColor = Color.Gray}
        cmbCustomer.Parent = header
        cmbCustomer.Location = New Point(440, row1Y)
        cmbCustomer.Width = 280
        cmbCustomer.Height = 35
        cmbCustomer.BackColor = Color.LightYellow
        cmbCustomer.Font = New Font("Segoe UI", 14, FontStyle.Bold)

        ' Add Handler
        AddHandler cmbCustomer.SelectionChangeCommitted, AddressOf GetCustomerBalance

        ' --- 3. BARCODE INPUT (Aligned to same Y) ---
        Dim lblBar As New Label With {.Parent = header, .Text = "Scan Barcode (F1):", .Location = New Point(15, row1Y - 20), .ForeColor = Color.Gray}
        txtBarcode.Parent = header
        txtBarcode.Location = New Point(15, row1Y)
        txtBarcode.Width = 270
        txtBarcode.Height = 35
        txtBarcode.BackColor = Color.LightYellow
        txtBarcode.Font = New Font("Segoe UI", 14, FontStyle.Bold)

        ' --- 4. SEARCH BUTTON ---
        ' Placed next to Barcode
        Dim btnLoad As New Button With {
        .Parent = header,
        .Text = "🔍 SEARCH",
        .BackColor = Color.DimGray,
        .ForeColor = Color.White,
        .Size = New Size(120, 35),
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 9, FontStyle.Bold),
        .Location = New Point(300, row1Y)
    }
        ' The lookup opens with empty search text. Its first tuple item is treated as a product
        ' id, and only a positive id is passed with the second item to ProcessProductByID. Zero or
        ' less adds nothing to the cart.
        AddHandler btnLoad.Click, Sub(s, ev)
                                      Dim res = modLookupManager.ShowProductLookup(Me, "")
                                      If res.Item1 > 0 Then ProcessProductByID(res.Item1, res.Item2)
                                  End Sub

        ' === GRID ===
        gridCart = New DataGridView With {.Parent = Me, .Dock = DockStyle.Fill}
        gridCart.BackgroundColor = Color.White
        gridCart.BorderStyle = BorderStyle.None
        gridCart.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCart.EnableHeadersVisualStyles = False
        gridCart.ColumnHeadersHeight = 40
        gridCart.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(60, 60, 60)
        gridCart.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridCart.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridCart.DefaultCellStyle.Font = New Font("Segoe UI", 12)
        gridCart.RowTemplate.Height = 35
        ' With no blank new-entry row, every grid row is a real cart line.
        gridCart.AllowUserToAddRows = False
        gridCart.BringToFront()
        ' Columns are added after the new grid is configured, because the earlier grid instance
        ' was discarded.
        SetupGridColumns()
    End Sub
    ' === OPEN OTHER CHARGES BOX ===
    Private Sub btnOtherCharges_Click(sender As Object, e As EventArgs)
        ' Open Calculator with current value
        Using frm As New frmNumPad("*Only to print Not in Report", currentOtherCharges)

        If frm.ShowDialog() = DialogResult.OK Then
            currentOtherCharges = frm.EnteredValue

            ' Visual Cue: If value > 0, color button Red to remind user
            If currentOtherCharges > 0 Then
                btnOtherCharges.BackColor = Color.Red
            Else
                btnOtherCharges.BackColor = Color.DarkSlateBlue
            End If

            ' LOG ACTION
            LogActivity("POS_OTHER_CHARGES", "Manual charges added to bill: AED " & currentOtherCharges)

            ' Re-Calculate Totals (This uses the variable)
            CalculateTotals()
        End If
        End Using
        txtBarcode.Focus()
    End Sub
    ' Clock functionality added 12 feb
    Private Sub UpdateTime(sender As Object, e As EventArgs) Handles tmrClock.Tick
        ' The timer can tick before the layout routine has created the label, so a Nothing label
        ' is skipped rather than dereferenced.
        If lblClock IsNot Nothing Then ' prevent designer BREAK errors
            ' Uses a 12-hour clock with seconds and an AM/PM marker, for example "02:05:09 PM"
            ' after the date part.
            lblClock.Text = DateTime.Now.ToString("dd-MMM-yyyy hh:mm:ss tt")
        End If
    End Sub

    ' the remarks change 4 jan 2026
    Private Sub btnAddRemark_Click(sender As Object, e As EventArgs) Handles btnAddRemark.Click
        ' The prompt is prefilled with the current remark, so the user edits it rather than
        ' retyping it.
        Dim remark As String = GetInput("Enter a remark or instruction for this bill:", "Bill Remark", CurrentBillRemark)
        ' Only a changed value is stored and recoloured. Submitting the same text leaves both the
        ' remark and the button as they were.
        If remark <> CurrentBillRemark Then
            CurrentBillRemark = remark
            ' Visual feedback - If remark exists, change button color
            If CurrentBillRemark <> "" Then
                btnAddRemark.BackColor = Color.Orange
            Else
                btnAddRemark.BackColor = Color.DarkOrchid
            End If
        End If
        txtBarcode.Focus()
    End Sub

    ' 1. Background Timer
    Private Sub AutoSync_Tick(sender As Object, e As EventArgs)
        Try
            CacheProducts()
            ' Uses a 24-hour time without seconds, for example "✓ Synced 14:05", so the user can
            ' see when the product cache was last reloaded.
            btnRefreshCache.Text = "✓ Synced " & Now.ToString("HH:mm")

            ' FOCUS TRAP: Return focus to barcode
            txtBarcode.Focus()
        Catch : End Try
    End Sub

    ' 2. Manual Click (With Visuals)
    Private Sub btnRefreshCache_Click(sender As Object, e As EventArgs) Handles btnRefreshCache.Click
        Me.Cursor = Cursors.WaitCursor
        CacheProducts()
        Me.Cursor = Cursors.Default

        ' Visual feedback for user
        btnRefreshCache.Text = "✓ Synced " & Now.ToString("HH:mm")

        ' FOCUS TRAP: Return focus to barcode
        txtBarcode.Focus()
    End Sub

End Class
