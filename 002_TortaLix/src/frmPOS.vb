Imports MySql.Data.MySqlClient

Public Class frmPOS

    ''' <summary>
    ''' Payment mode used by the quick SETTLE and SETTLE &amp; PRINT buttons. It changes only
    ''' through UpdateSettleMode from the pop-up mode panel. It is expected to be CASH, CARD or
    ''' CREDIT, which are the only values ProcessSettlement turns into an amount when no tender
    ''' figures are passed.
    ''' </summary>
    Private SelectedQuickMode As String = "CASH"

    ''' <summary>
    ''' Id of the restaurant_kot_master row the cart belongs to. 0 means the cart is a new order, so
    ''' the next KOT send inserts a header. Any positive value makes the send update that header
    ''' instead, and lets settlement delete it inside the sale transaction.
    ''' </summary>
    Private CurrentKOTID As Integer = 0

    ''' <summary>
    ''' Set by LoadProducts only when it runs without a search keyword, so it keeps the last browsed
    ''' category while search results are on screen.
    ''' </summary>
    Private currentCategoryID As Integer = 0

    ''' <summary>
    ''' Every category button is built once in LoadCategories and kept here. Paging only moves a
    ''' slice of this list into centerFP2, so the buttons and their click handlers survive page
    ''' changes.
    ''' </summary>
    Private allCategoryButtons As New List(Of Button)
    Private currentCategoryPage As Integer = 0

    ''' <summary>
    ''' Rebuilt from scratch on every LoadProducts call, then sliced per page by DisplayProductPage
    ''' in the same way as the category list.
    ''' </summary>
    Private allProductButtons As New List(Of Button)
    Private currentProductPage As Integer = 0

    ''' <summary>
    ''' Customer 1 acts as the walk-in default throughout. ClearBillNoConfirm resets to it, delivery
    ''' orders refuse to proceed while it is 1 or lower, and credit is posted to a customer balance
    ''' only when it is above 1.
    ''' </summary>
    Private SelectedCustomerID As Integer = 1

    ''' <summary>
    ''' Table chosen for dine-in, 0 when none. It is written to both the KOT header and the sales
    ''' header whatever the service mode.
    ''' </summary>
    Private SelectedTableID As Integer = 0

    ''' <summary>
    ''' Switching service mode does not clear this or SelectedOnlinePlatform. The sales header
    ''' stores the driver only while the mode label shows DELIVERY, and both save routines store the
    ''' platform only while it shows ONLINE.
    ''' </summary>
    Private SelectedDeliveryBoyID As Integer = 0

    Private SelectedOnlinePlatform As String = ""

    ''' <summary>
    ''' Only used to build the first KOT label text in SetupLayout. After the first clear the label
    ''' reads NEW ORDER, and a loaded order shows RUNNING ORDER with its id.
    ''' </summary>
    Private CurrentKOT As String = "1001"

    ''' <summary>
    ''' In-memory cart bound to cartGrid. Every add, edit, load and clear goes through this table,
    ''' and its change events keep the totals labels current.
    ''' </summary>
    Private dtCart As DataTable

    ''' <summary>
    ''' Discount in AED, taken off the item sum before VAT is split out of the remainder.
    ''' UpdateTotals caps it at the items total each time it runs.
    ''' </summary>
    Private _discountAED As Decimal = 0

    ' Public variables to hold final tendered amounts for receipt printing
    Public Shared FinalCashTendered As Decimal = 0D
    ''' <summary>
    ''' Together with FinalCashTendered above, these are Shared, so they belong to the class rather
    ''' than to this window. btnPayment_Click reads the two tender values as soon as frmPaymentPopup
    ''' closes, so they must already hold that payment's amounts at that moment.
    ''' </summary>
    Public Shared FinalCardTendered As Decimal = 0D
    Public Shared FinalChangeAmount As Decimal = 0D

    ' Helper function to calculate how many categories can fit in the POS category area
    Private Function GetGridCapacity(withArrows As Boolean) As Integer
        ' Counts how many 63-pixel category buttons (65 with their 1-pixel margins on each side)
        ' fit in centerFP2. withArrows only chooses between the two fallback numbers; the live
        ' computation is the same either way.
        Try
            Dim itemW As Integer = 65
            Dim itemH As Integer = 65

            ' Get actual container dimensions
            Dim availW As Integer = centerFP2.Width
            Dim availH As Integer = centerFP2.Height

            ' Integer division gives whole cells only. Example: centerFP2 is 200 by 567, so 200\65
            ' = 3 columns and 567\65 = 8 rows, giving a capacity of 24.
            Dim colCount As Integer = availW \ itemW
            Dim rowCount As Integer = availH \ itemH

            ' A panel narrower or shorter than one cell still reports at least one slot, so paging
            ' never works with a page size of zero.
            If colCount <= 0 Then colCount = 1
            If rowCount <= 0 Then rowCount = 1

            Return colCount * rowCount
        Catch
            ' Basic fallback (24 with arrows, 27 without)
            Return If(withArrows, 24, 27)
        End Try
    End Function

    Private Function GetProductGridCapacity() As Integer
        Try
            ' Product buttons are 110 by 100 with 2-pixel margins on each side. rightFP2 is 484 by
            ' 557, so 484\114 = 4 columns and 557\104 = 5 rows give 20, the same as the fallback.
            Dim itemW As Integer = 114 ' 110 + 4 margin
            Dim itemH As Integer = 104 ' 100 + 4 margin

            ' Get actual container dimensions
            Dim availW As Integer = rightFP2.Width
            Dim availH As Integer = rightFP2.Height

            Dim colCount As Integer = availW \ itemW
            Dim rowCount As Integer = availH \ itemH

            If colCount <= 0 Then colCount = 1
            If rowCount <= 0 Then rowCount = 1

            Return colCount * rowCount
        Catch
            Return 20 ' Fixed fallback (5 columns x 4 rows)
        End Try
    End Function

    ''' <summary>
    ''' Load order matters. The cart table must exist before SetupLayout builds cartGrid bound to
    ''' it. SetupLayout must create centerFP2, rightFP2 and the search box before LoadCategories and
    ''' LoadProducts fill them and read their sizes.
    ''' </summary>
    Private Sub frmPOS_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Invalidate cache on load to ensure fresh data (especially latest Sale Price)
        InvalidateCache()

        ' 1. Initialize DataTable
        InitializeCartTable()

        ' 2. Apply Theme
        ApplyTheme(Me)

        ' 3. Window Properties
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
        ' 1024 by 768 replaces the designer client size. The panels in SetupLayout are placed at
        ' offset 10 with 748-pixel heights to fill it.
        Me.Size = New Size(1024, 768)
        Me.CenterToScreen()

        ' 4. Initial Layout Call
        SetupLayout()

        ' 5. Load Data
        LoadCategories()
        LoadProducts()

        ' Log Activity
        LogActivity("POS_OPEN", "User opened the dynamic POS window.")
    End Sub

    ''' <summary>
    ''' The shift prompt runs on Shown, once the window is on screen. Cancelling the shift dialog
    ''' then simply closes the POS.
    ''' </summary>
    Private Sub frmPOS_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        CheckAndPromptShift()
    End Sub

    Private Sub CheckAndPromptShift()
        ' Shift checks apply only when shifts are enabled and the license tier is 3 or higher.
        ' Otherwise the POS opens with no shift at all.
        If GlobalEnableShift AndAlso CurrentLicenseTier >= 3 Then
            LoadActiveShift()
            ' ActiveShiftID is read right after LoadActiveShift, and 0 there is treated as no open
            ' shift. Any result other than OK from frmShiftOpen closes the POS.
            If ActiveShiftID = 0 Then
                Using f As New frmShiftOpen()
                    If f.ShowDialog() <> DialogResult.OK Then Me.Close()
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reached from the SHIFT button, which is built only for tier 3 with shifts enabled. The POS
    ''' closes only when the shift-close dialog confirms with OK.
    ''' </summary>
    Private Sub ShowShiftClose()
        Using f As New frmShiftClose()
            If f.ShowDialog() = DialogResult.OK Then Me.Close()
        End Using
    End Sub

    ''' <summary>
    ''' detail_id 0 means the line has never been written to restaurant_kot_details, and any other
    ''' value is that row's id. kot_status PENDING marks lines the next KOT send must insert or
    ''' update; PRINTED lines are left alone by the send.
    ''' </summary>
    Private Sub InitializeCartTable()
        dtCart = New DataTable()
        dtCart.Columns.Add("prod_id", GetType(Integer))
        dtCart.Columns.Add("item_code", GetType(String))
        dtCart.Columns.Add("item_name", GetType(String))
        dtCart.Columns.Add("qty", GetType(Decimal))
        dtCart.Columns.Add("price", GetType(Decimal))
        dtCart.Columns.Add("amount", GetType(Decimal))
        dtCart.Columns.Add("variant_id", GetType(Integer)).DefaultValue = 0
        dtCart.Columns.Add("note", GetType(String))
        dtCart.Columns.Add("kitchen_id", GetType(Integer))
        dtCart.Columns.Add("detail_id", GetType(Integer)).DefaultValue = 0
        dtCart.Columns.Add("kot_status", GetType(String)).DefaultValue = "PENDING"

        ' Link Events
        AddHandler dtCart.RowChanged, Sub(s, e) UpdateTotals()
        ' RowChanged fires for each single field assignment, so an edit that sets qty, amount and
        ' kot_status recomputes the totals several times. TableNewRow fires from NewRow before any
        ' values are set. Each repeat only redoes the same sum.
        AddHandler dtCart.RowDeleted, Sub(s, e) UpdateTotals()
        AddHandler dtCart.TableNewRow, Sub(s, e) UpdateTotals()
    End Sub

    ''' <summary>
    ''' Builds the whole screen in code with fixed pixel positions: the left column spans x 10 to
    ''' 330, the centre 330 to 530 and the right 530 to 1014, each 748 high. Changing one width
    ''' means moving the following panels' Location too, and both capacity helpers read sizes set
    ''' here.
    ''' </summary>
    Private Sub SetupLayout()
        ' 1. Left Panel (320 width)
        leftpanel.Location = New Point(10, 10)
        leftpanel.Size = New Size(320, 748)
        leftpanel.Controls.Clear()

        ' leftFP1: Service Types
        leftFP1 = New FlowLayoutPanel With {
            .Name = "leftFP1",
            .Padding = New Padding(2),
            .FlowDirection = FlowDirection.LeftToRight,
            .Location = New Point(0, 0),
            .Size = New Size(leftpanel.Width, 60),
            .BorderStyle = BorderStyle.FixedSingle
        }
        leftpanel.Controls.Add(leftFP1)

        ' The tags TA, DI, DE and ON are what ServiceType_Click switches on. The button text
        ' becomes the uppercase mode label, so renaming a button changes the mode string saved to
        ' the database and matched by Contains checks elsewhere.
        btnTakeaway = CreateServiceButton("Takeaway", "TA")
        btnDinin = CreateServiceButton("Dine-In", "DI")
        btnDelivery = CreateServiceButton("Delivery", "DE")
        btnOnline = CreateServiceButton("Online", "ON")

        leftFP1.Controls.AddRange(New Control() {btnTakeaway, btnDinin, btnDelivery, btnOnline})

        ' leftFP2: Customer & Table Info
        leftFP2 = New FlowLayoutPanel With {
            .Name = "leftFP2",
            .Location = New Point(0, 65),
            .Size = New Size(leftpanel.Width, 150),
            .Padding = New Padding(2),
            .BackColor = Color.FromArgb(245, 245, 245),
            .BorderStyle = BorderStyle.FixedSingle,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False
        }
        leftpanel.Controls.Add(leftFP2)

        ' Helper panel for the buttons row in leftFP2
        Dim flpBtns As New FlowLayoutPanel With {
            .Size = New Size(300, 40),
            .FlowDirection = FlowDirection.LeftToRight
        }
        leftFP2.Controls.Add(flpBtns)

        btnSelectCustomer = New Button With {
            .Text = "👤 CUSTOMER",
            .Size = New Size(125, 35),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        ApplyStyleToControl(btnSelectCustomer)
        AddHandler btnSelectCustomer.Click, AddressOf HandleCustomerSelection
        flpBtns.Controls.Add(btnSelectCustomer)

        ' Hidden at first because the initial mode is takeaway. ServiceType_Click and
        ' LoadOrderIntoCart show it and relabel it TABLE, DRIVER or PLATFORM. HandleTableSelection
        ' picks its lookup from the mode label, not from this text.
        btnSelectTable = New Button With {
            .Text = "🪑 TABLE",
            .Size = New Size(125, 35),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Visible = False
        }
        ApplyStyleToControl(btnSelectTable)
        btnSelectTable.BackColor = Color.SlateGray
        AddHandler btnSelectTable.Click, AddressOf HandleTableSelection
        flpBtns.Controls.Add(btnSelectTable)

        lblCustName = CreateInfoLabel("Customer: Walk-In", True)
        lblCustPhone = CreateInfoLabel("Phone: -", False)
        lblCustAddress = CreateInfoLabel("Address: -", False)

        Dim pnlKOTTable As New FlowLayoutPanel With {
            .Size = New Size(300, 30),
            .FlowDirection = FlowDirection.LeftToRight
        }
        leftFP2.Controls.Add(pnlKOTTable)

        lblKOT = New Label With {.Text = "KOT: #" & CurrentKOT, .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.DarkRed}
        ' The text of this label is the service-mode state itself. The save routines strip the
        ' brackets and store it, and several methods test it with Contains("DELIVERY") or
        ' Contains("ONLINE").
        lblServiceMode = New Label With {.Text = "[TAKEAWAY]", .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.White, .BackColor = Color.FromArgb(0, 122, 204), .Padding = New Padding(2), .Margin = New Padding(2, 0, 0, 0)}

        ' Table / driver / platform label
        lblTableName = New Label With {.Text = "Table: Not Selected", .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.White, .BackColor = Color.FromArgb(0, 122, 204), .Padding = New Padding(2), .Margin = New Padding(2, 0, 0, 0)}

        pnlKOTTable.Controls.AddRange(New Control() {lblKOT, lblServiceMode, lblTableName})
        leftFP2.Controls.AddRange(New Control() {lblCustName, lblCustPhone, lblCustAddress})

        ' leftFP3: Product List & Cart
        leftFP3 = New FlowLayoutPanel With {
            .Name = "leftFP3",
            .Location = New Point(0, 220),
            .Size = New Size(leftpanel.Width, 378),
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False
        }
        leftpanel.Controls.Add(leftFP3)

        leftFP3A = New FlowLayoutPanel With {
            .Name = "leftFP3A",
            .Size = New Size(leftFP3.Width - 1, 30),
            .BackColor = Color.FromArgb(250, 250, 250)
        }
        leftFP3.Controls.Add(leftFP3A)

        ' Clicking, not typing, opens the product lookup. The chosen product id is parked in this
        ' box's Tag, and HandleAddToCart does nothing without it.
        txtProdSearch = New TextBox With {.Width = 190, .Font = New Font("Segoe UI", 11)}
        SetPlaceholder(txtProdSearch, "Search Product...")
        AddHandler txtProdSearch.Click, AddressOf HandleProductSearch
        AddHandler txtProdSearch.Controls(0).Click, AddressOf HandleProductSearch ' the hint label covers the box
        ' Quantity used only by the Add button; taps on the product grid always add 1.
        txtQty = New TextBox With {.Text = "1", .Width = 50, .Font = New Font("Segoe UI", 11), .TextAlign = HorizontalAlignment.Center}
        btnAddProd = New Button With {.Text = "Add", .Width = 50, .Height = 30, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .BackColor = Color.FromArgb(46, 204, 113), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnAddProd.Click, AddressOf HandleAddToCart
        leftFP3A.Controls.AddRange(New Control() {txtProdSearch, txtQty, btnAddProd})

        ' Height 218 of the 378-pixel leftFP3 column, sitting between the 30-pixel search row and
        ' the 130-pixel totals block.
        leftFP3B = New Panel With {.Name = "leftFP3B", .Size = New Size(leftFP3.Width - 1, 218), .BackColor = Color.White}
        leftFP3.Controls.Add(leftFP3B)

        SetupCartGrid()

        leftFP3C = New FlowLayoutPanel With {.Name = "leftFP3C", .Size = New Size(leftFP3.Width - 1, 130), .BackColor = Color.FromArgb(248, 248, 248), .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(0)}
        leftFP3.Controls.Add(leftFP3C)

        ' Four rows: items total, the discount button with its amount, VAT, and grand total. The
        ' save routines parse lblVAT and lblGrandTotal back with CDec, so the N2 text shown here
        ' is what gets stored.
        Dim totalsTable As New TableLayoutPanel With {.Width = leftFP3C.Width - 5, .Height = leftFP3C.Height - 20, .ColumnCount = 2, .RowCount = 4}
        totalsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65.0!))
        totalsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35.0!))
        totalsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        totalsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        totalsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        totalsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 35.0F))
        leftFP3C.Controls.Add(totalsTable)

        totalsTable.Controls.Add(New Label With {.Text = "Items Total:", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        lblItemsTotal = New Label With {.Text = "0.00", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight}
        totalsTable.Controls.Add(lblItemsTotal, 1, 0)

        btnDiscount = New Button With {.Text = "🛒 DISCOUNT (AED):", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .FlatStyle = FlatStyle.Flat, .TextAlign = ContentAlignment.MiddleLeft, .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(235, 235, 235), .Cursor = Cursors.Hand, .Margin = New Padding(0, 2, 0, 2)}
        btnDiscount.FlatAppearance.BorderSize = 0
        AddHandler btnDiscount.Click, AddressOf HandleDiscountClick
        totalsTable.Controls.Add(btnDiscount, 0, 1)
        lblDiscount = New Label With {.Text = "0.00", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight, .ForeColor = Color.IndianRed}
        totalsTable.Controls.Add(lblDiscount, 1, 1)

        ' The caption is fixed text. The VAT actually computed comes from GlobalVATRate in
        ' UpdateTotals.
        totalsTable.Controls.Add(New Label With {.Text = "VAT (5%):", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        lblVAT = New Label With {.Text = "0.00", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight}
        totalsTable.Controls.Add(lblVAT, 1, 2)

        totalsTable.Controls.Add(New Label With {.Text = "GRAND TOTAL:", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
        lblGrandTotal = New Label With {.Text = "0.00", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopRight, .ForeColor = Color.SeaGreen}
        totalsTable.Controls.Add(lblGrandTotal, 1, 3)

        leftFP4 = New FlowLayoutPanel With {.Name = "leftFP4", .Location = New Point(0, 598), .Size = New Size(leftpanel.Width, 150), .BackColor = Color.FromArgb(235, 235, 235), .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(5), .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        leftpanel.Controls.Add(leftFP4)

        leftFP4A = New FlowLayoutPanel With {.Name = "leftFP4A", .Size = New Size(leftpanel.Width - 12, 35), .BackColor = Color.Transparent, .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0)}
        leftFP4.Controls.Add(leftFP4A)

        btnCartRemove = New Button With {.Text = "❌ REMOVE", .Size = New Size(75, 30), .BackColor = Color.IndianRed, .ForeColor = Color.White, .Font = New Font("Segoe UI", 7, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnCartRemove.FlatAppearance.BorderSize = 0
        AddHandler btnCartRemove.Click, AddressOf btnCartRemove_Click
        leftFP4A.Controls.Add(btnCartRemove)

        btnCartPrice = New Button With {.Text = "💰 PRICE", .Size = New Size(62, 30), .BackColor = Color.SlateGray, .ForeColor = Color.White, .Font = New Font("Segoe UI", 7, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnCartPrice.FlatAppearance.BorderSize = 0
        AddHandler btnCartPrice.Click, AddressOf btnCartPrice_Click
        leftFP4A.Controls.Add(btnCartPrice)

        btnCartNote = New Button With {.Text = "📝 NOTE", .Size = New Size(62, 30), .BackColor = Color.SlateGray, .ForeColor = Color.White, .Font = New Font("Segoe UI", 7, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnCartNote.FlatAppearance.BorderSize = 0
        AddHandler btnCartNote.Click, AddressOf btnCartNote_Click
        leftFP4A.Controls.Add(btnCartNote)

        btnCartPlus = New Button With {.Text = "➕", .Size = New Size(30, 30), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnCartPlus.FlatAppearance.BorderSize = 0
        AddHandler btnCartPlus.Click, AddressOf btnCartQtyPlus_Click
        leftFP4A.Controls.Add(btnCartPlus)

        btnCartMinus = New Button With {.Text = "➖", .Size = New Size(30, 30), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Font = New Font("Segoe UI", 8, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnCartMinus.FlatAppearance.BorderSize = 0
        AddHandler btnCartMinus.Click, AddressOf btnCartQtyMinus_Click
        leftFP4A.Controls.Add(btnCartMinus)

        leftFP4B = New FlowLayoutPanel With {.Name = "leftFP4B", .Size = New Size(leftpanel.Width - 12, 90), .BackColor = Color.Transparent, .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0, 5, 0, 0), .Padding = New Padding(0)}
        leftFP4.Controls.Add(leftFP4B)
        btnNewBill = New Button With {.Text = "🆕 NEW BILL", .BackColor = Color.DimGray, .ForeColor = Color.White, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnNewBill.FlatAppearance.BorderSize = 0
        AddHandler btnNewBill.Click, AddressOf btnNewBill_Click
        leftFP4B.Controls.Add(btnNewBill)

        ' btnSendKOT exists on every tier even when it is never added to the form, because
        ' ClearBillNoConfirm and LoadOrderIntoCart set its text without checking the tier.
        btnSendKOT = New Button With {.Text = "👨‍🍳 SEND KOT", .Size = New Size(100, 80), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnSendKOT.FlatAppearance.BorderSize = 0
        AddHandler btnSendKOT.Click, AddressOf btnSendKOT_Click
        btnKOTList = New Button With {.Text = "📋 KOT LIST", .Size = New Size(95, 80), .BackColor = Color.Orange, .ForeColor = Color.White, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .FlatStyle = FlatStyle.Flat}
        btnKOTList.FlatAppearance.BorderSize = 0
        AddHandler btnKOTList.Click, AddressOf btnKOTList_Click

        ' On tier 2 and up, 95 + 100 + 95 pixels plus the default 3-pixel button margins come to
        ' 308, the width of leftFP4B. Tier 1 gives New Bill that whole width.
        If CurrentLicenseTier >= 2 Then
            ' Tier 2 and 3 have KOT buttons
            btnNewBill.Size = New Size(95, 80)
            leftFP4B.Controls.Add(btnSendKOT)
            leftFP4B.Controls.Add(btnKOTList)
        Else
            ' Tier 1 hides KOT buttons, expands New Bill
            btnNewBill.Size = New Size(290, 80)
        End If

        leftFP4B.Height = 90
        leftFP4.Height = 150

        ' 2. Center Panel (Filling the middle)
        centerpanel.Location = New Point(330, 10)
        centerpanel.Size = New Size(200, 748)
        centerpanel.Controls.Clear()

        ' centerFP1: Header
        centerFP1 = New Panel With {
            .Name = "centerFP1",
            .Location = New Point(0, 0),
            .Size = New Size(centerpanel.Width, 30),
            .BackColor = Color.FromArgb(41, 128, 185)
        }
        centerpanel.Controls.Add(centerFP1)

        ' The date label is refreshed only at the top of each minute, by tmrPOSClock_Tick.
        lblCenterDate = New Label With {.Text = DateTime.Now.ToString("dd MMM yyyy"), .Location = New Point(5, 2), .AutoSize = True, .ForeColor = Color.White, .Font = New Font("Segoe UI", 7, FontStyle.Bold)}
        centerFP1.Controls.Add(lblCenterDate)

        lblCenterCategoryList = New Label With {.Text = "CATEGORY LIST", .Location = New Point(5, 15), .AutoSize = True, .ForeColor = Color.FromArgb(224, 224, 224), .Font = New Font("Segoe UI", 8, FontStyle.Bold)}
        centerFP1.Controls.Add(lblCenterCategoryList)

        lblCenterTime = New Label With {.Text = DateTime.Now.ToString("hh:mm:ss tt"), .Dock = DockStyle.Right, .Width = 100, .TextAlign = ContentAlignment.MiddleRight, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Padding = New Padding(0, 0, 5, 0)}
        centerFP1.Controls.Add(lblCenterTime)

        ' Assigning the new timer to the WithEvents field is what attaches tmrPOSClock_Tick
        ' through its Handles clause. It ticks every second for as long as the form lives.
        tmrPOSClock = New Timer() With {.Interval = 1000}
        tmrPOSClock.Start()

        ' centerFP2: Flow Layout
        centerFP2 = New FlowLayoutPanel With {
            .Name = "centerFP2",
            .Location = New Point(0, 31),
            .Size = New Size(centerpanel.Width, 567),
            .BackColor = Color.Transparent,
            .AutoScroll = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Padding = New Padding(1)
        }

        ' AutoScroll is off because overflow is handled by paging. GetGridCapacity reads this 200
        ' by 567 size to decide how many category buttons make a page.
        centerpanel.Controls.Add(centerFP2)

        ' centerFP3: Footer
        centerFP3 = New FlowLayoutPanel With {
            .Name = "centerFP3",
            .Location = New Point(0, 598),
            .Size = New Size(centerpanel.Width, 150),
            .BackColor = Color.Transparent,
            .AutoScroll = False,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(5, 10, 5, 5)
        }
        centerpanel.Controls.Add(centerFP3)

        ' Branded Footer in Center
        Dim picLogo As New PictureBox With {
            .Image = My.Resources.TortaLix5,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Size = New Size(60, 60),
            .Margin = New Padding(CInt((centerFP3.Width - 60 - 10) / 2), 0, 0, 0) ' Dynamic centering
        }
        ' A left margin of (200 - 60 - 10) / 2 = 65 centres the 60-pixel logo inside the 190
        ' pixels left after the 5-pixel side padding.
        centerFP3.Controls.Add(picLogo)

        Dim lblBiz As New Label With {
            .Text = "GarreNor Solutions FZE",
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .TextAlign = ContentAlignment.MiddleCenter,
            .AutoSize = False,
            .Size = New Size(centerFP3.Width - 10, 20),
            .Margin = New Padding(0, 5, 0, 0)
        }
        centerFP3.Controls.Add(lblBiz)

        Dim lblWeb As New Label With {
            .Text = "www.garrenor.example",
            .Font = New Font("Segoe UI", 7, FontStyle.Regular),
            .ForeColor = Color.FromArgb(41, 128, 185),
            .TextAlign = ContentAlignment.MiddleCenter,
            .AutoSize = False,
            .Size = New Size(centerFP3.Width - 10, 15),
            .Margin = New Padding(0, 2, 0, 0),
            .Cursor = Cursors.Hand
        }
        ' The site opens through the shell. Any failure, such as no registered browser, is
        ' swallowed so it never interrupts the till.
        AddHandler lblWeb.Click, Sub()
                                     Try
                                         Process.Start(New ProcessStartInfo("https://www.garrenor.example") With {.UseShellExecute = True})
                                     Catch
                                     End Try
                                 End Sub
        centerFP3.Controls.Add(lblWeb)

        ' Category paging arrows
        btnPrevCat = New Button With {.Text = "◀", .Size = New Size(96, 30), .BackColor = Color.FromArgb(41, 128, 185), .ForeColor = Color.White, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(1), .Visible = False}
        btnPrevCat.FlatAppearance.BorderSize = 0
        AddHandler btnPrevCat.Click, AddressOf btnPrevCat_Click

        btnNextCat = New Button With {.Text = "▶", .Size = New Size(96, 30), .BackColor = Color.FromArgb(41, 128, 185), .ForeColor = Color.White, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(1), .Visible = False}
        btnNextCat.FlatAppearance.BorderSize = 0
        AddHandler btnNextCat.Click, AddressOf btnNextCat_Click

        ' 3. Right Panel (Fixed width 484)
        rightpanel.Location = New Point(530, 10)
        rightpanel.Size = New Size(484, 748)

        ' rightFP1 (Header)
        rightFP1 = New Panel With {
            .Name = "rightFP1",
            .Location = New Point(0, 0),
            .Size = New Size(rightpanel.Width, 30),
            .BackColor = Color.FromArgb(41, 128, 185)
        }
        rightpanel.Controls.Add(rightFP1)
        btnNextProd = New Button With {.Text = "▶", .Size = New Size(40, 30), .Dock = DockStyle.Right, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Visible = False}
        btnNextProd.FlatAppearance.BorderSize = 0
        AddHandler btnNextProd.Click, AddressOf btnNextProd_Click
        rightFP1.Controls.Add(btnNextProd)

        btnPrevProd = New Button With {.Text = "◀", .Size = New Size(40, 30), .Dock = DockStyle.Right, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Visible = False}
        btnPrevProd.FlatAppearance.BorderSize = 0
        AddHandler btnPrevProd.Click, AddressOf btnPrevProd_Click
        rightFP1.Controls.Add(btnPrevProd)

        ' X Button (Right)
        Dim btnX As New Button With {
            .Text = "✕",
            .Size = New Size(45, 30),
            .Dock = DockStyle.Right,
            .FlatStyle = FlatStyle.Flat,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        btnX.FlatAppearance.BorderSize = 0
        btnX.FlatAppearance.MouseOverBackColor = Color.IndianRed
        ' Closing here ends the POS; frmPOS_FormClosed then brings the dashboard back.
        AddHandler btnX.Click, Sub(s, ev) Me.Close()
        rightFP1.Controls.Add(btnX)

        ' This placeholder is real text, not PlaceholderText. The same literal is compared in
        ' txtSearchProduct_Enter and txtSearchProduct_Click and restored in LoadProducts, so all
        ' four places must change together.
        txtSearchProduct = New TextBox With {.Name = "txtSearchProduct", .Size = New Size(300, 30), .Location = New Point(10, 5)}
        txtSearchProduct.BackColor = Color.White
        txtSearchProduct.ForeColor = Color.Gray
        txtSearchProduct.Text = "🔍 Search Name or Code..."
        txtSearchProduct.BorderStyle = BorderStyle.None
        txtSearchProduct.Font = New Font("Segoe UI", 10)
        AddHandler txtSearchProduct.Click, AddressOf txtSearchProduct_Click
        AddHandler txtSearchProduct.Enter, AddressOf txtSearchProduct_Enter
        rightFP1.Controls.Add(txtSearchProduct)

        ' rightFP2 (Products Area)
        rightFP2 = New FlowLayoutPanel With {
            .Name = "rightFP2",
            .Location = New Point(0, 31),
            .Size = New Size(rightpanel.Width, 557),
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .AutoScroll = False,
            .FlowDirection = FlowDirection.LeftToRight
        }

        ' 484 by 557 with scrolling off. GetProductGridCapacity reads this size, and
        ' DisplayProductPage pages through the buttons.
        rightpanel.Controls.Add(rightFP2)

        rightFP3 = New FlowLayoutPanel With {
            .Name = "rightFP3",
            .Location = New Point(0, 588),
            .Size = New Size(rightpanel.Width, 160),
            .BackColor = Color.FromArgb(245, 245, 245),
            .BorderStyle = BorderStyle.FixedSingle,
            .AutoScroll = False,
            .FlowDirection = FlowDirection.TopDown,
            .Padding = New Padding(0)
        }
        rightpanel.Controls.Add(rightFP3)

        ' rightFP3A (Last Bill info & Settle Mode)
        rightFP3A = New FlowLayoutPanel With {
            .Name = "rightFP3A",
            .Size = New Size(rightFP3.Width, 50),
            .Padding = New Padding(0),
            .Margin = New Padding(0),
            .BackColor = Color.Transparent,
            .FlowDirection = FlowDirection.RightToLeft
        }
        rightFP3.Controls.Add(rightFP3A)

        btnSettleMode = New Button With {
            .Text = "CASH",
            .Size = New Size(90, 45),
            .BackColor = Color.FromArgb(52, 73, 94),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnSettleMode.FlatAppearance.BorderSize = 0
        AddHandler btnSettleMode.Click, AddressOf btnSettleMode_Click
        rightFP3A.Controls.Add(btnSettleMode)

        ' Width 484 - 90 - 20 = 374 pixels. The RightToLeft flow keeps the mode button at the
        ' right edge with the last-bill text to its left.
        lblLastBillAmount = New Label With {
            .Text = "LAST BILL: 0.00 AED",
            .AutoSize = False,
            .Width = rightFP3A.Width - btnSettleMode.Width - 20,
            .Height = 45,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = Color.FromArgb(72, 84, 96),
            .Margin = New Padding(5, 0, 0, 0)
        }
        rightFP3A.Controls.Add(lblLastBillAmount)
        ' Immediate load for real-time update
        UpdateLastBillAmount()

        ' rightFP3B (Actions Row 1)
        rightFP3B = New FlowLayoutPanel With {
            .Name = "rightFP3B",
            .Size = New Size(rightFP3.Width, 50),
            .Padding = New Padding(0),
            .Margin = New Padding(0),
            .BackColor = Color.FromArgb(235, 235, 235),
            .FlowDirection = FlowDirection.RightToLeft
        }
        rightFP3.Controls.Add(rightFP3B)

        btnQuickSettle = New Button With {
            .Text = "⚡ SETTLE",
            .Size = New Size(95, 45),
            .BackColor = Color.FromArgb(46, 204, 113),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnQuickSettle.FlatAppearance.BorderSize = 0
        AddHandler btnQuickSettle.Click, AddressOf btnQuickSettle_Click
        rightFP3B.Controls.Add(btnQuickSettle)

        btnSettlePrint = New Button With {
            .Text = "🖨️ SETTLE && PRINT",
            .Size = New Size(125, 45),
            .BackColor = Color.FromArgb(243, 156, 18),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnSettlePrint.FlatAppearance.BorderSize = 0
        AddHandler btnSettlePrint.Click, AddressOf btnSettlePrint_Click
        rightFP3B.Controls.Add(btnSettlePrint)

        btnPayment = New Button With {
            .Text = "💳 PAYMENT",
            .Size = New Size(115, 45),
            .BackColor = Color.FromArgb(41, 128, 185),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnPayment.FlatAppearance.BorderSize = 0
        AddHandler btnPayment.Click, AddressOf btnPayment_Click
        rightFP3B.Controls.Add(btnPayment)
        ' rightFP3C (Actions Row 2 - up to 6 Boxes)
        rightFP3C = New FlowLayoutPanel With {
            .Name = "rightFP3C", .Size = New Size(rightFP3.Width, 50), .Padding = New Padding(0), .Margin = New Padding(0),
            .BackColor = Color.Transparent, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False
        }

        ' Define action buttons and their handlers
        Dim finButtons As New List(Of Tuple(Of String, Action, Color))

        ' Row 2 buttons
        ' Always drawer
        finButtons.Add(Tuple.Create("📤 DRAWER", New Action(Sub() OpenDrawer()), Color.FromArgb(72, 84, 96)))
        finButtons.Add(Tuple.Create("📜 HISTORY", New Action(Sub() OpenSalesHistory(Nothing, Nothing)), Color.FromArgb(44, 62, 80)))
        finButtons.Add(Tuple.Create("🛒 PURCH", New Action(Sub() OpenPurchase(Nothing, Nothing)), Color.FromArgb(39, 174, 96)))
        finButtons.Add(Tuple.Create("🤝 SUPP", New Action(Sub() OpenSupplierPayment(Nothing, Nothing)), Color.FromArgb(142, 68, 173)))
        finButtons.Add(Tuple.Create("💸 EXP", New Action(Sub() OpenExpenses(Nothing, Nothing)), Color.FromArgb(211, 84, 0)))

        If CurrentLicenseTier = 3 Then
            If GlobalEnableShift Then
                ' Shift button only for Tier 3 when enabled
                finButtons.Add(Tuple.Create("🕔 SHIFT", New Action(Sub() ShowShiftClose()), Color.FromArgb(127, 140, 141)))
            Else
                ' Fallback for when shifts are disabled in settings
                finButtons.Add(Tuple.Create("🕔 SHIFT", New Action(Sub() MsgBox("Shift management is disabled. Please enable it in System Settings.", MsgBoxStyle.Information, "Shifts Disabled")), Color.FromArgb(189, 195, 199)))
            End If
        End If

        ' Five buttons at 65 + 2 pixels of margin take 335 pixels, and six at 54 + 2 take 336. The
        ' tier-3 SHIFT button therefore fits without widening the row.
        Dim buttonWidth As Integer = If(finButtons.Count = 6, 54, 65)
        For Each finBtnInfo In finButtons
            Dim btnH As New Button() With {
                .Text = finBtnInfo.Item1,
                .Size = New Size(buttonWidth, 45),
                .BackColor = finBtnInfo.Item3,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 6.5F, FontStyle.Bold),
                .FlatStyle = FlatStyle.Flat,
                .Padding = New Padding(0),
                .Margin = New Padding(1, 1, 1, 1)
            }
            btnH.FlatAppearance.BorderSize = 0
            ' For lambda variable in loop
            Dim actionName = finBtnInfo.Item2
            AddHandler btnH.Click, Sub(s, ev) actionName()
            rightFP3C.Controls.Add(btnH)
        Next
        rightFP3.Controls.Add(rightFP3C)

        ' Setup Settle Mode Selection Panel
        pnlSettleMode = New FlowLayoutPanel With {.Size = New Size(85, 165), .BackColor = Color.FromArgb(45, 52, 54), .BorderStyle = BorderStyle.FixedSingle, .Visible = False, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(2)}
        Me.Controls.Add(pnlSettleMode)
        pnlSettleMode.BringToFront()

        Dim modes = {
            ("💰 CASH", "CASH", Color.FromArgb(52, 73, 94)),
            ("💳 CARD", "CARD", Color.FromArgb(155, 89, 182)),
            ("🤝 CREDIT", "CREDIT", Color.FromArgb(231, 76, 60))
        }

        For Each m In modes
            Dim btn As New Button With {
                .Text = m.Item1,
                .Size = New Size(80, 50),
                .BackColor = m.Item3,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 12, FontStyle.Bold),
                .FlatStyle = FlatStyle.Flat,
                .Margin = New Padding(0, 0, 0, 2),
                .Tag = m.Item2
            }
            btn.FlatAppearance.BorderSize = 0
            ' Each button's Tag carries the mode code CASH, CARD or CREDIT, read back from the
            ' sender when it is clicked.
            AddHandler btn.Click, Sub(s, ev)
                                      UpdateSettleMode(CType(s, Button).Tag.ToString())
                                      pnlSettleMode.Hide()
                                  End Sub
            pnlSettleMode.Controls.Add(btn)
        Next
        ' Also added at form level so it can cover the centre column. ShowQuickDetails places it
        ' and tmrQuickDetails hides it again.
        pnlQuickDetails = New Panel With {.Size = New Size(320, 250), .BackColor = Color.FromArgb(40, 44, 52), .BorderStyle = BorderStyle.FixedSingle, .Visible = False}
        Me.Controls.Add(pnlQuickDetails)
        pnlQuickDetails.BringToFront()

        lblQuickDetails = New Label With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.White,
            .Font = New Font("Consolas", 11),
            .Padding = New Padding(15)
        }
        pnlQuickDetails.Controls.Add(lblQuickDetails)

        ' Hides the details panel 4 seconds after the last start. The tick stops the timer first,
        ' so it fires once per showing.
        tmrQuickDetails = New Timer With {.Interval = 4000}
        AddHandler tmrQuickDetails.Tick, Sub()
                                             tmrQuickDetails.Stop()
                                             pnlQuickDetails.Visible = False
                                         End Sub
    End Sub

    ''' <summary>
    ''' A 100 ms timer defers restoring the dashboard until this form has finished closing. It
    ''' reuses an open dashboard or creates a new one. Setting Normal and then Maximized forces a
    ''' fresh maximise even if the dashboard was minimised.
    ''' </summary>
    Private Sub frmPOS_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            ' 1. Bring the Dashboard back shortly after closing
            Dim cleanupTim As New Timer With {.Interval = 100}
            AddHandler cleanupTim.Tick, Sub(senderT, eT)
                                            cleanupTim.Stop()
                                            Try
                                                Dim dash = Application.OpenForms.OfType(Of frmMainDashboard).FirstOrDefault()
                                                If dash IsNot Nothing Then
                                                    dash.Visible = True
                                                    dash.Show()
                                                    dash.WindowState = FormWindowState.Normal
                                                    dash.WindowState = FormWindowState.Maximized
                                                    dash.BringToFront()
                                                    dash.Activate()
                                                Else
                                                    Call New frmMainDashboard().Show()
                                                End If
                                            Catch ex As Exception
                                                ' Safely ignore initialization issue during closing.
                                            End Try
                                        End Sub
            cleanupTim.Start()
        Catch ex As Exception
            ' Avoid blocking app close
        End Try
    End Sub

    ''' <summary>
    ''' The grid shows only a horizontal scroll bar. This separate 35-pixel bar on the left is the
    ''' touch-sized vertical control, and it moves the grid by setting its first displayed row.
    ''' </summary>
    Private Sub SetupCartGrid()
        cartScroll = New VScrollBar With {
            .Dock = DockStyle.Left,
            .Width = 35,
            .Visible = False
        }

        AddHandler cartScroll.Scroll, Sub(s, e)
                                          Try
                                              ' Setting the first displayed row throws when the
                                              ' index is out of range or no row can be shown. The
                                              ' exception is swallowed so dragging the bar never
                                              ' shows an error.
                                              cartGrid.FirstDisplayedScrollingRowIndex = e.NewValue
                                          Catch
                                          End Try
                                      End Sub

        ' ReadOnly, because every edit goes through the buttons under the grid, which change
        ' dtCart directly.
        cartGrid = New DataGridView With {
            .Dock = DockStyle.Fill,
            .DataSource = dtCart,
            .RowHeadersVisible = False,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .ReadOnly = True,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .RowTemplate = New DataGridViewRow() With {.Height = 40},
            .ScrollBars = ScrollBars.Horizontal
        }

        cartGrid.DefaultCellStyle.Font = New Font("Segoe UI", 9)
        cartGrid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(41, 128, 185)
        cartGrid.DefaultCellStyle.SelectionForeColor = Color.White
        cartGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)

        AddHandler cartGrid.CellClick, AddressOf CartGrid_CellClick

        ' Runs each time binding completes. All columns are hidden first and only Code, Name, Qty,
        ' Total and Note are shown again, so any new dtCart column stays hidden unless it is added
        ' here.
        AddHandler cartGrid.DataBindingComplete, Sub()
                                                     For Each col As DataGridViewColumn In cartGrid.Columns
                                                         col.Visible = False
                                                     Next

                                                     If cartGrid.Columns.Contains("item_code") Then
                                                         cartGrid.Columns("item_code").Visible = True
                                                         cartGrid.Columns("item_code").HeaderText = "Code"
                                                         cartGrid.Columns("item_code").Width = 60
                                                     End If

                                                     If cartGrid.Columns.Contains("item_name") Then
                                                         cartGrid.Columns("item_name").Visible = True
                                                         cartGrid.Columns("item_name").HeaderText = "Name"
                                                         cartGrid.Columns("item_name").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                                                     End If

                                                     If cartGrid.Columns.Contains("qty") Then
                                                         cartGrid.Columns("qty").Visible = True
                                                         cartGrid.Columns("qty").HeaderText = "Qty"
                                                         cartGrid.Columns("qty").Width = 40
                                                     End If

                                                     If cartGrid.Columns.Contains("amount") Then
                                                         cartGrid.Columns("amount").Visible = True
                                                         cartGrid.Columns("amount").HeaderText = "Total"
                                                         cartGrid.Columns("amount").Width = 70
                                                         cartGrid.Columns("amount").DefaultCellStyle.Format = "N2"
                                                     End If
                                                     If cartGrid.Columns.Contains("note") Then
                                                         cartGrid.Columns("note").Visible = True
                                                         cartGrid.Columns("note").HeaderText = "Note"
                                                         cartGrid.Columns("note").Width = 80
                                                     End If

                                                     ' Update scroll bar maximum based on row count
                                                     If cartGrid.RowCount > 0 Then
                                                         ' Example: 10 rows with 5 visible gives Maximum 9
                                                         ' and LargeChange 5. A WinForms scroll bar's value
                                                         ' tops out at Maximum - LargeChange + 1 = 5, so its
                                                         ' last position shows rows 5 to 9. With an empty
                                                         ' cart this block is skipped and the previous
                                                         ' settings remain.
                                                         Dim maxVisible = cartGrid.DisplayedRowCount(False)
                                                         cartScroll.Visible = cartGrid.RowCount > maxVisible
                                                         cartScroll.Maximum = Math.Max(0, cartGrid.RowCount - 1)
                                                         cartScroll.LargeChange = If(maxVisible > 0, maxVisible, 1)
                                                     End If
                                                 End Sub
        ' Added once the handler above is attached: Mono binds (and completes) as the grid joins the form.
        leftFP3B.Controls.AddRange(New Control() {cartGrid, cartScroll})
    End Sub

    ''' <summary>
    ''' ShowProductLookup returns a tuple whose Item1 is the product id, and 0 or less means nothing
    ''' was chosen. The product is reread from the cached product view by that id, and the row of
    ''' the unit picked (Item2) goes into the search box Tag for the Add button.
    ''' </summary>
    Private Sub HandleProductSearch()
        Dim res = ShowProductLookup(Me, "")
        If res.Item1 > 0 Then
            EnsureCacheLoaded()
            Dim dv = GetFilteredProducts("", False, "", res.Item1)
            If dv.Count > 0 Then
                ' The id matches the product's own row and each pack row; a product just added in
                ' the lookup comes back without a unit and takes the first.
                Dim row = If(dv.Cast(Of DataRowView)().FirstOrDefault(Function(r) r("unit").ToString() = res.Item2), dv(0))
                txtProdSearch.Text = row("item_name").ToString()
                txtProdSearch.Tag = row
                txtQty.Text = "1"
                txtQty.Focus()
                txtQty.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the product from the search row. CDec parses the quantity, so non-numeric text raises
    ''' an exception that the Catch reports without touching the cart, while fractional values such
    ''' as 0.5 are accepted.
    ''' </summary>
    Private Sub HandleAddToCart()
        If txtProdSearch.Tag Is Nothing Then Return
        Try
            Dim row = DirectCast(txtProdSearch.Tag, DataRowView)
            Dim pID As Integer = CInt(row("prod_id"))
            Dim pQty As Decimal = CDec(txtQty.Text)

            Dim pName As String = row("item_name").ToString()
            Dim pPrice As Decimal = CDec(row("sale_price"))

            Dim variantID As Integer = 0
            Dim noteText As String = ""
            Dim hasVariants As Boolean = False

            Try
                If ConnectDB() Then
                    ' Variants are counted from the database on every add, not taken from the
                    ' cache. The connection is closed in the Finally block even when ConnectDB
                    ' fails.
                    hasVariants = CInt(New MySqlCommand("SELECT COUNT(*) FROM product_variants WHERE prod_id=" & pID, dbConn).ExecuteScalar()) > 0
                End If
            Finally
                DisconnectDB()
            End Try

            ' Cancelling the variant popup abandons the whole add. A chosen variant replaces the
            ' price and appends its name in brackets to the display name.
            If hasVariants Then
                Using vf As New frmVariantPopup(pID, pName)
                    If vf.ShowDialog() = DialogResult.OK Then
                        variantID = vf.SelectedVariantID
                        pName &= " (" & vf.SelectedVariantName & ")"
                        pPrice = vf.SelectedPrice
                    Else
                        Return
                    End If
                End Using
            End If

            ' A DBNull prompt_notes counts as false. Cancelling the note dialog still adds the
            ' item, with an empty note.
            If If(IsDBNull(row("prompt_notes")), False, Convert.ToBoolean(row("prompt_notes"))) Then
                Using nf As New frmNoteInput("")
                    If nf.ShowDialog() = DialogResult.OK Then noteText = nf.NoteResult
                End Using
            End If

            ' Lines merge only on the same product, variant, price (a pack has its own) and exact
            ' note, so different notes become separate lines and each note stays with its own
            ' quantity. Example: adding 2 to a matching line holding 1 at 4.00 gives qty 3 and
            ' amount 12.00.
            Dim existing = dtCart.AsEnumerable().FirstOrDefault(Function(r) r.Field(Of Integer)("prod_id") = pID AndAlso r.Field(Of Integer)("variant_id") = variantID AndAlso r.Field(Of Decimal)("price") = pPrice AndAlso r.Field(Of String)("note") = noteText)
            If existing IsNot Nothing Then
                existing("qty") = existing.Field(Of Decimal)("qty") + pQty
                existing("kot_status") = "PENDING"
                existing("amount") = existing.Field(Of Decimal)("qty") * existing.Field(Of Decimal)("price")
            Else
                Dim nr As DataRow = dtCart.NewRow()
                nr("prod_id") = pID
                nr("item_code") = row("item_code")
                nr("item_name") = pName
                nr("qty") = pQty
                nr("price") = pPrice
                nr("amount") = pQty * pPrice
                nr("variant_id") = variantID
                nr("note") = noteText
                nr("variant_id") = variantID
                ' kitchen_id is taken from the cached product row when that column exists, and is
                ' 0 otherwise.
                nr("kitchen_id") = If(row.Row.Table.Columns.Contains("kitchen_id"), Convert.ToInt32(row("kitchen_id")), 0)
                nr("detail_id") = 0
                nr("kot_status") = "PENDING"
                dtCart.Rows.Add(nr)
            End If

            ' Resets the search row for the next item. The Tag is cleared, so pressing Add again
            ' does nothing until another lookup.
            txtProdSearch.Text = "" : txtProdSearch.Tag = Nothing : txtQty.Text = "1" : txtProdSearch.Focus()

        Catch ex As Exception
            MsgBox("Error adding to cart: " & ex.Message)
        End Try
    End Sub

    Private Function CreateServiceButton(text As String, tag As String) As Button
        Dim btn As New Button With {
            .Text = text,
            .Tag = tag,
            .Size = New Size(73, 50),
            .Margin = New Padding(2),
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        ApplyStyleToControl(btn)
        AddHandler btn.Click, AddressOf ServiceType_Click
        Return btn
    End Function

    ''' <summary>
    ''' A fixed 280-pixel width with AutoEllipsis cuts long names and addresses to one line, so the
    ''' info block never grows past its 150-pixel panel.
    ''' </summary>
    Private Function CreateInfoLabel(text As String, Optional isBold As Boolean = False) As Label
        Return New Label With {
            .Text = text,
            .AutoSize = False,
            .Width = 280,
            .Height = 20,
            .AutoEllipsis = True,
            .Font = New Font("Segoe UI", 9, If(isBold, FontStyle.Bold, FontStyle.Regular)),
            .ForeColor = Color.DimGray
        }
    End Function


    ''' <summary>
    ''' Changing the service mode only changes the labels and the table button. The selected table,
    ''' driver, platform and the cart all stay as they were.
    ''' </summary>
    Private Sub ServiceType_Click(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)

        lblServiceMode.Text = "[" & btn.Text.ToUpper() & "]"

        Select Case btn.Tag.ToString()
            Case "DI" ' Dine-In
                lblServiceMode.BackColor = Color.FromArgb(46, 204, 113)
                btnSelectTable.Text = "🍽️ TABLE"
                btnSelectTable.Visible = True
                lblTableName.Text = "Table: -"
                lblTableName.Visible = True
            Case "TA" ' Takeaway
                lblServiceMode.BackColor = Color.FromArgb(52, 152, 219)
                btnSelectTable.Visible = False
                lblTableName.Visible = False
            Case "DE" ' Delivery
                lblServiceMode.BackColor = Color.FromArgb(155, 89, 182)
                btnSelectTable.Text = "🛵 DRIVER"
                btnSelectTable.Visible = True
                If SelectedDeliveryBoyID > 0 Then
                    ' Switching back to Delivery after a driver was chosen looks the driver's name
                    ' up again, so the label shows the earlier choice.
                    Dim dt As DataTable = GetDataTable("SELECT name FROM delivery_boys WHERE db_id=" & SelectedDeliveryBoyID)
                    If dt.Rows.Count > 0 Then
                        lblTableName.Text = "Driver: " & dt.Rows(0)("name")
                    Else
                        lblTableName.Text = "Driver: -"
                    End If
                Else
                    lblTableName.Text = "Driver: -"
                End If
                lblTableName.Visible = True
            Case "ON" ' Online
                lblServiceMode.BackColor = Color.FromArgb(230, 126, 34)
                btnSelectTable.Text = "🌐 PLATFORM"
                btnSelectTable.Visible = True
                lblTableName.Text = "Platform: " & If(SelectedOnlinePlatform = "", "-", SelectedOnlinePlatform)
                lblTableName.Visible = True
        End Select
    End Sub

    Private Sub HandleCustomerSelection()
        Using lookup As New frmCustomerLookup()
            If lookup.ShowDialog() = DialogResult.OK Then
                LoadCustomerDetails(lookup.SelectedCustID)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The id is stored before the lookup. An id with no customers row still becomes the selected
    ''' customer, while the labels keep their previous text.
    ''' </summary>
    Private Sub LoadCustomerDetails(id As Integer)
        SelectedCustomerID = id
        Dim dt As DataTable = GetDataTable("SELECT name, phone, address FROM customers WHERE cust_id = " & id)
        If dt.Rows.Count > 0 Then
            lblCustName.Text = "Customer: " & dt.Rows(0)("name").ToString()
            lblCustPhone.Text = "Phone: " & dt.Rows(0)("phone").ToString()
            lblCustAddress.Text = "Address: " & dt.Rows(0)("address").ToString()
        End If
    End Sub

    Private Sub HandleTableSelection()
        ' The lookup is chosen from the mode label: DELIVERY opens drivers, ONLINE opens
        ' platforms, and every other mode opens table management.
        If lblServiceMode.Text.Contains("DELIVERY") Then
            Using dLookup As New frmDeliveryBoyLookup()
                If dLookup.ShowDialog() = DialogResult.OK Then
                    SelectedDeliveryBoyID = dLookup.SelectedID
                    lblTableName.Text = "Driver: " & dLookup.SelectedName
                    lblTableName.ForeColor = Color.White
                    lblTableName.Visible = True
                End If
            End Using
        ElseIf lblServiceMode.Text.Contains("ONLINE") Then
            Using oLookup As New frmOnlinePlatformLookup()
                If oLookup.ShowDialog() = DialogResult.OK Then
                    SelectedOnlinePlatform = oLookup.SelectedPlatform
                    lblTableName.Text = "Platform: " & SelectedOnlinePlatform
                    lblTableName.ForeColor = Color.White
                    lblTableName.Visible = True
                End If
            End Using
        Else
            Using tf As New frmTableManagement()
                If tf.ShowDialog() = DialogResult.OK Then
                    SelectedTableID = tf.SelectedTableID
                    lblTableName.Text = "Table: " & tf.SelectedTableName
                    lblTableName.ForeColor = Color.White
                    lblTableName.Visible = True

                    ' If table has a running order, load it
                    If tf.LoadedKOTID > 0 Then
                        ' A table with a running order replaces the cart with that order.
                        ' Otherwise the cart is emptied and CurrentKOTID reset, so choosing a free
                        ' table always starts a new order and drops any unsent lines.
                        LoadOrderIntoCart(tf.LoadedKOTID)
                        CurrentKOTID = tf.LoadedKOTID
                    Else
                        dtCart.Clear()
                        CurrentKOTID = 0
                        UpdateTotals()
                    End If
                End If
            End Using
        End If
    End Sub

    Private Sub CartGrid_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 for a click on the column header, which shows nothing.
        If e.RowIndex >= 0 Then
            Try
                Dim row As DataRow = CType(cartGrid.Rows(e.RowIndex).DataBoundItem, DataRowView).Row
                ShowQuickDetails(row)
            Catch ex As Exception
                ' Safety catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds a text summary for the floating panel. Price and total are formatted N2, an empty or
    ''' null note shows as None, and a null status shows as PENDING.
    ''' </summary>
    Private Sub ShowQuickDetails(row As DataRow)
        Dim infoText As String = "📦 ITEM DETAILS" & vbCrLf & "--------------------------------" & vbCrLf

        infoText &= "Name: " & row("item_name").ToString() & vbCrLf
        infoText &= "Price: " & Convert.ToDecimal(row("price")).ToString("N2") & " AED" & vbCrLf
        infoText &= "Qty: " & row("qty").ToString() & vbCrLf
        infoText &= "Total: " & Convert.ToDecimal(row("amount")).ToString("N2") & " AED" & vbCrLf
        infoText &= "Note: " & If(IsDBNull(row("note")) OrElse String.IsNullOrEmpty(row("note").ToString()), "None", row("note").ToString()) & vbCrLf
        infoText &= "Status: " & If(IsDBNull(row("kot_status")), "PENDING", row("kot_status").ToString())


        lblQuickDetails.Text = infoText

        ' Set Location to display next to leftpanel
        pnlQuickDetails.Location = New Point(leftpanel.Right + 10, leftpanel.Top + leftFP3.Top + 10)
        ' The panel is placed at x 330 + 10 = 340 and y 10 + 220 + 10 = 240, over the centre
        ' column beside the cart.
        pnlQuickDetails.Visible = True
        pnlQuickDetails.BringToFront()

        ' Start/Reset Timer
        tmrQuickDetails.Stop()
        ' Stopping and starting again restarts the 4-second countdown, so repeated clicks keep the
        ' panel open until 4 seconds after the last one.
        tmrQuickDetails.Start()
    End Sub

    ''' <summary>
    ''' Example: with an items total of 30.00, entering 50 is stored at first, but UpdateTotals caps
    ''' it and shows a discount of 30.00 and a grand total of 0.00.
    ''' </summary>
    Private Sub HandleDiscountClick(sender As Object, e As EventArgs)
        Using nf As New frmNumPad("Enter Discount (AED)", _discountAED)
            If nf.ShowDialog() = DialogResult.OK Then
                _discountAED = nf.EnteredValue
                UpdateTotals()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' With FullRowSelect and MultiSelect off, at most one row is selected. Its DataBoundItem is a
    ''' DataRowView over dtCart, so edits made through the returned row reach both the table and the
    ''' grid.
    ''' </summary>
    Private Function GetSelectedCartRow() As DataRow
        If cartGrid.SelectedRows.Count > 0 Then
            Return CType(cartGrid.SelectedRows(0).DataBoundItem, DataRowView).Row
        End If
        Return Nothing
    End Function

    Private Sub btnCartNote_Click(sender As Object, e As EventArgs)
        Dim row As DataRow = GetSelectedCartRow()
        If row IsNot Nothing Then
            Dim noteTxt As String = If(IsDBNull(row("note")), "", row("note").ToString())
            Using nf As New frmNoteInput(noteTxt)
                If nf.ShowDialog() = DialogResult.OK Then
                    row("note") = nf.NoteResult
                    ' Marking the line PENDING makes the next KOT send update the stored detail
                    ' with the new note. The send skips lines that are still PRINTED.
                    row("kot_status") = "PENDING"
                End If
            End Using
        Else
            MessageBox.Show("Please select an item from the cart first.", "Selection Required", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub btnCartRemove_Click(sender As Object, e As EventArgs)
        Dim row As DataRow = GetSelectedCartRow()
        If row IsNot Nothing Then
            ' Removing the row raises RowDeleted, which recalculates the totals.
            dtCart.Rows.Remove(row)
        Else
            MessageBox.Show("Please select an item from the cart first.", "Selection Required", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub btnCartPrice_Click(sender As Object, e As EventArgs)
        Dim row As DataRow = GetSelectedCartRow()
        If row IsNot Nothing Then
            Dim currentPrice As Decimal = Convert.ToDecimal(row("price"))
            Using nf As New frmNumPad("ENTER NEW PRICE", currentPrice)
            If nf.ShowDialog() = DialogResult.OK Then
                ' The amount is recomputed from the new price. Example: qty 2 at a new price of
                ' 7.50 gives 15.00. RowChanged has already refreshed the totals, and the explicit
                ' call repeats that.
                row("price") = nf.EnteredValue
                row("amount") = row("qty") * nf.EnteredValue
                row("kot_status") = "PENDING"  ' Reset to PENDING so user must re-send KOT
                UpdateTotals()
            End If
            End Using
        Else
            MessageBox.Show("Please select an item from the cart first.", "Selection Required", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub btnCartQtyPlus_Click(sender As Object, e As EventArgs)
        Dim row As DataRow = GetSelectedCartRow()
        If row IsNot Nothing Then
            ' Adds one unit and recomputes the amount. The line goes back to PENDING so the
            ' kitchen ticket is updated on the next send.
            row("qty") = Convert.ToDecimal(row("qty")) + 1
            row("amount") = row("qty") * row("price")
            row("kot_status") = "PENDING"  ' Reset to PENDING so user must re-send KOT
            UpdateTotals()
        End If
    End Sub

    Private Sub btnCartQtyMinus_Click(sender As Object, e As EventArgs)
        Dim row As DataRow = GetSelectedCartRow()
        If row IsNot Nothing Then
            Dim current As Decimal = Convert.ToDecimal(row("qty"))
            ' A line never drops below 1 through this button, since one at 1 or less is left
            ' alone. A fractional line such as 1.5 becomes 0.5. Taking a line out entirely is done
            ' with REMOVE.
            If current > 1 Then
                row("qty") = current - 1
                row("amount") = row("qty") * row("price")
                row("kot_status") = "PENDING"  ' Reset to PENDING so user must re-send KOT
                UpdateTotals()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the cart, the walk-in customer, table, driver, platform and KOT id. lblServiceMode
    ''' and the table button visibility are left as they are, so the next bill keeps the same mode.
    ''' _discountAED is not reset here, but UpdateTotals caps it to the empty cart's 0.
    ''' </summary>
    Private Sub ClearBillNoConfirm()
        dtCart.Clear()
        SelectedCustomerID = 1
        SelectedTableID = 0
        SelectedDeliveryBoyID = 0
        SelectedOnlinePlatform = ""
        CurrentKOTID = 0
        btnSendKOT.Text = "👨‍🍳 SEND KOT"
        lblKOT.Text = "NEW ORDER"
        lblKOT.ForeColor = Color.DarkRed
        lblCustName.Text = "Customer: Walk-In"
        lblCustPhone.Text = "Phone: -"
        lblCustAddress.Text = ""
        lblTableName.Text = "Table: -"
        lblTableName.Visible = False
        lblGrandTotal.Text = "0.00"
        UpdateTotals()
    End Sub

    Private Sub btnNewBill_Click(sender As Object, e As EventArgs)
        ' Ask for confirmation only when the cart has items
        If dtCart.Rows.Count > 0 Then
            ' Any answer other than No clears the bill.
            If MessageBox.Show("Clear current order and start new bill?", "Confirm New", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.No Then
                ClearBillNoConfirm()
            End If
        Else
            ClearBillNoConfirm()
        End If
    End Sub

    Private Sub btnSendKOT_Click(sender As Object, e As EventArgs)
        ' The transaction-limit check comes first. When a new transaction is not allowed, the
        ' purchase popup is shown and nothing is saved.
        If Not CheckTransactionLimitAllowed() Then
            Using pp As New frmPurchasePopup()
                pp.ShowDialog()
            End Using
            Return
        End If

        ' Sending a KOT writes or updates the order header, then inserts new lines and updates
        ' changed PENDING lines, prints through PrintKOT and clears the bill. Each statement runs
        ' on its own with no transaction, so a failure part way keeps whatever was already saved.
        If dtCart.Rows.Count = 0 Then
            MessageBox.Show("Cart is empty!", "Empty Order", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Requirement: Customer mandatory for Delivery
        If lblServiceMode.Text.Contains("DELIVERY") AndAlso SelectedCustomerID <= 1 Then
            ' Delivery needs a real customer. The lookup opens but the send still returns, so the
            ' user presses SEND KOT again after choosing.
            MessageBox.Show("A Customer must be selected to proceed with a KOT for delivery orders.", "Customer Selection Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            HandleCustomerSelection()
            Return
        End If


        Try

            If ConnectDB() Then

                ' Captured before CurrentKOTID can change, so PrintKOT is told whether this was a
                ' first send or an update.
                Dim isUpdate As Boolean = (CurrentKOTID > 0)

                Dim kotID As Integer = CurrentKOTID

                Dim kotNumStr As String = ""

                If kotID > 0 Then

                    ' Update Header
                    Dim uSql As String = "UPDATE restaurant_kot_master SET total_excl_vat=@sub, vat_amt=@vat, " &
                                         "grand_total=@total, service_mode=@smode, table_id=@tid, " &
                                         "cust_id=@cid, delivery_boy_id=@dbid, online_platform=@platform WHERE kot_id=@kid"

                    Using cmd As New MySqlCommand(uSql, dbConn)

                        cmd.Parameters.AddWithValue("@kid", kotID)

                        ' The pre-VAT total is rebuilt from the labels. Example: a grand total of
                        ' 105.00 with VAT of 5.00 stores 100.00.
                        cmd.Parameters.AddWithValue("@sub", CDec(lblGrandTotal.Text) - CDec(lblVAT.Text))

                        cmd.Parameters.AddWithValue("@vat", CDec(lblVAT.Text))

                        cmd.Parameters.AddWithValue("@total", CDec(lblGrandTotal.Text))

                        cmd.Parameters.AddWithValue("@smode", lblServiceMode.Text.Replace("[", "").Replace("]", ""))

                        cmd.Parameters.AddWithValue("@tid", SelectedTableID)

                        cmd.Parameters.AddWithValue("@cid", SelectedCustomerID)

                        cmd.Parameters.AddWithValue("@dbid", SelectedDeliveryBoyID)

                        ' The platform is stored only for online orders and is NULL otherwise.
                        ' Table and driver ids are stored whatever the mode.
                        cmd.Parameters.AddWithValue("@platform", If(lblServiceMode.Text.Contains("ONLINE"), CObj(SelectedOnlinePlatform), System.DBNull.Value))

                        cmd.ExecuteNonQuery()

                    End Using

                    kotNumStr = "Order #" & kotID

                Else

                    ' Create New Header

                    kotNumStr = "KOT-" & DateTime.Now.ToString("yyMMddHHmmss")

                    ' kot_no is a timestamp to the second. The command holds two statements, and
                    ' ExecuteScalar returns the value of SELECT LAST_INSERT_ID(), the new kot_id
                    ' on this connection.
                    Dim iSql As String = "INSERT INTO restaurant_kot_master " &
                                        "(kot_no, cust_id, table_id, service_mode, total_excl_vat, vat_amt, " &
                                        "grand_total, user_id, delivery_boy_id, online_platform) " &
                                        "VALUES (@kno, @cid, @tid, @smode, @sub, @vat, @total, @uid, @dbid, @platform); " &
                                        "SELECT LAST_INSERT_ID();"

                    Using cmd As New MySqlCommand(iSql, dbConn)

                        cmd.Parameters.AddWithValue("@kno", kotNumStr)

                        cmd.Parameters.AddWithValue("@cid", SelectedCustomerID)

                        cmd.Parameters.AddWithValue("@tid", SelectedTableID)

                        cmd.Parameters.AddWithValue("@smode", lblServiceMode.Text.Replace("[", "").Replace("]", ""))

                        cmd.Parameters.AddWithValue("@sub", CDec(lblGrandTotal.Text) - CDec(lblVAT.Text))

                        cmd.Parameters.AddWithValue("@vat", CDec(lblVAT.Text))

                        cmd.Parameters.AddWithValue("@total", CDec(lblGrandTotal.Text))

                        cmd.Parameters.AddWithValue("@uid", CurrentUserID)

                        cmd.Parameters.AddWithValue("@dbid", SelectedDeliveryBoyID)

                        cmd.Parameters.AddWithValue("@platform", If(lblServiceMode.Text.Contains("ONLINE"), CObj(SelectedOnlinePlatform), System.DBNull.Value))

                        kotID = Convert.ToInt32(cmd.ExecuteScalar())

                    End Using

                    ' Stored at once so that, if a detail insert later fails and the bill is not
                    ' cleared, sending again updates this header instead of inserting a second
                    ' one.
                    CurrentKOTID = kotID

                End If


                ' Save Details
                For Each row As DataRow In dtCart.Rows
                    Dim dID As Integer = 0
                    ' Decides per line: detail_id 0 means insert, a saved PENDING line means
                    ' update, and a saved PRINTED line is skipped.
                    If Not IsDBNull(row("detail_id")) Then dID = Convert.ToInt32(row("detail_id"))

                    ' DB ENUM only has "PENDING" and "PRINTED". 
                    Dim dbStatus As String = If(IsDBNull(row("kot_status")), "PENDING", row("kot_status").ToString())

                    ' New details always go in as PENDING whatever the row says. The id returned
                    ' by the same command is written back to the cart row.
                    If dID = 0 Then
                        ' Insert New (Use default PENDING)
                        Dim iSql As String = "INSERT INTO restaurant_kot_details (kot_id, prod_id, qty, rate, amount, note, kitchen_id, kot_status, variant_id) " &
                                         "VALUES (@kid, @pid, @qty, @rate, @total, @note, @kitchen_id, 'PENDING', @vid); " &
                                         "SELECT LAST_INSERT_ID();"
                        Using cmd As New MySqlCommand(iSql, dbConn)
                            cmd.Parameters.AddWithValue("@kid", kotID)
                            cmd.Parameters.AddWithValue("@pid", row("prod_id"))
                            cmd.Parameters.AddWithValue("@qty", row("qty"))
                            cmd.Parameters.AddWithValue("@rate", row("price"))
                            cmd.Parameters.AddWithValue("@total", row("amount"))
                            cmd.Parameters.AddWithValue("@note", If(IsDBNull(row("note")), "", row("note")))
                            cmd.Parameters.AddWithValue("@kitchen_id", If(IsDBNull(row("kitchen_id")), 0, row("kitchen_id")))
                            cmd.Parameters.AddWithValue("@vid", If(IsDBNull(row("variant_id")), 0, row("variant_id")))

                            Dim result = cmd.ExecuteScalar()
                            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                                row("detail_id") = Convert.ToInt32(result)
                            End If
                        End Using
                    ElseIf dbStatus = "PENDING" Then
                        ' Update existing (only if NOT yet printed)
                        Dim upSql As String = "UPDATE restaurant_kot_details SET qty=@qty, rate=@rate, amount=@total, note=@note, kot_status='PENDING' WHERE id=@id"
                        ' Only qty, rate, amount and note are rewritten. Product, variant and
                        ' kitchen keep their stored values.
                        Using cmd As New MySqlCommand(upSql, dbConn)
                            cmd.Parameters.AddWithValue("@qty", row("qty"))
                            cmd.Parameters.AddWithValue("@rate", row("price"))
                            cmd.Parameters.AddWithValue("@total", row("amount"))
                            cmd.Parameters.AddWithValue("@note", If(IsDBNull(row("note")), "", row("note")))
                            cmd.Parameters.AddWithValue("@id", dID)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
                ' Lines removed from the cart since the last send leave the stored order too.
                Using cmd As New MySqlCommand("DELETE FROM restaurant_kot_details WHERE kot_id=@kid AND NOT FIND_IN_SET(id, @ids)", dbConn)
                    cmd.Parameters.AddWithValue("@kid", kotID)
                    cmd.Parameters.AddWithValue("@ids", String.Join(",", dtCart.AsEnumerable().Select(Function(r) r("detail_id").ToString())))
                    cmd.ExecuteNonQuery()
                End Using

                ' The bill is cleared after every successful send, so continuing an order means
                ' reloading it from the KOT list or from its table.
                PrintKOT(kotID, isUpdate)
                ClearBillNoConfirm()
            End If

        Catch ex As Exception
            MessageBox.Show("Error sending KOT: " & ex.Message)
        Finally
            ' Runs after both success and failure, including when ConnectDB returned false.
            DisconnectDB()
        End Try
    End Sub

    Private Sub btnKOTList_Click(sender As Object, e As EventArgs)
        Using kf As New frmKOTList()
            If kf.ShowDialog() = DialogResult.OK Then
                ' The id frmKOTList returns as SelectedInvoiceID is used here as a kot_id.
                LoadOrderIntoCart(kf.SelectedInvoiceID)
            End If
        End Using
    End Sub

    Private Sub LoadOrderIntoCart(kotID As Integer)
        Try

            ' The cart is emptied before anything is read, so a failure part way leaves an empty
            ' or partly filled cart. The header is read first to restore customer, mode, table,
            ' driver and platform, then the detail lines.
            dtCart.Clear()
            Dim custID As Integer = 1
            Dim tableID As Integer = 0
            Dim deliveryBoyID As Integer = 0
            Dim onlinePlatform As String = ""

            If ConnectDB() Then
                Using cmd As New MySqlCommand("SELECT cust_id, table_id, service_mode, delivery_boy_id, online_platform FROM restaurant_kot_master WHERE kot_id=" & kotID, dbConn)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then
                            custID = CInt(dr("cust_id"))
                            tableID = CInt(dr("table_id"))
                            If Not IsDBNull(dr("delivery_boy_id")) Then deliveryBoyID = CInt(dr("delivery_boy_id"))
                            onlinePlatform = dr("online_platform").ToString()
                            ' The saved service_mode is put back in brackets and upper case, so
                            ' the Contains checks and the bracket-stripping save code work on a
                            ' loaded order the same way as on a new one.
                            lblServiceMode.Text = "[" & dr("service_mode").ToString().ToUpper() & "]"
                        End If
                    End Using
                End Using
            End If

            ' Load Customer UI
            LoadCustomerDetails(custID)

            ' Handle Table/Driver UI
            Select Case lblServiceMode.Text.Replace("[", "").Replace("]", "").ToUpper()
                ' Only the exact strings DINE-IN, DELIVERY and ONLINE restore the table, driver or
                ' platform UI. Any other saved mode hides the table button and clears all three
                ' selections.
                Case "DINE-IN"
                    btnSelectTable.Text = "🍽️ TABLE"
                    btnSelectTable.Visible = True
                    SelectedTableID = tableID
                    SelectedDeliveryBoyID = 0
                    SelectedOnlinePlatform = ""
                    ' If the table id no longer matches a dining table, the label shows a dash
                    ' rather than failing.
                    Dim dt As DataTable = GetDataTable("SELECT table_name FROM dining_tables WHERE table_id=" & SelectedTableID)
                    If dt.Rows.Count > 0 Then
                        lblTableName.Text = "Table: " & dt.Rows(0)("table_name")
                        lblTableName.Visible = True
                    Else
                        lblTableName.Text = "Table: -"
                        lblTableName.Visible = True
                    End If
                Case "DELIVERY"
                    btnSelectTable.Text = "🛵 DRIVER"
                    btnSelectTable.Visible = True
                    SelectedTableID = 0
                    SelectedDeliveryBoyID = deliveryBoyID
                    SelectedOnlinePlatform = ""
                    If SelectedDeliveryBoyID > 0 Then
                        Dim dt As DataTable = GetDataTable("SELECT name FROM delivery_boys WHERE db_id=" & SelectedDeliveryBoyID)
                        If dt.Rows.Count > 0 Then lblTableName.Text = "Driver: " & dt.Rows(0)("name") Else lblTableName.Text = "Driver: -"
                    Else
                        lblTableName.Text = "Driver: -"
                    End If
                    lblTableName.Visible = True
                Case "ONLINE"
                    btnSelectTable.Text = "🌐 PLATFORM"
                    btnSelectTable.Visible = True
                    SelectedTableID = 0
                    SelectedDeliveryBoyID = 0
                    SelectedOnlinePlatform = onlinePlatform
                    lblTableName.Text = "Platform: " & If(SelectedOnlinePlatform = "", "-", SelectedOnlinePlatform)
                    lblTableName.Visible = True
                Case Else
                    btnSelectTable.Visible = False
                    lblTableName.Visible = False
                    SelectedTableID = 0
                    SelectedDeliveryBoyID = 0
                    SelectedOnlinePlatform = ""
            End Select

            If ConnectDB() Then

                ' Code and name come from the products table, so the variant suffix added to names
                ' in the cart is not part of a reloaded line's name. d.* supplies the id,
                ' quantities, rate, amount, variant, note, kitchen and status.
                Dim dSql As String = "SELECT d.*, p.item_code, p.item_name FROM restaurant_kot_details d " &
                                     "JOIN products p ON d.prod_id = p.prod_id WHERE d.kot_id = " & kotID

                Using cmd As New MySqlCommand(dSql, dbConn)

                    Using dr As MySqlDataReader = cmd.ExecuteReader()

                        While dr.Read()

                            Dim r As DataRow = dtCart.NewRow()

                            r("detail_id") = If(IsDBNull(dr("id")), 0, CInt(dr("id")))

                            r("prod_id") = dr("prod_id")

                            r("item_code") = dr("item_code")

                            r("item_name") = dr("item_name")

                            r("qty") = dr("qty")

                            r("price") = dr("rate")

                            r("amount") = dr("amount")

                            r("variant_id") = If(IsDBNull(dr("variant_id")), 0, CInt(dr("variant_id")))

                            r("note") = If(IsDBNull(dr("note")), "", dr("note").ToString())

                            r("kitchen_id") = If(IsDBNull(dr("kitchen_id")), 0, dr("kitchen_id"))

                            ' A missing status is treated as already sent.
                            r("kot_status") = If(IsDBNull(dr("kot_status")), "PRINTED", dr("kot_status").ToString())

                            ' A null kot_status above becomes PRINTED, so such lines are not sent
                            ' to the kitchen again unless they are edited.
                            dtCart.Rows.Add(r)

                        End While

                    End Using

                End Using

                ' Sets the order id, relabels the send button UPDATE KOT and shows RUNNING ORDER
                ' in orange. ClearBillNoConfirm reverses all three.
                CurrentKOTID = kotID

                btnSendKOT.Text = "👨‍🍳 UPDATE KOT"

                lblKOT.Text = "RUNNING ORDER #" & kotID

                lblKOT.ForeColor = Color.Orange

                UpdateTotals()

            End If

        Catch ex As Exception

            MessageBox.Show("Error loading order: " & ex.Message)

        Finally

            DisconnectDB()

        End Try

    End Sub


    Private Sub btnPayment_Click(sender As Object, e As EventArgs)
        If dtCart.Rows.Count = 0 Then
            MessageBox.Show("Cart is empty!", "No Items", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Using pf As New frmPaymentPopup()
            ' The grand total comes from the label text, which UpdateTotals posts through
            ' BeginInvoke.
            pf.BillTotal = CDec(lblGrandTotal.Text)
            pf.CustID = SelectedCustomerID
            pf.PreselectedMode = "CASH"

            If pf.ShowDialog() = DialogResult.OK Then
                ' Passing the tender values always takes the split branch of ProcessSettlement.
                ' Example: if both shared values are still 0, nothing counts as tendered and the
                ' whole grand total is stored as credit.
                ProcessSettlement(pf.FinalPaymentMode, pf.PrintEnabled, FinalCashTendered, FinalCardTendered, pf.SendWhatsAppReceipt)
            End If
        End Using
    End Sub

    Private Sub btnQuickSettle_Click(sender As Object, e As EventArgs)
        If dtCart.Rows.Count = 0 Then Return
        ' With no tender values the -1 defaults apply, so the entire grand total goes to the
        ' currently selected mode and no receipt is printed.
        ProcessSettlement(SelectedQuickMode, False)
    End Sub

    Private Sub btnSettlePrint_Click(sender As Object, e As EventArgs)
        If dtCart.Rows.Count = 0 Then Return
        ProcessSettlement(SelectedQuickMode, True)
    End Sub

    Private Sub btnSettleMode_Click(sender As Object, e As EventArgs)
        If pnlSettleMode.Visible Then
            pnlSettleMode.Hide()
        Else
            Dim screenPos = btnSettleMode.PointToScreen(New Point(0, 0))
            Dim formPos = Me.PointToClient(screenPos)
            ' The panel opens just above the button. The button's origin is converted to screen
            ' and then to form coordinates, and the 165-pixel panel height plus a 5-pixel gap is
            ' subtracted.
            pnlSettleMode.Location = New Point(formPos.X, formPos.Y - pnlSettleMode.Height - 5)
            pnlSettleMode.Show()
            pnlSettleMode.BringToFront()
        End If
    End Sub

    Private Sub OpenSalesHistory(sender As Object, e As EventArgs)
        ' History opens modally. Purchase, supplier payment and expenses below open modeless
        ' through the VB default form instances, so repeated clicks reuse one window and bring it
        ' forward.
        Using sh As New frmPOSSalesHistory()
            sh.ShowDialog()
        End Using
    End Sub

    Private Sub OpenPurchase(sender As Object, e As EventArgs)
        frmPurchase.Show()
        frmPurchase.BringToFront()
    End Sub

    Private Sub OpenSupplierPayment(sender As Object, e As EventArgs)
        frmSupplierPayment.Show()
        frmSupplierPayment.BringToFront()
    End Sub

    Private Sub OpenExpenses(sender As Object, e As EventArgs)
        frmExpenseEntry.Show()
        frmExpenseEntry.BringToFront()
    End Sub

    Private Sub UpdateSettleMode(mode As String)
        SelectedQuickMode = mode
        ' If(mode, "") keeps a Nothing mode from reaching the button text. An unrecognised mode
        ' keeps the previous colour.
        btnSettleMode.Text = If(mode, "")

        Select Case mode
            Case "CASH" : btnSettleMode.BackColor = Color.FromArgb(52, 73, 94)
            Case "CARD" : btnSettleMode.BackColor = Color.FromArgb(155, 89, 182)
            Case "CREDIT" : btnSettleMode.BackColor = Color.FromArgb(231, 76, 60)
        End Select
    End Sub

    ''' <summary>
    ''' Writes the sale in one MySQL transaction: a sales_header row, one sales_details row per cart
    ''' line, deletion of the running KOT header and, for credit to a named customer, the balance
    ''' and ledger updates. After the commit it prints, clears the bill and optionally sends a
    ''' WhatsApp receipt.
    ''' </summary>
    Private Sub ProcessSettlement(paymentMode As String, shouldPrint As Boolean, Optional cashTendered As Decimal = -1, Optional cardTendered As Decimal = -1, Optional sendWhatsApp As Boolean = False)
        If Not CheckTransactionLimitAllowed() Then
            Using pp As New frmPurchasePopup()
                pp.ShowDialog()
            End Using
            Return
        End If

        ' Same rule as sending a KOT: a delivery sale needs a real customer, and the user must
        ' settle again after choosing one.
        If lblServiceMode.Text.Contains("DELIVERY") AndAlso SelectedCustomerID <= 1 Then
            MessageBox.Show("A Customer must be selected to proceed with a checkout for delivery orders.", "Customer Selection Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            HandleCustomerSelection()
            Return
        End If

        Try
            If ConnectDB() Then
                ' Every write below passes tx, so any failure before Commit undoes the header, the
                ' lines, the KOT deletion and the balance change together.
                Dim tx As MySqlTransaction = dbConn.BeginTransaction()
                Dim committed As Boolean = False
                Try
                    ' 1. Calculate Tender Distribution
                    Dim grandTotal As Decimal = CDec(lblGrandTotal.Text)
                    Dim cashAmt As Decimal = 0
                    Dim cardAmt As Decimal = 0
                    Dim creditAmt As Decimal = 0

                    ' -1 for both tenders means no tender figures were given. The full grand total
                    ' then goes to cash, card or credit according to the mode, and an unknown mode
                    ' leaves all three at 0.
                    If cashTendered = -1 And cardTendered = -1 Then
                        ' Standard full payment logic (Quick Settle or Direct Mode)
                        If paymentMode = "CASH" Then
                            cashAmt = grandTotal
                        ElseIf paymentMode = "CARD" Then
                            cardAmt = grandTotal
                        ElseIf paymentMode = "CREDIT" Then
                            creditAmt = grandTotal
                        End If
                    Else
                        ' Split payment logic (Settlement Popup)
                        Dim totalTendered As Decimal = cashTendered + cardTendered
                        ' Change is what was tendered beyond the total. Example: a total of 95
                        ' with 100 cash and 0 card gives change 5 and stores cash 95, card 0,
                        ' credit 0.
                        Dim changeAmount As Decimal = If(totalTendered > grandTotal, totalTendered - grandTotal, 0D)

                        ' Net amount actually stored
                        cashAmt = If(cashTendered > changeAmount, cashTendered - changeAmount, 0D)
                        cardAmt = cardTendered
                        ' Any shortfall becomes credit. Example: a total of 100 with 30 cash and
                        ' 50 card stores cash 30, card 50 and credit 20.
                        creditAmt = If(totalTendered < grandTotal, grandTotal - totalTendered, 0D)
                    End If

                    ' Auto Invoice Generation
                    Dim inv As String = "INV-" & DateTime.Now.ToString("yyMMddHHmmss")

                    ' Save Header
                    Dim h_sql As String = "INSERT INTO sales_header " &
                            "(invoice_no, invoice_date, cust_id, total_amount_excl_vat, total_vat_amount, grand_total, " &
                            "payment_type, table_id, user_id, cash_amt, card_amt, credit_amt, shift_id, delivery_boy_id, delivery_status, online_platform) " &
                            "VALUES (@inv, @dt, @cid, @sub, @vat, @total, @ptype, @tid, @uid, @cash, @card, @credit, @shift, @dbid, @dstatus, @platform); " &
                            "SELECT LAST_INSERT_ID();"

                    ' The invoice number is a timestamp to the second. As with the KOT header, the
                    ' insert and SELECT LAST_INSERT_ID() share one command, and ExecuteScalar
                    ' returns the new invoice_id.
                    Dim invID As Integer = 0
                    Using cmd As New MySqlCommand(h_sql, dbConn, tx)
                        cmd.Parameters.AddWithValue("@inv", inv)
                        cmd.Parameters.AddWithValue("@dt", DateTime.Now)
                        cmd.Parameters.AddWithValue("@cid", SelectedCustomerID)
                        ' The pre-VAT amount is the grand total minus the VAT label, both already
                        ' rounded to 2 decimals by UpdateTotals.
                        cmd.Parameters.AddWithValue("@sub", grandTotal - CDec(lblVAT.Text))
                        cmd.Parameters.AddWithValue("@vat", CDec(lblVAT.Text))
                        cmd.Parameters.AddWithValue("@total", grandTotal)
                        cmd.Parameters.AddWithValue("@ptype", paymentMode)
                        cmd.Parameters.AddWithValue("@tid", SelectedTableID)
                        cmd.Parameters.AddWithValue("@uid", CurrentUserID)

                        ' Save Payment Split
                        cmd.Parameters.AddWithValue("@cash", cashAmt)
                        cmd.Parameters.AddWithValue("@card", cardAmt)
                        cmd.Parameters.AddWithValue("@credit", creditAmt)
                        ' The shift id is stored only when shifts are enabled and one is open;
                        ' otherwise the column gets NULL.
                        cmd.Parameters.AddWithValue("@shift", If(GlobalEnableShift AndAlso ActiveShiftID > 0, CObj(ActiveShiftID), System.DBNull.Value))
                        ' For delivery sales the driver is stored only if one was chosen, and the
                        ' delivery status starts as Pending. Non-delivery sales get NULL in both
                        ' columns.
                        cmd.Parameters.AddWithValue("@dbid", If(lblServiceMode.Text.Contains("DELIVERY") AndAlso SelectedDeliveryBoyID > 0, CObj(SelectedDeliveryBoyID), System.DBNull.Value))
                        cmd.Parameters.AddWithValue("@dstatus", If(lblServiceMode.Text.Contains("DELIVERY"), CObj("Pending"), System.DBNull.Value))
                        cmd.Parameters.AddWithValue("@platform", If(lblServiceMode.Text.Contains("ONLINE"), CObj(SelectedOnlinePlatform), System.DBNull.Value))

                        invID = Convert.ToInt32(cmd.ExecuteScalar())
                    End Using


                    ' Save Details
                    For Each row As DataRow In dtCart.Rows
                        ' Each line stores a vat_amt of 0; VAT is kept only on the header.
                        Dim d_sql As String = "INSERT INTO sales_details (invoice_id, prod_id, qty, rate, vat_amt, total_amt, note, variant_id, cost_price) " &
                                "VALUES (@iid, @pid, @qty, @rate, 0, @total, @note, @vid, (SELECT purchase_price FROM products WHERE prod_id = @pid))"

                        Using cmd As New MySqlCommand(d_sql, dbConn, tx)
                            cmd.Parameters.AddWithValue("@iid", invID)
                            cmd.Parameters.AddWithValue("@pid", row("prod_id"))
                            cmd.Parameters.AddWithValue("@qty", row("qty"))
                            cmd.Parameters.AddWithValue("@rate", row("price"))
                            cmd.Parameters.AddWithValue("@total", row("amount"))
                            cmd.Parameters.AddWithValue("@note", If(IsDBNull(row("note")), "", row("note")))
                            cmd.Parameters.AddWithValue("@vid", If(IsDBNull(row("variant_id")), 0, row("variant_id")))
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' Cleanup KOT
                    If CurrentKOTID > 0 Then
                        ' The running KOT header is deleted inside the same transaction, so it
                        ' leaves the running orders only if the sale commits.
                        Using cmd As New MySqlCommand("DELETE FROM restaurant_kot_master WHERE kot_id=" & CurrentKOTID, dbConn, tx)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Update Customer Balance for Credit
                    If creditAmt > 0 AndAlso SelectedCustomerID > 1 Then
                        ' Credit reaches a customer balance only for customers above 1. Walk-in
                        ' credit is recorded solely in the header's credit_amt.
                        Using usc As New MySqlCommand("UPDATE customers SET current_balance = current_balance + @cred WHERE cust_id = @cid", dbConn, tx)
                            usc.Parameters.AddWithValue("@cred", creditAmt)
                            usc.Parameters.AddWithValue("@cid", SelectedCustomerID)
                            usc.ExecuteNonQuery()
                        End Using

                        ' Add Ledger Entry
                        Dim lsql As String = "INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) " &
                                             "VALUES (@cid, @dt, 'Invoice', @inv, @desc, @cred, 0, (SELECT current_balance FROM customers WHERE cust_id = @cid))"
                        ' The balance subquery runs after the balance update in the same
                        ' transaction, so it records the new balance. Example: a balance of 200
                        ' with a credit sale of 50 stores 250.
                        Using cmd As New MySqlCommand(lsql, dbConn, tx)
                            cmd.Parameters.AddWithValue("@cid", SelectedCustomerID)
                            cmd.Parameters.AddWithValue("@dt", DateTime.Now)
                            cmd.Parameters.AddWithValue("@inv", inv)
                            cmd.Parameters.AddWithValue("@desc", "POS Sale Inv: " & inv)
                            cmd.Parameters.AddWithValue("@cred", creditAmt)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The sale is committed before printing and WhatsApp, so problems in those
                    ' later steps do not undo the saved sale.
                    tx.Commit()
                    committed = True

                    If shouldPrint Then
                        ' Print data is built from the saved invoice id, so the receipt reflects
                        ' what was stored rather than the cart.
                        PreparePrintData(invID)
                        PrintReceipt()
                    End If

                    ' Keep the settled customer before the bill is cleared
                    Dim settledCustID As Integer = SelectedCustomerID

                    ' ClearBillNoConfirm resets SelectedCustomerID to 1, which is why the settled
                    ' customer was copied just before.
                    ClearBillNoConfirm()
                    UpdateLastBillAmount()

                    Alert("Order #" & inv & " Settled Successfully", "")

                    ' WhatsApp Integration
                    If sendWhatsApp AndAlso settledCustID > 1 Then
                        ' A WhatsApp receipt is sent only when requested and the customer is not
                        ' the walk-in. Any error in this block is swallowed here and never reaches
                        ' the rollback path.
                        Try
                            Dim custPhone As String = ""
                            Dim custName As String = "Customer"

                            If ConnectDB() Then
                                Using cmd As New MySqlCommand("SELECT name, phone FROM customers WHERE cust_id=" & settledCustID, dbConn)
                                    Using dr = cmd.ExecuteReader()
                                        If dr.Read() Then
                                            custName = dr("name").ToString()
                                            custPhone = dr("phone").ToString().Trim()
                                        End If
                                    End Using
                                End Using
                            End If

                            ' Empty, dash and all-zero placeholder phone values are skipped, and
                            ' no receipt is sent for them.
                            If custPhone <> "" AndAlso custPhone <> "-" AndAlso custPhone <> "0000000000" Then
                                ' Print data is built here only when no receipt was printed, so
                                ' the image always has data to draw from.
                                If Not shouldPrint Then PreparePrintData(invID)

                                Dim filePath As String = ""
                                ' filePath stays empty unless local saving is on. Otherwise it is
                                ' a PNG named after the invoice number.
                                If My.Settings.SaveBillsLocally Then
                                    ' Sanitize customer name for folder name
                                    Dim safeFolder As String = System.Text.RegularExpressions.Regex.Replace(custName, "[\\/:*?""<>|]", "").Trim()
                                    ' An empty setting falls back to C:\POS_Bills. TrimEnd
                                    ' prevents a doubled backslash, and each customer gets a
                                    ' subfolder whose name has the characters Windows forbids
                                    ' removed, so a customer named A/B is filed under
                                    ' C:\POS_Bills\AB.
                                    Dim customerDir As String = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder).TrimEnd("\"c) & IO.Path.DirectorySeparatorChar & safeFolder
                                    If Not System.IO.Directory.Exists(customerDir) Then System.IO.Directory.CreateDirectory(customerDir)

                                    filePath = customerDir & IO.Path.DirectorySeparatorChar & inv.Replace(":", "-") & ".png"
                                End If

                                SaveReceiptAsPNG(filePath)

                                ' Number cleaning: remove every non-numeric character
                                Dim waPhone As String = System.Text.RegularExpressions.Regex.Replace(custPhone, "[^0-9]", "")
                                ' After stripping non-digits, a 9-digit number gets 971 added in
                                ' front. Example: 50 123 4567 becomes 501234567 and then
                                ' 971501234567, while a 10-digit 0501234567 is left unchanged.
                                If Not waPhone.StartsWith("971") AndAlso waPhone.Length = 9 Then waPhone = "971" & waPhone

                                ' The text is already URL-encoded: %0A is a line break, and the
                                ' asterisks mark bold text in WhatsApp.
                                Dim waText As String = "*TAX INVOICE*%0A%0AInvoice No: " & inv & "%0AAmount: AED " & grandTotal.ToString("N2") & "%0A%0AThank you for dining with us!"

                                ' The window receives the complete web.whatsapp.com send URL as
                                ' well as the phone and text separately, and is shown modally.
                                Dim waWin As New frmWhatsAppWait() With {
                                    .TargetUrl = "https://web.whatsapp.com/send?phone=" & waPhone & "&text=" & waText,
                                    .TargetPhone = waPhone,
                                    .TargetText = waText
                                }
                                waWin.ShowDialog()
                            End If
                        Catch ex As Exception
                            ' Swallow individual WA errors
                        End Try
                    End If

                Catch ex As Exception
                    ' Rolls back an uncommitted sale, or clears the bill of a committed one, and
                    ' rethrows, so the outer Catch shows the error. The connection
                    ' is still closed in Finally.
                    If committed Then ClearBillNoConfirm() Else tx.Rollback()
                    Throw ex
                End Try
            End If
        Catch ex As Exception
            MessageBox.Show("Error finalizing sale: " & ex.Message, "Settlement Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            FinalCashTendered = 0D : FinalCardTendered = 0D : FinalChangeAmount = 0D
            DisconnectDB()
        End Try
    End Sub


    Private Sub UpdateLastBillAmount()
        Try
            ' Reads the newest row in sales_header by invoice_id, which need not be a sale made
            ' from this window.
            Dim dt As DataTable = GetDataTable("SELECT grand_total FROM sales_header ORDER BY invoice_id DESC LIMIT 1")
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                lblLastBillAmount.Text = "LAST BILL: " & Convert.ToDecimal(dt.Rows(0)("grand_total")).ToString("N2") & " AED"
            Else
                lblLastBillAmount.Text = "LAST BILL: 0.00 AED"
            End If
        Catch
            ' The failure text omits the AED suffix used by the other two branches.
            lblLastBillAmount.Text = "LAST BILL: 0.00"
        End Try
    End Sub

    ''' <summary>
    ''' Prices are treated as VAT-inclusive: VAT is split out of the discounted total rather than
    ''' added on top.
    ''' </summary>
    Private Sub UpdateTotals()
        Try
            Dim rawSum As Decimal = 0
            If dtCart.Rows.Count > 0 Then
                ' Guarded by the row count because summing over an empty table returns DBNull,
                ' which Convert.ToDecimal cannot turn into a number.
                rawSum = Convert.ToDecimal(dtCart.Compute("SUM(amount)", ""))
            End If

            ' Apply discount, capped at the items total
            _discountAED = Math.Min(_discountAED, rawSum)
            ' Capping keeps the total from going negative. Example: a 30.00 discount on a cart now
            ' worth 20.00 becomes 20.00 and stays 20.00 when items are added back.
            Dim total As Decimal = rawSum - _discountAED
            Dim vFactor As Decimal = 1.0D + (GlobalVATRate / 100.0D)
            ' Example with a 5% rate: vFactor is 1.05, so a total of 105.00 has 105 - 105 / 1.05 =
            ' 5.00 VAT. Items of 110.00 with a 5.00 discount give that same 105.00.
            Dim vatAmt As Decimal = total - (total / vFactor)

            ' BeginInvoke queues the label update on the UI thread, so the labels change only
            ' after the current handler returns. Code that reads lblGrandTotal in the same handler
            ' that edited the cart sees the previous value. Errors, including a missing window
            ' handle, are swallowed.
            BeginInvoke(Sub()
                            lblItemsTotal.Text = rawSum.ToString("N2")
                            lblDiscount.Text = _discountAED.ToString("N2")
                            lblVAT.Text = vatAmt.ToString("N2")
                            lblGrandTotal.Text = total.ToString("N2")
                        End Sub)
        Catch
        End Try
    End Sub

    Private Sub LoadCategories()
        allCategoryButtons.Clear()
        currentCategoryPage = 0

        ' SHOW ALL carries Tag 0, which CategoryButton_Click passes to LoadProducts as no category
        ' filter.
        Dim allBtn As New Button With {
            .Text = "SHOW ALL",
            .Tag = 0,
            .Width = 63,
            .Height = 63,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(41, 128, 185),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 7, FontStyle.Bold),
            .Margin = New Padding(1),
            .Cursor = Cursors.Hand
        }
        allBtn.FlatAppearance.BorderSize = 0
        AddHandler allBtn.Click, AddressOf CategoryButton_Click
        allCategoryButtons.Add(allBtn)

        If ConnectDB() Then
            Try
                ' Only active categories are loaded, in sort_order, after the SHOW ALL button.
                Dim cmd = New MySqlCommand("SELECT cat_id, cat_name, cat_color FROM categories WHERE is_active=1 ORDER BY sort_order ASC", dbConn)
                Dim dt = New DataTable()
                Using dr = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using

                For Each r As DataRow In dt.Rows
                    Dim b As New Button With {
                        .Text = r("cat_name").ToString().ToUpper(),
                        .Tag = r("cat_id"),
                        .Width = 63,
                        .Height = 63,
                        .FlatStyle = FlatStyle.Flat
                    }
                    b.FlatAppearance.BorderSize = 0

                    ' cat_color is read as an HTML colour. Null falls back to #2980b9, and an
                    ' unparseable value is caught and gets the same blue as RGB 41, 128, 185.
                    Dim bgColor As String = If(IsDBNull(r("cat_color")), "#2980b9", r("cat_color").ToString())
                    Try
                        b.BackColor = ColorTranslator.FromHtml(bgColor)
                    Catch
                        b.BackColor = Color.FromArgb(41, 128, 185)
                    End Try

                    b.ForeColor = Color.White
                    b.Font = New Font("Segoe UI", 7, FontStyle.Bold)
                    b.Margin = New Padding(1)
                    AddHandler b.Click, AddressOf CategoryButton_Click
                    allCategoryButtons.Add(b)
                Next
            Catch ex As Exception
                Alert("Error loading categories: " & ex.Message, "")
            Finally
                DisconnectDB()
            End Try
        End If

        ' Runs even when the connection failed, so SHOW ALL alone is still displayed.
        DisplayCategoryPage(0)
    End Sub

    ''' <summary>
    ''' Example: SHOW ALL plus 29 categories makes 30 buttons against a capacity of 24. Page 0 shows
    ''' buttons 0 to 23, page 1 shows 24 to 29, and [end] is exclusive.
    ''' </summary>
    Private Sub DisplayCategoryPage(pageIdx As Integer)
        centerFP2.Controls.Clear()
        currentCategoryPage = pageIdx

        Dim fullCapacity As Integer = GetGridCapacity(False)
        Dim gridCapacity As Integer = If(allCategoryButtons.Count > fullCapacity, GetGridCapacity(True), fullCapacity)
        Dim start As Integer = pageIdx * gridCapacity
        Dim [end] As Integer = Math.Min(start + gridCapacity, allCategoryButtons.Count)

        ' Add category buttons for this page
        For i As Integer = start To [end] - 1
            centerFP2.Controls.Add(allCategoryButtons(i))
        Next

        ' Handle pagination arrows
        If allCategoryButtons.Count > fullCapacity Then
            ' The arrows are appended after the page's buttons and wrap onto a row of their own. A
            ' full page of 8 rows at 65 pixels is 520 pixels, and the 32-pixel arrow row still
            ' fits within 567.
            btnPrevCat.Visible = True
            btnNextCat.Visible = True
            btnPrevCat.Enabled = (pageIdx > 0)
            btnNextCat.Enabled = ([end] < allCategoryButtons.Count)
            btnPrevCat.BackColor = If(btnPrevCat.Enabled, Color.FromArgb(41, 128, 185), Color.Gray)
            btnNextCat.BackColor = If(btnNextCat.Enabled, Color.FromArgb(41, 128, 185), Color.Gray)

            ' Add arrows to layout
            centerFP2.Controls.Add(btnPrevCat)
            centerFP2.Controls.Add(btnNextCat)
        Else
            btnPrevCat.Visible = False
            btnNextCat.Visible = False
        End If
    End Sub

    Private Sub btnPrevCat_Click(sender As Object, e As EventArgs)
        If currentCategoryPage > 0 Then DisplayCategoryPage(currentCategoryPage - 1)
    End Sub

    Private Sub btnNextCat_Click(sender As Object, e As EventArgs)
        ' Capacity is recomputed exactly as DisplayCategoryPage does it, so this guard and that
        ' page slicing agree.
        Dim fullCapacity As Integer = GetGridCapacity(False)
        Dim gridCapacity As Integer = If(allCategoryButtons.Count > fullCapacity, GetGridCapacity(True), fullCapacity)
        If (currentCategoryPage + 1) * gridCapacity < allCategoryButtons.Count Then
            DisplayCategoryPage(currentCategoryPage + 1)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every product button from the cached product view. A keyword search ignores the
    ''' category and does not overwrite currentCategoryID.
    ''' </summary>
    Private Sub LoadProducts(Optional catID As Integer = 0, Optional keyword As String = "")
        For Each oldBtn As Button In allProductButtons
            Dim oldFont As Font = oldBtn.Font
            oldBtn.Dispose()
            oldFont.Dispose()
        Next
        allProductButtons.Clear()
        currentProductPage = 0

        Call EnsureCacheLoaded()
        If String.IsNullOrEmpty(keyword) Then currentCategoryID = catID

        Dim dv As DataView = GetFilteredProducts(keyword, True, "", 0, If(String.IsNullOrEmpty(keyword), catID, 0))

        For Each rowView As DataRowView In dv
            Dim b As New Button
            Dim pid As String = rowView("prod_id").ToString()
            Dim pPrice As Decimal = Convert.ToDecimal(rowView("sale_price"))
            Dim pName As String = rowView("item_name").ToString()
            ' The button shows the id and price on the first line, a blank line, then the
            ' upper-cased name.
            b.Text = "ID:" & pid & " - " & pPrice.ToString("N2") & " AED" & vbCrLf & vbCrLf & pName.ToUpper()
            ' The Tag holds the cached DataRow itself, which ProductGridButton_Click reads for id,
            ' code, name, price and kitchen.
            b.Tag = rowView.Row
            b.Width = 110
            b.Height = 100
            b.FlatStyle = FlatStyle.Flat

            b.FlatAppearance.BorderSize = 0
            b.BackColor = Color.FromArgb(52, 73, 94)
            b.ForeColor = Color.White
            b.Font = New Font("Segoe UI", 8, FontStyle.Bold)
            b.Margin = New Padding(2)
            b.Cursor = Cursors.Hand
            AddHandler b.Click, AddressOf ProductGridButton_Click
            allProductButtons.Add(b)
        Next
        ' The placeholder is restored only when browsing. A search keeps the typed text in the
        ' box.
        If String.IsNullOrEmpty(keyword) Then

            txtSearchProduct.Text = "🔍 Search Name or Code..."

            txtSearchProduct.ForeColor = Color.Gray

        End If

        DisplayProductPage(0)
    End Sub

    ''' <summary>
    ''' Example: 45 products at a capacity of 20 make pages 0 to 2. Page 2 shows buttons 40 to 44
    ''' with the next arrow disabled.
    ''' </summary>
    Private Sub DisplayProductPage(pageIdx As Integer)
        rightFP2.Controls.Clear()
        currentProductPage = pageIdx

        Dim gridCapacity As Integer = GetProductGridCapacity()
        Dim start As Integer = pageIdx * gridCapacity
        Dim [end] As Integer = Math.Min(start + gridCapacity, allProductButtons.Count)

        ' Add product buttons for this page
        For i As Integer = start To [end] - 1
            rightFP2.Controls.Add(allProductButtons(i))
        Next

        ' The arrows appear only when there is more than one page. Their enabled state comes from
        ' the page bounds, and a disabled arrow is greyed.
        btnPrevProd.Visible = allProductButtons.Count > gridCapacity
        btnNextProd.Visible = allProductButtons.Count > gridCapacity
        btnPrevProd.Enabled = (pageIdx > 0)
        btnNextProd.Enabled = ([end] < allProductButtons.Count)

        ' Highlighting state
        btnPrevProd.ForeColor = If(btnPrevProd.Enabled, Color.White, Color.Gray)
        btnNextProd.ForeColor = If(btnNextProd.Enabled, Color.White, Color.Gray)
    End Sub

    Private Sub btnPrevProd_Click(sender As Object, e As EventArgs)
        If currentProductPage > 0 Then DisplayProductPage(currentProductPage - 1)
    End Sub

    Private Sub btnNextProd_Click(sender As Object, e As EventArgs)
        Dim gridCapacity As Integer = GetProductGridCapacity()
        If (currentProductPage + 1) * gridCapacity < allProductButtons.Count Then
            DisplayProductPage(currentProductPage + 1)
        End If
    End Sub

    Private Sub txtSearchProduct_Enter(sender As Object, e As EventArgs)

        ' Compares against the exact placeholder literal. If the box holds any other text,
        ' focusing it leaves that text in place.
        If txtSearchProduct.Text = "🔍 Search Name or Code..." Then

            txtSearchProduct.Text = ""

            txtSearchProduct.ForeColor = Color.Black

        End If

    End Sub

    Private Sub txtSearchProduct_Click(sender As Object, e As EventArgs)

        ' The on-screen keyboard opens with the current search. Each change reloads the products
        ' live, so cancelling the keyboard keeps the last live results on screen.
        Dim val = If(txtSearchProduct.Text = "🔍 Search Name or Code...", "", txtSearchProduct.Text)
        Dim kb As New frmKeyboard(val)

        ' Live Grid Filtering
        kb.OnTextChanged = Sub(text As String)
                               txtSearchProduct.Text = text
                               txtSearchProduct.ForeColor = Color.Black
                               LoadProducts(0, text)
                           End Sub

        If kb.ShowDialog() = DialogResult.OK Then
            txtSearchProduct.Text = kb.ResultText
            txtSearchProduct.ForeColor = Color.Black
            LoadProducts(0, kb.ResultText)
        End If

    End Sub

    Private Sub tmrPOSClock_Tick(sender As Object, e As EventArgs) Handles tmrPOSClock.Tick
        lblCenterTime.Text = DateTime.Now.ToString("hh:mm:ss tt")

        ' The date is refreshed once a minute, so after midnight it changes within a minute.
        If DateTime.Now.Second = 0 Then
            lblCenterDate.Text = DateTime.Now.ToString("dd MMM yyyy")
        End If
    End Sub

    Private Sub CategoryButton_Click(sender As Object, e As EventArgs)
        Dim b As Button = CType(sender, Button)
        ' The Tag is 0 for SHOW ALL and the cat_id from the database for every other button.
        Dim cID As Integer = CInt(b.Tag)
        LoadProducts(cID)
        LogActivity("CAT_SELECT", "User filtered by category: " & b.Text)
    End Sub

    Private Sub ProductGridButton_Click(sender As Object, e As EventArgs)

        ' The grid-tap path always adds quantity 1 and never prompts for a note. Variants are
        ' checked the same way as in HandleAddToCart.
        Dim r As DataRow = CType(CType(sender, Button).Tag, DataRow)
        Dim pID As Integer = Convert.ToInt32(r("prod_id"))
        Dim pCode As String = r("item_code").ToString()
        Dim pName As String = r("item_name").ToString()
        Dim pPrice As Decimal = Convert.ToDecimal(r("sale_price"))
        ' Kitchen ID, if the product data carries one
        Dim pKitchenID As Integer = If(r.Table.Columns.Contains("kitchen_id"), Convert.ToInt32(r("kitchen_id")), 0)

        ' Check for variants before adding to cart
        Dim hasVariants As Boolean = False
        Try
            If ConnectDB() Then
                ' The connection is closed in Finally even when ConnectDB fails, in which case
                ' hasVariants stays False.
                hasVariants = Convert.ToInt32(New MySqlCommand("SELECT COUNT(*) FROM product_variants WHERE prod_id = " & pID, dbConn).ExecuteScalar()) > 0
            End If
        Finally
            DisconnectDB()
        End Try

        If hasVariants Then
            ' Cancelling the variant popup adds nothing.
            Dim vf As New frmVariantPopup(pID, pName)
            If vf.ShowDialog() = DialogResult.OK Then
                AddItemToCartDirect(pID, pCode, pName, vf.SelectedPrice, vf.SelectedVariantID, vf.SelectedVariantName, pKitchenID)
            End If
        Else
            AddItemToCartDirect(pID, pCode, pName, pPrice, 0, "", pKitchenID)
        End If

    End Sub

    Private Sub AddItemToCartDirect(prodID As Integer, itemCode As String, name As String, price As Decimal,
                                    variantID As Integer, variantName As String, Optional kitchenID As Integer = 0)
        Dim displayName As String = name
        If Not String.IsNullOrEmpty(variantName) Then displayName &= " (" & variantName & ")"

        ' Search for existing item with SAME product ID, variant ID AND price (a pack line picked in
        ' the lookup has its own) to increase quantity directly if identical
        Dim exists = False
        For Each row As DataRow In dtCart.Rows
            ' A matching line loaded as PRINTED also merges and turns PENDING, so the next send
            ' updates that detail's quantity instead of adding a new one.
            If Convert.ToInt32(row("prod_id")) = prodID AndAlso Convert.ToInt32(row("variant_id")) = variantID AndAlso Convert.ToDecimal(row("price")) = price Then
                row("qty") = Convert.ToDecimal(row("qty")) + 1
                row("amount") = Convert.ToDecimal(row("qty")) * Convert.ToDecimal(row("price"))
                row("kot_status") = "PENDING"  ' Reset so user must re-send KOT
                exists = True
                Exit For
            End If
        Next

        If Not exists Then
            Dim r = dtCart.NewRow()
            r("prod_id") = prodID
            r("item_code") = itemCode
            r("item_name") = displayName
            r("qty") = 1
            r("price") = price
            r("amount") = price
            r("variant_id") = variantID
            r("note") = ""
            r("kitchen_id") = kitchenID
            r("detail_id") = 0
            r("kot_status") = "PENDING"
            dtCart.Rows.Add(r)
        End If
        ' No auto-prompt — user can add note via NOTE button
    End Sub


    ''' <summary>
    ''' Wraps the shared logger so a logging failure never interrupts the POS.
    ''' </summary>
    Private Sub LogActivity(action As String, detail As String)
        Try
            modDatabase.LogActivity(action, detail)
        Catch
        End Try
    End Sub
End Class
