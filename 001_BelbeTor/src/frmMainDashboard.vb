''' <summary>
''' Main window, built almost entirely at run time. Load discards the controls made in
''' InitializeComponent and builds a sidebar, a header and a home panel. Menu clicks open other
''' screens in one of three ways: as MDI children inside this form, as modal dialogs, or, for POS,
''' as a separate window that hides this one. Closing runs the daily backup unless the close comes
''' from logout.
''' </summary>
Public Class frmMainDashboard

    ' --- UI Containers ---
    Private SideFlow As FlowLayoutPanel
    ''' <summary>
    ''' Left column, 220 pixels wide, that holds the logo header and SideFlow. The same 220 is used
    ''' to place the home panel and to centre the welcome text.
    ''' </summary>
    Private pnlSidebar As Panel
    ''' <summary>
    ''' White top bar, 60 pixels high. LoadDashboardStats and MdiChildActivate test it for Nothing
    ''' before use and reset its colour.
    ''' </summary>
    Private pnlHeader As Panel
    ''' <summary>
    ''' Home panel, shown when no MDI child is active. It is hidden whenever a child becomes active,
    ''' so it never covers the child window.
    ''' </summary>
    Private pnlDashboardStats As Panel
    ''' <summary>
    ''' Written by UpdateTime on every tick of the one-second timer started in Load.
    ''' </summary>
    Private lblClock As Label

    ' --- Status Bar Labels ---
    Private lblUserStatus As Label
    ''' <summary>
    ''' Text and colour are set in Load from GetDaysRemaining. The text is rewritten after the
    ''' activation dialog closes.
    ''' </summary>
    Private lblLicenseStatus As Label

    ' --- State Control ---
    Private IsLoggingOut As Boolean = False

    ' --- COLOR THEME (White & UAE Blue) ---
    Private ThemeDark As Color = Color.FromArgb(40, 44, 52)      ' Sidebar & Buttons
    ''' <summary>
    ''' Used for the user label and the link colour. The hover colours in the button builders repeat
    ''' the same ARGB values literally instead of reading this field.
    ''' </summary>
    Private ThemeBlue As Color = Color.FromArgb(0, 120, 215)     ' UAE Blue
    ''' <summary>
    ''' Reapplied to the header each time the home panel comes back.
    ''' </summary>
    Private ThemeHeader As Color = Color.White                   ' Header

    ' --- LOAD EVENT ---
    Private Sub frmMainDashboard_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Removes every control created in InitializeComponent (the menu strip, the tool strip,
        ' and pnlDashboard with its cards). Only the panels built in SetupProfessionalLayout
        ' remain visible. MDI goes off first, as Clear does on Windows; Mono would keep a detached
        ' MdiClient and fail on it. SetupProfessionalLayout turns it on again.
        IsMdiContainer = False
        Controls.Clear()
        WindowState = FormWindowState.Maximized
        FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        Text = "BelbeTor - Professional Edition"
        ' Lets the form's KeyDown see F1 to F10 before the focused control does. This is how the
        ' shortcut keys work while a sidebar button has focus.
        KeyPreview = True

        ' Layout must run first. LoadDashboardStats does nothing while pnlDashboardStats or
        ' pnlHeader is Nothing, and here it lifts the home panel above the MDI client that the
        ' layout brought to the front.
        SetupProfessionalLayout()
        LoadDashboardStats(Nothing, Nothing)

        ' --- Setup Live Clock ---
        Dim clockTimer As New Timer With {.Interval = 1000}
        ' A WinForms timer raises Tick on the UI thread, so UpdateTime can set the label directly.
        ' The timer is only a local variable, but it keeps ticking after Load returns.
        AddHandler clockTimer.Tick, AddressOf UpdateTime
        clockTimer.Start()
        AddHandler Me.FormClosed, Sub(s, args) clockTimer.Dispose()

        ' --- Setup License Status Logic ---
        Dim days = GetDaysRemaining()
        ' More than 3650 days (about ten years) counts as permanent. For example, 4000 shows
        ' "License: Permanent" in green.
        If days > 3650 Then
            lblLicenseStatus.Text = "License: Permanent"
            lblLicenseStatus.ForeColor = Color.SeaGreen
        Else
            lblLicenseStatus.Text = "License: " & days & " Days Remaining"
            ' Seven days or fewer, including zero or a negative count, turns the text red. For
            ' example, 5 shows "License: 5 Days Remaining" in red, while 30 shows the same wording
            ' in gray.
            If days <= 7 Then
                lblLicenseStatus.ForeColor = Color.Red
            Else
                lblLicenseStatus.ForeColor = Color.Gray
            End If
        End If

    End Sub

    ' =========================================================
    '   AUTO BACKUP METHOD
    ' =========================================================
    Public Sub CheckAndBackup()
        ' Called from FormClosing on a real exit. Every exception is swallowed, so a failed backup
        ' never stops or interrupts closing.
        Try
            ' 1. Define file name with date
            Dim backupFileName As String = "Daily_Backup_" & Date.Now.ToString("yyyy-MM-dd") & ".sql"

            ' 2. Define Backup Directory (Using "C:\POS_Backups" default if the setting is empty)
            Dim backupDir As String = "C:\POS_Backups" ' Default fallback

            ' Try to get path from User Settings
            If Not String.IsNullOrEmpty(My.Settings.BackupFolder) Then
                ' The BackupFolder setting replaces the default only when it is non-empty. The
                ' file name holds only the date, so a second exit on the same day targets the same
                ' path.
                backupDir = My.Settings.BackupFolder
            End If

            ' 3. Ensure Folder Exists
            If Not IO.Directory.Exists(backupDir) Then IO.Directory.CreateDirectory(backupDir)

            ' 4. Perform Backup
            Dim result = PerformBackup(System.IO.Path.Combine(backupDir, backupFileName))

            ' PerformBackup reports by string. Only the exact text "Success" is logged, with the
            ' file name rather than the full path; any other result passes silently.
            If result = "Success" Then
                LogActivity("AUTO_BACKUP", "System performed automatic daily backup on exit: " & backupFileName)
            End If
        Catch ex As Exception
            ' Silent fail on exit is safer
        End Try
    End Sub

    ' --- Handle License ShortKeys (Ctrl + Shift + A) ---
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' keyData includes the modifier keys, so this matches Ctrl+Shift+A exactly. Adding Alt,
        ' for example, does not match. ProcessCmdKey runs before KeyDown.
        If keyData = (Keys.Control Or Keys.Shift Or Keys.A) Then
            ' Open Activation Form
            Dim frm As New frmActivation()
            ' The dialog is modal, so the days are read again only after the activation form has
            ' closed.
            frm.ShowDialog()

            ' Refresh status text immediately after form closes
            Dim days = GetDaysRemaining()
            lblLicenseStatus.Text = "License: " & days & " Days Remaining"
            ' Returning True marks the key as handled, so it goes no further.
            Return True
        End If
        ' All other keys continue normally and can still reach frmMainDashboard_KeyDown.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ' ==========================================
    '   SIDEBAR LAYOUT
    ' ==========================================
    Private Sub SetupProfessionalLayout()
        ' 1. SETUP SIDEBAR PANEL
        pnlSidebar = New Panel()
        pnlSidebar.Width = 220
        pnlSidebar.Dock = DockStyle.Left
        pnlSidebar.BackColor = ThemeDark
        ' Docking is laid out from the back of the z-order. The header is sent back later, so it
        ' docks first across the full width and the sidebar fills the left edge below it.
        Me.Controls.Add(pnlSidebar)
        pnlSidebar.SendToBack()

        ' --- Sidebar Header (Logo Area) ---
        Dim pnlSideHeader As New Panel()
        pnlSideHeader.Height = 100
        pnlSideHeader.Dock = DockStyle.Top
        pnlSideHeader.BackColor = Color.FromArgb(30, 33, 39)

        Dim lblBrand As New Label()
        lblBrand.Text = "POS SYSTEM"
        lblBrand.ForeColor = Color.White
        lblBrand.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        lblBrand.AutoSize = True
        lblBrand.Location = New Point(40, 35)
        pnlSideHeader.Controls.Add(lblBrand)
        pnlSidebar.Controls.Add(pnlSideHeader)

        ' --- Button Container (FlowLayout) ---
        SideFlow = New FlowLayoutPanel()
        SideFlow.Dock = DockStyle.Fill
        SideFlow.FlowDirection = FlowDirection.TopDown
        ' Top-down flow with no wrapping keeps one column. Together with AutoScroll, a scroll bar
        ' appears when the open submenus are taller than the sidebar.
        SideFlow.WrapContents = False
        SideFlow.AutoScroll = True
        SideFlow.BackColor = ThemeDark
        pnlSidebar.Controls.Add(SideFlow)
        ' Brought to the front so this fill-docked panel is laid out after the top-docked logo
        ' header and takes only the space below it.
        SideFlow.BringToFront()

        ' --- ADD BUTTONS & SUBMENUS ---

        ' 1. DASHBOARD
        AddSingleButton("DASHBOARD", "🏠", AddressOf LoadDashboardStats)

        ' 2. SALES & BILLING
        If CanOpenSales Or CanOpenPurchases Or CanOpenPayments Then
            ' A group header appears if the user holds any of the three rights. Each sub-button is
            ' then added only for its own right, so a user with only payment rights sees three
            ' entries in this group.
            Dim pnlSales = AddMenuDescription("SALES & BILLING", "🛒")
            ' Entries appear top to bottom in the order these calls are made, because AddSubButton
            ' places each new button under the earlier ones.
            If CanOpenSales Then AddSubButton(pnlSales, "NEW SALE (F1)", AddressOf OpenPOS)
            If CanOpenPurchases Then AddSubButton(pnlSales, "NEW PURCHASE", AddressOf OpenPurchaseEntry)
            If CanOpenPayments Then
                AddSubButton(pnlSales, "CUST. PAYMENT (F6)", AddressOf OpenPayment)
                AddSubButton(pnlSales, "SUPPLIER PAYMENT", AddressOf OpenSuppPayment)
                AddSubButton(pnlSales, "EXPENSE", AddressOf OpenExpPayment)
            End If
        End If

        ' 3. INVENTORY
        If CanOpenInventory Then
            Dim pnlInv = AddMenuDescription("INVENTORY & STOCK", "📦")
            AddSubButton(pnlInv, "PRODUCTS (F2)", AddressOf OpenProducts)
            AddSubButton(pnlInv, "STOCK REPORT (F5)", AddressOf OpenStockReport)
            AddSubButton(pnlInv, "EXPIRY DETAILS", AddressOf OpenExpiryReport)
            AddSubButton(pnlInv, "PURCHASE HISTORY", AddressOf OpenPurchaseHistory)
            AddSubButton(pnlInv, "POS SALES HISTORY", AddressOf OpenPOSSalesHistory)
            AddSubButton(pnlInv, "SCALE PRICES", AddressOf OpenScalePrices)
        End If

        ' 4. ACCOUNTS
        If CanOpenAccounts Then
            Dim pnlAcc = AddMenuDescription("ACCOUNTS / PARTNERS", "👥")
            AddSubButton(pnlAcc, "CUSTOMERS (F3)", AddressOf OpenCustomers)
            AddSubButton(pnlAcc, "CUSTOMER LEDGER", AddressOf OpenCustLedger)
            AddSubButton(pnlAcc, "SUPPLIERS", AddressOf OpenSupplier)
            AddSubButton(pnlAcc, "SUPPLIER LEDGER", AddressOf OpenSuppLedger)
        End If

        If CanOpenVanSale Then
            Dim pnlVan = AddMenuDescription("VAN SALES", "🚚")
            If CurrentUserRole = "ADMIN" Then AddSubButton(pnlVan, "VANS / ROUTES", AddressOf OpenVanManagement)
            AddSubButton(pnlVan, "VAN STOCK TRANSFER", AddressOf OpenVanTransfer)
            AddSubButton(pnlVan, "VAN TRANSFER HISTORY", AddressOf OpenVanSaleHistory)
            AddSubButton(pnlVan, "VAN CREDIT REPORT", AddressOf OpenVanCreditHistory)
            AddSubButton(pnlVan, "VAN SALES LEDGER", AddressOf OpenSalesLedger)
        End If

        ' 5. REPORTS
        If CanViewReports Then
            Dim pnlReports = AddMenuDescription("REPORTS & ADMIN", "📊")
            AddSubButton(pnlReports, "DAILY CLOSING (Z-REPORT)", AddressOf OpenDailySummary)
            AddSubButton(pnlReports, "CREDIT REPORT", AddressOf OpenCreditReport)
            AddSubButton(pnlReports, "COLLECTION REPORT", AddressOf OpenCollectionReport)
            AddSubButton(pnlReports, "VAT RETURN", AddressOf OpenVATReport)
            AddSubButton(pnlReports, "P&L Report", AddressOf OpenPnLReport)
            ' Log history needs both the report right and the ADMIN role. btnSecurityLog_Click
            ' checks the role again before opening.
            If CurrentUserRole = "ADMIN" Then AddSubButton(pnlReports, "LOG HISTORY", AddressOf btnSecurityLog_Click)
        End If

        If CanAccessSettings Then
            Dim pnlSet = AddMenuDescription("SYSTEM SETTINGS", "⚙️")
            AddSubButton(pnlSet, "SETTINGS", AddressOf OpenSettings)
            If CurrentUserRole = "ADMIN" Then
                ' User management is listed only for ADMIN. OpenUserManagement repeats the same
                ' check.
                AddSubButton(pnlSet, "USER MANAGER", AddressOf OpenUserManagement)
            End If
        End If

        ' --- LOGOUT & EXIT ---
        AddSingleButton("LOGOUT (F10)", "🚪", AddressOf Logout_Click)
        ' Logout and exit are added last, so they follow every group in the flow.
        AddSingleButton("EXIT SYSTEM", "❌", AddressOf ExitApp_Click)

        ' 2. SETUP HEADER PANEL
        pnlHeader = New Panel()
        ' The height of 60 matches the vertical offset used when placing the home panel.
        pnlHeader.Height = 60
        pnlHeader.Dock = DockStyle.Top
        pnlHeader.BackColor = ThemeHeader
        Dim lblPage As New Label()
        lblPage.Text = "Dashboard"
        lblPage.Font = New Font("Segoe UI", 18, FontStyle.Regular)
        lblPage.Location = New Point(20, 15)
        lblPage.AutoSize = True
        pnlHeader.Controls.Add(lblPage)

        lblClock = New Label()
        lblClock.Text = "00:00:00"
        lblClock.Font = New Font("Consolas", 14)
        ' Fixed pixel positions: the clock, licence and user labels keep their place when the
        ' window is resized.
        lblClock.Location = New Point(800, 20)
        lblClock.AutoSize = True
        pnlHeader.Controls.Add(lblClock)

        lblUserStatus = New Label()
        ' Built once from the current user values. Nothing in this form updates it later.
        lblUserStatus.Text = "👤 " & CurrentUserName & " (" & CurrentUserRole & ")"
        lblUserStatus.Location = New Point(950, 22)
        lblUserStatus.AutoSize = True
        lblUserStatus.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        lblUserStatus.ForeColor = ThemeBlue
        pnlHeader.Controls.Add(lblUserStatus)

        lblLicenseStatus = New Label()
        ' Placeholder text, replaced in Load right after this method returns.
        lblLicenseStatus.Text = "Checking License..."
        lblLicenseStatus.Location = New Point(550, 22)
        lblLicenseStatus.AutoSize = True
        lblLicenseStatus.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        pnlHeader.Controls.Add(lblLicenseStatus)

        Me.Controls.Add(pnlHeader)
        ' Now the backmost control, so it docks first and spans the full width above the sidebar.
        pnlHeader.SendToBack()

        ' 3. SETUP WELCOME SCREEN
        pnlDashboardStats = New Panel()
        ' Not docked. It is placed at 220,60, sized to the rest of the client area, and anchored
        ' on all four sides so it grows with the window. For example, a 1366×705 client area gives
        ' a 1146×645 panel.
        pnlDashboardStats.Dock = DockStyle.None
        pnlDashboardStats.Location = New Point(220, 60)
        pnlDashboardStats.Size = New Size(Me.ClientSize.Width - 220, Me.ClientSize.Height - 60)
        pnlDashboardStats.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        pnlDashboardStats.BackColor = Color.FromArgb(245, 247, 250)
        pnlDashboardStats.BackgroundImageLayout = ImageLayout.Stretch
        Me.Controls.Add(pnlDashboardStats)

        Dim lblWelcome As New Label()
        lblWelcome.Text = "Welcome to GarreNorPOS"
        lblWelcome.Font = New Font("Segoe UI", 28, FontStyle.Bold)
        lblWelcome.ForeColor = ThemeDark
        lblWelcome.AutoSize = True
        ' Centred from the form size at layout time. A form 1366 wide and 768 high gives X = (1366
        ' − 220) / 2 − 150 = 423 and Y = 768 / 3 = 256. It is anchored top-left, so it does not
        ' re-centre on resize. The labels below and the logo above are placed relative to this
        ' point.
        lblWelcome.Location = New Point(CInt((Me.Width - pnlSidebar.Width) / 2 - 150), CInt(Me.Height / 3))
        lblWelcome.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        pnlDashboardStats.Controls.Add(lblWelcome)

        Dim lblManaged As New Label()
        lblManaged.Text = "Managed by GarreNor Solutions FZE , UAE"
        lblManaged.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        lblManaged.ForeColor = Color.Gray
        lblManaged.AutoSize = True
        ' The labels below step down by 60, 35 and 25 pixels from the welcome text, keeping its X.
        lblManaged.Location = New Point(lblWelcome.Location.X, lblWelcome.Location.Y + 60)
        lblManaged.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        pnlDashboardStats.Controls.Add(lblManaged)

        Dim lnkWebsite As New LinkLabel()
        lnkWebsite.Text = "🌐 www.garrenor.example"
        lnkWebsite.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        lnkWebsite.LinkColor = ThemeBlue
        lnkWebsite.ActiveLinkColor = Color.DarkBlue
        lnkWebsite.AutoSize = True
        lnkWebsite.Location = New Point(lblManaged.Location.X, lblManaged.Location.Y + 35)
        lnkWebsite.Cursor = Cursors.Hand
        lnkWebsite.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        ' The link target is held in Tag; WebsiteLink_Click reads it from there.
        lnkWebsite.Tag = "https://www.garrenor.example"
        AddHandler lnkWebsite.LinkClicked, AddressOf WebsiteLink_Click
        pnlDashboardStats.Controls.Add(lnkWebsite)

        Dim lblPhone As New Label()
        lblPhone.Text = "📞 Contact: +971500000000"
        lblPhone.Font = New Font("Segoe UI", 11, FontStyle.Regular)
        lblPhone.ForeColor = Color.DimGray
        lblPhone.AutoSize = True
        lblPhone.Location = New Point(lnkWebsite.Location.X, lnkWebsite.Location.Y + 25)
        lblPhone.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        pnlDashboardStats.Controls.Add(lblPhone)

        Dim logoBox As New PictureBox()
        logoBox.Image = My.Resources.BelbeTor5
        logoBox.SizeMode = PictureBoxSizeMode.Zoom
        logoBox.Size = New Size(100, 100)
        ' The logo sits 120 pixels above the welcome text and 100 pixels to the right of its
        ' start.
        logoBox.Location = New Point(lblWelcome.Location.X + 100, lblWelcome.Location.Y - 120)
        pnlDashboardStats.Controls.Add(logoBox)

        ' Final MDI Fix
        Me.IsMdiContainer = True
        ' Brings the first MdiClient found to the front, so MDI children draw above the other
        ' panels, and colours its background. LoadDashboardStats, called next in Load, brings the
        ' home panel back above it.
        For Each ctrl As Control In Me.Controls
            If TypeOf ctrl Is MdiClient Then
                ctrl.BringToFront()
                ctrl.BackColor = Color.WhiteSmoke
                Exit For
            End If
        Next
    End Sub

    ' ==========================================
    '   COLLAPSIBLE MENU FUNCTIONALITY
    ' ==========================================
    Public Function AddMenuDescription(title As String, icon As String) As Panel
        ' 1. CREATE THE MAIN PARENT BUTTON
        Dim btnMain As New Button()
        btnMain.Text = "  " & icon & "  " & title
        btnMain.Size = New Size(240, 50)
        btnMain.FlatStyle = FlatStyle.Flat
        btnMain.FlatAppearance.BorderSize = 0
        btnMain.BackColor = Color.FromArgb(50, 54, 62)
        btnMain.ForeColor = Color.White
        btnMain.TextAlign = ContentAlignment.MiddleLeft
        btnMain.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btnMain.Cursor = Cursors.Hand
        ' Keeps "&" in titles such as "SALES & BILLING" as a literal character instead of turning
        ' it into an access-key underline.
        btnMain.UseMnemonic = False
        btnMain.Margin = New Padding(10, 5, 0, 0)
        btnMain.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 120, 215)

        ' 2. CREATE THE SUB-MENU CONTAINER
        Dim pnlSubMenu As New Panel()
        ' Starts hidden at zero height, so it takes no room in the flow until its header is
        ' clicked.
        pnlSubMenu.Size = New Size(240, 0)
        pnlSubMenu.BackColor = Color.FromArgb(35, 38, 45)
        pnlSubMenu.Visible = False
        ' Marker that the click handler uses to tell submenu panels apart from buttons in
        ' SideFlow.
        pnlSubMenu.Tag = "SubMenuContainer"

        ' 3. ADD CLICK LOGIC
        AddHandler btnMain.Click, Sub(sender, e)
                                      ' Accordion behaviour: every other submenu is hidden and
                                      ' collapsed before this one toggles, so at most one group is
                                      ' open at a time.
                                      For Each ctrl As Control In SideFlow.Controls
                                          If TypeOf ctrl Is Panel AndAlso ctrl.Tag IsNot Nothing Then
                                              If ctrl.Tag.ToString() = "SubMenuContainer" AndAlso ctrl IsNot pnlSubMenu Then
                                                  ctrl.Visible = False
                                                  ctrl.Height = 0
                                              End If
                                          End If
                                      Next
                                      ' pnlSubMenu is captured separately for each call, so each
                                      ' header toggles only its own panel.
                                      pnlSubMenu.Visible = Not pnlSubMenu.Visible
                                      If pnlSubMenu.Visible Then
                                          ' The height is computed at click time from the buttons
                                          ' present then, at 45 each to match AddSubButton. Five
                                          ' sub-buttons give 225; one gives 45. Buttons added
                                          ' after this method returns are still counted.
                                          pnlSubMenu.Height = (pnlSubMenu.Controls.Count * 45)
                                      Else
                                          pnlSubMenu.Height = 0
                                      End If
                                  End Sub

        ' 4. ADD TO MAIN FLOW
        SideFlow.Controls.Add(btnMain)
        ' The header goes in first and the panel second, so the opened list appears directly below
        ' its header.
        SideFlow.Controls.Add(pnlSubMenu)
        ' The caller adds sub-buttons to the returned panel.
        Return pnlSubMenu
    End Function

    Public Sub AddSubButton(parentPanel As Panel, text As String, clickAction As EventHandler)
        Dim btn As New Button()
        btn.Text = "      • " & text
        btn.Size = New Size(240, 45)
        ' Top docking stacks the buttons inside the submenu panel without explicit positions.
        btn.Dock = DockStyle.Top
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = Color.Transparent
        btn.ForeColor = Color.WhiteSmoke
        btn.TextAlign = ContentAlignment.MiddleLeft
        btn.Font = New Font("Segoe UI", 9)
        btn.Cursor = Cursors.Hand
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 120, 215)
        ' The given handler is the only click action; the submenu stays open after a sub-button is
        ' clicked.
        AddHandler btn.Click, clickAction
        parentPanel.Controls.Add(btn)
        ' Top-docked controls are laid out from the back of the z-order. Moving each new button to
        ' the front places it below those already added, keeping the on-screen order equal to the
        ' call order.
        btn.BringToFront()
    End Sub

    ''' <summary>
    ''' Appends a top-level button straight to SideFlow, outside any submenu. It has the same size
    ''' and margin as a group header.
    ''' </summary>
    Public Sub AddSingleButton(text As String, icon As String, clickAction As EventHandler)
        Dim btn As New Button()
        btn.Text = "  " & icon & "  " & text
        btn.Size = New Size(240, 50)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = ThemeDark
        btn.ForeColor = Color.White
        btn.TextAlign = ContentAlignment.MiddleLeft
        btn.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btn.Cursor = Cursors.Hand
        btn.Margin = New Padding(10, 5, 0, 0)
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 120, 215)
        AddHandler btn.Click, clickAction
        SideFlow.Controls.Add(btn)
    End Sub

    Private Sub WebsiteLink_Click(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Dim link = DirectCast(sender, LinkLabel)
        ' Only tags that begin with "http" are launched; anything else does nothing.
        If link.Tag IsNot Nothing AndAlso link.Tag.ToString().StartsWith("http") Then
            Try
                ' On .NET Core and later, UseShellExecute defaults to False and must be True for a
                ' URL to open in the default browser.
                Process.Start(New ProcessStartInfo(link.Tag.ToString()) With {.UseShellExecute = True})
            Catch ex As Exception
                MsgBox("Could not open browser: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a top-docked button directly to pnlSidebar rather than SideFlow. Its hover colour comes
    ''' from MouseEnter and MouseLeave handlers instead of FlatAppearance.
    ''' </summary>
    Public Sub AddSideButton(text As String, icon As String, clickAction As EventHandler)
        Dim btn As New Button()
        btn.Text = "  " & icon & "  " & text
        btn.Dock = DockStyle.Top
        btn.Height = 50
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = ThemeDark
        btn.ForeColor = Color.White
        btn.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        btn.TextAlign = ContentAlignment.MiddleLeft
        btn.Padding = New Padding(15, 0, 0, 0)
        btn.Cursor = Cursors.Hand
        AddHandler btn.MouseEnter, Sub(s, e)
                                       btn.BackColor = Color.FromArgb(60, 64, 72)
                                   End Sub
        AddHandler btn.MouseLeave, Sub(s, e)
                                       btn.BackColor = ThemeDark
                                   End Sub
        AddHandler btn.Click, clickAction
        pnlSidebar.Controls.Add(btn)
        ' Index 0 is the front of the z-order, so among the top-docked siblings this button is
        ' laid out last and lands below the earlier ones.
        pnlSidebar.Controls.SetChildIndex(btn, 0)
    End Sub

    ' --- STATS ---
    Private Sub SetupHomeStats()
        ' Replaces the field with a new fill-docked panel. After this call, pnlDashboardStats
        ' refers to this panel and no longer to the one built in SetupProfessionalLayout.
        pnlDashboardStats = New Panel()
        pnlDashboardStats.Dock = DockStyle.Fill
        pnlDashboardStats.BackColor = Color.WhiteSmoke
        Me.Controls.Add(pnlDashboardStats)
        pnlDashboardStats.BringToFront()
        Dim lblHead As New Label()
        lblHead.Text = "Business Overview"
        lblHead.Font = New Font("Segoe UI", 20, FontStyle.Bold)
        lblHead.ForeColor = Color.Gray
        lblHead.Location = New Point(50, 50)
        lblHead.AutoSize = True
        pnlDashboardStats.Controls.Add(lblHead)
        ' The three cards start at X = 50, 350 and 650. Each is 280 wide, which leaves a 20-pixel
        ' gap between them.
        CreateStatCard("Today's Sales", "lblSalesToday", Color.Green, 50, 100)
        CreateStatCard("Transactions", "lblTxnCount", Color.Blue, 350, 100)
        CreateStatCard("Low Stock", "lblLowStock", Color.Red, 650, 100)
    End Sub

    ''' <summary>
    ''' Builds a white card with a 5-pixel coloured left edge, a gray title and a large value label,
    ''' then adds it to whatever panel pnlDashboardStats currently holds.
    ''' </summary>
    Public Sub CreateStatCard(title As String, lblName As String, accentColor As Color, x As Integer, y As Integer)
        Dim card As New Panel()
        card.Size = New Size(280, 120)
        card.Location = New Point(x, y)
        card.BackColor = Color.White
        card.BorderStyle = BorderStyle.None
        Dim edge As New Panel()
        edge.Dock = DockStyle.Left
        edge.Width = 5
        edge.BackColor = accentColor
        card.Controls.Add(edge)
        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        lblTitle.ForeColor = Color.Gray
        lblTitle.Location = New Point(20, 20)
        card.Controls.Add(lblTitle)
        Dim lblValue As New Label()
        ' The value label is reachable only by this Name. It is not stored in any field, including
        ' the InitializeComponent fields that share these names.
        lblValue.Name = lblName
        lblValue.Text = "Loading..."
        lblValue.Font = New Font("Segoe UI", 20, FontStyle.Bold)
        lblValue.ForeColor = Color.Black
        lblValue.Location = New Point(20, 50)
        lblValue.AutoSize = True
        card.Controls.Add(lblValue)
        pnlDashboardStats.Controls.Add(card)
    End Sub

    ''' <summary>
    ''' Acts as the home action: it closes every MDI child and brings the home panel forward. The
    ''' guard makes it do nothing until SetupProfessionalLayout has created both panels.
    ''' </summary>
    Public Sub LoadDashboardStats(sender As Object, e As EventArgs)
        If pnlDashboardStats IsNot Nothing AndAlso pnlHeader IsNot Nothing Then
            ' MdiChildren returns an array, so closing forms inside the loop does not disturb the
            ' loop. When the last child closes, MdiChildActivate shows the home panel and calls
            ' this method again, which then finds no children.
            For Each childForm As Form In Me.MdiChildren
                childForm.Close()
            Next
            pnlDashboardStats.Visible = True
            pnlDashboardStats.BringToFront()
            pnlHeader.BackColor = ThemeHeader
        End If
    End Sub

    ' --- OPEN POS ---
    Public Sub OpenPOS(sender As Object, e As EventArgs)
        ' 1. Check if POS is already open
        Dim existingForm = Application.OpenForms.OfType(Of frmPOS).FirstOrDefault()

        ' Keeps at most one POS window: an existing one is activated instead of opening a second.
        If existingForm IsNot Nothing Then
            existingForm.Activate()
            Exit Sub
        End If

        ' 2. Open POS (NOT as MDI Child to hide menu fully)
        Dim frm As New frmPOS()

        ' 3. Handle Closing Logic (Returns user to Dashboard)
        AddHandler frm.FormClosed, Sub(s, args)
                                       ' Runs whenever the POS window closes, for any reason, and
                                       ' restores this hidden form maximised and in front.
                                       Me.Show() ' Show Dashboard again
                                       Me.WindowState = FormWindowState.Maximized
                                       Me.BringToFront()
                                   End Sub

        ' Shown as a separate top-level window, not as an MDI child, so it is not confined to this
        ' form's client area.
        frm.Show()

        ' 4. Hide Dashboard so only POS is visible
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Pattern shared by most openers below. CheckOpen activates an existing instance of the type
    ''' and the method exits. Otherwise a new instance becomes an MDI child of this form and is
    ''' shown inside it.
    ''' </summary>
    Public Sub OpenCollectionReport(sender As Object, e As EventArgs)
        If CheckOpen(Of frmCollectionReport)() Then Exit Sub
        Dim frm As New frmCollectionReport()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenCreditReport(sender As Object, e As EventArgs)
        If CheckOpen(Of frmCreditReport)() Then Exit Sub
        Dim frm As New frmCreditReport()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenPayment(sender As Object, e As EventArgs)
        If CheckOpen(Of frmCustomerPayment)() Then Exit Sub
        Dim frm As New frmCustomerPayment()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenSalesLedger(sender As Object, e As EventArgs)
        If CheckOpen(Of frmSalesHistory)() Then Exit Sub
        Dim frm As New frmSalesHistory()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenVanCreditHistory(sender As Object, e As EventArgs)
        If CheckOpen(Of frmVanCreditReport)() Then Exit Sub
        Dim frm As New frmVanCreditReport()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenVanSaleHistory(sender As Object, e As EventArgs)
        If CheckOpen(Of frmVanTransferHistory)() Then Exit Sub
        Dim frm As New frmVanTransferHistory()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenVanManagement(sender As Object, e As EventArgs)
        ' Callers without the ADMIN role return silently, with no message, however this method is
        ' reached.
        If CurrentUserRole <> "ADMIN" Then Exit Sub
        If CheckOpen(Of frmVanManagement)() Then Exit Sub
        Dim frm As New frmVanManagement()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenUserManagement(sender As Object, e As EventArgs)
        ' The role is checked here as well, so the form stays admin-only even when this method is
        ' reached other than through the sidebar button, which is itself added only for ADMIN.
        If CurrentUserRole <> "ADMIN" Then Exit Sub
        If CheckOpen(Of frmUserManagement)() Then Exit Sub
        Dim frm As New frmUserManagement()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenPurchaseEntry(sender As Object, e As EventArgs)
        If CheckOpen(Of frmPurchase)() Then Exit Sub
        Dim frm As New frmPurchase()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenVanTransfer(sender As Object, e As EventArgs)
        If CheckOpen(Of frmVanTransfer)() Then Exit Sub
        Dim frm As New frmVanTransfer()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    ''' <summary>
    ''' Does not call CheckOpen, so each call creates another instance.
    ''' </summary>
    Private Sub OpenPOSSalesHistory(sender As Object, e As EventArgs)
        Dim frm As New frmPOSSalesHistory()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenPurchaseHistory(sender As Object, e As EventArgs)
        If CheckOpen(Of frmPurchaseHistory)() Then Exit Sub
        Dim frm As New frmPurchaseHistory()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenSuppPayment(sender As Object, e As EventArgs)
        If CheckOpen(Of frmSupplierPayment)() Then Exit Sub
        Dim frm As New frmSupplierPayment()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenExpPayment(sender As Object, e As EventArgs)
        If CheckOpen(Of frmExpenseEntry)() Then Exit Sub
        Dim frm As New frmExpenseEntry()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenVATReport(sender As Object, e As EventArgs)
        If CheckOpen(Of frmVATReport)() Then Exit Sub
        Dim frm As New frmVATReport()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenPnLReport(sender As Object, e As EventArgs)
        If CheckOpen(Of frmPnLReport)() Then Exit Sub
        Dim frm As New frmPnLReport()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenSupplier(sender As Object, e As EventArgs)
        If CheckOpen(Of frmSupplier)() Then Exit Sub
        Dim frm As New frmSupplier()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenCustLedger(sender As Object, e As EventArgs)
        If CheckOpen(Of frmCustomerLedger)() Then Exit Sub
        Dim frm As New frmCustomerLedger()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenSuppLedger(sender As Object, e As EventArgs)
        If CheckOpen(Of frmSupplierLedger)() Then Exit Sub
        Dim frm As New frmSupplierLedger()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenProducts(sender As Object, e As EventArgs)
        If CheckOpen(Of frmProductEntry)() Then Exit Sub
        Dim frm As New frmProductEntry()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenCustomers(sender As Object, e As EventArgs)
        If CheckOpen(Of frmCustomer)() Then Exit Sub
        Dim frm As New frmCustomer()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenDailySummary(sender As Object, e As EventArgs)
        ' Checked again here, so users without report rights are refused even when the summary is
        ' reached other than through the sidebar group.
        If CanViewReports = False Then
            MsgBox("Access Denied.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Dim frm As New frmDailySummary()
        frm.StartPosition = FormStartPosition.CenterScreen
        ' Modal and not an MDI child: it blocks this window until closed, so a second copy cannot
        ' be opened meanwhile.
        frm.ShowDialog()
    End Sub

    Public Sub OpenSalesReport(sender As Object, e As EventArgs)
        ' Within this form, only the F4 key leads here; no sidebar button calls this method.
        If CheckOpen(Of frmDailyReport)() Then Exit Sub
        Dim frm As New frmDailyReport()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenStockReport(sender As Object, e As EventArgs)
        If CheckOpen(Of frmStockReport)() Then Exit Sub
        Dim frm As New frmStockReport()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenExpiryReport(sender As Object, e As EventArgs)
        If CheckOpen(Of frmExpiryReport)() Then Exit Sub
        Dim frm As New frmExpiryReport()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    Public Sub OpenScalePrices(sender As Object, e As EventArgs)
        Dim frm As New frmScalePrices()
        frm.ShowDialog()
    End Sub

    Public Sub OpenSettings(sender As Object, e As EventArgs)
        ' Like OpenPOSSalesHistory, it skips CheckOpen, so repeated calls open more instances.
        Dim frm As New frmSettings()
        frm.MdiParent = Me
        frm.Show()
    End Sub

    ' --- LOGS ---
    Private Sub btnSecurityLog_Click(sender As Object, e As EventArgs)
        If CurrentUserRole <> "ADMIN" Then
            MsgBox("Access Denied. Admin only.", vbExclamation)
            Exit Sub
        End If
        Dim frm As New frmActivityLog()
        ' Modal, so the log window blocks this form until it is closed.
        frm.ShowDialog()
    End Sub

    ' --- LOGOUT & EXIT LOGIC ---
    Public Sub Logout_Click(sender As Object, e As EventArgs)
        ' The flag is set before Close, so FormClosing skips the backup and FormClosed does not
        ' end the application. The login form is shown first, so it is already open when this form
        ' closes.
        If TouchConfirm("Are you sure you want to Logout?") Then
            IsLoggingOut = True ' Cancel the Auto-Backup
            Me.Hide()
            Dim login As New frmLogin()
            login.Show()
            Me.Close()
        End If
    End Sub

    Public Sub ExitApp_Click(sender As Object, e As EventArgs)
        If TouchConfirm("Are you sure you want to completely" & vbCrLf & "exit the POS System?") Then
            ' Application.Exit raises FormClosing on the open forms, so the backup runs on this
            ' path too.
            Application.Exit() ' This triggers FormClosing
        End If
    End Sub

    ' Handles Exit via Button or Close
    Private Sub frmMainDashboard_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' We only backup if we are NOT logging out (i.e., truly exiting)
        If Not IsLoggingOut Then CheckAndBackup()
    End Sub

    ' Handles Logout: Closes form but doesn't quit application
    Private Sub frmMainDashboard_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' When the close is not a logout, for example the title-bar close button, the whole
        ' application ends.
        If Not IsLoggingOut Then
            Application.Exit()
        End If
    End Sub

    ' --- HELPERS ---
    Public Function CheckOpen(Of T As Form)() As Boolean
        ' Scans every open form, not only the MDI children, and activates the first of type T.
        ' TypeOf also matches subclasses of T.
        For Each f As Form In Application.OpenForms
            If TypeOf f Is T Then
                f.Activate()
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub frmMainDashboard_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Each key calls the same opener as the sidebar, behind the same right. F10 logout has no
        ' rights check. The keys arrive here because KeyPreview is set in Load.
        Select Case e.KeyCode
            Case Keys.F1 : If CanOpenSales Then OpenPOS(Nothing, Nothing)
            Case Keys.F2 : If CanOpenInventory Then OpenProducts(Nothing, Nothing)
            Case Keys.F3 : If CanOpenAccounts Then OpenCustomers(Nothing, Nothing)
            Case Keys.F4 : If CanViewReports Then OpenSalesReport(Nothing, Nothing)
            Case Keys.F5 : If CanOpenInventory Then OpenStockReport(Nothing, Nothing)
            Case Keys.F6 : If CanOpenPayments Then OpenPayment(Nothing, Nothing)
            Case Keys.F10 : Logout_Click(Nothing, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Fires whenever the active MDI child changes, including when it changes to none after the
    ''' last child closes.
    ''' </summary>
    Private Sub frmMainDashboard_MdiChildActivate(sender As Object, e As EventArgs) Handles Me.MdiChildActivate
        If pnlDashboardStats IsNot Nothing AndAlso pnlHeader IsNot Nothing Then
            ' With no active child, the home view returns and the header colour is reset.
            ' Otherwise the home panel is hidden so it cannot cover the child.
            If Me.ActiveMdiChild Is Nothing Then
                pnlDashboardStats.Visible = True
                pnlDashboardStats.BringToFront()
                LoadDashboardStats(Nothing, Nothing)
                pnlHeader.BackColor = ThemeHeader
            Else
                pnlDashboardStats.Visible = False
            End If
        End If
    End Sub

    Private Sub UpdateTime(sender As Object, e As EventArgs)
        ' The format shows hours and minutes with AM/PM but no seconds. The timer ticks every
        ' second, yet the visible text changes only once a minute.
        If lblClock IsNot Nothing Then lblClock.Text = DateTime.Now.ToString("dd-MMM-yyyy hh:mm tt")
    End Sub

    ' --- CUSTOM TOUCH FRIENDLY MESSAGE BOX ---
    Private Function TouchConfirm(message As String) As Boolean
        ' A borderless modal form with large buttons, used instead of MsgBox for touch screens.
        Dim frm As New Form()
        frm.Width = 550
        frm.Height = 250
        frm.FormBorderStyle = FormBorderStyle.None
        frm.StartPosition = FormStartPosition.CenterScreen
        frm.BackColor = Color.FromArgb(40, 44, 52) ' Dark Modern Theme
        ' TopMost keeps the prompt above other windows while it waits.
        frm.TopMost = True

        Dim lbl As New Label()
        lbl.Text = message
        lbl.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        lbl.ForeColor = Color.White
        lbl.Dock = DockStyle.Top
        lbl.Height = 110
        lbl.TextAlign = ContentAlignment.MiddleCenter
        frm.Controls.Add(lbl)

        Dim btnYes As New Button()
        btnYes.Text = "✅ YES"
        btnYes.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        btnYes.BackColor = Color.SeaGreen
        btnYes.ForeColor = Color.White
        btnYes.Size = New Size(220, 90)
        btnYes.Location = New Point(35, 120)
        btnYes.FlatStyle = FlatStyle.Flat
        ' A button with DialogResult set closes the modal form with that result when clicked, so
        ' no click handlers are needed.
        btnYes.DialogResult = DialogResult.Yes
        frm.Controls.Add(btnYes)

        Dim btnNo As New Button()
        btnNo.Text = "❌ NO"
        btnNo.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        btnNo.BackColor = Color.IndianRed
        btnNo.ForeColor = Color.White
        btnNo.Size = New Size(220, 90)
        btnNo.Location = New Point(295, 120)
        btnNo.FlatStyle = FlatStyle.Flat
        btnNo.DialogResult = DialogResult.No
        frm.Controls.Add(btnNo)

        ' Only an explicit YES returns True. Closing the dialog any other way, such as Alt+F4,
        ' which yields Cancel, counts as No.
        Return frm.ShowDialog() = DialogResult.Yes
    End Function

End Class
