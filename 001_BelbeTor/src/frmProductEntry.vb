Imports MySql.Data.MySqlClient
Imports System.Data

Public Class frmProductEntry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the alternative packs in four columns, colBar, colName, colMult and colPrice, whose
    ''' order matters to the positional Rows.Add in LoadProductToEdit. Because AllowUserToAddRows is
    ''' on, Rows.Count always includes one blank placeholder row at the end.
    ''' </summary>
    Private gridPackages As DataGridView
    ''' <summary>
    ''' Set after every successful save, to the new auto-increment id on insert or to CurrentProdID
    ''' on update. It is Public so the id can still be read from outside the form after ClearForm
    ''' has reset the entry fields.
    ''' </summary>
    Public LastSavedID As Integer = 0
    ''' <summary>
    ''' Zero means a new product, so save INSERTs and printing is refused. It becomes nonzero only
    ''' in LoadProductToEdit, and ClearForm puts it back to zero, which includes the ClearForm call
    ''' at the end of every save.
    ''' </summary>
    Private CurrentProdID As Integer = 0
    ''' <summary>
    ''' While True, AutoGenerateCode does nothing, so showing an existing product does not replace
    ''' its stored item code. LoadProductToEdit sets it before filling the name and category, which
    ''' raise the events that would regenerate the code.
    ''' </summary>
    Private IsEditMode As Boolean = False
    ''' <summary>
    ''' Set by the caller before the form loads; on Load it is copied into the barcode box when it
    ''' is not empty.
    ''' </summary>
    Public PreloadedBarcode As String = ""
    ''' <summary>
    ''' Used in both directions: on load, a stored net cost of 100.00 is shown as 105.00, and on
    ''' save an entered 105.00 is stored as 100.
    ''' </summary>
    Private VAT_RATE As Decimal = 0.05D ' 5% UAE VAT

    ' Controls
    Private pnlCard As Panel
    ''' <summary>
    ''' These controls are built in code by SetupLayout, not by the designer, so they stay Nothing
    ''' until SetupLayoutInternal has run.
    ''' </summary>
    Private txtCode, txtBarcode, txtArabicName, txtCost, txtPrice, txtStock As TextBox
    ''' <summary>
    ''' WithEvents so that txtName_Leave can bind through its Handles clause and start the Arabic
    ''' translation.
    ''' </summary>
    Private WithEvents txtName As TextBox
    Private cmbCategory, cmbUnit As ComboBox
    Private btnNewCat As Button
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to the button instances that SetupLayout
    ''' assigns later.
    ''' </summary>
    Private WithEvents btnSave, btnClear, btnClose, btnSearchEdit, btnPrintBarcode As Button

    ' New Category Popup Panel
    Private pnlCatPopup As Panel
    Private txtNewCatName As TextBox
    ''' <summary>
    ''' Also WithEvents; their Click handlers bind once SetupPopupLayout creates the buttons.
    ''' </summary>
    Private WithEvents btnSaveCat, btnCancelCat As Button

    ''' <summary>
    ''' Guards against building the controls twice, which would stack duplicate controls and
    ''' duplicate handlers.
    ''' </summary>
    Private IsLayoutSetup As Boolean = False

    ''' <summary>
    ''' Called from both Load and LoadProductToEdit, so a caller can load a product before showing
    ''' the form. Whichever call comes first builds the card and the popup, in that order, because
    ''' the popup is placed inside pnlCard.
    ''' </summary>
    Private Sub SetupLayoutInternal()
        If Not IsLayoutSetup Then
            SetupLayout()
            SetupPopupLayout()
            IsLayoutSetup = True
        End If
    End Sub

    ''' <summary>
    ''' Order matters here: the controls must exist before they are themed, coloured or filled from
    ''' the database.
    ''' </summary>
    Private Sub frmProductEntry_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetupLayoutInternal()
        Me.Text = "Product Master Entry"
        Me.BackColor = Color.WhiteSmoke
        If PreloadedBarcode <> "" Then
            txtBarcode.Text = PreloadedBarcode
            txtName.Focus()
        End If
        ' The colours assigned after this call are the ones left in place, whatever ApplyTheme
        ' sets on the controls.
        ApplyTheme(Me)
        ' Re-apply specific button styles to credit the theme
        pnlCard.BackColor = Color.White
        btnSave.BackColor = Color.SeaGreen
        btnSearchEdit.BackColor = Color.Orange
        btnNewCat.BackColor = modTheme.BlueColor ' Use new blue color
        btnNewCat.ForeColor = Color.White

        ' Both combos are filled through LoadCombo, which leaves nothing selected, so a new item
        ' starts with no category or unit.
        ReloadCategories()
        LoadCombo(cmbUnit, "SELECT unit_id, unit_name FROM units ORDER BY unit_name", "unit_name", "unit_id")
        ' A product loaded for edit before Load is loaded again, now that the combos are bound.
        If CurrentProdID > 0 Then LoadProductToEdit(CurrentProdID)
        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' Builds a fixed-pixel 750x750 card holding a header strip of action buttons and a body of
    ''' label/input rows, followed by the packaging grid.
    ''' </summary>
    Private Sub SetupLayout()
        ' --- 1. (Main Card) ---
        Me.AutoScroll = True
        pnlCard = New Panel()
        pnlCard.Size = New Size(750, 750) ' More compact card size

        Me.Controls.Add(pnlCard)

        ' Centres the card but keeps at least a 20 px margin. With the 1388x561 client, x =
        ' (1388-750)\2 = 319. The height gives (561-750)\2, which is negative, so y is 20 and
        ' AutoScroll lets the rest of the card be scrolled into view.
        Dim x As Integer = Math.Max(20, (Me.ClientSize.Width - pnlCard.Width) \ 2)
        Dim y As Integer = Math.Max(20, (Me.ClientSize.Height - pnlCard.Height) \ 2)
        pnlCard.Location = New Point(x, y)

        ' Header Bar (Reduced: 60px)
        Dim pnlHead As New Panel()
        ' The header docks to the top; the body added afterwards fills whatever space remains
        ' below it.
        pnlHead.Dock = DockStyle.Top : pnlHead.Height = 60 : pnlHead.BackColor = Color.FromArgb(188, 193, 203)


        pnlCard.Controls.Add(pnlHead)

        ' lblTitle in header
        Dim lblTitle As New Label() With {
            .Text = "Inventory Master",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(20, 2)
        }
        pnlHead.Controls.Add(lblTitle)

        ' 1. Search & Edit (Small Header Button)
        btnSearchEdit = New Button() With {
            .Text = "🔍 Find & Edit",
            .Size = New Size(120, 54),
            .Location = New Point(200, 3),
            .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .Cursor = Cursors.Hand
        }
        pnlHead.Controls.Add(btnSearchEdit)

        ' 2. Save Button
        btnSave = New Button() With {
            .Text = "SAVE ITEM (Enter)", .Size = New Size(110, 54), .Location = New Point(325, 3),
            .Cursor = Cursors.Hand, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White
        }

        ' 3. Clear Button
        btnClear = New Button() With {
            .Text = "CLEAR", .Size = New Size(95, 54), .Location = New Point(565, 3), .Cursor = Cursors.Hand,
           .FlatStyle = FlatStyle.Flat
        }

        ' 4. Close Button
        btnClose = New Button() With {
            .Text = "CLOSE", .Size = New Size(80, 54), .Location = New Point(665, 3), .Cursor = Cursors.Hand,
           .FlatStyle = FlatStyle.Flat
        }

        ' 5. Print Barcode Button
        btnPrintBarcode = New Button() With {
            .Text = "🖨 PRINT BARCODE", .Size = New Size(135, 54), .Location = New Point(425, 3),
            .Cursor = Cursors.Hand, .FlatStyle = FlatStyle.Flat, .BackColor = Color.Teal, .ForeColor = Color.White
        }

        ' Every header button has an absolute x position, so moving or resizing one means
        ' adjusting its neighbours by hand.
        pnlHead.Controls.AddRange(New Control() {btnSave, btnClear, btnClose, btnPrintBarcode})
        ' BringToFront puts the Fill panel first in z-order, so it is docked last and takes only
        ' the space left below the header.
        Dim pnlBody As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(40)} : pnlCard.Controls.Add(pnlBody) : pnlBody.BringToFront()

        ' This counter is captured by the addRow lambda, and each call moves it down 40 px. The
        ' nine rows start at 20, 60, and so on, leaving y_pos at 380 for the packages section.
        Dim y_pos As Integer = 20
        ' Each row puts a bold label at x=40 and the input at x=180, raised by 3 px to line up
        ' with the label text. An optional 40x29 side control, the category "+" button, is placed
        ' at x=590.
        Dim addRow = Sub(lbl As String, ctrl As Control, extraCtrl As Control)
                         Dim l As New Label With {.Text = lbl, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Location = New Point(40, y_pos)}
                         pnlBody.Controls.Add(l)
                         ctrl.Location = New Point(180, y_pos - 3) : ctrl.Width = 400 : ctrl.Font = New Font("Segoe UI", 11)
                         pnlBody.Controls.Add(ctrl)
                         If extraCtrl IsNot Nothing Then
                             extraCtrl.Location = New Point(590, y_pos - 3)
                             extraCtrl.Size = New Size(40, 29)
                             pnlBody.Controls.Add(extraCtrl)
                         End If
                         y_pos += 40
                     End Sub

        ' Inputs
        txtBarcode = New TextBox() : AddHandler txtBarcode.KeyDown, AddressOf EnterNext : addRow("Scan Barcode:", txtBarcode, Nothing)
        ' Every keystroke in the name regenerates the item code through AutoGenerateCode, and
        ' leaving the box can start the Arabic translation.
        txtName = New TextBox() : AddHandler txtName.KeyDown, AddressOf EnterNext : AddHandler txtName.TextChanged, AddressOf AutoGenerateCode : addRow("Item Name:", txtName, Nothing)
        txtArabicName = New TextBox() : txtArabicName.RightToLeft = RightToLeft.Yes : AddHandler txtArabicName.KeyDown, AddressOf EnterNext : addRow("اسم الصنف:", txtArabicName, Nothing)

        ' DropDownList means Text can only take an existing item, which is how btnSaveCat_Click
        ' selects a new category by its name.
        cmbCategory = New ComboBox() : cmbCategory.DropDownStyle = ComboBoxStyle.DropDownList
        btnNewCat = New Button() With {.Text = "+", .FlatStyle = FlatStyle.Flat} : AddHandler btnNewCat.Click, AddressOf ShowCategoryPopup
        ' Changing the category also regenerates the item code.
        AddHandler cmbCategory.KeyDown, AddressOf EnterNext : AddHandler cmbCategory.SelectedIndexChanged, AddressOf AutoGenerateCode
        addRow("Category:", cmbCategory, btnNewCat)

        ' The generated code can still be typed over, but any later change to the name or category
        ' replaces it again.
        txtCode = New TextBox() : txtCode.BackColor = Color.WhiteSmoke : AddHandler txtCode.KeyDown, AddressOf EnterNext : addRow("Item Code:", txtCode, Nothing)
        cmbUnit = New ComboBox() : cmbUnit.DropDownStyle = ComboBoxStyle.DropDownList : AddHandler cmbUnit.KeyDown, AddressOf EnterNext : addRow("Unit:", cmbUnit, Nothing)

        ' The cost is entered VAT-inclusive; btnSave_Click divides the VAT out before storing it.
        txtCost = New TextBox() : txtCost.Text = "0.00" : AddHandler txtCost.KeyDown, AddressOf EnterNext : addRow("Cost Price:", txtCost, Nothing)
        txtPrice = New TextBox() : txtPrice.Text = "0.00" : AddHandler txtPrice.KeyDown, AddressOf EnterNext : addRow("Selling Price:", txtPrice, Nothing)
        txtStock = New TextBox() : txtStock.Text = "0" : AddHandler txtStock.KeyDown, AddressOf EnterNext : addRow("Stock Qty:", txtStock, Nothing)

        ' Packages section (Compact)
        y_pos += 10
        ' After the 10 px gap the label sits at y=390, and the grid begins 25 px lower, at 415.
        Dim lblPack As New Label With {.Text = "Alternative Packages (Boxes, Cartons):", .Location = New Point(40, y_pos), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        pnlBody.Controls.Add(lblPack)
        y_pos += 25

        gridPackages = New DataGridView()
        gridPackages.Location = New Point(40, y_pos)
        gridPackages.Size = New Size(620, 130)
        gridPackages.BackgroundColor = Color.WhiteSmoke
        ' The trailing blank row is where ProcessCmdKey starts editing when Enter is pressed in
        ' the stock box.
        gridPackages.AllowUserToAddRows = True
        gridPackages.RowHeadersVisible = False
        gridPackages.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' The column names are looked up by string in the save and print code, and index 0 is the
        ' barcode column that ProcessCmdKey checks.
        gridPackages.Columns.Add("colBar", "Pack Barcode (Optional)")
        gridPackages.Columns.Add("colName", "Unit Name (e.g. BOX)")
        gridPackages.Columns.Add("colMult", "Piece Multiplier (e.g. 12)")
        gridPackages.Columns.Add("colPrice", "Pack Price (AED)")

        pnlBody.Controls.Add(gridPackages)
    End Sub

    ''' <summary>
    ''' Keeps the card centred with the same 20 px minimum margin as SetupLayout.
    ''' </summary>
    Private Sub frmProductEntry_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Resize can fire before Load has built the card.
        If pnlCard Is Nothing Then Return

        Dim x As Integer = Math.Max(20, (Me.ClientSize.Width - pnlCard.Width) \ 2)
        Dim y As Integer = Math.Max(20, (Me.ClientSize.Height - pnlCard.Height) \ 2)
        pnlCard.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' The new-category "popup" is an ordinary panel inside the card, not a separate window, and it
    ''' stays hidden until the "+" button is pressed.
    ''' </summary>
    Private Sub SetupPopupLayout()
        pnlCatPopup = New Panel()
        pnlCatPopup.Size = New Size(400, 180)
        pnlCatPopup.BackColor = Color.White
        pnlCatPopup.BorderStyle = BorderStyle.FixedSingle
        pnlCatPopup.Location = New Point(150, 150) ' Set initial location
        pnlCatPopup.Visible = False
        pnlCard.Controls.Add(pnlCatPopup)
        ' Without BringToFront the panel would sit beneath the body panel that was added earlier.
        pnlCatPopup.BringToFront()

        Dim lblTitle As New Label With {.Text = "New Category Name:", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Location = New Point(20, 20), .AutoSize = True}
        pnlCatPopup.Controls.Add(lblTitle)

        txtNewCatName = New TextBox() With {.Location = New Point(20, 50), .Width = 350, .Font = New Font("Segoe UI", 12)}
        ' Enter in the category name goes through the same click handler as the Save & Select
        ' button.
        AddHandler txtNewCatName.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                              If e.KeyCode = Keys.Enter Then btnSaveCat.PerformClick()
                                          End Sub
        pnlCatPopup.Controls.Add(txtNewCatName)

        btnSaveCat = New Button() With {.Text = "Save & Select", .Size = New Size(150, 40), .Location = New Point(220, 100), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnCancelCat = New Button() With {.Text = "Cancel", .Size = New Size(100, 40), .Location = New Point(110, 100), .BackColor = Color.Gray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

        pnlCatPopup.Controls.AddRange(New Control() {btnSaveCat, btnCancelCat})
    End Sub

    ''' <summary>
    ''' Brought to front again on every show, and any text from a previous attempt is cleared.
    ''' </summary>
    Private Sub ShowCategoryPopup(sender As Object, e As EventArgs)
        pnlCatPopup.Visible = True
        pnlCatPopup.BringToFront()
        txtNewCatName.Clear()
        txtNewCatName.Focus()
    End Sub

    ''' <summary>
    ''' Blank names are ignored, and no check is made for an existing category with the same name.
    ''' If ConnectDB fails or the insert throws, the popup stays open showing the typed name.
    ''' </summary>
    Private Sub btnSaveCat_Click(sender As Object, e As EventArgs) Handles btnSaveCat.Click
        If txtNewCatName.Text.Trim() = "" Then Return
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO categories (cat_name) VALUES (@n)", dbConn)
                cmd.Parameters.AddWithValue("@n", txtNewCatName.Text.Trim())
                cmd.ExecuteNonQuery()

                ' The reload has to come first, because the new row can only be selected by its
                ' text once it is in the combo's data source.
                ReloadCategories()
                cmbCategory.Text = txtNewCatName.Text.Trim()
                pnlCatPopup.Visible = False
                cmbCategory.Focus()
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        Finally
            ' Runs on both success and failure.
            DisconnectDB()
        End Try
    End Sub

    Private Sub btnCancelCat_Click(sender As Object, e As EventArgs) Handles btnCancelCat.Click
        pnlCatPopup.Visible = False
        cmbCategory.Focus()
    End Sub

    ''' <summary>
    ''' Drives keyboard entry: Enter moves through barcode, name, Arabic name, category, code, unit,
    ''' cost and price. The category and unit lists open as they get focus, and numeric boxes select
    ''' their text so typing replaces the default. SuppressKeyPress stops the Enter from reaching
    ''' the control as a character.
    ''' </summary>
    Private Sub EnterNext(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            e.Handled = True

            If sender Is txtBarcode Then
                txtName.Focus()
            ElseIf sender Is txtName Then
                txtArabicName.Focus()
            ElseIf sender Is txtArabicName Then
                cmbCategory.Focus() : cmbCategory.DroppedDown = True
            ElseIf sender Is cmbCategory Then
                txtCode.Focus()
            ElseIf sender Is txtCode Then
                cmbUnit.Focus() : cmbUnit.DroppedDown = True
            ElseIf sender Is cmbUnit Then
                txtCost.Focus() : txtCost.SelectAll()
            ElseIf sender Is txtCost Then
                txtPrice.Focus() : txtPrice.SelectAll()
            ElseIf sender Is txtPrice Then
                txtStock.Focus() : txtStock.SelectAll()
            ElseIf sender Is txtStock Then
                btnSave.PerformClick()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The edit load happens only when the list dialog returns OK, using its SelectedID.
    ''' </summary>
    Private Sub btnSearchEdit_Click(sender As Object, e As EventArgs) Handles btnSearchEdit.Click
        Dim f As New frmProductList()
        If f.ShowDialog() = DialogResult.OK Then LoadProductToEdit(f.SelectedID)
    End Sub

    ''' <summary>
    ''' Public, and it builds the layout itself, so it can run before the form is shown. If no
    ''' product row matches, the fields keep their values, but the packages grid is still cleared
    ''' and refilled for that id. Any exception ends loading silently, leaving whatever was filled
    ''' so far.
    ''' </summary>
    Public Sub LoadProductToEdit(id As Integer)
        SetupLayoutInternal()
        Try
            If ConnectDB() Then
                ' 1. Load main product info
                Dim cmd As New MySqlCommand("SELECT * FROM products WHERE prod_id=" & id, dbConn)
                Dim r As MySqlDataReader = cmd.ExecuteReader()

                If r.Read() Then
                    ' Edit mode is set before the text boxes are filled, so their TextChanged
                    ' events do not regenerate the stored item code.
                    CurrentProdID = id : IsEditMode = True
                    txtName.Text = r("item_name").ToString() : txtArabicName.Text = r("arabic_name").ToString()
                    txtCode.Text = r("item_code").ToString() : txtBarcode.Text = r("barcode").ToString()

                    ' LOAD PURCHASE PRICE AND ADD VAT
                    Dim purchasePrice As Decimal = GetSafeDec((r("purchase_price")))
                    ' The database holds the net cost; the screen shows it with VAT added, for
                    ' example 100.00 becomes "105.00" with N2 formatting.
                    Dim costWithVat As Decimal = purchasePrice * (1 + VAT_RATE)
                    txtCost.Text = costWithVat.ToString("N2")

                    txtPrice.Text = r("sale_price").ToString()
                    txtStock.Text = r("stock_qty").ToString()
                    ' These match on the ValueMember columns, cat_id and unit_id, so the combos
                    ' must already be filled from those tables.
                    cmbCategory.SelectedValue = r("cat_id") : cmbUnit.SelectedValue = r("unit_id")
                    ' The orange UPDATE caption shows edit mode until ClearForm restores the green
                    ' save caption.
                    btnSave.Text = "UPDATE ITEM" : btnSave.BackColor = Color.Orange
                End If
                ' The MySQL connector allows only one open reader per connection, so this reader
                ' must be closed before the packaging query runs.
                r.Close() ' Close the main MySqlDataReader before the command

                ' 2. Load Alternative Packages
                Dim cmdPack As New MySqlCommand("SELECT pack_barcode, pack_name, qty_multiplier, pack_price FROM product_packaging WHERE prod_id=" & id, dbConn)
                Dim rP As MySqlDataReader = cmdPack.ExecuteReader()
                ' Cleared first, so the packs of a previously shown product do not remain.
                gridPackages.Rows.Clear()
                While rP.Read()
                    ' Positional: the selected columns are in the same order as colBar, colName,
                    ' colMult and colPrice.
                    gridPackages.Rows.Add(rP(0), rP(1), rP(2), rP(3))
                End While
                rP.Close()
            End If
        Catch
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Printing needs a product loaded through edit. The user picks a label count, then a unit if
    ''' any pack has its own barcode, then label options; the chosen barcode and price are sent to
    ''' PrintProductBarcode.
    ''' </summary>
    Private Sub btnPrintBarcode_Click(sender As Object, e As EventArgs) Handles btnPrintBarcode.Click
        If CurrentProdID = 0 Then
            MsgBox("Please save or select a product to print its barcode first.", MsgBoxStyle.Information)
            Return
        End If

        Dim qtyStr As String = InputBox("Enter number of barcode labels to print:", "Barcode Quantity", "1")
        ' The count must be numeric and positive; any other input ends printing without a message.
        If IsNumeric(qtyStr) AndAlso GetSafeDec(qtyStr) > 0 Then
            Dim qty As Integer = CInt(qtyStr)
            Dim selectedBarcode As String = txtBarcode.Text
            Dim selectedPrice As String = txtPrice.Text

            ' If there are packages, ask the user which unit to print the barcode for
            If gridPackages IsNot Nothing AndAlso gridPackages.Rows.Count > 1 Then
                ' Build a list of available barcodes/prices to show to the user
                Dim options As New List(Of String)
                ' Option 1 is always the base unit, taken from the text boxes and not from the
                ' database.
                options.Add("Base Unit - BC: " & txtBarcode.Text & " - AED " & txtPrice.Text)

                For Each r As DataGridViewRow In gridPackages.Rows
                    If Not r.IsNewRow AndAlso Not String.IsNullOrWhiteSpace(r.Cells("colBar").Value?.ToString()) Then
                        ' Packs with no barcode are left out of the menu; each entry follows the
                        ' pattern "Name - BC: barcode - AED price".
                        options.Add(r.Cells("colName").Value.ToString() & " - BC: " & r.Cells("colBar").Value.ToString() & " - AED " & r.Cells("colPrice").Value.ToString())
                    End If
                Next

                ' The menu appears only when at least one pack adds an entry.
                If options.Count > 1 Then
                    Dim msg As String = "Select which barcode to print:" & vbCrLf & vbCrLf
                    For i As Integer = 0 To options.Count - 1
                        msg &= (i + 1).ToString() & ". " & options(i) & vbCrLf
                    Next

                    Dim choiceStr As String = InputBox(msg, "Select Unit", "1")
                    If Not IsNumeric(choiceStr) Then Return
                    ' The user types a 1-based number, converted here to a list index. Non-numeric
                    ' or out-of-range input cancels printing entirely.
                    Dim choice As Integer = CInt(choiceStr) - 1
                    If choice < 0 OrElse choice >= options.Count Then Return
                    ' Choice 0 keeps the base barcode and price already taken from the text boxes.
                    If choice > 0 Then
                        ' Extract the selected package details
                        Dim parts() As String = options(choice).Split("-")
                        ' format is "Name - BC: Barcode - AED Price"
                        If parts.Length >= 3 Then
                            ' For "BOX - BC: 123 - AED 10", splitting on "-" gives "BOX ", " BC:
                            ' 123 " and " AED 10", and the replace plus trim yields "123" and then
                            ' "10".
                            selectedBarcode = parts(1).Replace(" BC: ", "").Trim()
                            selectedPrice = parts(2).Replace(" AED ", "").Trim()
                        End If
                    End If
                End If
            End If

            ' The label always carries the base product's English and Arabic names, even when a
            ' pack's barcode and price were chosen.
            Dim optionsForm As New frmBarcodeLabelOptions()
            If optionsForm.ShowDialog() = DialogResult.OK Then
                Call PrintProductBarcode(txtName.Text, txtArabicName.Text, selectedBarcode, selectedPrice, qty, optionsForm.ProductionDate, optionsForm.ExpiryDate, optionsForm.IncludePrice)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts when CurrentProdID is 0 and updates otherwise. It then replaces the product's whole
    ''' packaging set with the grid rows and clears the form for the next item. The name and
    ''' category are the only fields checked before the write.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If txtName.Text = "" Or cmbCategory.SelectedIndex = -1 Then MsgBox("Missing Name/Category") : Return
        Try
            If ConnectDB() Then
                ' Log Item Activity
                If CurrentProdID > 0 Then
                    ' The activity is logged before the product command runs, so it is logged even
                    ' if that command then fails.
                    LogActivity("EDIT_ITEM", "Updated Product: " & txtName.Text & " | New Price: " & txtPrice.Text & " | Stock: " & txtStock.Text)
                Else
                    LogActivity("NEW_ITEM", "Created Product: " & txtName.Text & " | Code: " & txtCode.Text)
                End If

                Dim s As String = ""
                If CurrentProdID = 0 Then
                    ' @cost appears twice, so purchase_price and cost_price always receive the
                    ' same net value.
                    s = "INSERT INTO products (item_code, barcode, item_name, arabic_name, cat_id, unit_id, purchase_price, cost_price, sale_price, stock_qty) VALUES (@code, @bar, @name, @aname, @cat, @unit, @cost, @cost, @price, @qty)"
                Else
                    s = "UPDATE products SET item_code=@code, barcode=@bar, item_name=@name, arabic_name=@aname, cat_id=@cat, unit_id=@unit, purchase_price=@cost, cost_price=@cost, sale_price=@price, stock_qty=@qty WHERE prod_id=" & CurrentProdID
                End If

                Dim c As New MySqlCommand(s, dbConn)
                c.Parameters.AddWithValue("@code", txtCode.Text)
                ' An empty barcode is stored as the item code.
                c.Parameters.AddWithValue("@bar", If(txtBarcode.Text = "", txtCode.Text, txtBarcode.Text))
                c.Parameters.AddWithValue("@name", txtName.Text)
                c.Parameters.AddWithValue("@aname", txtArabicName.Text)
                ' This is the cat_id, because LoadCombo set ValueMember to that column.
                c.Parameters.AddWithValue("@cat", cmbCategory.SelectedValue)
                ' A unit is optional, and none selected is stored as NULL.
                c.Parameters.AddWithValue("@unit", If(cmbUnit.SelectedIndex = -1, DBNull.Value, cmbUnit.SelectedValue))

                ' STRIP VAT (Enter Net Price)
                Dim netCost As Decimal = GetSafeDec(txtCost.Text) / (1 + VAT_RATE)

                ' Example: an entered 105.00 gives 105.00 / 1.05 = 100, and that is the value
                ' written to both cost columns.
                c.Parameters.AddWithValue("@cost", netCost)
                c.Parameters.AddWithValue("@price", GetSafeDec(txtPrice.Text))
                ' Stock goes through the same decimal conversion as the prices.
                c.Parameters.AddWithValue("@qty", GetSafeDec(txtStock.Text))

                c.ExecuteNonQuery()

                ' Get product ID (new or existing)
                If CurrentProdID = 0 Then
                    ' LastInsertedId comes from the INSERT that was just executed on this command.
                    LastSavedID = CInt(c.LastInsertedId)
                Else
                    LastSavedID = CurrentProdID
                End If

                ' --- Save Alternative Packages ---
                ' First, clear old packages to avoid duplicates on update
                Dim cmdDel As New MySqlCommand("DELETE FROM product_packaging WHERE prod_id=" & LastSavedID, dbConn)
                ' Delete-then-insert makes the grid the complete set, so saving with an empty grid
                ' removes every pack the product had.
                cmdDel.ExecuteNonQuery()

                ' Insert the current packages from the DataGridView
                If gridPackages IsNot Nothing Then
                    For Each r As DataGridViewRow In gridPackages.Rows
                        ' Rows without a unit name are skipped even when they have a barcode, and
                        ' a missing barcode is stored as an empty string.
                        If Not r.IsNewRow AndAlso Not String.IsNullOrWhiteSpace(r.Cells("colName").Value?.ToString()) Then
                            Dim sPack As String = "INSERT INTO product_packaging (prod_id, pack_barcode, pack_name, qty_multiplier, pack_price) VALUES (@pid, @pb, @pn, @qm, @pp)"
                            Dim cmdPack As New MySqlCommand(sPack, dbConn)
                            cmdPack.Parameters.AddWithValue("@pid", LastSavedID)
                            cmdPack.Parameters.AddWithValue("@pb", If(r.Cells("colBar").Value, ""))
                            cmdPack.Parameters.AddWithValue("@pn", r.Cells("colName").Value)
                            cmdPack.Parameters.AddWithValue("@qm", GetSafeDec(r.Cells("colMult").Value))
                            cmdPack.Parameters.AddWithValue("@pp", GetSafeDec(r.Cells("colPrice").Value))
                            cmdPack.ExecuteNonQuery()
                        End If
                    Next
                End If
                ' --------------------------------

                Me.DialogResult = DialogResult.OK
                ' Setting DialogResult closes the form only when it was opened with ShowDialog;
                ' otherwise it stays open, cleared for the next item.
                System.Media.SystemSounds.Exclamation.Play()
                InvalidateCache()
                ' ClearForm resets CurrentProdID, so the next save is an insert and printing needs
                ' the product to be loaded again.
                ClearForm()
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Resets the fields, the edit state and the packs, but leaves the category and unit selections
    ''' as they were.
    ''' </summary>
    Public Sub ClearForm()
        CurrentProdID = 0 : IsEditMode = False
        txtBarcode.Clear() : txtName.Clear() : txtArabicName.Clear() : txtCode.Clear()
        txtCost.Text = "0" : txtPrice.Text = "0" : txtStock.Text = "0"
        btnSave.Text = "SAVE ITEM (Enter)" : btnSave.BackColor = Color.SeaGreen

        If gridPackages IsNot Nothing Then gridPackages.Rows.Clear()

        txtBarcode.Focus()
    End Sub

    Public Sub ReloadCategories()
        ' After adding a category, selection is restored by its name, since this reload clears the
        ' current selection.
        LoadCombo(cmbCategory, "SELECT cat_id, cat_name FROM categories ORDER BY cat_name", "cat_name", "cat_id")
    End Sub

    ''' <summary>
    ''' Example: category "Beverages" and name "Pepsi" give "BE-PE-" plus a number from 100 to 998,
    ''' because the upper bound of Random.Next is exclusive. A code is written only when a category
    ''' is selected and the name has at least three characters, and it changes again with every
    ''' keystroke.
    ''' </summary>
    Public Sub AutoGenerateCode(sender As Object, e As EventArgs)
        If Not IsEditMode Then
            Dim catPart As String = "XX"
            Dim namePart As String = "XX"

            If cmbCategory.Text.Length >= 2 Then
                catPart = cmbCategory.Text.Substring(0, 2).ToUpper()
            End If

            If txtName.Text.Length >= 2 Then
                namePart = txtName.Text.Substring(0, 2).ToUpper()
            End If

            If cmbCategory.SelectedIndex > -1 And txtName.Text.Length > 2 Then
                Dim r As New Random()
                txtCode.Text = catPart & "-" & namePart & "-" & r.Next(100, 999).ToString()
            End If
        End If
    End Sub

    ''' <summary>
    ''' DataSource is assigned before DisplayMember and ValueMember, and SelectedIndex -1 then
    ''' clears the automatic selection of the first row. Errors are swallowed, so a failed query
    ''' leaves the combo as it was.
    ''' </summary>
    Public Sub LoadCombo(cmb As ComboBox, sql As String, disp As String, val As String)
        Dim dt As New DataTable() : Dim da As New MySqlDataAdapter(sql, dbConn)
        Try
            If ConnectDB() Then
                da.Fill(dt) : cmb.DataSource = dt : cmb.DisplayMember = disp : cmb.ValueMember = val : cmb.SelectedIndex = -1
            End If
        Catch
        End Try
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        ClearForm()
    End Sub
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' ProcessCmdKey sees Enter before any KeyDown handler. Enter in the stock box moves editing
    ''' into the packages grid, and inside the grid Enter steps across the columns, saving at the
    ''' last column or on a blank first cell.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        If keyData = Keys.Enter AndAlso txtStock.Focused Then
            If gridPackages IsNot Nothing AndAlso gridPackages.Rows.Count > 0 Then
                gridPackages.Focus()
                ' The last row is the placeholder, so editing starts a new pack at its barcode
                ' cell.
                gridPackages.CurrentCell = gridPackages.Rows(gridPackages.Rows.Count - 1).Cells(0)
                gridPackages.BeginEdit(True)
                Return True
            Else
                btnSave.PerformClick() : Return True
            End If
        End If

        ' While a cell is being edited, focus is on the editing control rather than the grid,
        ' which is why EditingControl is checked as well.
        If keyData = Keys.Enter AndAlso (gridPackages.Focused OrElse gridPackages.EditingControl IsNot Nothing) Then
            ' Committing pushes the typed text into the cell's Value, so the checks below see what
            ' was just entered.
            gridPackages.CommitEdit(DataGridViewDataErrorContexts.Commit)

            If gridPackages.CurrentCell IsNot Nothing Then
                Dim currentRow As Integer = gridPackages.CurrentCell.RowIndex
                Dim currentCol As Integer = gridPackages.CurrentCell.ColumnIndex

                ' Case: If on first column and it is empty, exit the grid and save
                If currentCol = 0 Then
                    ' A cell that was never filled holds Nothing, which is treated here as an
                    ' empty string.
                    Dim firstCellVal As String = If(gridPackages.Rows(currentRow).Cells(currentCol).Value Is Nothing, "", gridPackages.Rows(currentRow).Cells(currentCol).Value.ToString()).Trim()
                    ' A blank barcode cell ends grid entry and saves the item.
                    If firstCellVal = "" Then
                        gridPackages.EndEdit()
                        btnSave.PerformClick()
                        Return True
                    End If
                End If

                ' Example: Enter on column 1 (name) moves to column 2 (multiplier); on column 3
                ' (price), the last column, it saves.
                If currentCol < gridPackages.Columns.Count - 1 Then
                    gridPackages.CurrentCell = gridPackages.Rows(currentRow).Cells(currentCol + 1)
                    gridPackages.BeginEdit(True)
                    Return True
                Else
                    gridPackages.EndEdit()
                    btnSave.PerformClick()
                    Return True
                End If
            End If
        End If
        ' All other keys get the default handling.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Sends the text to a public web translation endpoint and returns whatever lies between the
    ''' first pair of double quotes in the reply, which is the first translated segment. A network
    ''' error, an unexpected reply or an exception returns "", so callers need only check for an
    ''' empty result.
    ''' </summary>
    Private Function TranslateEnglishToArabic(text As String) As String
        Try
            Dim url As String = $"https://translate.googleapis.com/translate_a/single?client=gtx&sl=en&tl=ar&dt=t&q={Uri.EscapeDataString(text)}"
            Using wc As New System.Net.WebClient()
                wc.Encoding = System.Text.Encoding.UTF8
                Dim result As String = wc.DownloadString(url)

                ' Extract the first translated string
                Dim startIndex As Integer = result.IndexOf("""") + 1
                Dim endIndex As Integer = result.IndexOf("""", startIndex)
                If startIndex > 0 AndAlso endIndex > startIndex Then
                    Return result.Substring(startIndex, endIndex - startIndex)
                End If
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Translates only when the Arabic box is empty, so Arabic the user typed or loaded is never
    ''' replaced.
    ''' </summary>
    Private Sub txtName_Leave(sender As Object, e As EventArgs) Handles txtName.Leave

        If txtName.Text.Trim() <> "" AndAlso txtArabicName.Text.Trim() = "" Then
            txtArabicName.Text = "Translating..."
            ' DoEvents repaints the placeholder before the blocking web request starts.
            Application.DoEvents()

            Dim translation As String = TranslateEnglishToArabic(txtName.Text.Trim())
            If translation <> "" Then
                txtArabicName.Text = translation
            Else
                ' On failure the placeholder is removed, so it cannot be saved as the Arabic name.
                txtArabicName.Clear()
            End If
        End If

    End Sub

End Class
