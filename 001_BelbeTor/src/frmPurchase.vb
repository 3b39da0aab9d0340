Imports MySql.Data.MySqlClient
Imports System.IO

''' <summary>
''' Builds a purchase entry screen in code, collects line items in a grid, and writes them to MySQL
''' in one transaction. A product is loaded by barcode, item code or list pick. Its units come from
''' the base unit plus product_packaging, and the chosen unit sets TempMultiplier, which travels
''' with each grid row in a hidden column. SavePurchase converts every row to base units, writes
''' header and detail rows, raises stock and updates prices. When EditPurchaseID is set before the
''' form loads, LoadPurchaseData fills the screen and the Old* fields, and SavePurchase uses them to
''' undo the earlier stock and supplier balance before writing again.
''' </summary>
Public Class frmPurchase

    ' --- PUBLIC VARIABLES FOR EDIT MODE ---
    Public EditPurchaseID As Integer = 0
    ''' <summary>
    ''' Grand total of the reopened purchase, taken in LoadPurchaseData; SavePurchase subtracts it
    ''' from the old supplier's balance when the old payment type was Credit.
    ''' </summary>
    Private OldAmount As Decimal = 0
    ''' <summary>
    ''' Payment type of the reopened purchase; SavePurchase compares it case-insensitively with
    ''' "CREDIT" to decide whether the supplier balance is reversed.
    ''' </summary>
    Private OldPaymentType As String = ""
    ''' <summary>
    ''' The reversal targets this supplier, while the new write uses SelectedSupplierID; zero skips
    ''' the balance reversal.
    ''' </summary>
    Private OldSupplierID As Integer = 0
    ''' <summary>
    ''' Stored bill path from the header, written back unchanged on update unless a new file was
    ''' picked.
    ''' </summary>
    Private OldUploadedFile As String = ""

    ' --- GLOBAL VARIABLES ---
    Private SelectedSupplierID As Integer = 0
    ''' <summary>
    ''' Zero means no product is loaded in the entry row; AddItemToGrid does nothing then, and
    ''' ClearEntryFields resets it to zero.
    ''' </summary>
    Private SelectedProdID As Integer = 0
    ''' <summary>
    ''' Local path picked in AttachFile; SavePurchase copies it into the PurchaseDocs folder only if
    ''' the file still exists at save time.
    ''' </summary>
    Private UploadedFile As String = ""
    ''' <summary>
    ''' Used both ways: product cost is multiplied by 1.05 for display, and entered inclusive totals
    ''' are divided by 1.05 to get net amounts, e.g. 105.00 becomes 100.00 net and 5.00 VAT.
    ''' </summary>
    Private VAT_RATE As Decimal = 0.05
    ' Variables to track multipliers
    Private TempMultiplier As Decimal = 1

    ''' <summary>
    ''' Controls are created in code, so SetupLayout must run before anything touches them; the
    ''' edit-mode branch runs last so LoadPurchaseData fills controls that already exist and
    ''' overwrites the defaults set here.
    ''' </summary>
    Private Sub frmPurchase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Purchase Entry (1024x768 Optimized)"
        Me.Size = New Size(1200, 800) ' Adjusted optimized width
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.WhiteSmoke
        Me.KeyPreview = True

        SetupLayout()
        ApplyTheme(Me)

        ' Defaults for a new purchase: today's date and index 1, which is "Card" in the list
        ' SetupLayout fills.
        dtpDate.Value = Now()
        cmbPaymentType.SelectedIndex = 1
        ' Runs before any save so the detail INSERT, which names expiry_date and rem_qty, finds
        ' both columns.
        EnsureExpiryColumnExists() ' Ensure Database has the column

        ' EDIT MODE CHECK
        If EditPurchaseID > 0 Then
            Me.Text = "Edit Purchase Entry - ID: " & EditPurchaseID
            btnSave.Text = "💾 UPDATE"
            btnSave.BackColor = Color.DarkOrange
            LoadPurchaseData()
        End If

        ' Focus starts on the barcode box so the first scan or Enter goes straight to product
        ' lookup.
        Me.ActiveControl = txtBarcode
    End Sub


    ' --- DATABASE CHECK FOR EXPIRY COLUMN ---
    Private Sub EnsureExpiryColumnExists()
        Try
            If ConnectDB() Then
                ' SHOW COLUMNS with LIKE returns one row per matching column, so ExecuteScalar
                ' gives Nothing only when the column is missing; only then is it added, so repeat
                ' runs add nothing.
                Dim cmd As New MySqlCommand("SHOW COLUMNS FROM purchase_details LIKE 'expiry_date'", dbConn)
                Dim res = cmd.ExecuteScalar()

                If res Is Nothing Then
                    ' Nullable, so existing detail rows stay valid and rows without an expiry
                    ' store NULL.
                    Dim alterCmd As New MySqlCommand("ALTER TABLE purchase_details ADD COLUMN expiry_date DATE NULL", dbConn)
                    alterCmd.ExecuteNonQuery()
                End If

                Dim cmdRem As New MySqlCommand("SHOW COLUMNS FROM purchase_details LIKE 'rem_qty'", dbConn)
                Dim resRem = cmdRem.ExecuteScalar()

                If resRem Is Nothing Then
                    ' Three decimals; SavePurchase fills it with the same base-unit quantity as
                    ' qty when a detail row is written.
                    Dim alterCmdRem As New MySqlCommand("ALTER TABLE purchase_details ADD COLUMN rem_qty DECIMAL(10,3) NULL", dbConn)
                    alterCmdRem.ExecuteNonQuery()
                End If
            End If
        Catch
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the docked panels and the grid by hand and wires each input's key handlers, so Enter
    ''' moves through the header and entry fields in a fixed order.
    ''' </summary>
    Private Sub SetupLayout()
        ' ================= TOP HEADER PANEL =================
        Dim TopPanel As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Me.Controls.Add(TopPanel)

        ' Local helper that places a bold caption at y 15 above a header input, which sits at y
        ' 38.
        Dim AddHeaderLabel = Sub(txt As String, x As Integer)
                                 Dim l As New Label With {.Text = txt, .Location = New Point(x, 15), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
                                 TopPanel.Controls.Add(l)
                             End Sub

        AddHeaderLabel("Supplier (F3):", 20)
        ' Enter here opens the supplier list instead of moving focus; see Supplier_KeyDown.
        txtSupplier = New TextBox With {.Location = New Point(20, 38), .Width = 250}
        SetPlaceholder(txtSupplier, "Hit ENTER to Search")
        AddHandler txtSupplier.KeyDown, AddressOf Supplier_KeyDown
        TopPanel.Controls.Add(txtSupplier)

        AddHeaderLabel("Inv Ref #:", 300)
        txtInvoiceNo = New TextBox With {.Location = New Point(300, 38), .Width = 150}
        AddHandler txtInvoiceNo.KeyDown, AddressOf EnterNext
        TopPanel.Controls.Add(txtInvoiceNo)

        AddHeaderLabel("Bill Date:", 470)
        dtpDate = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(470, 38), .Width = 120}
        AddHandler dtpDate.KeyDown, AddressOf EnterNext
        TopPanel.Controls.Add(dtpDate)

        AddHeaderLabel("Payment Mode:", 610)
        cmbPaymentType = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(610, 38), .Width = 120}
        ' Order matters: Load and ResetFullForm select index 1, and the save reversal looks for
        ' the text "Credit".
        cmbPaymentType.Items.AddRange(New String() {"Cash", "Card", "Credit"})
        AddHandler cmbPaymentType.KeyDown, AddressOf EnterNext
        TopPanel.Controls.Add(cmbPaymentType)

        btnAttach = New Button With {.Text = "📎 ATTACH BILL", .Location = New Point(750, 34), .Size = New Size(100, 30), .BackColor = Color.SteelBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnAttach.Click, AddressOf AttachFile
        TopPanel.Controls.Add(btnAttach)

        lblFilePath = New Label With {.Text = "", .Location = New Point(860, 42), .AutoSize = True}
        TopPanel.Controls.Add(lblFilePath)

        ' ================= ENTRY PANEL =================
        Dim EntryPanel As New Panel With {.Dock = DockStyle.Top, .Height = 110, .BackColor = Color.FromArgb(230, 240, 255)}
        Me.Controls.Add(EntryPanel)

        Dim AddEntryLabel = Sub(txt As String, x As Integer, y As Integer)
                                Dim l As New Label With {.Text = txt, .Location = New Point(x, y), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
                                EntryPanel.Controls.Add(l)
                            End Sub

        ' Row 1
        AddEntryLabel("BARCODE:", 20, 10)
        ' Enter with a code looks the product up; Enter on an empty box opens the product list.
        txtBarcode = New TextBox With {.Location = New Point(20, 30), .Width = 150, .Font = New Font("Consolas", 11), .BackColor = Color.YellowGreen}
        AddHandler txtBarcode.KeyDown, AddressOf Barcode_KeyDown
        EntryPanel.Controls.Add(txtBarcode)

        AddEntryLabel("Item Name:", 180, 10)
        ' Read-only, so the name only ever comes from a product lookup or a row being edited.
        txtItemName = New TextBox With {.Location = New Point(180, 30), .Width = 350, .ReadOnly = True, .BackColor = Color.WhiteSmoke}
        EntryPanel.Controls.Add(txtItemName)

        AddEntryLabel("Unit:", 540, 10)
        ' DropDownList, so only units loaded by LoadEntryUnits can be chosen; a committed change
        ' reloads cost, sale price and multiplier.
        cmbUnit = New ComboBox With {.Location = New Point(540, 30), .Width = 90, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        AddHandler cmbUnit.SelectionChangeCommitted, AddressOf cmbUnit_SelectionChangeCommitted
        AddHandler cmbUnit.KeyDown, AddressOf cmbUnit_KeyDown
        EntryPanel.Controls.Add(cmbUnit)

        AddEntryLabel("Expiry:", 645, 10)
        ' ShowCheckBox with Checked False means no expiry by default; AddItemToGrid stores an
        ' expiry only when the box is ticked.
        dtpExpiry = New DateTimePicker With {.Location = New Point(645, 30), .Width = 100, .Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
        AddHandler dtpExpiry.KeyDown, AddressOf Expiry_KeyDown
        EntryPanel.Controls.Add(dtpExpiry)

        ' Row 2
        AddEntryLabel("Qty:", 20, 60)
        txtQty = New TextBox With {.Location = New Point(20, 78), .Width = 60, .Text = "1", .TextAlign = HorizontalAlignment.Center}
        AddHandler txtQty.KeyDown, AddressOf EnterNextControl
        ' Qty and cost both recompute the inclusive line total while the total box does not have
        ' focus.
        AddHandler txtQty.TextChanged, AddressOf CalculateLineTotal
        EntryPanel.Controls.Add(txtQty)

        AddEntryLabel("Cost Single:", 100, 60)
        txtCostSingle = New TextBox With {.Location = New Point(100, 78), .Width = 100, .TextAlign = HorizontalAlignment.Right}
        AddHandler txtCostSingle.KeyDown, AddressOf EnterNextControl
        AddHandler txtCostSingle.TextChanged, AddressOf CalculateLineTotal
        EntryPanel.Controls.Add(txtCostSingle)

        AddEntryLabel("Sale Price:", 210, 60)
        txtSalePrice = New TextBox With {.Location = New Point(210, 78), .Width = 100, .TextAlign = HorizontalAlignment.Right, .BackColor = Color.Ivory}
        AddHandler txtSalePrice.KeyDown, AddressOf EnterNextControl
        EntryPanel.Controls.Add(txtSalePrice)

        ' Update All Checkbox
        chkUpdateAllPrices = New CheckBox With {
            .Text = "Update All",
            .Location = New Point(210, 60),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 7, FontStyle.Bold)
        }
        EntryPanel.Controls.Add(chkUpdateAllPrices)

        AddEntryLabel("Total (Incl):", 320, 60)
        ' The total is editable: typing here back-computes the single cost, and this value, not
        ' the single cost, is what AddItemToGrid stores.
        txtTotal = New TextBox With {.Location = New Point(320, 78), .Width = 100, .TextAlign = HorizontalAlignment.Right, .BackColor = Color.White}
        AddHandler txtTotal.KeyDown, AddressOf EnterNextControl
        AddHandler txtTotal.TextChanged, AddressOf txtTotal_TextChanged
        EntryPanel.Controls.Add(txtTotal)

        ' Action Buttons
        btnAdd = New Button With {.Text = "⬇ ADD", .Location = New Point(440, 72), .Size = New Size(90, 35), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnAdd.Click, AddressOf AddItemToGrid
        EntryPanel.Controls.Add(btnAdd)

        btnEdit = New Button With {.Text = "✎ EDIT", .Location = New Point(535, 72), .Size = New Size(90, 35), .BackColor = Color.Orange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnEdit.Click, AddressOf EditItemFromGrid
        EntryPanel.Controls.Add(btnEdit)

        btnRemove = New Button With {.Text = "❌ REM", .Location = New Point(630, 72), .Size = New Size(90, 35), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnRemove.Click, AddressOf RemoveItemFromGrid
        EntryPanel.Controls.Add(btnRemove)

        btnClearEntry = New Button With {.Text = "↺ CLR", .Location = New Point(725, 72), .Size = New Size(70, 35), .BackColor = Color.Gray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnClearEntry.Click, AddressOf ClearEntryFields
        EntryPanel.Controls.Add(btnClearEntry)
        ' ================= BOTTOM PANEL =================
        Dim pnlBottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 80, .BackColor = Color.FromArgb(161, 166, 176)}
        Me.Controls.Add(pnlBottom)

        lblTotalExcl = CreateLabel("Net: 0.00", 20, 10, pnlBottom, False)
        lblTotalVAT = CreateLabel("VAT: 0.00", 20, 30, pnlBottom, False)
        lblGrandTotal = CreateLabel("PAYABLE: 0.00", 20, 50, pnlBottom, True)

        ' btnQuickPurchase is declared WithEvents, so assigning it also connects
        ' btnQuickPurchase_Click through its Handles clause; with the AddHandler below, a click
        ' runs both that handler and ResetFullForm.
        btnQuickPurchase = New Button With {
            .Text = "📄QUICK PURCHASE",
            .Size = New Size(180, 50),
            .Location = New Point(410, 15),
            .BackColor = Color.SteelBlue,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Visible = False
        }
        AddHandler btnQuickPurchase.Click, AddressOf ResetFullForm
        pnlBottom.Controls.Add(btnQuickPurchase)

        btnSave = New Button With {.Text = "SAVE", .Size = New Size(120, 50), .Location = New Point(320, 15), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnSave.Click, AddressOf SavePurchase
        pnlBottom.Controls.Add(btnSave)

        btnClear = New Button With {.Text = "📄 NEW PURCHASE", .Size = New Size(120, 50), .Location = New Point(460, 15), .BackColor = Color.SteelBlue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnClear.Click, AddressOf ResetFullForm
        pnlBottom.Controls.Add(btnClear)

        ' ================= FINAL ORDER & GRID SETUP =================
        gridItems = New DataGridView With {.Dock = DockStyle.Fill, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None, .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        SetupGridColumns()
        AddHandler gridItems.KeyDown, AddressOf Grid_KeyDown
        Me.Controls.Add(gridItems)
        ' The Fill-docked grid is brought to the front so it is laid out last and takes only the
        ' space left between the top panels and the bottom panel.
        gridItems.BringToFront()
    End Sub


    ''' <summary>
    ''' Creates a red label on the given panel: 14 pt bold when bold is set, otherwise 11 pt
    ''' regular.
    ''' </summary>
    Public Function CreateLabel(txt As String, x As Integer, y As Integer, p As Panel, Optional bold As Boolean = False) As Label
        Dim l As New Label With {.Text = txt, .Location = New Point(x, y), .AutoSize = True, .ForeColor = Color.Red, .Font = New Font("Segoe UI", If(bold, 14, 11), If(bold, FontStyle.Bold, FontStyle.Regular))}
        p.Controls.Add(l)
        Return l
    End Function


    ''' <summary>
    ''' On OK it clears the screen through the event-handler overload of ResetFullForm, which still
    ''' asks first when rows or a supplier are present.
    ''' </summary>
    Private Sub btnQuickPurchase_Click(sender As Object, e As EventArgs) Handles btnQuickPurchase.Click
        Dim frm As New frmQuickPurchase()
        If frm.ShowDialog() = DialogResult.OK Then
            ResetFullForm(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Column names are the keys every other method reads, and the Rows.Add calls in AddItemToGrid
    ''' and LoadPurchaseData pass values in this exact order, so reordering columns means changing
    ''' both.
    ''' </summary>
    Public Sub SetupGridColumns()
        gridItems.Columns.Clear()
        gridItems.Columns.Add("prod_id", "ID") : gridItems.Columns("prod_id").Visible = False
        gridItems.Columns.Add("barcode", "Barcode")
        gridItems.Columns.Add("name", "Item Name") : gridItems.Columns("name").Width = 200
        gridItems.Columns.Add("unit", "Unit") : gridItems.Columns("unit").Width = 80
        gridItems.Columns.Add("qty", "Qty")

        gridItems.Columns.Add("cost", "Cost (Excl)")
        gridItems.Columns.Add("sale_price", "Sale Price")
        gridItems.Columns.Add("total", "Total (Excl)")
        gridItems.Columns.Add("colTotalIncl", "Total (Incl)")
        gridItems.Columns.Add("expiry", "Expiry")

        ' Hidden multiplier: base units per entered unit, 1 for the base unit; SavePurchase uses
        ' it to convert quantity, cost and sale price to base units.
        gridItems.Columns.Add("multiplier", "Multiplier") : gridItems.Columns("multiplier").Visible = False

        ' Indexes 4 to 7 are qty, cost, sale_price and total, shown with two decimals; the
        ' inclusive total at index 8 keeps default formatting.
        For colIndex As Integer = 4 To 7
            gridItems.Columns(colIndex).DefaultCellStyle.Format = "N2"
        Next
    End Sub

    ''' <summary>
    ''' Only an OK result changes SelectedSupplierID, which SavePurchase requires to be non-zero.
    ''' </summary>
    Private Sub Supplier_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True

            Dim frm As New frmSupplierList()
            If frm.ShowDialog() = DialogResult.OK Then
                SelectedSupplierID = frm.SelectedID
                txtSupplier.Text = frm.SelectedName
                txtInvoiceNo.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' On the payment combo Enter jumps straight to Save; elsewhere it sends Tab, so the next stop
    ''' follows the tab order.
    ''' </summary>
    Private Sub EnterNext(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True

            If sender Is cmbPaymentType Then
                btnSave.Focus()
            Else
                SendKeys.Send("{TAB}")
            End If
        End If
    End Sub

    Private Sub Barcode_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True

            ' Trimmed, so a box holding only spaces counts as empty and opens the product list.
            Dim bc As String = txtBarcode.Text.Trim()

            ' If the field is empty, instantly open the product list searchbox!
            If bc = "" Then
                Dim frmList As New frmProductList()
                If frmList.ShowDialog() = DialogResult.OK Then
                    LoadProductByID(frmList.SelectedID)
                End If
            Else
                ' Otherwise run the normal barcode lookup logic
                SearchProductByCode(bc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds an active product whose barcode or item code equals the text, fills the entry row with
    ''' VAT-inclusive cost and current sale price, then loads its units with the base unit selected.
    ''' </summary>
    Public Sub SearchProductByCode(code As String)
        Try
            If ConnectDB() Then
                ' base_unit comes from a subquery, so a product with no matching unit gives NULL
                ' and falls back to "PCS" below.
                Dim cmd As New MySqlCommand("SELECT p.*, (SELECT unit_name FROM units WHERE unit_id = p.unit_id) as base_unit FROM products p WHERE (p.barcode=@c OR p.item_code=@c) AND p.is_active=1", dbConn)
                cmd.Parameters.AddWithValue("@c", code)
                Dim rs = cmd.ExecuteReader()
                If rs.Read() Then
                    SelectedProdID = rs("prod_id")
                    txtItemName.Text = rs("item_name").ToString()

                    ' Calculate Cost WITH VAT
                    Dim rawCost As Decimal = GetSafeDec(rs("purchase_price"))
                    Dim rawSalePrice As Decimal = GetSafeDec(rs("sale_price"))

                    ' Example: purchase_price 10.00 shows as 10.50 with VAT_RATE 0.05.
                    Dim costWithVat As Decimal = rawCost * (1 + VAT_RATE)
                    txtCostSingle.Text = costWithVat.ToString("N2")
                    txtSalePrice.Text = rawSalePrice.ToString("N2")

                    Dim baseUnit = If(IsDBNull(rs("base_unit")), "PCS", rs("base_unit").ToString())
                    TempMultiplier = 1 ' Reset to base
                    ' The reader is closed before LoadEntryUnits because that runs another command
                    ' on the shared connection, and MySql.Data allows only one open reader per
                    ' connection.
                    rs.Close()

                    LoadEntryUnits(SelectedProdID, baseUnit)
                    cmbUnit.Focus()

                    ' AUTO OPEN DROPDOWN IF MULTIPLE UNITS EXIST
                    If cmbUnit.Items.Count > 1 Then
                        ' BeginInvoke defers opening the list until the current message is
                        ' handled, after the focus move to cmbUnit has taken effect.
                        Me.BeginInvoke(Sub()
                                           cmbUnit.DroppedDown = True
                                       End Sub)
                    End If
                Else
                    rs.Close()
                    MsgBox("Item not found!")
                    txtBarcode.SelectAll()
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub


    ''' <summary>
    ''' Same fill as SearchProductByCode, but keyed by the ID from the product list, with no
    ''' is_active filter, and it also writes the product's barcode into the barcode box; a missing
    ''' ID shows no message.
    ''' </summary>
    Public Sub LoadProductByID(id As Integer)
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT p.*, (SELECT unit_name FROM units WHERE unit_id = p.unit_id) as base_unit FROM products p WHERE prod_id=" & id, dbConn)
                Dim rs = cmd.ExecuteReader()
                If rs.Read() Then
                    SelectedProdID = id
                    txtBarcode.Text = rs("barcode").ToString()
                    txtItemName.Text = rs("item_name").ToString()
                    Dim rawCost As Decimal = GetSafeDec(rs("purchase_price"))
                    Dim rawSalePrice As Decimal = GetSafeDec(rs("sale_price"))
                    Dim costWithVat As Decimal = rawCost * (1 + VAT_RATE)
                    txtCostSingle.Text = costWithVat.ToString("N2")
                    txtSalePrice.Text = rawSalePrice.ToString("N2")
                    Dim baseUnit = If(IsDBNull(rs("base_unit")), "PCS", rs("base_unit").ToString())
                    ' Starts at 1 because LoadEntryUnits selects the base unit; only a committed
                    ' unit change sets another value.
                    TempMultiplier = 1
                    rs.Close()
                    LoadEntryUnits(SelectedProdID, baseUnit)
                    cmbUnit.Focus()
                    If cmbUnit.Items.Count > 1 Then
                        Me.BeginInvoke(Sub()
                                           cmbUnit.DroppedDown = True
                                       End Sub)
                    End If
                Else
                    rs.Close()
                End If
            End If
        Catch
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Takes the inclusive line total from txtTotal, not the single cost, and derives net figures
    ''' from it; an unloaded product or a zero or negative quantity or total returns without adding.
    ''' </summary>
    Public Sub AddItemToGrid(sender As Object, e As EventArgs)
        If SelectedProdID = 0 Then Return
        Dim qty As Decimal = GetSafeDec(txtQty.Text)
        Dim lineTotalIncl As Decimal = GetSafeDec(txtTotal.Text) ' This is Total (Incl. VAT) from user input

        If qty <= 0 Or lineTotalIncl <= 0 Then Return

        ' Example: a total of 105.00 for 2 pieces gives 100.00 net and a net single cost of 50.00.
        Dim lineTotalExcl As Decimal = lineTotalIncl / (1 + VAT_RATE)
        Dim costExcl As Decimal = lineTotalExcl / qty

        Dim expVal As String = ""
        ' ISO text so SavePurchase and EditItemFromGrid can turn it back into a date with
        ' Convert.ToDateTime; an empty string means no expiry.
        If dtpExpiry.Checked Then expVal = dtpExpiry.Value.ToString("yyyy-MM-dd")

        ' Add row: [prod_id, barcode, name, unit, qty, costExcl, sale_price, total, colTotalIncl, expiry, mult]
        gridItems.Rows.Add(SelectedProdID, txtBarcode.Text, txtItemName.Text, cmbUnit.Text, qty, costExcl, GetSafeDec(txtSalePrice.Text), lineTotalExcl, lineTotalIncl, expVal, TempMultiplier)

        CalculateTotals()
        ' Clearing resets SelectedProdID and TempMultiplier, so the next row cannot inherit this
        ' row's unit multiplier.
        ClearEntryFields(Nothing, Nothing)
        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' Also the CLR button handler; resets only the entry row and leaves supplier, header fields
    ''' and grid untouched.
    ''' </summary>
    Public Sub ClearEntryFields(sender As Object, e As EventArgs)
        ' Reset Entry
        SelectedProdID = 0
        TempMultiplier = 1 ' Reset to base
        txtBarcode.Clear()
        txtItemName.Clear()
        If cmbUnit IsNot Nothing Then cmbUnit.Items.Clear()
        txtQty.Text = "1"
        txtCostSingle.Clear()
        txtSalePrice.Clear()
        ' Cleared last because the qty and cost changes above each rewrite it through
        ' CalculateLineTotal.
        txtTotal.Clear()
        dtpExpiry.Value = Now
        dtpExpiry.Checked = False
        txtBarcode.Focus()
    End Sub

    ''' <summary>
    ''' Sums net and inclusive totals over all rows and shows VAT as their difference, e.g. rows of
    ''' 105.00 and 52.50 inclusive (100.00 and 50.00 net) show Net 150.00, VAT 7.50, Payable 157.50.
    ''' </summary>
    Public Sub CalculateTotals()
        Dim totalExcl As Decimal = 0 ' Column 7 holds Net (Excl) total
        Dim totalIncl As Decimal = 0
        Dim vatAmount As Decimal = 0

        For Each row As DataGridViewRow In gridItems.Rows
            totalExcl += Convert.ToDecimal(row.Cells("total").Value)
            totalIncl += Convert.ToDecimal(row.Cells("colTotalIncl").Value)
        Next

        ' Purchase Logic: VAT is the difference between Total (Incl.) and Total (Excl.)
        vatAmount = totalIncl - totalExcl

        lblTotalExcl.Text = "Net: " & totalExcl.ToString("N2")
        lblTotalVAT.Text = "VAT: " & vatAmount.ToString("N2")
        lblGrandTotal.Text = "PAYABLE: " & totalIncl.ToString("N2")
    End Sub

    ''' <summary>
    ''' Keeps the picked path in UploadedFile and shows only the file name; nothing is copied until
    ''' SavePurchase.
    ''' </summary>
    Public Sub AttachFile(sender As Object, e As EventArgs)
        Dim ofd As New OpenFileDialog() : ofd.Filter = "Images|*.jpg;*.png;*.pdf"
        If ofd.ShowDialog() = DialogResult.OK Then UploadedFile = ofd.FileName : lblFilePath.Text = Path.GetFileName(UploadedFile)
    End Sub

    ''' <summary>
    ''' Checks supplier, invoice number and at least one row, asks for confirmation, then runs every
    ''' database write in one transaction on the shared connection; in edit mode it undoes the old
    ''' purchase before writing the header and details afresh.
    ''' </summary>
    Public Sub SavePurchase(sender As Object, e As EventArgs)
        If SelectedSupplierID = 0 Then MsgBox("Please select a Supplier.") : txtSupplier.Focus() : Return
        If txtInvoiceNo.Text.Trim() = "" Then MsgBox("Please enter the Invoice Number.") : txtInvoiceNo.Focus() : Return
        If gridItems.Rows.Count = 0 Then MsgBox("Please add items to the list.") : Return

        Dim saveMsg As String = If(EditPurchaseID > 0, "Update this purchase? Inventory levels will be adjusted.", "Save this purchase? Inventory will be updated.")
        If MsgBox(saveMsg, MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Return
        Me.Cursor = Cursors.WaitCursor

        ' Declare transaction outside Try so it exists in Catch
        Dim trans As MySqlTransaction = Nothing

        ' The outer Try catches failures outside the transaction, such as connecting; the inner
        ' Try owns the transaction and rolls it back on any error.
        Try
            If ConnectDB() Then

                ' Every command below is created with trans, so stock, price, header, detail and
                ' ledger changes are committed or rolled back together.
                trans = dbConn.BeginTransaction()

                Try

                    ' 1. REVERSE OLD TRANSACTION LOGIC (IF EDITING)
                    If EditPurchaseID > 0 Then
                        ' A. Get old items to subtract exactly as many pieces. Skip "General Items"
                        Dim sqlItems As String = "SELECT d.prod_id, d.qty, p.item_name FROM purchase_details d JOIN products p ON d.prod_id = p.prod_id WHERE d.purchase_id=" & EditPurchaseID
                        ' Stored detail quantities are already in base units, so subtracting them
                        ' matches what the last save added; rows for a product named "General
                        ' Items" are left out of the subtraction.
                        Using cmdItems As New MySqlCommand(sqlItems, dbConn, trans)
                            Using rdrItems As MySqlDataReader = cmdItems.ExecuteReader()
                                ' The reader is drained into a list and closed first because the
                                ' UPDATE commands below need the same connection, which can hold
                                ' only one open reader.
                                Dim oldItems As New List(Of KeyValuePair(Of Integer, Decimal))
                                While rdrItems.Read()
                                    If rdrItems("item_name").ToString() <> "General Items" Then
                                        oldItems.Add(New KeyValuePair(Of Integer, Decimal)(Convert.ToInt32(rdrItems("prod_id")), Convert.ToDecimal(rdrItems("qty"))))
                                    End If
                                End While
                                rdrItems.Close()

                                For Each item In oldItems
                                    Dim sqlRemStock As String = "UPDATE products SET stock_qty = stock_qty - @qty WHERE prod_id = @pid"
                                    Using cmdRemStock As New MySqlCommand(sqlRemStock, dbConn, trans)
                                        cmdRemStock.Parameters.AddWithValue("@qty", item.Value)
                                        cmdRemStock.Parameters.AddWithValue("@pid", item.Key)
                                        cmdRemStock.ExecuteNonQuery()
                                    End Using
                                Next
                            End Using
                        End Using

                        ' B. Reverse Ledger / Supplier Balance
                        If OldPaymentType.ToUpper() = "CREDIT" And OldSupplierID > 0 Then
                            ' Runs only when the loaded payment type was Credit and a supplier was
                            ' loaded; OldAmount is taken from that original supplier even if the
                            ' header now names another.
                            Dim sqlRevLedger As New MySqlCommand("UPDATE suppliers SET balance = balance - @gt WHERE supp_id=@sid", dbConn, trans)
                            sqlRevLedger.Parameters.AddWithValue("@gt", OldAmount)
                            sqlRevLedger.Parameters.AddWithValue("@sid", OldSupplierID)
                            sqlRevLedger.ExecuteNonQuery()
                        End If
                        ' C. Delete old ledger & details link
                        Dim sqlDelLedger As New MySqlCommand("DELETE FROM supplier_ledger WHERE purchase_id = @pid", dbConn, trans)
                        ' Ledger entries and detail rows for the purchase are deleted so the
                        ' inserts below replace them; the header row is kept and updated, so the
                        ' purchase ID stays the same.
                        sqlDelLedger.Parameters.AddWithValue("@pid", EditPurchaseID)
                        sqlDelLedger.ExecuteNonQuery()

                        Dim sqlDelDet As New MySqlCommand("DELETE FROM purchase_details WHERE purchase_id = @pid", dbConn, trans)
                        sqlDelDet.Parameters.AddWithValue("@pid", EditPurchaseID)
                        sqlDelDet.ExecuteNonQuery()
                    End If

                    ' 2. FILE UPLOAD HANDLING
                    ' Use the newly selected file if it exists. Otherwise use the old file path.
                    Dim finalFilePath As String = OldUploadedFile
                    ' A newly picked file is copied only if it still exists; otherwise the old
                    ' path, empty for a new purchase, is written back.
                    If UploadedFile <> "" AndAlso File.Exists(UploadedFile) Then
                        Dim projectFolder = Path.Combine(Application.StartupPath, "PurchaseDocs")
                        If Not Directory.Exists(projectFolder) Then Directory.CreateDirectory(projectFolder)
                        ' A second-resolution timestamp prefix keeps copies of same-named files
                        ' apart; File.Copy with overwrite True covers a clash within the same
                        ' second.
                        finalFilePath = Path.Combine(projectFolder, DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Path.GetFileName(UploadedFile))
                        File.Copy(UploadedFile, finalFilePath, True)
                    End If

                    ' 3. NEW TRANSACTION LOGIC
                    Dim sumNet As Decimal = 0
                    ' Header totals are recomputed from the grid, not read from the labels, using
                    ' the same net and inclusive split as CalculateTotals.
                    Dim sumGrand As Decimal = 0
                    For Each row As DataGridViewRow In gridItems.Rows
                        sumNet += Convert.ToDecimal(row.Cells("total").Value)
                        sumGrand += Convert.ToDecimal(row.Cells("colTotalIncl").Value)
                    Next
                    Dim sumVat As Decimal = sumGrand - sumNet
                    Dim newID As Long = 0

                    If EditPurchaseID > 0 Then
                        Dim sqlUpdateH As String = "UPDATE purchase_header SET supp_id=@sid, supp_inv_no=@inv, txn_date=@date, total_amount_excl_vat=@net, total_vat_amount=@vat, grand_total=@grand, payment_type=@pay, bill_image_path=@img, user_id=@uid WHERE purchase_id=@pid"
                        Dim cmdH As New MySqlCommand(sqlUpdateH, dbConn, trans)
                        cmdH.Parameters.AddWithValue("@sid", SelectedSupplierID)
                        cmdH.Parameters.AddWithValue("@inv", txtInvoiceNo.Text)
                        cmdH.Parameters.AddWithValue("@date", dtpDate.Value)
                        cmdH.Parameters.AddWithValue("@net", sumNet)
                        cmdH.Parameters.AddWithValue("@vat", sumVat)
                        cmdH.Parameters.AddWithValue("@grand", sumGrand)
                        cmdH.Parameters.AddWithValue("@pay", cmbPaymentType.Text)
                        cmdH.Parameters.AddWithValue("@img", finalFilePath)
                        cmdH.Parameters.AddWithValue("@uid", modSettings.CurrentUserID)
                        cmdH.Parameters.AddWithValue("@pid", EditPurchaseID)
                        cmdH.ExecuteNonQuery()
                        ' The existing ID is reused so the new details and ledger entry attach to
                        ' the same purchase.
                        newID = EditPurchaseID
                    Else
                        ' The INSERT and SELECT LAST_INSERT_ID() run as one batch in the same
                        ' session, so ExecuteScalar returns the new header's key.
                        Dim sqlInsertH As String = "INSERT INTO purchase_header (supp_id, supp_inv_no, txn_date, total_amount_excl_vat, total_vat_amount, grand_total, payment_type, bill_image_path, user_id, status) VALUES (@sid, @inv, @date, @net, @vat, @grand, @pay, @img, @uid, 'Active'); SELECT LAST_INSERT_ID();"
                        Dim cmdH As New MySqlCommand(sqlInsertH, dbConn, trans)
                        cmdH.Parameters.AddWithValue("@sid", SelectedSupplierID)
                        cmdH.Parameters.AddWithValue("@inv", txtInvoiceNo.Text)
                        cmdH.Parameters.AddWithValue("@date", dtpDate.Value)
                        cmdH.Parameters.AddWithValue("@net", sumNet)
                        cmdH.Parameters.AddWithValue("@vat", sumVat)
                        cmdH.Parameters.AddWithValue("@grand", sumGrand)
                        cmdH.Parameters.AddWithValue("@pay", cmbPaymentType.Text)
                        cmdH.Parameters.AddWithValue("@img", finalFilePath)
                        cmdH.Parameters.AddWithValue("@uid", modSettings.CurrentUserID)
                        newID = Convert.ToInt64(cmdH.ExecuteScalar())
                    End If

                    ' 5. INSERT ITEMS & UPDATE INVENTORY
                    Dim sqlInsDet As String = "INSERT INTO purchase_details (purchase_id, prod_id, qty, rem_qty, cost_price, sale_price, vat_amt, total_amt, expiry_date) VALUES (@pid, @prod, @qty, @rem, @cost, @sprice, @vat, @tot, @exp)"
                    For Each row As DataGridViewRow In gridItems.Rows
                        Dim pID As Integer = row.Cells("prod_id").Value
                        Dim actualPieces As Decimal = Convert.ToDecimal(row.Cells("qty").Value)
                        Dim unitCost As Decimal = Convert.ToDecimal(row.Cells("cost").Value)
                        ' The multiplier stored with the row decides the conversion, not the
                        ' current combo; rows reloaded from a saved purchase carry their pack's.
                        Dim mult As Decimal = Convert.ToDecimal(row.Cells("multiplier").Value) ' STORED MULTIPLIER
                        Dim lineT As Decimal = Convert.ToDecimal(row.Cells("total").Value)
                        Dim lineTIncl As Decimal = Convert.ToDecimal(row.Cells("colTotalIncl").Value)
                        Dim lineV As Decimal = lineTIncl - lineT
                        Dim sPrice As Decimal = Convert.ToDecimal(row.Cells("sale_price").Value)
                        ' Example: a 12-piece pack bought twice at net single cost 120.00 and sale
                        ' price 24.00 gives 24 base pieces, a base cost of 10.00 and a base sale
                        ' price of 2.00.
                        Dim basePrice As Decimal = sPrice / mult ' Standardize sale price

                        ' An empty expiry string stays DBNull, so the column receives NULL.
                        Dim expDateObj As Object = DBNull.Value
                        If Not IsDBNull(row.Cells("expiry").Value) AndAlso row.Cells("expiry").Value.ToString() <> "" Then
                            expDateObj = Convert.ToDateTime(row.Cells("expiry").Value)
                        End If

                        Dim basePieces As Decimal = actualPieces * mult
                        Dim baseUnitCost As Decimal = unitCost / mult ' Cost per base unit

                        Dim cmdDet As New MySqlCommand(sqlInsDet, dbConn, trans)
                        cmdDet.Parameters.AddWithValue("@pid", newID)
                        cmdDet.Parameters.AddWithValue("@prod", pID)
                        cmdDet.Parameters.AddWithValue("@qty", basePieces)
                        ' rem_qty starts equal to the full base quantity.
                        cmdDet.Parameters.AddWithValue("@rem", basePieces) ' TRACKS REMAINING QTY
                        cmdDet.Parameters.AddWithValue("@cost", baseUnitCost)
                        cmdDet.Parameters.AddWithValue("@sprice", basePrice)
                        cmdDet.Parameters.AddWithValue("@vat", lineV)
                        ' total_amt receives the VAT-inclusive line total; LoadPurchaseData
                        ' divides it by 1 + VAT_RATE to rebuild the net column.
                        cmdDet.Parameters.AddWithValue("@tot", lineTIncl)
                        cmdDet.Parameters.AddWithValue("@exp", expDateObj)
                        cmdDet.ExecuteNonQuery()

                        ' This explicitly updates 'sale_price' ONLY if the unit is the base unit (mult = 1)
                        Dim sqlUpdStock As String = "UPDATE products SET stock_qty = stock_qty + @actualPieces, purchase_price = @baseCost, cost_price = @baseCost, sale_price = CASE WHEN @isBase = 1 THEN @sPrice ELSE sale_price END WHERE prod_id = @prod"

                        ' Stock grows by base pieces and both cost columns take the base cost; the
                        ' CASE keeps the product's own sale_price unless the row was entered in
                        ' the base unit.
                        Dim cmdStock As New MySqlCommand(sqlUpdStock, dbConn, trans)
                        cmdStock.Parameters.AddWithValue("@actualPieces", basePieces)
                        cmdStock.Parameters.AddWithValue("@baseCost", baseUnitCost)
                        cmdStock.Parameters.AddWithValue("@sPrice", sPrice)
                        ' Set @isBase to 1 if we are selling the smallest unit (price changes only then)
                        cmdStock.Parameters.AddWithValue("@isBase", If(mult = 1, 1, 0))
                        cmdStock.Parameters.AddWithValue("@prod", pID)
                        cmdStock.ExecuteNonQuery()

                        ' A pack row updates only the packaging whose name equals the row's unit,
                        ' at the price entered for that pack.
                        If mult <> 1 Then
                            ' Update the specific selected packaging price
                            Dim sqlUpdPkgSingle As String = "UPDATE product_packaging SET pack_price = @sPrice WHERE prod_id = @prod AND pack_name = @uName"
                            Dim cmdPkgS As New MySqlCommand(sqlUpdPkgSingle, dbConn, trans)
                            cmdPkgS.Parameters.AddWithValue("@sPrice", sPrice)
                            cmdPkgS.Parameters.AddWithValue("@prod", pID)
                            cmdPkgS.Parameters.AddWithValue("@uName", row.Cells("unit").Value.ToString())
                            cmdPkgS.ExecuteNonQuery()
                        ElseIf mult = 1 AndAlso chkUpdateAllPrices.Checked Then
                            ' If base unit is selected AND "Update All" is checked
                            ' Update ALL packaging sizes proportional to the new base price
                            Dim sqlUpdAll As String = "UPDATE product_packaging SET pack_price = @basePrice * qty_multiplier WHERE prod_id = @prod"
                            ' Example: a base sale price of 2.00 sets a pack with qty_multiplier
                            ' 12 to 24.00.
                            Dim cmdUpdAll As New MySqlCommand(sqlUpdAll, dbConn, trans)
                            cmdUpdAll.Parameters.AddWithValue("@basePrice", sPrice)
                            cmdUpdAll.Parameters.AddWithValue("@prod", pID)
                            cmdUpdAll.ExecuteNonQuery()
                        End If
                    Next

                    ' Gets the open connection and transaction and runs before Commit; newID is
                    ' narrowed to Int32 for its purchase ID argument.
                    PostSupplierLedger(SelectedSupplierID, sumGrand, cmbPaymentType.Text, txtInvoiceNo.Text, Convert.ToInt32(newID), dtpDate.Value, dbConn, trans)
                    ' Logging, cache invalidation and the success dialog below run only after the
                    ' commit has succeeded.
                    trans.Commit()

                    ' --- LOG ACTIVITY ---
                    If EditPurchaseID > 0 Then
                        LogActivity("EDIT_PURCHASE", "Updated Purchase Inv: " & txtInvoiceNo.Text)
                    Else
                        LogActivity("NEW_PURCHASE", "Saved Purchase Inv: " & txtInvoiceNo.Text)
                    End If

                    InvalidateCache()

                    ' MODAL POPUP
                    Dim msgText = If(EditPurchaseID > 0, "Update Completed Successfully!", "Success Saved for " & GlobalCompanyName)
                    Dim successMsg As New frmSuccessModal(msgText)
                    successMsg.ShowDialog()

                    ' AUTO-CLOSE OR RESET
                    If EditPurchaseID > 0 Then
                        ' An edited purchase closes with OK so a caller that used ShowDialog sees
                        ' the result; a new purchase instead clears the screen with no prompt.
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    Else
                        ResetFullForm(True) ' Skip confirm prompt for new purchase
                    End If
                Catch ex As Exception
                    ' Rollback undoes every database write since BeginTransaction, including the
                    ' stock and balance reversal done in edit mode.
                    If trans IsNot Nothing Then trans.Rollback()
                    MsgBox("Transaction Failed (Changes Undone): " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception

            MsgBox("System Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            Me.Cursor = Cursors.Default
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' F10 runs the same checks and save path as the Save button; handled here, it does not reach
    ''' the dashboard, where F10 is Logout.
    ''' </summary>
    Private Sub frmPurchase_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F10 Then
            e.Handled = True
            SavePurchase(Nothing, Nothing)
        End If
    End Sub
#Region "ONE_STEPS"

    ' --- DROPDOWN LOGIC ---
    Private Sub LoadEntryUnits(pid As Integer, defaultUnit As String)
        ' Lists the base unit name and all packaging names for the product, skipping nulls, blanks
        ' and duplicates, then selects defaultUnit.
        If cmbUnit Is Nothing Then Return
        cmbUnit.Items.Clear()

        Try
            If ConnectDB() Then
                ' Combined Query: Base Unit FIRST, then alternative packaging pack names
                Dim sqlAll As String = "SELECT (SELECT unit_name FROM units WHERE unit_id = p.unit_id) AS u_name FROM products p WHERE p.prod_id = @pid " &
                                   "UNION " &
                                   "SELECT pack_name AS u_name FROM product_packaging WHERE prod_id = @pid"

                Dim cmd As New MySqlCommand(sqlAll, dbConn)
                cmd.Parameters.AddWithValue("@pid", pid)

                Dim rs = cmd.ExecuteReader()
                While rs.Read()
                    If Not IsDBNull(rs("u_name")) Then
                        Dim u = rs("u_name").ToString()
                        If u <> "" AndAlso Not cmbUnit.Items.Contains(u) Then
                            cmbUnit.Items.Add(u)
                        End If
                    End If
                End While
                rs.Close()
            End If
        Catch ex As Exception
            ' Ignore error
        Finally
            DisconnectDB()
        End Try

        ' Ensure default unit is in list (in case DB fetch failed or no base unit assigned)
        If Not cmbUnit.Items.Contains(defaultUnit) Then
            ' Added when the query did not return it, e.g. on failure or the "PCS" fallback, so
            ' the Text assignment below always finds a matching item; setting Text in code does
            ' not raise SelectionChangeCommitted, so entry prices stay as they are.
            cmbUnit.Items.Add(defaultUnit)
        End If

        ' Select default
        cmbUnit.Text = defaultUnit
    End Sub

    ''' <summary>
    ''' The base unit gives multiplier 1 and the product's sale price, a pack gives its
    ''' qty_multiplier and pack_price; e.g. purchase_price 10.00 with a 12-piece pack gives cost 10
    ''' × 12 × 1.05 = 126.00.
    ''' </summary>
    Private Sub cmbUnit_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If cmbUnit.Text = "" Or SelectedProdID = 0 Then Return

        ' Fetch Cost based on Selected Unit (handle Base vs Pkg)
        Try
            If ConnectDB() Then
                ' Just get this product's details Base vs Pkg
                Dim sql As String = "SELECT (p.purchase_price * (1 + @vat)) as cost, 1 as multiplier, p.sale_price as s_price " &
                                    "FROM products p " &
                                    "WHERE p.prod_id=@pid AND (SELECT unit_name FROM units WHERE unit_id = p.unit_id)=@u " &
                                    "UNION " &
                                    "SELECT ((p.purchase_price * pk.qty_multiplier) * (1 + @vat)) as cost, pk.qty_multiplier as multiplier, pk.pack_price as s_price " &
                                    "FROM product_packaging pk JOIN products p ON p.prod_id = pk.prod_id " &
                                    "WHERE pk.prod_id=@pid AND pk.pack_name=@u"

                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@pid", SelectedProdID)
                cmd.Parameters.AddWithValue("@u", cmbUnit.Text)
                cmd.Parameters.AddWithValue("@vat", VAT_RATE)

                Dim rs = cmd.ExecuteReader()
                If rs.Read() Then
                    ' Only the first returned row is read; with no match, cost, sale price and
                    ' TempMultiplier keep their previous values.
                    TempMultiplier = Convert.ToDecimal(rs("multiplier"))
                    Dim c = Convert.ToDecimal(rs("cost"))
                    Dim s = GetSafeDec(rs("s_price"))

                    txtCostSingle.Text = c.ToString("N2")
                    txtSalePrice.Text = s.ToString("N2")
                End If
                rs.Close()
            End If
        Catch
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Enter reruns the lookup for the unit now shown, closes the list and moves to quantity, so a
    ''' keyboard pick applies the same multiplier as a mouse pick.
    ''' </summary>
    Private Sub cmbUnit_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            cmbUnit_SelectionChangeCommitted(Nothing, Nothing)
            cmbUnit.DroppedDown = False ' CLOSE DROPDOWN
            txtQty.Focus()
            txtQty.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the inclusive total from quantity and single cost, e.g. 3 × 10.50 = 31.50; the
    ''' Focused check stops it from overwriting a total the user is typing.
    ''' </summary>
    Private Sub CalculateLineTotal(sender As Object, e As EventArgs)
        If txtTotal.Focused Then Exit Sub
        Dim q As Decimal = GetSafeDec(txtQty.Text)
        Dim c As Decimal = GetSafeDec(txtCostSingle.Text)
        txtTotal.Text = (q * c).ToString("N2")
    End Sub

    Private Sub txtTotal_TextChanged(sender As Object, e As EventArgs)
        ' Runs only while the user types in the total box, back-filling the single cost, e.g.
        ' 31.50 for 3 gives 10.50; the new cost raises CalculateLineTotal, which exits because
        ' this box has focus, so the two handlers do not loop.
        If txtTotal.Focused = False Then Exit Sub
        Dim q As Decimal = GetSafeDec(txtQty.Text)
        Dim tIncl As Decimal = GetSafeDec(txtTotal.Text)
        ' Zero or negative quantity leaves the cost unchanged so nothing is divided by zero.
        If q > 0 Then
            txtCostSingle.Text = (tIncl / q).ToString("N2")
        End If
    End Sub

    ''' <summary>
    ''' Removes only the first selected row, then refreshes the totals.
    ''' </summary>
    Public Sub RemoveItemFromGrid(sender As Object, e As EventArgs)
        If gridItems.SelectedRows.Count > 0 Then
            gridItems.Rows.RemoveAt(gridItems.SelectedRows(0).Index)
            CalculateTotals()
            txtBarcode.Focus()
        End If
    End Sub

    Private Sub Grid_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Delete Then RemoveItemFromGrid(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Event-handler form used by the NEW PURCHASE and quick-purchase buttons; it always goes
    ''' through the confirmation check.
    ''' </summary>
    Public Sub ResetFullForm(sender As Object, e As EventArgs)
        ResetFullForm(False)
    End Sub

    Public Sub ResetFullForm(Optional skipConfirm As Boolean = False)
        ' Asks only when something would be lost: rows in the grid or supplier text.
        If Not skipConfirm And (gridItems.Rows.Count > 0 Or txtSupplier.Text <> "") Then
            If MsgBox("Are you sure you want to clear the entire screen and start a new purchase?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Exit Sub
        End If
        ' Reset Edit Mode Variables
        EditPurchaseID = 0
        ' Clearing the Old* fields with EditPurchaseID returns the form to new-purchase mode, so
        ' the next save inserts instead of reversing and updating.
        OldAmount = 0
        OldPaymentType = ""
        OldSupplierID = 0
        OldUploadedFile = ""

        btnSave.Text = "SAVE"
        btnSave.BackColor = Color.SeaGreen
        Me.Text = "Purchase Entry (1024x768 Optimized)"

        SelectedSupplierID = 0
        txtSupplier.Clear()
        ' Undoes the read-only lock set by LoadPurchaseData.
        txtSupplier.ReadOnly = False

        txtInvoiceNo.Clear()
        dtpDate.Value = Now()
        cmbPaymentType.SelectedIndex = 1
        UploadedFile = ""
        lblFilePath.Text = ""

        gridItems.Rows.Clear()
        CalculateTotals()
        ClearEntryFields(Nothing, Nothing)
        txtSupplier.Focus()
    End Sub

    ''' <summary>
    ''' Enter moves from quantity to cost, then sale price, then total; Enter in the total adds the
    ''' row.
    ''' </summary>
    Private Sub EnterNextControl(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            If sender Is txtQty Then txtCostSingle.Focus() : txtCostSingle.SelectAll()
            If sender Is txtCostSingle Then txtSalePrice.Focus() : txtSalePrice.SelectAll()
            If sender Is txtSalePrice Then txtTotal.Focus() : txtTotal.SelectAll()
            If sender Is txtTotal Then AddItemToGrid(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Enter in the expiry picker adds the row at once, using the total already in the entry
    ''' fields.
    ''' </summary>
    Private Sub Expiry_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            AddItemToGrid(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected row back into the entry fields and removes it from the grid, so it must
    ''' be added again to stay in the purchase.
    ''' </summary>
    Public Sub EditItemFromGrid(sender As Object, e As EventArgs)
        If gridItems.SelectedRows.Count = 0 Then Return
        Dim r = gridItems.SelectedRows(0)

        SelectedProdID = Convert.ToInt32(r.Cells("prod_id").Value)
        txtBarcode.Text = r.Cells("barcode").Value.ToString()
        txtItemName.Text = r.Cells("name").Value.ToString()
        ' Selects the row's unit without raising SelectionChangeCommitted, so prices come from the
        ' row, not the database.
        LoadEntryUnits(SelectedProdID, r.Cells("unit").Value.ToString())
        txtQty.Text = r.Cells("qty").Value.ToString()
        ' The cost cell holds the net single cost; the box takes it with VAT, as a new line shows it.
        txtCostSingle.Text = (Convert.ToDecimal(r.Cells("cost").Value) * (1 + VAT_RATE)).ToString("N2")
        txtSalePrice.Text = r.Cells("sale_price").Value.ToString()
        ' Set last because setting quantity and cost above rewrite it through CalculateLineTotal;
        ' AddItemToGrid reads this inclusive total.
        txtTotal.Text = r.Cells("colTotalIncl").Value.ToString() 'Sets the buying price to the Total (Incl.)

        If Not IsDBNull(r.Cells("expiry").Value) AndAlso r.Cells("expiry").Value.ToString() <> "" Then
            dtpExpiry.Value = Convert.ToDateTime(r.Cells("expiry").Value)
            dtpExpiry.Checked = True
        Else
            dtpExpiry.Checked = False
        End If

        ' Restored after LoadEntryUnits so re-adding the row keeps its pack conversion.
        TempMultiplier = Convert.ToDecimal(r.Cells("multiplier").Value)

        gridItems.Rows.Remove(r)
        CalculateTotals()
        txtQty.Focus()
        txtQty.SelectAll()
    End Sub
#End Region

#Region "ONE_STEPS - Edit Mode Method"
    ' --- LOAD DATA FOR EDIT MODE ---
    Private Sub LoadPurchaseData()
        ' Loads the header, then the details, for EditPurchaseID; the header reader is closed
        ' first because both commands use the shared connection.
        Try
            If ConnectDB() Then
                ' 1. Load Header
                Dim sJob As String = "SELECT h.*, s.company_name FROM purchase_header h JOIN suppliers s ON h.supp_id = s.supp_id WHERE h.purchase_id = @pid"
                Using cmd As New MySqlCommand(sJob, dbConn)
                    cmd.Parameters.AddWithValue("@pid", EditPurchaseID)
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            SelectedSupplierID = Convert.ToInt32(reader("supp_id"))
                            OldSupplierID = SelectedSupplierID
                            txtSupplier.Text = reader("company_name").ToString()
                            ' ReadOnly blocks typing, but Enter still reaches Supplier_KeyDown, so
                            ' a supplier can still be picked from the list.
                            txtSupplier.ReadOnly = True ' Don't let them switch supplier easily
                            txtInvoiceNo.Text = reader("supp_inv_no").ToString()
                            dtpDate.Value = Convert.ToDateTime(reader("txn_date"))
                            cmbPaymentType.Text = reader("payment_type").ToString()

                            ' Remember the original values for reversal on save
                            OldAmount = Convert.ToDecimal(reader("grand_total"))
                            OldPaymentType = cmbPaymentType.Text
                            OldUploadedFile = reader("bill_image_path").ToString()

                            If OldUploadedFile <> "" Then lblFilePath.Text = Path.GetFileName(OldUploadedFile)
                        End If
                        reader.Close()
                    End Using
                End Using

                ' 2. Load Details into Grid
                Dim sUsers As String = "SELECT d.*, p.barcode, p.item_name, COALESCE(pk.pack_name, (SELECT unit_name FROM units WHERE unit_id = p.unit_id)) as u_name, COALESCE(pk.qty_multiplier, 1) AS multiplier, COALESCE(pk.pack_price, d.sale_price) AS unit_price FROM purchase_details d JOIN products p ON d.prod_id = p.prod_id " &
                                       "LEFT JOIN product_packaging pk ON pk.pack_id = (SELECT k.pack_id FROM product_packaging k WHERE k.prod_id = d.prod_id AND d.sale_price <> p.sale_price AND ROUND(k.pack_price / k.qty_multiplier, 2) = d.sale_price LIMIT 1) WHERE d.purchase_id = @pid"
                ' Details are stored with base quantity, base cost and base sale price. A line whose
                ' base sale price is not the product's but a pack's price per piece was bought in
                ' that pack: it comes back in the pack with its multiplier; other lines come back
                ' in the base unit with multiplier 1.
                Using cmd2 As New MySqlCommand(sUsers, dbConn)
                    cmd2.Parameters.AddWithValue("@pid", EditPurchaseID)
                    Using reader2 As MySqlDataReader = cmd2.ExecuteReader()
                        gridItems.Rows.Clear()
                        While reader2.Read()
                            Dim pId As Integer = Convert.ToInt32(reader2("prod_id"))
                            Dim bc As String = reader2("barcode").ToString()
                            Dim nm As String = reader2("item_name").ToString()
                            Dim un As String = reader2("u_name").ToString()
                            Dim mult As Decimal = Convert.ToDecimal(reader2("multiplier"))
                            Dim tQty As Decimal = Convert.ToDecimal(reader2("qty")) / mult
                            Dim uCo As Decimal = Convert.ToDecimal(reader2("cost_price")) * mult
                            Dim uSp As Decimal = Convert.ToDecimal(reader2("unit_price"))
                            Dim lTo As Decimal = Convert.ToDecimal(reader2("total_amt"))
                            ' The net total is rebuilt from the stored inclusive total, e.g.
                            ' 105.00 / 1.05 = 100.00.
                            Dim ltEx As Decimal = lTo / (1 + VAT_RATE)

                            Dim ex As String = If(IsDBNull(reader2("expiry_date")), "", Convert.ToDateTime(reader2("expiry_date")).ToString("yyyy-MM-dd"))
                            ' Add to Grid
                            gridItems.Rows.Add(pId, bc, nm, un, tQty, uCo, uSp, ltEx, lTo, ex, mult)
                        End While
                    End Using
                End Using
                ' Totals are refreshed once, after all rows are added.
                CalculateTotals()
            End If
        Catch ex As Exception
            MsgBox("Error loading purchase: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub
#End Region
End Class
