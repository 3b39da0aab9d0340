Imports MySql.Data.MySqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Drawing.Printing

Public Class frmProductEntry

    ' Variables
    Private CurrentProdID As Integer = 0
    ''' <summary>
    ''' Chooses the save path: True sends btnSave_Click down the UPDATE branch keyed by
    ''' CurrentProdID, False inserts a new row. LoadProductToEdit sets it to True and ClearForm sets
    ''' it back to False.
    ''' </summary>
    Private IsEditMode As Boolean = False
    Private VAT_RATE As Decimal = 0.05D
    ''' <summary>
    ''' Holds the product id of the most recent successful save, whether the row was inserted or
    ''' updated. It is public so code holding the form can read it after a save.
    ''' </summary>
    Public LastSavedID As Integer = 0
    ' An id asked for before Load has built the controls; Load loads it.
    Private PendingEditID As Integer = 0

    Private Sub frmProductEntry_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Removes any controls already on the form so that SetupLayout builds the only set of
        ' controls.
        Controls.Clear()
        Me.WindowState = FormWindowState.Maximized
        ' SetupLayout must run before everything below, because ApplyTheme, the combo loaders and
        ' ClearForm all use the controls it creates. ClearForm comes last so the code generation
        ' and focus act on an empty, fully built form.
        SetupLayout()
        Me.Text = "Menu Item Creator"
        BackColor = Color.FromArgb(240, 242, 245)
        ApplyTheme(Me)
        ' Mono does not maximise a dialog (the first-time wizard shows this one): there it takes the screen's working area.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Me.Modal Then Me.Bounds = Screen.PrimaryScreen.WorkingArea
        ReloadCategories()
        ReloadKOTLocations()
        ClearForm()
        If PendingEditID > 0 Then LoadProductToEdit(PendingEditID)
    End Sub

    Private Sub SetupLayout()
        Me.AutoScroll = True
        
        ' --- CARD ---
        pnlCard = New Panel()
        pnlCard.Size = New Size(960, 560) 
        pnlCard.BackColor = Color.White
        pnlCard.BorderStyle = BorderStyle.None
        ' The card has a fixed size of 960 by 560 and is positioned by CenterCard rather than
        ' docked. When the window is smaller than the card, the form's AutoScroll lets the user
        ' scroll to the rest of it.
        Me.Controls.Add(pnlCard)
        CenterCard()

        ' HEADER
        Dim pnlHead As New Panel() With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(41, 128, 185)}
        pnlCard.Controls.Add(pnlHead)
        Dim lblT As New Label() With {.Text = "🍽️ FOOD PRODUCT CREATION", .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .AutoSize = True, .Location = New Point(25, 18)}
        pnlHead.Controls.Add(lblT)
        
        ' ------------------------------------------
        ' MAIN SPLIT LAYOUT
        ' ------------------------------------------
        Dim pnlSplit As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        pnlCard.Controls.Add(pnlSplit)
        ' Docking is applied from the back of the z-order forward. Bringing the Fill panel to the
        ' front makes it dock last, so it takes only the space left between the Top header and the
        ' Bottom footer, which is added after this line.
        pnlSplit.BringToFront()
        
        ' LEFT COLUMN: DETAILS
        Dim pnlLeft As New Panel() With {.Width = 460, .Height = 410, .Location = New Point(10, 10), .BackColor = Color.White}
        pnlSplit.Controls.Add(pnlLeft)
        
        ' RIGHT COLUMN: PRICES
        Dim pnlRight As New Panel() With {.Width = 460, .Height = 410, .Location = New Point(480, 10), .BackColor = Color.White}
        pnlSplit.Controls.Add(pnlRight)
        
        ' --- LEFT CONTENT ---
        Dim y As Integer = 10
        
        ' AddRow advances y by 45 for each row. On the left that places the rows at 10 (barcode),
        ' 55 (code), 100 (name), 145 (Arabic name), 190 (category) and 235 (KOT).
        txtBarcode = New TextBox() : AddRow(pnlLeft, y, "Barcode:", txtBarcode) 
        txtCode = New TextBox() : AddRow(pnlLeft, y, "Item ID (Code):", txtCode)
        
        ' Link English Name to the Arabic translation logic
        txtName = New TextBox() : AddRow(pnlLeft, y, "Item Name (EN):", txtName)
        
        txtArabicName = New TextBox() : AddRow(pnlLeft, y, "اسم الصنف (AR):", txtArabicName, True)
        
        cmbCategory = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        AddRow(pnlLeft, y, "Category:", cmbCategory)
        
        ' Small "+" button next to category
        btnAddCategory = New Button() With {.Text = "+", .Size = New Size(35, 32), .BackColor = Color.FromArgb(46, 204, 113), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        ' cmbCategory.Top is 190 here, so the button sits at y 192. Narrowing the combo to 220 on
        ' the next lines makes it span x 180 to 400, which leaves x 405 free for the 35-pixel
        ' button.
        btnAddCategory.Location = New Point(405, cmbCategory.Top + 2) 
        pnlLeft.Controls.Add(btnAddCategory) : AddHandler btnAddCategory.Click, AddressOf btnAddCategory_Click : btnAddCategory.BringToFront()
        cmbCategory.Width = 220 
        
        cmbKOT = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        AddRow(pnlLeft, y, "KOT Location:", cmbKOT)


        ' --- RIGHT CONTENT ---
        Dim pr As Integer = 10
        txtPrice = New TextBox() With {.Text = "0.00", .TextAlign = HorizontalAlignment.Right}
        ' The right column follows the same pattern. Base price sits at 10 and leaves pr at 55;
        ' the +5 puts the label at 60; the +25 starts the variants at 85, 130, 175 and 220; the
        ' final +10 puts the checkbox at 275.
        AddRow(pnlRight, pr, "Base Price:", txtPrice)
        
        ' Variant Prices Label
        pr += 5
        Dim lblV As New Label() With {.Text = "VARIANT PRICES (OPTIONAL)", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.Gray, .AutoSize = True, .Location = New Point(15, pr)}
        pnlRight.Controls.Add(lblV)
        pr += 25
        
        txtPriceSmall = New TextBox() With {.Text = "0.00", .TextAlign = HorizontalAlignment.Right}
        AddRow(pnlRight, pr, "Small Price:", txtPriceSmall)
        txtPriceMed = New TextBox() With {.Text = "0.00", .TextAlign = HorizontalAlignment.Right}
        AddRow(pnlRight, pr, "Medium Price:", txtPriceMed)
        txtPriceLarge = New TextBox() With {.Text = "0.00", .TextAlign = HorizontalAlignment.Right}
        AddRow(pnlRight, pr, "Large Price:", txtPriceLarge)
        txtPriceOther = New TextBox() With {.Text = "0.00", .TextAlign = HorizontalAlignment.Right}
        AddRow(pnlRight, pr, "Other Price:", txtPriceOther)

        pr += 10
        chkPromptNotes = New CheckBox() With {.Text = "Prompt for Kitchen Notes (Spicy, Extra, etc.)", .Font = New Font("Segoe UI", 10, FontStyle.Italic), .ForeColor = Color.FromArgb(0, 102, 204), .AutoSize = True, .Location = New Point(180, pr)}
        pnlRight.Controls.Add(chkPromptNotes)

        ' FOOTER
        Dim pnlFoot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 70, .BackColor = Color.WhiteSmoke}
        pnlCard.Controls.Add(pnlFoot)
        btnSave = New Button() With {.Text = "SAVE ITEM", .Size = New Size(160, 48), .Location = New Point(20, 11), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        btnSearchEdit = New Button() With {.Text = "SEARCH / EDIT", .Size = New Size(160, 48), .Location = New Point(200, 11), .BackColor = Color.FromArgb(70, 70, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnClear = New Button() With {.Text = "CLEAR", .Size = New Size(120, 48), .Location = New Point(680, 11), .FlatStyle = FlatStyle.Flat}
        btnClose = New Button() With {.Text = "CLOSE", .Size = New Size(120, 48), .Location = New Point(820, 11), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        pnlFoot.Controls.AddRange({btnSave, btnSearchEdit, btnClear, btnClose})
        AddHandler btnSave.Click, AddressOf btnSave_Click
        ' Clear runs the same ClearForm used after every save. It therefore also drops edit mode
        ' and draws fresh codes.
        AddHandler btnClear.Click, Sub() ClearForm()
        AddHandler btnClose.Click, Sub() Me.Close()
        AddHandler btnSearchEdit.Click, AddressOf btnSearchEdit_Click
    End Sub


    ' --- HELPERS ---
    
    Private Sub btnAddCategory_Click(sender As Object, e As EventArgs)
        ' Modern Input dialog
        Dim newCat As String = InputBox("Enter New Category Name:", "Quick Add Category", "", -1, -1)
        ' A cancelled InputBox returns an empty string, so Cancel and blank input both end here
        ' without touching the database.
        If String.IsNullOrWhiteSpace(newCat) Then Exit Sub
        Try
            If ConnectDB() Then
                ' Check if category already exists by name otherwise insert
                Dim cChk As New MySqlCommand("SELECT COUNT(*) FROM categories WHERE cat_name=@n", dbConn)
                cChk.Parameters.AddWithValue("@n", newCat)
                If CInt(cChk.ExecuteScalar()) > 0 Then
                    ' Exit Sub inside the Try still runs the Finally block, so the connection is
                    ' closed on this early return too.
                    MsgBox("Category already exists!", MsgBoxStyle.Exclamation, Nothing) : Exit Sub
                End If
                ' Insert into categories directly
                Dim c As New MySqlCommand("INSERT INTO categories (cat_name) VALUES (@n)", dbConn)
                c.Parameters.AddWithValue("@n", newCat)
                c.ExecuteNonQuery()
                ' Rebinding replaces the combo's DataSource, which resets its selection. The new
                ' name therefore has to be selected again afterwards by its display text.
                ReloadCategories()
                ' Auto-select the newly added category
                cmbCategory.Text = newCat
            End If
        Catch ex As Exception
            MsgBox("Error adding category: " & ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Each row is a bold label at x 15 and the control at x 180, 260 wide, with 12pt text. The
    ''' isArabic flag makes the control right-to-left with navy text. Because y is ByRef, each call
    ''' moves the caller's cursor down 45 pixels for the next row.
    ''' </summary>
    Private Sub AddRow(parent As Panel, ByRef y As Integer, lblText As String, ctrl As Control, Optional isArabic As Boolean = False)
        Dim l As New Label() With {.Text = lblText, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.FromArgb(64, 64, 64), .AutoSize = True, .Location = New Point(15, y + 5)}
        parent.Controls.Add(l)
        ctrl.Location = New Point(180, y) : ctrl.Width = 260 : ctrl.Font = New Font("Segoe UI", 12)
        If isArabic Then ctrl.RightToLeft = RightToLeft.Yes : ctrl.ForeColor = Color.Navy
        parent.Controls.Add(ctrl) : y += 45
    End Sub

    Private Sub CenterCard()
        If pnlCard Is Nothing Then Exit Sub 
        ' Centers the card, but never closer than 20 pixels to the top-left edge. For example, a
        ' 1366 by 700 client area gives x = (1366 - 960) \ 2 = 203 and y = (700 - 560) \ 2 = 70.
        Dim x As Integer = Math.Max(20, (Me.ClientSize.Width - pnlCard.Width) \ 2)
        Dim vPos As Integer = Math.Max(20, (Me.ClientSize.Height - pnlCard.Height) \ 2)
        pnlCard.Location = New Point(x, vPos)
    End Sub

    Private Sub frmProductEntry_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        CenterCard()
    End Sub

    Sub ReloadCategories() 
        LoadCombo(cmbCategory, "SELECT cat_id, cat_name FROM categories ORDER BY cat_name", "cat_name", "cat_id")
    End Sub
    Sub ReloadKOTLocations() 
        LoadCombo(cmbKOT, "SELECT kitchen_id, location_name FROM kitchen_locations WHERE is_active=1 ORDER BY location_name", "location_name", "kitchen_id")
    End Sub
    ''' <summary>
    ''' Fills a combo from any two-column query, binding the display column and the id column, then
    ''' sets SelectedIndex to -1 so nothing is preselected. Errors are shown in a message, which
    ''' leaves the combo as it was, and the connection is always closed.
    ''' </summary>
    Sub LoadCombo(cmb As ComboBox, sql As String, disp As String, val As String)
        Try
            If ConnectDB() Then
                Dim t As New DataTable : Dim da As New MySqlDataAdapter(sql, dbConn) : da.Fill(t)
                cmb.DataSource = t : cmb.DisplayMember = disp : cmb.ValueMember = val : cmb.SelectedIndex = -1
            End If
        Catch ex As Exception
            MsgBox("Error loading list: " & ex.Message, MsgBoxStyle.Exclamation, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub txtName_Leave(sender As Object, e As EventArgs) Handles txtName.Leave
        ' Translation runs only on leaving a non-empty English name while the Arabic box is empty.
        ' A name typed by hand, or one loaded by LoadProductToEdit, is therefore never
        ' overwritten.
        If txtName.Text.Trim() <> "" Then
            ' Only auto-translate if Arabic box is empty (allows manual edit)
            If txtArabicName.Text.Trim() = "" Then
                ' Show visual feedback
                txtArabicName.Text = "Translating..."
                ' The download below runs synchronously on the UI thread. DoEvents lets the
                ' placeholder paint before the form blocks.
                Application.DoEvents() ' Ensure UI update

                Dim ar = TranslateToArabic(txtName.Text.Trim())

                ' Only set result if we got something. Otherwise clear the "Translating..." text
                If ar <> "" Then
                    txtArabicName.Text = ar
                Else
                    ' An empty result means translation failed, so the placeholder is removed
                    ' rather than saved as the Arabic name.
                    txtArabicName.Clear()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the text as an escaped query parameter to the translation endpoint and reads back the
    ''' raw response. It returns an empty string for any network or parsing failure.
    ''' </summary>
    Private Function TranslateToArabic(ByVal text As String) As String
        Try
            ' Use Google Translate's public API endpoint
            Dim url As String = $"https://translate.googleapis.com/translate_a/single?client=gtx&sl=en&tl=ar&dt=t&q={Uri.EscapeDataString(text)}"

            Using client As New System.Net.WebClient()
                ' Important: Set Encoding to UTF8 so we don't get ????
                client.Encoding = System.Text.Encoding.UTF8
                Dim response As String = client.DownloadString(url)

                ' Crude parsing: format is [[["translated_text",...
                Dim startIndex As Integer = response.IndexOf("""") + 1
                Dim endIndex As Integer = response.IndexOf("""", startIndex)
                ' If there is no quote, IndexOf returns -1 and startIndex becomes 0, so this test
                ' rejects it. It also rejects an empty quoted value, where endIndex equals
                ' startIndex.
                If startIndex > 0 AndAlso endIndex > startIndex Then
                    Return response.Substring(startIndex, endIndex - startIndex)
                End If
            End Using
        Catch
        End Try
        Return ""
    End Function

    ' --- SAVE LOGIC ---
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        ' A product needs a name and a chosen category before anything touches the database. The
        ' KOT location and prices may stay at their defaults.
        If txtName.Text.Trim() = "" Or cmbCategory.SelectedIndex = -1 Then
            MsgBox("Please enter Product Name and select a Category.", MsgBoxStyle.Exclamation, Nothing) : Exit Sub
        End If

        Try
            If ConnectDB() Then
                Dim op As String = ""
                If IsEditMode Then
                    op = "UPDATE products SET item_code=@code, barcode=@bar, item_name=@name, arabic_name=@aname, cat_id=@cat, kitchen_id=@kot, sale_price=@price, prompt_notes=@pn WHERE prod_id=@id"
                Else
                    op = "INSERT INTO products (item_code, barcode, item_name, arabic_name, cat_id, kitchen_id, sale_price, prompt_notes) VALUES (@code, @bar, @name, @aname, @cat, @kot, @price, @pn)"
                End If

                Dim c As New MySqlCommand(op, dbConn)
                c.Parameters.AddWithValue("@code", txtCode.Text)
                ' A blank barcode falls back to the item code, so the barcode column always gets a
                ' value.
                c.Parameters.AddWithValue("@bar", If(txtBarcode.Text = "", txtCode.Text, txtBarcode.Text))
                c.Parameters.AddWithValue("@name", txtName.Text)
                c.Parameters.AddWithValue("@aname", txtArabicName.Text)
                c.Parameters.AddWithValue("@cat", cmbCategory.SelectedValue)
                ' A product with no KOT location selected is stored with kitchen id 0.
                c.Parameters.AddWithValue("@kot", If(cmbKOT.SelectedValue Is Nothing, 0, cmbKOT.SelectedValue))
                ' GetSafeDec turns bad or empty price text into 0 rather than failing the save.
                c.Parameters.AddWithValue("@price", GetSafeDec(txtPrice.Text))
                c.Parameters.AddWithValue("@pn", If(chkPromptNotes.Checked, 1, 0))

                If IsEditMode Then c.Parameters.AddWithValue("@id", CurrentProdID)
                
                c.ExecuteNonQuery()
                ' A new row's id comes from the auto-increment value of the INSERT just executed.
                ' The variants, the audit log and LastSavedID all depend on that id, so the
                ' product row must be written first.
                Dim pid As Integer = If(IsEditMode, CurrentProdID, CInt(c.LastInsertedId))
                LastSavedID = pid
                SaveVariants(pid)
                
                ' Log activity for audit trail
                If IsEditMode Then
                    LogActivity("PRODUCT_UPDATE", "Updated product: " & txtName.Text & " (ID: " & pid & ", Code: " & txtCode.Text & ")")
                Else
                    LogActivity("PRODUCT_CREATE", "Created product: " & txtName.Text & " (ID: " & pid & ", Code: " & txtCode.Text & ")")
                End If
                
                ' Invalidate price cache
                InvalidateCache()
                
                MsgBox("Product Saved Successfully!", MsgBoxStyle.Information, Nothing)
                ' Closes the form only when it was opened with ShowDialog, telling the caller a save happened.
                Me.DialogResult = DialogResult.OK
                ' Clearing after a successful save leaves edit mode and generates fresh codes for
                ' the next item. Because it sits inside the Try, a failed save leaves the entered
                ' values on screen.
                ClearForm()
            End If
        Catch ex As Exception
            MsgBox("Save Error: " & ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the four size prices for one product on the already open dbConn, so callers must have
    ''' connected first, as btnSave_Click does. Each variant is handled by name in one of two ways.
    ''' A price above 0 updates the existing row for that name or inserts a new one. A price of 0 or
    ''' less, including text that does not parse, deletes that variant. For example, Medium left at
    ''' 0.00 removes any stored Medium row.
    ''' </summary>
    Public Sub SaveVariants(prodId As Integer)
        Dim saveVariantPrice = Sub(vname As String, priceStr As String)
                                   Dim vp = GetSafeDec(priceStr)
                                   If vp > 0 Then
                                       Dim chk As New MySqlCommand("SELECT variant_id FROM product_variants WHERE prod_id=@pid AND variant_name=@vname", dbConn)
                                       chk.Parameters.AddWithValue("@pid", prodId) : chk.Parameters.AddWithValue("@vname", vname)
                                       Dim vid = chk.ExecuteScalar()
                                       Dim q As String = ""
                                       If vid IsNot Nothing Then q = "UPDATE product_variants SET sale_price=@pr WHERE variant_id=" & vid Else q = "INSERT INTO product_variants (prod_id, variant_name, sale_price) VALUES (@pid, @vname, @pr)"
                                       Dim cv As New MySqlCommand(q, dbConn)
                                       cv.Parameters.AddWithValue("@pid", prodId) : cv.Parameters.AddWithValue("@vname", vname) : cv.Parameters.AddWithValue("@pr", vp) : cv.ExecuteNonQuery()
                                   Else
                                       ' Remove variant if price is 0 or less, ensuring variants match what is advertised
                                       Dim cvDel As New MySqlCommand("DELETE FROM product_variants WHERE prod_id=@pid AND variant_name=@vname", dbConn)
                                       cvDel.Parameters.AddWithValue("@pid", prodId) : cvDel.Parameters.AddWithValue("@vname", vname) : cvDel.ExecuteNonQuery()
                                   End If
                               End Sub
        saveVariantPrice("Small", txtPriceSmall.Text)
        saveVariantPrice("Medium", txtPriceMed.Text)
        saveVariantPrice("Large", txtPriceLarge.Text)
        saveVariantPrice("Other", txtPriceOther.Text)
    End Sub

    ' --- SEARCH/EDIT ---
    Private Sub btnSearchEdit_Click(sender As Object, e As EventArgs)
        Using f As New frmProductList()
            ' A product is loaded only when the list dialog returns OK; any other result leaves the
            ' form unchanged.
            If f.ShowDialog() = DialogResult.OK Then LoadProductToEdit(f.SelectedID)
        End Using
    End Sub

    Public Sub LoadProductToEdit(id As Integer)
        If txtCode Is Nothing Then PendingEditID = id : Return
        Try
            If ConnectDB() Then
                Dim rd = New MySqlCommand("SELECT * FROM products WHERE prod_id=" & id, dbConn).ExecuteReader()
                ' When no row matches, edit mode and the detail fields stay as they were, but the
                ' variant boxes below are still reset to 0.00.
                If rd.Read() Then
                    ' Setting these two fields here makes the next save an UPDATE of this product
                    ' instead of an INSERT.
                    CurrentProdID = id : IsEditMode = True
                    txtCode.Text = rd("item_code").ToString() : txtBarcode.Text = rd("barcode").ToString() : txtName.Text = rd("item_name").ToString()
                    txtArabicName.Text = rd("arabic_name").ToString() : cmbCategory.SelectedValue = rd("cat_id")
                    cmbKOT.SelectedValue = If(IsDBNull(rd("kitchen_id")), 0, rd("kitchen_id"))
                    txtPrice.Text = rd("sale_price").ToString()
                    chkPromptNotes.Checked = If(IsDBNull(rd("prompt_notes")), False, Convert.ToBoolean(rd("prompt_notes")))
                    btnSave.Text = "UPDATE ITEM" : btnSave.BackColor = Color.Orange
                End If
                ' The first reader is closed before the variant query runs. A MySQL connection
                ' allows only one open reader at a time.
                rd.Close()
                
                ' Clear variants before loading
                txtPriceSmall.Text = "0.00" : txtPriceMed.Text = "0.00" : txtPriceLarge.Text = "0.00" : txtPriceOther.Text = "0.00"
                
                Dim rv As MySqlDataReader = New MySqlCommand("SELECT variant_name, sale_price FROM product_variants WHERE prod_id=" & id, dbConn).ExecuteReader()
                While rv.Read()
                    ' Variant names are lowercased before matching, so stored names such as Small
                    ' or SMALL fill the same box. Names other than the four sizes are ignored.
                    Dim vn = rv("variant_name").ToString().ToLower()
                    If vn = "small" Then txtPriceSmall.Text = rv("sale_price").ToString()
                    If vn = "medium" Then txtPriceMed.Text = rv("sale_price").ToString()
                    If vn = "large" Then txtPriceLarge.Text = rv("sale_price").ToString()
                    If vn = "other" Then txtPriceOther.Text = rv("sale_price").ToString()
                End While : rv.Close()
            End If
        Catch ex As Exception
            MsgBox("Load Error: " & ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Public Sub ClearForm()
        ' Resetting the id and flag returns the form to insert mode. The button label and color
        ' below show this to the user.
        CurrentProdID = 0 : IsEditMode = False
        txtBarcode.Clear() : txtCode.Clear() : txtName.Clear() : txtArabicName.Clear()
        txtPrice.Text = "0.00" : txtPriceSmall.Text = "0.00" : txtPriceMed.Text = "0.00" : txtPriceLarge.Text = "0.00" : txtPriceOther.Text = "0.00"
        cmbCategory.SelectedIndex = -1 : cmbKOT.SelectedIndex = -1 : chkPromptNotes.Checked = False
        btnSave.Text = "SAVE ITEM" : btnSave.BackColor = Color.SeaGreen
        ' Every cleared form gets a new item code and barcode, replacing the ones just cleared.
        GenerateUniqueCodes()
        txtBarcode.Focus()
    End Sub

    Private Sub GenerateUniqueCodes()
        ' Generates a unique 4-digit item code and 9-digit barcode
        Try
            If ConnectDB() Then
                Dim rnd As New Random()
                
                ' 1. Generate Unique 4-digit ID
                Dim code As String = ""
                Dim exists As Boolean = True
                While exists
                    ' Random.Next excludes its upper bound, so codes range from 1000 to 9998. A
                    ' code is drawn again whenever products already holds it.
                    code = rnd.Next(1000, 9999).ToString()
                    Dim chk As New MySqlCommand("SELECT COUNT(*) FROM products WHERE item_code=@c", dbConn)
                    chk.Parameters.AddWithValue("@c", code)
                    exists = (CInt(chk.ExecuteScalar()) <> 0)
                End While
                txtCode.Text = code
                
                ' 2. Generate Unique Barcode
                Dim barc As String = ""
                ' The barcode loop reuses the same Random instance and the same check against
                ' products. Its nine-digit values range from 100000000 to 999999998.
                exists = True
                While exists
                    barc = rnd.Next(100000000, 999999999).ToString()
                    Dim chk As New MySqlCommand("SELECT COUNT(*) FROM products WHERE barcode=@b", dbConn)
                    chk.Parameters.AddWithValue("@b", barc)
                    exists = (CInt(chk.ExecuteScalar()) <> 0)
                End While
                txtBarcode.Text = barc
            End If
        Catch ex As Exception
            MsgBox("Error generating item code: " & ex.Message, MsgBoxStyle.Exclamation, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Converts a text box value or database value to Decimal. Nothing, DBNull and blank text give
    ''' 0. Otherwise the value is parsed with the current culture. For example, "12.50" gives 12.5,
    ''' while "abc" gives 0 because a failed TryParse leaves res at 0.
    ''' </summary>
    Public Function GetSafeDec(val As Object) As Decimal
        If val Is Nothing OrElse IsDBNull(val) OrElse String.IsNullOrWhiteSpace(val.ToString()) Then Return 0D
        Dim res As Decimal = 0D
        Decimal.TryParse(val.ToString(), res)
        Return res
    End Function
End Class
