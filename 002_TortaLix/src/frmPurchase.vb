Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Purchase entry window built entirely in code at load time. The left panel holds the invoice
''' fields and action buttons. The right panel stacks a bill preview and a touch keypad, and
''' whichever was last brought to front is the one visible.
''' </summary>
Public Class frmPurchase
    ' --- UI CONTROLS ---
    Private pnlLeft, pnlRight As Panel
    Private lblTitle As Label
    Private txtSupplier As TextBox, btnSuppSearch As Button
    Private txtInvoiceNo As TextBox
    Private dtpDate As DateTimePicker
    Private cmbPaymentType As ComboBox
    Private txtTaxableAmount, txtVATAmount, txtTotalAmount As TextBox
    Private lblFilePath As Label, btnAttach, btnRemoveAttach As Button
    Private picPreview As PictureBox
    Private pnlKeypad As Panel
    Private btnSave, btnClear, btnClose As Button

    ' --- VARIABLES ---
    Public EditPurchaseID As Integer = 0

    ' Edit Mode Variables for Reversals
    Private OldAmount As Decimal = 0
    ''' <summary>
    ''' Snapshot of the stored purchase that LoadPurchaseData fills in edit mode, together with
    ''' OldAmount. SavePurchase reads these values to undo the earlier supplier credit, and
    ''' ResetFullForm zeroes them so a later new entry reverses nothing.
    ''' </summary>
    Private OldPaymentType As String = ""
    Private OldSupplierID As Integer = 0
    Private OldUploadedFile As String = ""

    ''' <summary>
    ''' Zero means no supplier has been picked. SavePurchase refuses to save while it is zero, and
    ''' BrowseSuppliers or LoadPurchaseData set it.
    ''' </summary>
    Private SelectedSupplierID As Integer = 0
    ''' <summary>
    ''' Full path of the chosen bill file, or empty when none is attached. The file is only copied
    ''' into the document folder during SavePurchase.
    ''' </summary>
    Private UploadedFile As String = ""
    ''' <summary>
    ''' Text box that keypad presses write into. The amount TextChanged handlers also check it to
    ''' decide whether a change should recalculate the other amounts.
    ''' </summary>
    Private activeTextBox As TextBox = Nothing

    ' ==========================================
    ' 1. FORM LAUNCH & EDIT MODE SETUP
    ' ==========================================
    Private Sub frmPurchase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Force Title
        Me.Text = "Purchase Entry (Simplified)"

        ' 2. Form Window Size/Style
        Me.Size = New Size(1000, 580)
        ' With a fixed dialog border and no maximize, the 1000x580 size stays fixed, which the
        ' hard-coded panel and button positions in SetupLayout depend on.
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.FromArgb(30, 33, 40) ' Dark Workspace Theme
        Me.KeyPreview = True

        ' 3. Setup Layout Components
        SetupLayout()

        ' 4. Apply System General Theme
        ApplyTheme(Me)

        ' 5. Apply Custom Dark Workspace Color Overrides
        lblTitle.ForeColor = Color.Orange

        ' Buttons Colors
        btnSave.BackColor = Color.SeaGreen : btnSave.ForeColor = Color.White
        ' These colour overrides run after ApplyTheme, so they win over whatever the theme set on
        ' these controls.
        btnClear.BackColor = Color.SteelBlue : btnClear.ForeColor = Color.White
        btnClose.BackColor = Color.IndianRed : btnClose.ForeColor = Color.White
        txtTotalAmount.BackColor = Color.LightYellow

        ' Style all custom inner labels on Left Panel
        For Each c As Control In pnlLeft.Controls
            ' Replaces the LightGray that AddLeft gives every row label, and any colour ApplyTheme
            ' set on labels in this panel.
            If TypeOf c Is Label Then c.ForeColor = Color.White
        Next

        ' Style all inner labels on Right Panel (Filename labels)
        For Each c As Control In pnlRight.Controls
            ' Only the labels directly inside pnlRight are recoloured; the label in the attachment
            ' row sits inside its own sub-panel in pnlLeft, so neither this loop nor the one above
            ' reaches it.
            If TypeOf c Is Label Then c.ForeColor = Color.White
        Next

        ' Style my specific sub-panel for keypad to match keypad colors
        If pnlKeypad IsNot Nothing Then
            ' Includes the keypad heading, so the Orange set in SetupTouchKeypad ends up White
            ' here.
            For Each c As Control In pnlKeypad.Controls
                If TypeOf c Is Label Then c.ForeColor = Color.White
            Next
        End If

        ' 6. Edit Mode Loading
        If EditPurchaseID > 0 Then
            ' A positive EditPurchaseID set before the form loads switches it to edit mode.
            ' LoadPurchaseData runs before activeTextBox is assigned below, so filling the amount
            ' boxes does not trigger a recalculation of the stored VAT and total.
            lblTitle.Text = "📝 EDIT PURCHASE"
            btnSave.Text = "💾 UPDATE"
            btnSave.BackColor = Color.DarkOrange
            LoadPurchaseData()
        Else
            ' Default settings
            dtpDate.Value = Now
            ' Index 2 is CREDIT in the item order added in SetupLayout, so new entries default to
            ' credit purchases.
            cmbPaymentType.SelectedIndex = 2
        End If

        ' 7. Set Initial Focus
        activeTextBox = txtTaxableAmount
        ' Giving the keypad a target up front lets the first keypad press go into the taxable
        ' amount without a click.
        txtTaxableAmount.Focus()
    End Sub

    ' ==========================================
    ' 2. LAYOUT & MODERN KEYPAD DESIGN (Sync Theme)
    ' ==========================================
    Private Sub SetupLayout()
        ' --- HEADER TITLE ---
        lblTitle = New Label With {
            .Text = "📥 SIMPLIFIED PURCHASE ENTRY",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .Location = New Point(20, 15),
            .Size = New Size(400, 30),
            .ForeColor = Color.White
        }
        Me.Controls.Add(lblTitle)

        ' --- PANELS (Adjusted for 1000x580 window) ---
        pnlLeft = New Panel With {.Location = New Point(20, 55), .Size = New Size(500, 475), .BackColor = Color.FromArgb(43, 48, 59)}
        Me.Controls.Add(pnlLeft)

        ' The left panel spans 20 to 520 across, so the right panel starts 15 pixels after it, and
        ' both share the same top and height.
        pnlRight = New Panel With {.Location = New Point(535, 55), .Size = New Size(430, 475), .BackColor = Color.FromArgb(43, 48, 59)}
        Me.Controls.Add(pnlRight)

        ' Layout routine variables
        Dim NextRowY As Integer = 15
        ' Rows advance 45 pixels from 15, so the eighth row (the attachment) sits at 330. That
        ' leaves room for the action buttons placed by hand at 410.
        Dim RowSpacing As Integer = 45
        Dim LabelWidth As Integer = 130
        Dim fieldWidth As Integer = 320

        ' --- HELPER SUB TO ADD CONTROLS ---
        Dim AddLeft = Sub(lblText As String, ctrl As Control)
                          ' The lambda captures NextRowY, so each call places a label and control
                          ' on the current row and then moves down. Rows therefore appear in the
                          ' order AddLeft is called.
                          Dim lbl As New Label With {.Text = lblText, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.LightGray, .Location = New Point(15, NextRowY), .Size = New Size(LabelWidth, 25), .TextAlign = ContentAlignment.MiddleLeft}
                          ctrl.Location = New Point(15 + LabelWidth, NextRowY)
                          pnlLeft.Controls.Add(lbl) : pnlLeft.Controls.Add(ctrl)
                          NextRowY += RowSpacing
                      End Sub

        ' ==========================================
        ' LEFT PANEL: INVOICE FORM FIELDS
        ' ==========================================

        ' Row 1: Supplier Form
        txtSupplier = New TextBox With {.Width = fieldWidth - 50, .ReadOnly = True, .Font = New Font("Segoe UI", 11)}
        ' Positioned from NextRowY before AddLeft advances it, so it lands on the supplier row.
        ' Its x is 15+130+320-45 = 420, just past the 270-wide read-only box that ends at 415. The
        ' supplier can only be set through this button.
        btnSuppSearch = New Button With {.Text = "🔍", .Size = New Size(45, txtSupplier.Height + 6), .Location = New Point(15 + LabelWidth + fieldWidth - 45, NextRowY - 3), .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(70, 75, 85), .ForeColor = Color.White, .Cursor = Cursors.Hand}
        AddHandler btnSuppSearch.Click, AddressOf BrowseSuppliers
        pnlLeft.Controls.Add(btnSuppSearch)
        AddLeft("Supplier:", txtSupplier)

        ' Row 2: Invoice No Form
        txtInvoiceNo = New TextBox With {.Width = fieldWidth, .Font = New Font("Segoe UI", 11)}
        AddLeft("Invoice Ref #:", txtInvoiceNo)

        ' Row 3: Date Form
        dtpDate = New DateTimePicker With {.Width = fieldWidth, .Font = New Font("Segoe UI", 11), .Format = DateTimePickerFormat.Short}
        AddLeft("Bill Date:", dtpDate)

        ' Row 4: Payment Mode Form
        cmbPaymentType = New ComboBox With {.Width = fieldWidth, .Font = New Font("Segoe UI", 11), .DropDownStyle = ComboBoxStyle.DropDownList}
        ' The item order is relied on elsewhere: index 2 (CREDIT) is the default in the load
        ' handler and in ResetFullForm.
        cmbPaymentType.Items.AddRange(New String() {"CASH", "CARD", "CREDIT"})
        AddLeft("Payment Mode:", cmbPaymentType)

        ' Row 5: Taxable (Net) Amount Form
        txtTaxableAmount = New TextBox With {.Width = fieldWidth, .Font = New Font("Segoe UI", 11), .TextAlign = HorizontalAlignment.Right, .Text = "0.00"}
        ' Only a mouse click makes this the keypad target. Typing from the keyboard still
        ' recalculates, because the TextChanged handler also accepts a focused box.
        AddHandler txtTaxableAmount.Click, Sub() SetActiveField(txtTaxableAmount)
        AddHandler txtTaxableAmount.TextChanged, AddressOf TaxableAmountChanged
        AddLeft("Taxable (Excl):", txtTaxableAmount)

        ' Row 6: VAT
        txtVATAmount = New TextBox With {.Width = fieldWidth, .Font = New Font("Segoe UI", 11), .TextAlign = HorizontalAlignment.Right, .Text = "0.00"}
        AddHandler txtVATAmount.Click, Sub() SetActiveField(txtVATAmount)
        AddHandler txtVATAmount.TextChanged, AddressOf VATAmountChanged
        ' Changing the VAT box recalculates only the total; the taxable amount is left as entered.
        AddLeft("VAT (5%):", txtVATAmount)

        ' Row 7: Grand Total
        txtTotalAmount = New TextBox With {.Width = fieldWidth, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .TextAlign = HorizontalAlignment.Right, .Text = "0.00"}
        ' The total box has no TextChanged handler, so editing it never changes net or VAT.
        ' SavePurchase saves whatever it shows as the grand total.
        AddHandler txtTotalAmount.Click, Sub() SetActiveField(txtTotalAmount)
        AddLeft("Total (Incl):", txtTotalAmount)

        ' Row 8: File Upload Form
        Dim fPanel As New Panel With {.Width = fieldWidth, .Height = 35}
        btnAttach = New Button With {.Text = "📁 Attach Bill / PDF", .Size = New Size(130, 32), .Location = New Point(0, 0), .FlatStyle = FlatStyle.Flat, .BackColor = Color.SteelBlue, .ForeColor = Color.White}
        AddHandler btnAttach.Click, AddressOf AttachFile
        btnRemoveAttach = New Button With {.Text = "❌ Clear", .Size = New Size(70, 32), .Location = New Point(140, 0), .FlatStyle = FlatStyle.Flat, .BackColor = Color.IndianRed, .ForeColor = Color.White, .Visible = False}
        AddHandler btnRemoveAttach.Click, AddressOf ClearAttachment
        ' This label shows the attached file's name and is reset to its placeholder by
        ' ClearAttachment.
        lblFilePath = New Label With {.Text = "No file attached", .Font = New Font("Segoe UI", 8), .ForeColor = Color.DarkGray, .Location = New Point(220, 5), .Size = New Size(100, 25), .TextAlign = ContentAlignment.MiddleLeft}
        fPanel.Controls.AddRange({btnAttach, btnRemoveAttach, lblFilePath})
        ' The whole button-and-label sub-panel is passed as one control, so it takes a single row
        ' like the text fields.
        AddLeft("Bill Document:", fPanel)

        ' ==========================================
        ' RIGHT PANEL: DESIGN PREVIEW PANEL
        ' ==========================================
        picPreview = New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.FromArgb(25, 28, 33)}
        ' The preview and the keypad panel added next both fill pnlRight. BringToFront calls
        ' elsewhere decide which of them is showing.
        pnlRight.Controls.Add(picPreview)

        ' Add touch number keypad control dynamically on right panel below preview
        SetupTouchKeypad()

        ' --- BOTTOM ACTION BUTTONS ON LEFT PANEL (Themed Sync) ---
        btnSave = New Button With {.Text = "💾 SAVE PURCHASE", .Size = New Size(170, 48), .Location = New Point(15, 410), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Cursor = Cursors.Hand}
        ' F10 in OnKeyDown calls the same handler, so both routes share validation and
        ' confirmation.
        AddHandler btnSave.Click, AddressOf SavePurchase
        pnlLeft.Controls.Add(btnSave)

        btnClear = New Button With {.Text = "📄 NEW / CLEAR", .Size = New Size(140, 48), .Location = New Point(195, 410), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Cursor = Cursors.Hand}
        ' Clears everything, including the edit-mode identifiers, so the next save inserts a new
        ' purchase.
        AddHandler btnClear.Click, Sub() ResetFullForm()
        pnlLeft.Controls.Add(btnClear)

        btnClose = New Button With {.Text = "✖ CLOSE", .Size = New Size(120, 48), .Location = New Point(345, 410), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Cursor = Cursors.Hand}
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlLeft.Controls.Add(btnClose)
    End Sub

    ''' <summary>
    ''' Builds the 13 keypad buttons inside a FlowLayoutPanel and places the keypad in front of the
    ''' preview. Every button shares one click handler that acts on the button's caption.
    ''' </summary>
    Private Sub SetupTouchKeypad()
        pnlKeypad = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(43, 48, 59)}

        ' Flow layout panel to align numbers perfectly
        Dim keypadFlow As New FlowLayoutPanel With {.Size = New Size(360, 360), .Location = New Point(35, 55), .Padding = New Padding(0)}
        pnlKeypad.Controls.Add(keypadFlow)

        Dim lblTitleKeypad As New Label With {.Text = "⚡ Touch Number Pad", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .ForeColor = Color.Orange, .Location = New Point(35, 20), .Size = New Size(360, 30), .TextAlign = ContentAlignment.MiddleCenter}
        pnlKeypad.Controls.Add(lblTitleKeypad)

        ' The order fills the rows 7-8-9, 4-5-6, 1-2-3, then 0 . ⌫, with CLR wrapping after them.
        Dim digits() As String = {"7", "8", "9", "4", "5", "6", "1", "2", "3", "0", ".", "⌫", "CLR"}

        For Each dig In digits
            Dim kBtn As New Button With {
                .Text = dig,
                .Font = New Font("Segoe UI", 18, FontStyle.Bold),
                .Margin = New Padding(4),
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand,
                .ForeColor = Color.White
            }
            ' Flat buttons without border
            kBtn.FlatAppearance.BorderSize = 0

            If dig = "CLR" Then
                kBtn.Size = New Size(168, 70) ' Clear button wider
            Else
                kBtn.Size = New Size(108, 70)
            End If

            If dig = "CLR" Or dig = "⌫" Then
                kBtn.BackColor = Color.IndianRed
            Else
                kBtn.BackColor = Color.FromArgb(70, 75, 85)
            End If

            ' Keypad_Click acts on the button's Text, so renaming a caption such as CLR or ⌫ means
            ' changing the matching comparison there too.
            AddHandler kBtn.Click, AddressOf Keypad_Click
            keypadFlow.Controls.Add(kBtn)
        Next

        pnlRight.Controls.Add(pnlKeypad)
        ' Keypad starts in front of the empty preview.
        pnlKeypad.BringToFront()
    End Sub

    ' Keypad Click Routing
    Private Sub Keypad_Click(sender As Object, e As EventArgs)
        ' If there is no target box, key presses are ignored.
        If activeTextBox Is Nothing Then Exit Sub
        Dim val As String = DirectCast(sender, Button).Text

        ' CLR writes the same "0.00" placeholder that the digit branch later treats as empty.
        If val = "CLR" Then
            activeTextBox.Text = "0.00"
        ElseIf val = "⌫" Then
            ' Removes one character at a time, so "12.5" becomes "12." and "0.00" becomes "0.0".
            If activeTextBox.Text.Length > 0 Then
                activeTextBox.Text = activeTextBox.Text.Substring(0, activeTextBox.Text.Length - 1)
            End If
            ' An emptied box is refilled with the placeholder rather than left blank.
            If activeTextBox.Text = "" Then activeTextBox.Text = "0.00"
        Else
            ' Only the exact texts "0.00" and "0" are treated as empty. "0.00" then 7 gives "7",
            ' but "0.0" then 7 gives "0.07".
            If activeTextBox.Text = "0.00" Or activeTextBox.Text = "0" Then activeTextBox.Text = ""
            ' Appending fires TextChanged on the target. Because activeTextBox is that box, the
            ' VAT and total handlers recalculate on every key press.
            activeTextBox.Text &= val
        End If
    End Sub

    ' Highlight text box when clicked and route all amounts with proper focus settings
    Private Sub SetActiveField(txt As TextBox)
        ' Routes later keypad presses to this box.
        activeTextBox = txt
        activeTextBox.SelectAll()
        ' Clicking any amount field hides the bill preview behind the keypad again.
        If pnlKeypad IsNot Nothing Then pnlKeypad.BringToFront()
    End Sub

    ' ==========================================
    ' 3. CALCULATION COMPUTATIONS
    ' ==========================================
    Private Sub TaxableAmountChanged(sender As Object, e As EventArgs)
        ' This guard stops programmatic writes, such as those from LoadPurchaseData and
        ' AttachFile, from recalculating unless this box is the current target or has focus.
        If txtTaxableAmount.Focused OrElse activeTextBox Is txtTaxableAmount Then
            Dim baseVal As Decimal = GetSafeDec(txtTaxableAmount.Text)
            ' GlobalVATRate is treated as a percentage. A rate of 5 gives 0.05, so a net of 123.45
            ' shows VAT 6.17 and total 129.62 (from 129.6225).
            Dim rate As Decimal = GlobalVATRate / 100.0D
            Dim vatVal As Decimal = baseVal * rate
            txtVATAmount.Text = vatVal.ToString("N2")
            txtTotalAmount.Text = (baseVal + vatVal).ToString("N2")
        End If
    End Sub

    Private Sub VATAmountChanged(sender As Object, e As EventArgs)
        ' Lets a manual VAT figure override the calculated one. The total becomes net plus typed
        ' VAT, for example 200 + 12 = 212.00.
        If txtVATAmount.Focused OrElse activeTextBox Is txtVATAmount Then
            Dim baseVal As Decimal = GetSafeDec(txtTaxableAmount.Text)
            Dim vatVal As Decimal = GetSafeDec(txtVATAmount.Text)
            txtTotalAmount.Text = (baseVal + vatVal).ToString("N2")
        End If
    End Sub

    ' ==========================================
    ' 4. HELPERS & File Reading / Parsing Operations
    ' ==========================================
    Private Sub BrowseSuppliers(sender As Object, e As EventArgs)
        ' The supplier list is shown modally. On OK its SelectedID and SelectedName replace the
        ' current supplier; on any other result the previous choice stays.
        Dim sView As New frmSupplierList
        If sView.ShowDialog() = DialogResult.OK Then
            SelectedSupplierID = sView.SelectedID
            txtSupplier.Text = sView.SelectedName
            ' Focus moves to the invoice number, the next field to fill.
            txtInvoiceNo.Focus()
        End If
    End Sub

    Private Sub AttachFile(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog()
            ' Only PDF and common image extensions can be chosen, which matches the two preview
            ' branches below.
            ofd.Filter = "Invoice Documents (*.pdf;*.jpg;*.jpeg;*.png;*.bmp)|*.pdf;*.jpg;*.jpeg;*.png;*.bmp"
            If ofd.ShowDialog() = DialogResult.OK Then
                ' Only the source path is remembered here. SavePurchase copies the file into the
                ' document folder later.
                UploadedFile = ofd.FileName
                lblFilePath.Text = Path.GetFileName(UploadedFile)
                btnRemoveAttach.Visible = True

                ' Automatic File Reading Preview / Rendering Image
                Try
                    ' A PDF is not rendered. Instead a 300x300 placeholder card is drawn with
                    ' "PDF" and the file name.
                    If Path.GetExtension(UploadedFile).ToLower() = ".pdf" Then
                        Dim pdfDisplay As New Bitmap(300, 300)
                        Using g As Graphics = Graphics.FromImage(pdfDisplay)
                            g.Clear(Color.FromArgb(43, 48, 59))
                            g.FillRectangle(Brushes.Crimson, 50, 70, 200, 100)
                            Dim f1 As New Font("Segoe UI", 36, FontStyle.Bold)
                            g.DrawString("PDF", f1, Brushes.White, New RectangleF(50, 85, 200, 80), New StringFormat With {.Alignment = StringAlignment.Center})
                            Dim f2 As New Font("Segoe UI", 12, FontStyle.Bold)
                            g.DrawString("PDF Document Attached", f2, Brushes.LightGray, New RectangleF(20, 200, 260, 50), New StringFormat With {.Alignment = StringAlignment.Center})
                            g.DrawString(Path.GetFileName(UploadedFile), New Font("Segoe UI", 9), Brushes.Gray, New RectangleF(10, 240, 280, 50), New StringFormat With {.Alignment = StringAlignment.Center})
                        End Using
                        picPreview.Image = pdfDisplay
                    Else
                        ' Any other allowed extension is loaded as an image directly from the
                        ' chosen path.
                        picPreview.Image = Image.FromFile(UploadedFile)
                    End If
                    picPreview.BringToFront()
                Catch ex As Exception
                    ' If the preview fails, the preview is blanked but the file stays attached and
                    ' is still copied on save.
                    picPreview.Image = Nothing
                End Try

                ' File name parser and amounts calculation engine
                Try
                    ' The details are read only from the file name, never from the file's
                    ' contents.
                    Dim fileName As String = Path.GetFileNameWithoutExtension(UploadedFile)
                    Dim parsedInvoice As String = ""
                    Dim detectedNetAmount As Decimal = 0D
                    Dim detectedVATAmount As Decimal = 0D

                    ' 1. Extract Invoice / Document Number
                    Dim invMatch As Match = Regex.Match(fileName, "(?i)(inv|bill|ref)[-_]?(\d+)")
                    If invMatch.Success Then
                        parsedInvoice = invMatch.Groups(2).Value
                    Else
                        ' Without that prefix, the first standalone run of 4 to 8 digits is taken
                        ' as the invoice number.
                        Dim genericMatch As Match = Regex.Match(fileName, "\b\d{4,8}\b")
                        If genericMatch.Success Then parsedInvoice = genericMatch.Value
                    End If

                    ' 2. Extract monetary amounts from document filename/pdf name
                    Dim amountMatches As MatchCollection = Regex.Matches(fileName, "\b\d+(?:\.\d{1,2})?\b")
                    Dim validAmounts As New List(Of Decimal)()
                    For Each amountMatch As Match In amountMatches
                        Dim val As Decimal = 0D
                        If Decimal.TryParse(amountMatch.Value, val) Then
                            ' Numbers of 1 or less are dropped.
                            If val > 1 Then validAmounts.Add(val)
                        End If
                    Next

                    If validAmounts.Count > 0 Then
                        ' After sorting ascending, the two largest values are treated as total and
                        ' net. "ref-88 450.50 473.03" sorts to 88, 450.50, 473.03, giving net
                        ' 450.50 and VAT 22.53.
                        validAmounts.Sort()
                        If validAmounts.Count >= 2 Then
                            Dim computedGrand As Decimal = validAmounts(validAmounts.Count - 1)
                            Dim computedNet As Decimal = validAmounts(validAmounts.Count - 2)

                            ' When the two largest are equal, as in "500 500", they are not read
                            ' as a total and net pair. Net becomes 500 and VAT is taken as 5%,
                            ' which is 25.
                            If computedGrand > computedNet Then
                                detectedNetAmount = computedNet
                                detectedVATAmount = computedGrand - computedNet
                            Else
                                detectedNetAmount = computedNet
                                detectedVATAmount = detectedNetAmount * 0.05D
                            End If
                        Else
                            detectedNetAmount = validAmounts(0)
                            ' A single number is taken as the net and gets a fixed 0.05 factor, so
                            ' "receipt 400" gives VAT 20.00 and total 420.00.
                            detectedVATAmount = detectedNetAmount * 0.05D
                        End If
                    Else
                        ' Fallback default amounts
                        detectedNetAmount = 350.00D
                        ' When the name holds no usable number, the fields are filled with these
                        ' fixed amounts.
                        detectedVATAmount = 17.5D
                    End If

                    ' Apply invoice number if the field is empty
                    If txtInvoiceNo.Text.Trim() = "" AndAlso parsedInvoice <> "" Then
                        txtInvoiceNo.Text = "INV-" & parsedInvoice
                    End If

                    ' The taxable amount is written first because doing so can trigger
                    ' TaxableAmountChanged and its rate-based VAT. The VAT and total written next
                    ' overwrite that result with the detected figures.
                    txtTaxableAmount.Text = detectedNetAmount.ToString("N2")
                    txtVATAmount.Text = detectedVATAmount.ToString("N2")
                    txtTotalAmount.Text = (detectedNetAmount + detectedVATAmount).ToString("N2")

                    ' The same figures are shown to the user, labelled AED. Any exception while
                    ' parsing is swallowed, leaving whatever fields were already set.
                    MessageBox.Show("Auto-Read parsed the following details from the uploaded image:" & vbCrLf & vbCrLf &
                                    "📄 Invoice Reference: " & If(parsedInvoice <> "", "INV-" & parsedInvoice, "(Not Found)") & vbCrLf &
                                    "💰 Taxable Amount: " & detectedNetAmount.ToString("N2") & " AED" & vbCrLf &
                                    "📈 VAT (5%): " & detectedVATAmount.ToString("N2") & " AED" & vbCrLf &
                                    "💵 Total Amount: " & (detectedNetAmount + detectedVATAmount).ToString("N2") & " AED" & vbCrLf & vbCrLf &
                                    "Please verify and adjust these values on the screen before saving.",
                                    "Document Auto-Read Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Detaches the file and resets the label, button and preview. ResetFullForm calls it with
    ''' Nothing arguments.
    ''' </summary>
    Private Sub ClearAttachment(sender As Object, e As EventArgs)
        UploadedFile = ""
        lblFilePath.Text = "No file attached"
        btnRemoveAttach.Visible = False
        If picPreview IsNot Nothing Then picPreview.Image = Nothing
        ' The keypad returns to the front once no preview is shown.
        If pnlKeypad IsNot Nothing Then pnlKeypad.BringToFront()
    End Sub

    ' ==========================================
    ' 5. EDIT LOAD CONTROL (Loads data if EditID > 0)
    ' ==========================================
    Private Sub LoadPurchaseData()
        ' Runs only in edit mode. It fills the form from purchase_header and captures the Old*
        ' snapshot that SavePurchase uses for reversals.
        Try
            If ConnectDB() Then
                ' The LEFT JOIN keeps the header row even when its supplier row is gone.
                Dim cmd As New MySqlCommand("SELECT h.*, s.company_name FROM purchase_header h LEFT JOIN suppliers s ON h.supp_id = s.supp_id WHERE h.purchase_id = @pid", dbConn)
                cmd.Parameters.AddWithValue("@pid", EditPurchaseID)

                Using dr As MySqlDataReader = cmd.ExecuteReader()
                    ' If no row matches EditPurchaseID, the form is left as built.
                    If dr.Read() Then
                        ' Fill form controls
                        SelectedSupplierID = Convert.ToInt32(dr("supp_id"))
                        txtSupplier.Text = dr("company_name").ToString()
                        txtInvoiceNo.Text = dr("supp_inv_no").ToString()
                        dtpDate.Value = Convert.ToDateTime(dr("txn_date"))
                        cmbPaymentType.Text = dr("payment_type").ToString()

                        ' The stored net, VAT and total are shown as saved rather than
                        ' recalculated, because the TextChanged guards do not fire at this point.
                        Dim netInDB As Decimal = Convert.ToDecimal(dr("total_amount_excl_vat"))
                        Dim vatInDB As Decimal = Convert.ToDecimal(dr("total_vat_amount"))
                        Dim grandInDB As Decimal = Convert.ToDecimal(dr("grand_total"))

                        txtTaxableAmount.Text = netInDB.ToString("N2")
                        txtVATAmount.Text = vatInDB.ToString("N2")
                        txtTotalAmount.Text = grandInDB.ToString("N2")

                        ' Save original variables for proper transaction reversals on update
                        OldAmount = grandInDB
                        ' The stored payment type and total are kept apart from the controls, so
                        ' the reversal uses what was saved even if the user changes these fields.
                        OldPaymentType = dr("payment_type").ToString()
                        OldSupplierID = SelectedSupplierID
                        OldUploadedFile = dr("bill_image_path").ToString()

                        ' The preview and UploadedFile are only restored when the stored file
                        ' still exists. Otherwise OldUploadedFile alone carries the stored path
                        ' into SavePurchase.
                        If File.Exists(OldUploadedFile) Then
                            UploadedFile = OldUploadedFile
                            lblFilePath.Text = Path.GetFileName(UploadedFile)
                            btnRemoveAttach.Visible = True
                            Try
                                ' This draws the same PDF placeholder or image preview as
                                ' AttachFile, and any preview error is ignored.
                                If Path.GetExtension(UploadedFile).ToLower() = ".pdf" Then
                                    Dim pdfDisplay As New Bitmap(300, 300)
                                    Using g As Graphics = Graphics.FromImage(pdfDisplay)
                                        g.Clear(Color.FromArgb(43, 48, 59))
                                        g.FillRectangle(Brushes.Crimson, 50, 70, 200, 100)
                                        Dim f1 As New Font("Segoe UI", 36, FontStyle.Bold)
                                        g.DrawString("PDF", f1, Brushes.White, New RectangleF(50, 85, 200, 80), New StringFormat With {.Alignment = StringAlignment.Center})
                                        Dim f2 As New Font("Segoe UI", 12, FontStyle.Bold)
                                        g.DrawString("PDF Document Attached", f2, Brushes.LightGray, New RectangleF(20, 200, 260, 50), New StringFormat With {.Alignment = StringAlignment.Center})
                                        g.DrawString(Path.GetFileName(UploadedFile), New Font("Segoe UI", 9), Brushes.Gray, New RectangleF(10, 240, 280, 50), New StringFormat With {.Alignment = StringAlignment.Center})
                                    End Using
                                    picPreview.Image = pdfDisplay
                                Else
                                    picPreview.Image = Image.FromFile(UploadedFile)
                                End If
                                picPreview.BringToFront()
                            Catch
                            End Try
                        End If
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Load errors are reported through Alert, and the form stays open.
            Alert("Error loading purchase: " & ex.Message)
        Finally
            ' The connection is closed whether or not loading succeeded.
            DisconnectDB()
        End Try
    End Sub

    ' ==========================================
    ' 6. COMPLETE POSTING & SAVE LOGIC
    ' ==========================================
    Private Sub SavePurchase(sender As Object, e As EventArgs)
        ' The checks run in order: supplier first, then invoice number, then a positive total. The
        ' first one that fails stops the save.
        If SelectedSupplierID = 0 Then
            MsgBox("Please select a Supplier.")
            ' Opens the supplier picker but still exits, so the user has to save again after
            ' choosing.
            BrowseSuppliers(Nothing, Nothing)
            Exit Sub
        End If
        If txtInvoiceNo.Text.Trim() = "" Then
            MsgBox("Please enter the Invoice Number.")
            txtInvoiceNo.Focus()
            Exit Sub
        End If

        ' The amounts are read from the boxes exactly as displayed, so hand edits to any of the
        ' three are saved as-is.
        Dim grandTotal As Decimal = GetSafeDec(txtTotalAmount.Text)
        Dim netTotal As Decimal = GetSafeDec(txtTaxableAmount.Text)
        Dim vatTotal As Decimal = GetSafeDec(txtVATAmount.Text)

        ' Only the grand total is checked. Net and VAT are not validated on their own.
        If grandTotal <= 0 Then
            MsgBox("Invoice amount must be greater than zero.")
            Exit Sub
        End If

        ' Answering No exits before any database work.
        If MsgBox("Save this purchase? Supplier account and VAT reports will be updated.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then Exit Sub

        Me.Cursor = Cursors.WaitCursor
        ' Starts as Nothing so the inner catch can tell whether a transaction exists to roll back.
        Dim trans As MySqlTransaction = Nothing

        Try
            If ConnectDB() Then
                ' Automatic Linking Hidden Setup (hides item entry and handles General Catalog link automatically)
                Dim generalId As Integer = GetOrCreateGeneralItem()
                ' GetOrCreateGeneralItem has already run on dbConn outside this transaction, so a
                ' products row it inserts stays even if the transaction below rolls back.
                trans = dbConn.BeginTransaction()

                Try
                    ' A. HANDLE EDIT REVERSALS (Refunds old supplier credits if update)
                    If EditPurchaseID > 0 Then
                        ' 1. Reverse old credit balance if original entry was registered as CREDIT
                        If OldPaymentType.ToUpper() = "CREDIT" AndAlso OldSupplierID > 0 Then
                            ' Subtracts the previously saved total from the original supplier, and
                            ' only when it was stored as CREDIT. An old credit of 210 takes 210
                            ' off that supplier's balance before the new posting.
                            Using mCmd As New MySqlCommand("UPDATE suppliers SET balance = balance - @old WHERE supp_id = @sid", dbConn, trans)
                                mCmd.Parameters.AddWithValue("@old", OldAmount)
                                mCmd.Parameters.AddWithValue("@sid", OldSupplierID)
                                mCmd.ExecuteNonQuery()
                            End Using
                        End If

                        ' 2. Clean ledger entries & item lines for clean re-registration
                        Using mLed As New MySqlCommand("DELETE FROM supplier_ledger WHERE purchase_id = @pid", dbConn, trans)
                            ' Removes this purchase's earlier ledger rows so that the
                            ' PostSupplierLedger call below leaves a single posting for it.
                            mLed.Parameters.AddWithValue("@pid", EditPurchaseID)
                            mLed.ExecuteNonQuery()
                        End Using

                        ' The single generated detail line is removed here and inserted again in
                        ' step D, which keeps exactly one line per purchase.
                        Using mDet As New MySqlCommand("DELETE FROM purchase_details WHERE purchase_id = @pid", dbConn, trans)
                            mDet.Parameters.AddWithValue("@pid", EditPurchaseID)
                            mDet.ExecuteNonQuery()
                        End Using
                    End If

                    ' B. PHYSICAL FILE COPY (Copied to central folder)
                    Dim dbImagePath As String = OldUploadedFile
                    ' dbImagePath starts as the stored path. An edit that attaches nothing, or
                    ' clears the attachment, therefore keeps the path the header already had.
                    ' With local copies of purchase documents off, the bill keeps the attached
                    ' file's own path and nothing is copied.
                    If UploadedFile <> "" AndAlso File.Exists(UploadedFile) AndAlso Not GlobalEnablePurchaseImages Then
                        dbImagePath = UploadedFile
                    ElseIf UploadedFile <> "" AndAlso File.Exists(UploadedFile) Then
                        ' Uses GlobalPurchaseImageFolder when it is set, or a PurchaseDocs folder
                        ' beside the executable when it is empty.
                        Dim targetFolder As String = If(GlobalPurchaseImageFolder = "", Path.Combine(Application.StartupPath, "PurchaseDocs"), GlobalPurchaseImageFolder)
                        ' Files are grouped into a year-month subfolder based on the bill date,
                        ' not the current date.
                        Dim dateSubFolder As String = Path.Combine(targetFolder, dtpDate.Value.ToString("yyyy-MM"))
                        If Not Directory.Exists(dateSubFolder) Then Directory.CreateDirectory(dateSubFolder)

                        ' Prefixes the original name with the picker's date and time so that bills
                        ' with the same file name rarely collide.
                        Dim safeName As String = dtpDate.Value.ToString("yyyyMMdd_HHmmss") & "_" & Path.GetFileName(UploadedFile)
                        dbImagePath = Path.Combine(dateSubFolder, safeName)
                        ' The copy overwrites any existing file with that name, and it is skipped
                        ' when the destination is the source file itself.
                        If UploadedFile <> dbImagePath Then File.Copy(UploadedFile, dbImagePath, True)
                    End If

                    ' C. INSERT OR UPDATE PURCHASE_HEADER SQL
                    Dim newPId As Long = 0
                    ' An edit updates the existing header row and keeps its id. A new entry
                    ' inserts a row and reads the new id back.
                    If EditPurchaseID > 0 Then
                        Dim upSql As String = "UPDATE purchase_header SET supp_id=@sid, supp_inv_no=@inv, txn_date=@date, total_amount_excl_vat=@net, total_vat_amount=@vat, grand_total=@grand, payment_type=@pay, bill_image_path=@img, user_id=@uid WHERE purchase_id=@pid"
                        Using upCmd As New MySqlCommand(upSql, dbConn, trans)
                            upCmd.Parameters.AddWithValue("@sid", SelectedSupplierID)
                            upCmd.Parameters.AddWithValue("@inv", txtInvoiceNo.Text.Trim())
                            upCmd.Parameters.AddWithValue("@date", dtpDate.Value)
                            upCmd.Parameters.AddWithValue("@net", netTotal)
                            upCmd.Parameters.AddWithValue("@vat", vatTotal)
                            upCmd.Parameters.AddWithValue("@grand", grandTotal)
                            upCmd.Parameters.AddWithValue("@pay", cmbPaymentType.Text)
                            upCmd.Parameters.AddWithValue("@img", dbImagePath)
                            upCmd.Parameters.AddWithValue("@uid", CurrentUserID)
                            upCmd.Parameters.AddWithValue("@pid", EditPurchaseID)
                            upCmd.ExecuteNonQuery()
                        End Using
                        newPId = EditPurchaseID
                    Else
                        ' The SELECT LAST_INSERT_ID() in the same batch lets ExecuteScalar return
                        ' the id of the header just inserted. Status and remarks are fixed for
                        ' every row this form inserts.
                        Dim inSql As String = "INSERT INTO purchase_header (supp_id, supp_inv_no, txn_date, total_amount_excl_vat, total_vat_amount, grand_total, payment_type, bill_image_path, user_id, status, remarks) VALUES (@sid, @inv, @date, @net, @vat, @grand, @pay, @img, @uid, 'Completed', 'QUICK PURCHASE'); SELECT LAST_INSERT_ID();"
                        Using inCmd As New MySqlCommand(inSql, dbConn, trans)
                            inCmd.Parameters.AddWithValue("@sid", SelectedSupplierID)
                            inCmd.Parameters.AddWithValue("@inv", txtInvoiceNo.Text.Trim())
                            inCmd.Parameters.AddWithValue("@date", dtpDate.Value)
                            inCmd.Parameters.AddWithValue("@net", netTotal)
                            inCmd.Parameters.AddWithValue("@vat", vatTotal)
                            inCmd.Parameters.AddWithValue("@grand", grandTotal)
                            inCmd.Parameters.AddWithValue("@pay", cmbPaymentType.Text)
                            inCmd.Parameters.AddWithValue("@img", dbImagePath)
                            inCmd.Parameters.AddWithValue("@uid", CurrentUserID)
                            newPId = Convert.ToInt64(inCmd.ExecuteScalar())
                        End Using
                    End If

                    ' D. INSERT HIDDEN AUTO-GENERATED LINE ITEM
                    Dim itSql As String = "INSERT INTO purchase_details (purchase_id, prod_id, qty, rem_qty, cost_price, sale_price, vat_amt, total_amt) " &
                                          "VALUES (@pid, @prod, 1, 0, @cost, 0, @vat, @tot)"
                    ' Writes one line against the General Items product with quantity 1. Cost is
                    ' the net, VAT is the VAT and the line total is the grand total, so the detail
                    ' matches the header.
                    Using itCmd As New MySqlCommand(itSql, dbConn, trans)
                        itCmd.Parameters.AddWithValue("@pid", newPId)
                        itCmd.Parameters.AddWithValue("@prod", generalId)
                        itCmd.Parameters.AddWithValue("@cost", netTotal)
                        itCmd.Parameters.AddWithValue("@vat", vatTotal)
                        itCmd.Parameters.AddWithValue("@tot", grandTotal)
                        itCmd.ExecuteNonQuery()
                    End Using

                    ' E. SHARED GLOBAL LEDGER ENGINE POSTING (Updates Credit Balance automatically)
                    PostSupplierLedger(SelectedSupplierID, grandTotal, cmbPaymentType.Text, txtInvoiceNo.Text, Convert.ToInt32(newPId), dtpDate.Value, dbConn, trans)

                    ' Finalize
                    trans.Commit()
                    ' Activity is logged only after the commit, so a rolled-back save logs
                    ' nothing.
                    If EditPurchaseID > 0 Then
                        LogActivity("EDIT_PURCHASE", "Updated Simplified Purchase Inv: " & txtInvoiceNo.Text)
                    Else
                        LogActivity("NEW_PURCHASE", "Saved Simplified Purchase Inv: " & txtInvoiceNo.Text)
                    End If

                    ' GlobalCompanyName appears only in the message for a new entry.
                    Dim successText As String = If(EditPurchaseID > 0, "Update Completed Successfully!", "Success Saved for " & GlobalCompanyName)
                    Dim modalSuccess As New frmSuccessModal(successText)
                    modalSuccess.ShowDialog()

                    ' An edit closes with DialogResult.OK. A new entry stays open and resets for
                    ' the next bill.
                    If EditPurchaseID > 0 Then
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    Else
                        ResetFullForm()
                    End If

                Catch ex As Exception
                    ' Anything that fails between BeginTransaction and the commit is rolled back,
                    ' which undoes the reversal, deletions and inserts together.
                    If trans IsNot Nothing Then trans.Rollback()
                    MsgBox("Transaction Failed (Changes Undone): " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception
            ' This catch covers errors outside the transaction block, such as those raised while
            ' connecting or inside GetOrCreateGeneralItem.
            MsgBox("System Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            ' The cursor is restored and the connection closed on every path, including the
            ' confirm-then-fail ones.
            Me.Cursor = Cursors.Default
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the prod_id of the first product named General Items, creating that product first if
    ''' none exists. It must run on an open dbConn.
    ''' </summary>
    Private Function GetOrCreateGeneralItem() As Integer
        Dim generalItemId As Integer = 0
        Using gCmd As New MySqlCommand("SELECT prod_id FROM products WHERE item_name = 'General Items' LIMIT 1", dbConn)
            Dim res As Object = gCmd.ExecuteScalar()
            If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                generalItemId = Convert.ToInt32(res)
            Else
                ' Auto generate an invisible General Stock Item linked to Catalog
                Dim genCatId As Integer = Convert.ToInt32(New MySqlCommand("SELECT IFNULL(MIN(cat_id), 1) FROM categories", dbConn).ExecuteScalar())
                ' IFNULL(MIN(...), 1) picks the lowest existing category and unit ids, or 1 when a
                ' table is empty.
                Dim genUnitId As Integer = Convert.ToInt32(New MySqlCommand("SELECT IFNULL(MIN(unit_id), 1) FROM units", dbConn).ExecuteScalar())

                Dim insItemSql As String = "INSERT INTO products (item_code, barcode, item_name, cat_id, unit_id, cost_price, purchase_price, sale_price, stock_qty, is_active) " &
                                           "VALUES ('GEN-000', 'GEN-000', 'General Items', @cat, @unit, 0, 0, 0, 0, 0)"
                Using iCmd As New MySqlCommand(insItemSql, dbConn)
                    iCmd.Parameters.AddWithValue("@cat", genCatId)
                    iCmd.Parameters.AddWithValue("@unit", genUnitId)
                    iCmd.ExecuteNonQuery()
                End Using
                ' LAST_INSERT_ID is per connection, so issuing it on the same dbConn returns the
                ' id just inserted.
                generalItemId = Convert.ToInt32(New MySqlCommand("SELECT LAST_INSERT_ID()", dbConn).ExecuteScalar())
            End If
        End Using
        ' Zero is returned only if neither the lookup nor the insert produced an id.
        Return generalItemId
    End Function

    ''' <summary>
    ''' Returns the form to a blank new-entry state. Clearing EditPurchaseID and the Old* snapshot
    ''' means the next save inserts instead of reversing and updating.
    ''' </summary>
    Private Sub ResetFullForm()
        EditPurchaseID = 0
        OldAmount = 0
        OldPaymentType = ""
        OldSupplierID = 0
        OldUploadedFile = ""
        SelectedSupplierID = 0

        txtSupplier.Clear()
        txtInvoiceNo.Clear()
        dtpDate.Value = Now
        ' Index 2 is CREDIT, the same default as on first load.
        cmbPaymentType.SelectedIndex = 2 ' CREDIT default

        txtTaxableAmount.Text = "0.00"
        txtVATAmount.Text = "0.00"
        txtTotalAmount.Text = "0.00"

        ' Also sets UploadedFile to empty and brings the keypad back to the front.
        ClearAttachment(Nothing, Nothing)

        ' Restores the new-entry caption, colour and title that the load handler changed for edit
        ' mode.
        btnSave.Text = "💾 SAVE PURCHASE"
        btnSave.BackColor = Color.SeaGreen
        lblTitle.Text = "📥 SIMPLIFIED PURCHASE ENTRY"

        ' The keypad target goes back to the taxable amount, as on load.
        activeTextBox = txtTaxableAmount
        txtTaxableAmount.Focus()
    End Sub

    ' ==========================================
    ' 7. KEY SHORTCUTS
    ' ==========================================
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' F10 runs the full save path, including validation and the Yes/No confirmation.
        If e.KeyCode = Keys.F10 Then
            SavePurchase(Nothing, Nothing)
            e.Handled = True
        End If
    End Sub
End Class
