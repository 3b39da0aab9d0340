Imports MySql.Data.MySqlClient
Imports System.IO

''' <summary>
''' Replaces the designer-built layout at load with a code-built sidebar, header and centred welcome
''' panel, and acts as the MDI parent for most other screens. Load builds that layout, starts a
''' one-second clock timer and sets the licence label and Upgrade button from modLicense. Shown then
''' checks the database for products and a company name and, if either is missing, walks the user
''' through settings, products and the POS screen in order. Sidebar sections are built only for the
''' permissions modSettings grants; each button calls an Open method that usually reuses a running
''' instance through CheckOpen. Any close other than logout makes a dated backup and ends the
''' application; the IsLoggingOut flag is the state that lets logout skip both.
''' </summary>
Public Class frmMainDashboard
    ''' <summary>
    ''' Single top-down column that holds every sidebar button and submenu container.
    ''' AddMenuDescription's click handler scans it to collapse the other submenus, so it must exist
    ''' before any Add method runs.
    ''' </summary>
    Private SideFlow As FlowLayoutPanel
    ''' <summary>
    ''' Created in SetupProfessionalLayout. LoadDashboardStats and the MdiChildActivate handler
    ''' return early while either is Nothing, which covers events raised before the layout exists.
    ''' </summary>
    Private pnlSidebar, pnlHeader, pnlDashboardStats As Panel
    ''' <summary>
    ''' Built in SetupProfessionalLayout. The timer rewrites lblClock; lblLicenseStatus is set by
    ''' Load and again by the Ctrl+Shift+A handler.
    ''' </summary>
    Private lblClock, lblUserStatus, lblLicenseStatus As Label
    ''' <summary>
    ''' Left visible when the app is not activated, or when the activation has 3650 days or fewer
    ''' left.
    ''' </summary>
    Private btnUpgrade As Button
    ''' <summary>
    ''' Set only by Logout_Click before it calls Close. FormClosing and FormClosed read it to skip
    ''' the backup and Application.Exit, so logging out returns to the login screen instead of
    ''' ending the process.
    ''' </summary>
    Private IsLoggingOut As Boolean = False

#Region "THEME COLORS"
    ''' <summary>
    ''' Shared by the sidebar, the single sidebar buttons and the welcome text, so changing it
    ''' recolours all of them together.
    ''' </summary>
    Dim ThemeDark As Color = Color.FromArgb(40, 44, 52)
    Dim ThemeBlue As Color = Color.FromArgb(0, 120, 215)
    ''' <summary>
    ''' Reapplied to the header each time the dashboard is shown again.
    ''' </summary>
    Dim ThemeHeader As Color = Color.White
#End Region

#Region "FORM EVENTS"

    Private Sub frmMainDashboard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Removes every designer-built control, including the menu strip, the toolbar and the
        ' designer dashboard panel. Only the layout built below stays on the form, although the
        ' designer fields still reference the removed controls. MDI goes off first, as Clear does
        ' on Windows; Mono would keep a detached MdiClient and fail on it. It is turned on again below.
        Me.IsMdiContainer = False
        Me.Controls.Clear()
        Me.WindowState = FormWindowState.Maximized
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.Text = "GarreNor Restaurant POS - Ultimate Edition"
        ' Lets the form's KeyDown handler see the F-key shortcuts even while a child control has
        ' focus.
        Me.KeyPreview = True

        ' Must run before the stats load and the licence block, because btnUpgrade,
        ' lblLicenseStatus and the panels those steps use are created here.
        SetupProfessionalLayout()
        LoadDashboardStats(Nothing, Nothing)
        modDatabase.PerformAutoBackup("Morning")

        ' Ticks every 1000 ms into UpdateTime. The timer is held only by this local and its
        ' handler, not by a field.
        Dim t As New System.Windows.Forms.Timer With {.Interval = 1000}
        AddHandler t.Tick, AddressOf UpdateTime
        t.Start()
        AddHandler Me.FormClosed, Sub() t.Dispose()

        ' --- LICENSE / TRIAL CHECK ---
        If modLicense.IsAppActivated() = False Then
            btnUpgrade.Visible = True
            Dim trialRem = modLicense.GetTrialDaysRemaining()
            ' Any value of zero or below falls through to the expired branch.
            If trialRem > 0 Then
                Me.Text = $"GarreNor-Res-POS - Ultimate Edition (7-Day Trial - {trialRem} Days Remaining)"
                lblLicenseStatus.Text = $"License: Trial ({trialRem} Days Remaining)"
                lblLicenseStatus.ForeColor = Color.Orange
            Else
                Dim usedCount = modLicense.GetSalesCount()
                ' The bill allowance is 10 minus the sales count, clamped at zero by Math.Max. For
                ' example, 7 sales show 3 bills left, while 12 sales show 0 instead of -2.
                Me.Text = $"GarreNor-Res-POS - Ultimate Edition (Trial Expired - {System.Math.Max(0, 10 - usedCount)} Bills Remaining)"
                lblLicenseStatus.Text = $"License: Expired ({System.Math.Max(0, 10 - usedCount)} Bills Left)"
                lblLicenseStatus.ForeColor = Color.Red
            End If
        Else
            ' --- ACTIVATED CHECK ---
            Dim daysRem As Integer = modLicense.GetDaysRemaining()
            ' More than 3650 days counts as permanent and hides Upgrade. For example, 3651 shows
            ' "Permanent", while 3650 shows "3650 Days Remaining".
            If daysRem > 3650 Then
                btnUpgrade.Visible = False
                lblLicenseStatus.Text = "License: Permanent"
                lblLicenseStatus.ForeColor = Color.SeaGreen
            Else
                btnUpgrade.Visible = True
                lblLicenseStatus.Text = "License: " & daysRem & " Days Remaining"
                ' Seven days or fewer turn the label red and eight or more leave it gray, so 7 is
                ' red and 8 is gray.
                If daysRem <= 7 Then
                    lblLicenseStatus.ForeColor = Color.Red

                Else
                    lblLicenseStatus.ForeColor = Color.Gray
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after the form is first displayed, so the wizard's message boxes and dialogs appear
    ''' over a visible dashboard.
    ''' </summary>
    Private Sub frmMainDashboard_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        Dim needsOnboarding As Boolean = False

        Try
            ' needsOnboarding stays False when the connection fails or a query throws, so a
            ' database problem never starts the wizard.
            If modDatabase.ConnectDB() Then
                ' Check 1: Are there any active products in the database?
                Dim cmdProd As New MySqlCommand("SELECT COUNT(*) FROM products WHERE is_active=1", modDatabase.dbConn)
                ' COUNT(*) always returns one row, so the conversion always gets a number. Only
                ' rows with is_active=1 count.
                Dim prodCount As Integer = Convert.ToInt32(cmdProd.ExecuteScalar())

                ' Check 2: Has the user configured their restaurant settings?
                Dim cmdSet As New MySqlCommand("SELECT company_name FROM company_info LIMIT 1", modDatabase.dbConn)
                ' ExecuteScalar gives Nothing when company_info has no rows, and ?. passes that
                ' through. A NULL column comes back as DBNull, whose ToString is an empty string,
                ' so both cases reach the IsNullOrEmpty test below.
                Dim companyName As String = cmdSet.ExecuteScalar()?.ToString()

                ' If there are no products, or the company name is still the default "POS System"
                If prodCount = 0 OrElse String.IsNullOrEmpty(companyName) OrElse companyName.ToLower() = "pos system" Then
                    needsOnboarding = True
                End If
            End If
        Catch
            ' Ignore errors during initial boot check
        Finally
            ' Runs even when ConnectDB returned False or a query threw, so the check never leaves
            ' a connection open.
            modDatabase.DisconnectDB()
        End Try

        ' --- START THE GUIDED WIZARD FOR NEW USERS ---
        If needsOnboarding Then
            ' Each step is a modal dialog that blocks until it closes, so settings are entered
            ' before products and products before billing. These forms are shown outside the MDI
            ' area and disposed by their Using blocks.
            modTheme.MsgBox("Welcome to GarreNor ResPOS!" & vbCrLf & vbCrLf &
                            "Let's get your restaurant set up in 3 simple steps:" & vbCrLf &
                            "1. Enter your Company Details" & vbCrLf &
                            "2. Add your first food/drink Products" & vbCrLf &
                            "3. Open the POS screen to create a bill", vbInformation, "First-Time Configuration Wizard")

            ' STEP 1: Company Settings
            modTheme.MsgBox("Step 1 of 3: Enter your restaurant name, TRN tax number, and address.", vbInformation, "Step 1: Settings")
            Using f As New frmSettings()
                f.ShowDialog()
            End Using

            ' STEP 2: Product Entry
            modTheme.MsgBox("Step 2 of 3: Add some dishes or drinks to your menu.", vbInformation, "Step 2: Add Products")
            Using f As New frmProductEntry()
                f.ShowDialog()
            End Using

            ' STEP 3: POS Billing Screen
            modTheme.MsgBox("Step 3 of 3: Excellent! Your system is ready. Let's go to the POS screen to create your first bill!", vbInformation, "Step 3: Ready to Bill")
            ' OpenPOS hides this dashboard until the POS form closes.
            OpenPOS(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Called only from FormClosing when the user is not logging out. Every exception, from folder
    ''' creation or from the backup itself, is swallowed, so closing is never blocked by a failed
    ''' backup.
    ''' </summary>
    Sub CheckAndBackup()
        Try
            ' 1. Define Filename (e.g., Daily_Backup_2026-01-24.sql)
            Dim backupFile As String = "Daily_Backup_" & Now.ToString("yyyy-MM-dd") & ".sql"

            ' 2. Determine Backup Folder (Use Settings or Default)
            Dim backupFolder As String = "C:\POS_Backups"
            ' The saved setting replaces the fixed default folder only when it is non-empty.
            If Not String.IsNullOrEmpty(My.Settings.BackupFolder) Then
                backupFolder = My.Settings.BackupFolder
            End If

            ' 3. Create Directory if it doesn't exist
            If Not Directory.Exists(backupFolder) Then
                ' CreateDirectory also creates any missing parent folders of the path.
                Directory.CreateDirectory(backupFolder)
            End If

            ' 4. Perform Backup
            Dim result As String = modDatabase.PerformBackup(Path.Combine(backupFolder, backupFile))

            ' The activity is logged only when PerformBackup returns exactly "Success". Any other
            ' returned text is ignored without a message.
            If result = "Success" Then
                modDatabase.LogActivity("AUTO_BACKUP", "System performed automatic daily backup on exit: " & backupFile)
            End If

        Catch ex As Exception
            ' Silent to avoid annoying the user.
        End Try
    End Sub

    ''' <summary>
    ''' Runs before KeyDown. Only the exact Ctrl+Shift+A combination is handled here; every other
    ''' key goes to the base class, so normal keys and the F-key shortcuts keep working.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' CTRL + SHIFT + A shortcut to open the Activation form manually
        If keyData = (Keys.Control Or Keys.Shift Or Keys.A) Then
            Dim f As New frmActivation()
            f.ShowDialog()
            ' Only the label text is refreshed after the dialog. Its colour and the Upgrade button
            ' keep the state that Load set.
            Dim daysRem As Integer = modLicense.GetDaysRemaining()
            lblLicenseStatus.Text = "License: " & daysRem & " Days Remaining"
            ' Returning True marks the key as handled, so the focused control never receives it.
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

#End Region

#Region "PROFESSIONAL LAYOUT SETUP"
    ''' <summary>
    ''' Builds the whole visible layout in code. Z-order matters here: WinForms docks back-most
    ''' controls first, and the panel positions below depend on that.
    ''' </summary>
    Private Sub SetupProfessionalLayout()
        pnlSidebar = New Panel()
        pnlSidebar.Width = 220
        pnlSidebar.Dock = DockStyle.Left
        pnlSidebar.BackColor = ThemeDark
        Me.Controls.Add(pnlSidebar)
        ' Sent to the back so the sidebar docks before the stats panel, which is positioned by
        ' hand.
        pnlSidebar.SendToBack()

        ' Docked to the top inside the sidebar. SideFlow is added after it and brought to the
        ' front, so SideFlow docks last and its Fill takes only the space below this logo strip.
        Dim pnlLogo As New Panel() With {.Height = 100, .Dock = DockStyle.Top, .BackColor = Color.FromArgb(30, 33, 39)}
        Dim lblTitle As New Label With {.Text = "POS SYSTEM", .ForeColor = Color.White, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .AutoSize = True, .Location = New Point(40, 35)}
        pnlLogo.Controls.Add(lblTitle)
        pnlSidebar.Controls.Add(pnlLogo)

        ' TopDown with WrapContents off keeps every item in one column. AutoScroll adds a scroll
        ' bar when expanded sections grow taller than the sidebar.
        SideFlow = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .BackColor = ThemeDark
        }
        pnlSidebar.Controls.Add(SideFlow)
        SideFlow.BringToFront()

        ' Reuses LoadDashboardStats as the click handler, so this button closes every MDI child
        ' and refreshes the stats.
        AddSingleButton("DASHBOARD", "🏠", AddressOf LoadDashboardStats)

        ' --- SECTION BUILDER WITH SECURITY CHECKS ---

        If modSettings.CanOpenSales Or modSettings.CanOpenPurchases Or modSettings.CanOpenPayments Then
            Dim salesPanel As Panel = AddMenuDescription("SALES & BILLING", "🛒")
            If modSettings.CanOpenSales Then
                AddSubButton(salesPanel, "NEW SALE (F1)", AddressOf OpenPOS)
            End If

            If modSettings.CanOpenPurchases Then
                AddSubButton(salesPanel, "NEW PURCHASE", AddressOf OpenPurchaseEntry)
            End If

            If modSettings.CanOpenPayments Then
                AddSubButton(salesPanel, "CUST. PAYMENT (F6)", AddressOf OpenPayment)
                AddSubButton(salesPanel, "SUPPLIER PAYMENT", AddressOf OpenSuppPayment)
                AddSubButton(salesPanel, "EXPENSE", AddressOf OpenExpPayment)
            End If
        End If

        If modSettings.CanOpenInventory Then
            Dim invPanel As Panel = AddMenuDescription("PRODUCT MANAGEMENT", "📦")
            AddSubButton(invPanel, "PRODUCTS (F2)", AddressOf OpenProducts)
            AddSubButton(invPanel, "PURCHASE HISTORY", AddressOf OpenPurchaseHistory)
            AddSubButton(invPanel, "POS SALES HISTORY", AddressOf OpenPOSSalesHistory)
            AddSubButton(invPanel, "SCALE PRICES", AddressOf OpenScalePrices)

        End If

        If modSettings.CanOpenAccounts Then
            Dim partyPanel As Panel = AddMenuDescription("ACCOUNTS / PARTNERS", "👥")
            AddSubButton(partyPanel, "CUSTOMERS (F3)", AddressOf OpenCustomers)
            AddSubButton(partyPanel, "CUSTOMER LEDGER", AddressOf OpenCustLedger)
            AddSubButton(partyPanel, "SUPPLIERS", AddressOf OpenSupplier)
            AddSubButton(partyPanel, "SUPPLIER LEDGER", AddressOf OpenSuppLedger)
        End If

        If modSettings.CanViewReports Then
            Dim repPanel As Panel = AddMenuDescription("REPORTS & ADMIN", "📊")
            AddSubButton(repPanel, "DAILY CLOSING (Z-REPORT)", AddressOf OpenDailySummary)
            AddSubButton(repPanel, "CREDIT REPORT", AddressOf OpenCreditReport)
            AddSubButton(repPanel, "COLLECTION REPORT", AddressOf OpenCollectionReport)
            AddSubButton(repPanel, "VAT RETURN", AddressOf OpenVATReport)
            AddSubButton(repPanel, "P&L Report", AddressOf OpenPnLReport)
            AddSubButton(repPanel, "DELIVERY COLLECTIONS", AddressOf OpenDeliverySummary)
            ' Besides the CanViewReports section check, the log viewer needs the role string
            ' "ADMIN". btnSecurityLog_Click checks the role again.
            If modSettings.CurrentUserRole = "ADMIN" Then AddSubButton(repPanel, "LOG HISTORY", AddressOf btnSecurityLog_Click)

        End If

        If modSettings.CanAccessSettings Then
            Dim setPanel As Panel = AddMenuDescription("SYSTEM SETTINGS", "⚙️")
            AddSubButton(setPanel, "SETTINGS", AddressOf OpenSettings)
            ' User management and restaurant setup need the ADMIN role in addition to
            ' CanAccessSettings.
            If modSettings.CurrentUserRole = "ADMIN" Then
                AddSubButton(setPanel, "USER MANAGER", AddressOf OpenUserManagement)
                AddSubButton(setPanel, "RESTAURANT SETUP", AddressOf OpenRestaurantSettings)
            End If

        End If

        ' Added last so logout and exit always sit below whatever sections the user's permissions
        ' produced.
        AddSingleButton("LOGOUT (F10)", "🚪", AddressOf Logout_Click)
        AddSingleButton("EXIT SYSTEM", "❌", AddressOf ExitApp_Click)

        pnlHeader = New Panel() With {.Height = 60, .Dock = DockStyle.Top, .BackColor = ThemeHeader}
        Dim lblHead As New Label With {.Text = "Dashboard", .Font = New Font("Segoe UI", 18, FontStyle.Regular), .Location = New Point(20, 15), .AutoSize = True}
        pnlHeader.Controls.Add(lblHead)

        ' Shows placeholder text until the first timer tick one second later. Header labels use
        ' fixed pixel positions and are not anchored.
        lblClock = New Label With {.Text = "00:00:00", .Font = New Font("Consolas", 14), .Location = New Point(800, 20), .AutoSize = True}
        pnlHeader.Controls.Add(lblClock)

        lblUserStatus = New Label With {.Text = "👤 " & modSettings.CurrentUserName & " (" & modSettings.CurrentUserRole & ")", .Location = New Point(950, 22), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = ThemeBlue}
        pnlHeader.Controls.Add(lblUserStatus)

        ' Load's licence block replaces this text right after this method returns.
        lblLicenseStatus = New Label With {.Text = "Checking License...", .Location = New Point(460, 22), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlHeader.Controls.Add(lblLicenseStatus)

        btnUpgrade = New Button With {.Text = "💳 Upgrade", .Size = New Size(95, 30), .Location = New Point(690, 15), .BackColor = Color.Orange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand}
        btnUpgrade.FlatAppearance.BorderSize = 0
        ' The purchase popup is modal and is disposed when its Using block ends.
        AddHandler btnUpgrade.Click, Sub(s, ev)
                                         Using pd As New frmPurchasePopup()
                                             pd.ShowDialog()
                                         End Using
                                     End Sub
        pnlHeader.Controls.Add(btnUpgrade)
        Me.Controls.Add(pnlHeader)
        ' Sent to the back after the sidebar, so the header docks first, spans the full width and
        ' pushes the sidebar below it. This gives the 220-by-60 offset used for the stats panel.
        pnlHeader.SendToBack()

        ' Sized from ClientSize at this moment, which is already maximized by Load. The four-side
        ' anchor then keeps the panel stretched as the form resizes.
        pnlDashboardStats = New Panel With {
            .Dock = DockStyle.None,
            .Location = New Point(220, 60),
            .Size = New Size(Me.ClientSize.Width - 220, Me.ClientSize.Height - 60),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .BackColor = Color.FromArgb(245, 247, 250),
            .BackgroundImageLayout = ImageLayout.Stretch
        }
        Me.Controls.Add(pnlDashboardStats)

        ' RepositionDashboardControls finds this label by the substring "Welcome to". Changing
        ' that wording leaves the label wherever this code placed it.
        Dim lblWelcome As New Label With {
            .Text = "Welcome to GarreNor-Res-POS",
            .Font = New Font("Segoe UI", 28, FontStyle.Bold),
            .ForeColor = ThemeDark,
            .AutoSize = True,
            .Location = New Point(50, 150),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        pnlDashboardStats.Controls.Add(lblWelcome)

        ' Found later by the substring "Managed by", so that wording must stay in the text.
        Dim lblSub As New Label With {
            .Text = "Managed by GarreNor Solutions FZE , UAE",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = Color.Gray,
            .AutoSize = True,
            .Location = New Point(50, 210),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        pnlDashboardStats.Controls.Add(lblSub)

        ' The Tag holds the address WebsiteLink_Click opens; only tags starting with "http" are
        ' opened.
        Dim lblLink As New LinkLabel With {
            .Text = "🌐 www.pos-vendor.example",
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .LinkColor = ThemeBlue,
            .ActiveLinkColor = Color.DarkBlue,
            .AutoSize = True,
            .Location = New Point(50, 245),
            .Cursor = Cursors.Hand,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
            .Tag = "https://www.pos-vendor.example"
        }
        AddHandler lblLink.LinkClicked, AddressOf WebsiteLink_Click
        pnlDashboardStats.Controls.Add(lblLink)

        ' Found later by the substring "Contact:", so that wording must stay in the text.
        Dim lblContact As New Label With {
            .Text = "📞 Contact: +971500000000",
            .Font = New Font("Segoe UI", 11, FontStyle.Regular),
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .Location = New Point(50, 270),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        pnlDashboardStats.Controls.Add(lblContact)
        ' The four home figures that RefreshDashboardData fills, in a row above the logo.
        CreateStatCard("Sales Today", "lblTodaySales", Color.Green, 20, 20) : CreateStatCard("Bills Today", "lblTodayBills", Color.Blue, 280, 20)
        CreateStatCard("Low Stock", "lblLowStock", Color.Red, 540, 20) : CreateStatCard("Active Tables", "lblActiveTables", Color.Orange, 800, 20)

        ' --- ADD LOGO PICTURE BOX ---
        Dim pbLogo As New PictureBox With {
            .Image = My.Resources.TortaLix5,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Size = New Size(100, 100),
            .Location = New Point(50, 30)
        }
        ' The size and location set above are overwritten by RepositionDashboardControls, which
        ' sets 120 by 120 and centres the logo.
        pnlDashboardStats.Controls.Add(pbLogo)

        ' This is the first centring pass; the Resize handler repeats it whenever the form size
        ' changes.
        RepositionDashboardControls()

        Me.IsMdiContainer = True
        ' If an MdiClient is among the form's controls, it is brought to the front and given a
        ' light background, so child windows show above the docked panels.
        For Each c As Control In Me.Controls
            If TypeOf c Is MdiClient Then
                c.BringToFront()
                c.BackColor = Color.WhiteSmoke
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a section header button and a hidden container of zero height to SideFlow, in that
    ''' order, and returns the container for AddSubButton to fill. The pair works as an accordion in
    ''' which only one section is open at a time.
    ''' </summary>
    Public Function AddMenuDescription(ByVal title As String, ByVal icon As String) As Panel
        Dim btnMaster As New Button()
        btnMaster.Text = "  " & icon & "  " & title
        btnMaster.Size = New Size(240, 50)
        btnMaster.FlatStyle = FlatStyle.Flat
        btnMaster.FlatAppearance.BorderSize = 0
        btnMaster.BackColor = Color.FromArgb(50, 54, 62)
        btnMaster.ForeColor = Color.White
        btnMaster.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        btnMaster.Font = New System.Drawing.Font("Segoe UI", 10, System.Drawing.FontStyle.Bold)
        btnMaster.Cursor = Cursors.Hand
        ' Turning mnemonics off makes the "&" in titles such as "SALES & BILLING" show literally
        ' instead of underlining the next character.
        btnMaster.UseMnemonic = False
        btnMaster.Margin = New Padding(10, 5, 0, 0)
        btnMaster.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 120, 215)

        Dim pnlContainer As New Panel()
        ' Starts collapsed; the click handler gives the container its height.
        pnlContainer.Size = New Size(240, 0)
        pnlContainer.BackColor = Color.FromArgb(35, 38, 45)
        pnlContainer.Visible = False
        ' The click handler finds every submenu container by this exact Tag string; panels without
        ' it are never collapsed.
        pnlContainer.Tag = "SubMenuContainer"

        ' Collapses every other container first, then toggles this one. Open height is the child
        ' count times 45, matching the 45-pixel sub buttons, so a sales section with all five
        ' buttons opens to 225 pixels.
        AddHandler btnMaster.Click, Sub(s, e)
                                        For Each ctrl As Control In Me.SideFlow.Controls
                                            If TypeOf ctrl Is Panel AndAlso ctrl.Tag IsNot Nothing AndAlso ctrl.Tag.ToString() = "SubMenuContainer" Then
                                                If ctrl IsNot pnlContainer Then
                                                    ctrl.Visible = False
                                                    ctrl.Height = 0
                                                End If
                                            End If
                                        Next

                                        pnlContainer.Visible = Not pnlContainer.Visible
                                        If pnlContainer.Visible Then
                                            pnlContainer.Height = pnlContainer.Controls.Count * 45
                                        Else
                                            pnlContainer.Height = 0
                                        End If
                                    End Sub
        Me.SideFlow.Controls.Add(btnMaster)
        Me.SideFlow.Controls.Add(pnlContainer)
        Return pnlContainer
    End Function

    ''' <summary>
    ''' Buttons are docked to the top of the container. Controls.Add puts a new button at the back
    ''' of the z-order, where it would dock first and appear above earlier buttons. BringToFront
    ''' makes it dock last instead, so buttons appear top to bottom in the order they were added.
    ''' </summary>
    Public Sub AddSubButton(ByVal parentPanel As Panel, ByVal text As String, ByVal clickAction As EventHandler)
        Dim btnSub As New Button()
        btnSub.Text = "      • " & text
        btnSub.Size = New Size(240, 45)
        btnSub.Dock = DockStyle.Top
        btnSub.FlatStyle = FlatStyle.Flat
        btnSub.FlatAppearance.BorderSize = 0
        btnSub.BackColor = Color.Transparent
        btnSub.ForeColor = Color.WhiteSmoke
        btnSub.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        btnSub.Font = New System.Drawing.Font("Segoe UI", 9)
        btnSub.Cursor = Cursors.Hand
        btnSub.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 120, 215)
        ' The caller's handler is attached directly, so it receives the button as sender.
        AddHandler btnSub.Click, clickAction
        parentPanel.Controls.Add(btnSub)
        btnSub.BringToFront()
    End Sub

    ''' <summary>
    ''' Uses the same size and margin as a section header, so single buttons line up with the
    ''' headers in SideFlow's column.
    ''' </summary>
    Public Sub AddSingleButton(ByVal text As String, ByVal icon As String, ByVal clickAction As EventHandler)
        Dim btn As New Button()
        btn.Text = "  " & icon & "  " & text
        btn.Size = New Size(240, 50)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = ThemeDark
        btn.ForeColor = Color.White
        btn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        btn.Font = New System.Drawing.Font("Segoe UI", 10, System.Drawing.FontStyle.Bold)
        btn.Cursor = Cursors.Hand
        btn.Margin = New Padding(10, 5, 0, 0)
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 120, 215)
        AddHandler btn.Click, clickAction
        Me.SideFlow.Controls.Add(btn)
    End Sub

    ''' <summary>
    ''' Opens the link's Tag address only when it starts with "http". Other tags are ignored without
    ''' a message, and a failed launch is reported in a message box.
    ''' </summary>
    Private Sub WebsiteLink_Click(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Dim linkLabel As LinkLabel = DirectCast(sender, LinkLabel)
        If linkLabel.Tag IsNot Nothing AndAlso linkLabel.Tag.ToString().StartsWith("http") Then
            Try
                ' On .NET, UseShellExecute defaults to False. It must be True for a URL to open in
                ' the default browser rather than be started as an executable.
                Dim psi As New ProcessStartInfo(linkLabel.Tag.ToString()) With {.UseShellExecute = True}
                Process.Start(psi)
            Catch ex As Exception
                modTheme.MsgBox("Could not open browser: " & ex.Message, vbApplicationModal, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a button straight to pnlSidebar instead of SideFlow. Its hover colour is handled by the
    ''' MouseEnter and MouseLeave handlers rather than FlatAppearance. SetChildIndex 0 moves the
    ''' button to the front of the sidebar's z-order, and that position decides where docking places
    ''' it.
    ''' </summary>
    Public Sub AddSideButton(ByVal text As String, ByVal icon As String, ByVal clickAction As EventHandler)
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
        AddHandler btn.MouseEnter, Sub(s, e) btn.BackColor = Color.FromArgb(60, 64, 72)
        AddHandler btn.MouseLeave, Sub(s, e) btn.BackColor = ThemeDark
        AddHandler btn.Click, clickAction
        Me.pnlSidebar.Controls.Add(btn)
        Me.pnlSidebar.Controls.SetChildIndex(btn, 0)
    End Sub
#End Region

#Region "DASHBOARD ACTIONS"
    ''' <summary>
    ''' Creates a new filled panel and stores it in pnlDashboardStats, replacing the earlier
    ''' reference. From then on UpdateStatLabel and RepositionDashboardControls work on this panel.
    ''' </summary>
    Private Sub SetupHomeStats()
        pnlDashboardStats = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.WhiteSmoke}
        Me.Controls.Add(pnlDashboardStats)
        pnlDashboardStats.BringToFront()
        Dim lblOverview As New Label With {.Text = "Business Overview", .Font = New Font("Segoe UI", 20, FontStyle.Bold), .ForeColor = Color.Gray, .Location = New Point(50, 50), .AutoSize = True}
        pnlDashboardStats.Controls.Add(lblOverview)
        CreateStatCard("Today's Sales", "lblSalesToday", Color.Green, 50, 100)
        CreateStatCard("Transactions", "lblTxnCount", Color.Blue, 350, 100)
        CreateStatCard("Low Stock", "lblLowStock", Color.Red, 650, 100)
    End Sub

    ''' <summary>
    ''' Each card is a Panel whose value label carries lblName as its Name; UpdateStatLabel finds
    ''' labels only at that depth. With 280-pixel cards at x 50, 350 and 650, the cards sit 20
    ''' pixels apart.
    ''' </summary>
    Public Sub CreateStatCard(ByVal title As String, ByVal lblName As String, ByVal accentColor As Color, ByVal x As Integer, ByVal y As Integer)
        Dim pnl As New Panel With {.Size = New Size(280, 120), .Location = New Point(x, y), .BackColor = Color.White, .BorderStyle = BorderStyle.None}
        Dim side As New Panel With {.Dock = DockStyle.Left, .Width = 5, .BackColor = accentColor}
        pnl.Controls.Add(side)
        Dim lblTitle As New Label With {.Text = title, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.Gray, .Location = New Point(20, 20)}
        pnl.Controls.Add(lblTitle)
        Dim lblVal As New Label With {.Name = lblName, .Text = "Loading...", .Font = New Font("Segoe UI", 20, FontStyle.Bold), .ForeColor = Color.Black, .Location = New Point(20, 50), .AutoSize = True}
        pnl.Controls.Add(lblVal)
        pnlDashboardStats.Controls.Add(pnl)
    End Sub

    Public Sub LoadDashboardStats(ByVal sender As Object, ByVal e As EventArgs)
        ' Returns early when the method is called before SetupProfessionalLayout has created the
        ' panels.
        If pnlDashboardStats Is Nothing OrElse pnlHeader Is Nothing Then Return
        ' Closing every MDI child uncovers the stats panel, so this method also serves as the "go
        ' home" action.
        For Each f As Form In Me.MdiChildren
            f.Close()
        Next
        pnlDashboardStats.Visible = True
        pnlDashboardStats.BringToFront()
        pnlHeader.BackColor = ThemeHeader
        RefreshDashboardData()
    End Sub

    Public Sub RefreshDashboardData()
        Try
            If modDatabase.ConnectDB() Then
                ' The current business day (it starts at 5 a.m.) is passed as a parameter in
                ' yyyy-MM-dd form. It is compared with the business-day expression, not with the raw invoice date.
                Dim today As String = Date.Now.AddHours(-5).ToString("yyyy-MM-dd")
                ' GetBusinessDaySQL returns an SQL expression over invoice_date that is inserted
                ' into the query text; only the date itself is a parameter.
                Dim bizDateSql As String = modHelpers.GetBusinessDaySQL("invoice_date")

                ' Sales and bills of the current business day
                Dim cmdSales As New MySqlCommand($"SELECT SUM(grand_total) FROM sales_header WHERE {bizDateSql} = @today AND is_return =0", dbConn)
                cmdSales.Parameters.AddWithValue("@today", today)
                Dim v = cmdSales.ExecuteScalar()
                ' SUM over no matching rows returns NULL, which shows as "AED 0.00". Otherwise N2
                ' formats with the current culture, so 1234.5 shows as "AED 1,234.50" under an
                ' English culture.
                UpdateStatLabel("lblTodaySales", "AED " & If(IsDBNull(v), "0.00", Convert.ToDecimal(v).ToString("N2")))

                ' Like the sales total, the bill count leaves out return invoices (is_return = 0).
                Dim cmdTxn As New MySqlCommand($"SELECT COUNT(*) FROM sales_header WHERE {bizDateSql} = @today AND is_return =0", dbConn)
                cmdTxn.Parameters.AddWithValue("@today", today)
                UpdateStatLabel("lblTodayBills", cmdTxn.ExecuteScalar().ToString())

                ' Compares current qty against product-specific min_stock
                Dim cmdStock As New MySqlCommand("SELECT COUNT(*) FROM products WHERE stock_qty <= min_stock_alert", dbConn)
                UpdateStatLabel("lblLowStock", cmdStock.ExecuteScalar().ToString())
                ' Tables with a running (unsettled) order, across all dates.
                Dim cmdPend As New MySqlCommand("SELECT COUNT(DISTINCT table_id) FROM restaurant_kot_master WHERE table_id > 0", dbConn)
                UpdateStatLabel("lblActiveTables", cmdPend.ExecuteScalar().ToString())
            End If
        Catch ex As Exception
            ' Fail silently on dashboard refresh to maintain session stability
        Finally
            ' The connection is closed even after a failure. When a query fails, the labels keep
            ' whatever text they already had.
            modDatabase.DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Looks only one level deep, inside Panels placed directly on pnlDashboardStats. The first
    ''' control whose Name matches gets the text and the method stops; when nothing matches, nothing
    ''' changes.
    ''' </summary>
    Public Sub UpdateStatLabel(ByVal lblName As String, ByVal val As String)
        For Each ctrl As Control In pnlDashboardStats.Controls
            If TypeOf ctrl Is Panel Then
                For Each sub1 As Control In ctrl.Controls
                    If sub1.Name = lblName Then sub1.Text = val : Exit Sub
                Next
            End If
        Next
    End Sub
#End Region

#Region "FORM OPENING LOGIC"
    ''' <summary>
    ''' Only one POS window exists at a time: an open one is focused instead. The POS is an owned
    ''' top-level window, not an MDI child; the dashboard is hidden and comes back through the
    ''' FormClosed handler.
    ''' </summary>
    Public Sub OpenPOS(ByVal sender As Object, ByVal e As EventArgs)
        Dim posForm = Application.OpenForms.OfType(Of frmPOS)().FirstOrDefault()
        If posForm IsNot Nothing Then posForm.Focus() : Return
        Dim f As New frmPOS With {.Owner = Me}
        Me.Hide()
        AddHandler f.FormClosed, Sub() Me.Show()
        f.Show()
    End Sub


    Public Sub OpenCollectionReport(ByVal sender As Object, ByVal e As EventArgs)
        ' CheckOpen activates an already open instance of this type and returns True, so each
        ' screen of this kind opens at most once.
        If Not CheckOpen(Of frmCollectionReport)() Then
            Dim f As New frmCollectionReport() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub


    Public Sub OpenCreditReport(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmCreditReport)() Then
            Dim f As New frmCreditReport() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    Public Sub OpenPayment(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmCustomerPayment)() Then
            Dim f As New frmCustomerPayment() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    Public Sub OpenDeliverySummary(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmDeliveryBoySummary)() Then
            Dim f As New frmDeliveryBoySummary() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub


    Public Sub OpenUserManagement(ByVal sender As Object, ByVal e As EventArgs)
        ' The role is checked again here, so this handler opens nothing for a role other than
        ' "ADMIN", whatever calls it.
        If modSettings.CurrentUserRole = "ADMIN" Then
            If Not CheckOpen(Of frmUserManagement)() Then
                Dim f As New frmUserManagement() With {.MdiParent = Me}
                f.Show()
            End If
        End If
    End Sub


    Public Sub OpenPurchaseEntry(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmPurchase)() Then
            Dim f As New frmPurchase() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    ''' <summary>
    ''' No CheckOpen here, so each click opens another history window.
    ''' </summary>
    Private Sub OpenPOSSalesHistory(ByVal sender As Object, ByVal e As EventArgs)
        Dim f As New frmPOSSalesHistory() With {.MdiParent = Me}
        f.Show()
    End Sub

    Public Sub OpenScalePrices(ByVal sender As Object, ByVal e As EventArgs)
        Dim f As New frmScalePrices()
        f.ShowDialog()
    End Sub

    Public Sub OpenPurchaseHistory(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmPurchaseHistory)() Then
            Dim f As New frmPurchaseHistory() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub


    Public Sub OpenSuppPayment(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmSupplierPayment)() Then
            Dim f As New frmSupplierPayment() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub


    Public Sub OpenExpPayment(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmExpenseEntry)() Then
            Dim f As New frmExpenseEntry() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    Public Sub OpenVATReport(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmVATReport)() Then
            Dim f As New frmVATReport() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    Public Sub OpenPnLReport(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmPnLReport)() Then
            Dim f As New frmPnLReport() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub


    Public Sub OpenSupplier(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmSupplier)() Then
            Dim f As New frmSupplier() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    Public Sub OpenCustLedger(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmCustomerLedger)() Then
            Dim f As New frmCustomerLedger() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub


    Public Sub OpenSuppLedger(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmSupplierLedger)() Then
            Dim f As New frmSupplierLedger() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub


    Public Sub OpenProducts(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmProductEntry)() Then
            Dim f As New frmProductEntry() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub


    Public Sub OpenCustomers(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmCustomer)() Then
            Dim f As New frmCustomer() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    ''' <summary>
    ''' The permission is checked again before opening. The daily summary is a modal dialog centred
    ''' on screen, not an MDI child.
    ''' </summary>
    Public Sub OpenDailySummary(ByVal sender As Object, ByVal e As EventArgs)
        If Not modSettings.CanViewReports Then
            modTheme.MsgBox("Access Denied.", vbExclamation, Nothing)
            Return
        End If
        Dim f As New frmDailySummary() With {.StartPosition = FormStartPosition.CenterScreen}
        f.ShowDialog()
    End Sub

    ''' <summary>
    ''' No sidebar button uses this handler; the F4 shortcut in KeyDown calls it.
    ''' </summary>
    Public Sub OpenSalesReport(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmDailyReport)() Then
            Dim f As New frmDailyReport() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    ''' <summary>
    ''' No CheckOpen here, so repeated clicks open more settings windows.
    ''' </summary>
    Public Sub OpenSettings(ByVal sender As Object, ByVal e As EventArgs)
        Dim f As New frmSettings() With {.MdiParent = Me}
        f.Show()
    End Sub


    Public Sub OpenRestaurantSettings(ByVal sender As Object, ByVal e As EventArgs)
        If Not CheckOpen(Of frmSettingsRestaurant)() Then
            Dim f As New frmSettingsRestaurant() With {.MdiParent = Me}
            f.Show()
        End If
    End Sub

    ''' <summary>
    ''' The role is checked again before the activity log opens as a modal dialog.
    ''' </summary>
    Private Sub btnSecurityLog_Click(sender As Object, e As EventArgs)
        If modSettings.CurrentUserRole <> "ADMIN" Then
            modTheme.MsgBox("Access Denied. Admin only.", vbExclamation, Nothing)
            Return
        End If
        Dim f As New frmActivityLog()
        f.ShowDialog()
    End Sub


    ''' <summary>
    ''' The flag must be set before Close. Otherwise FormClosing would run a backup and FormClosed
    ''' would call Application.Exit, ending the login form shown just before.
    ''' </summary>
    Public Sub Logout_Click(ByVal sender As Object, ByVal e As EventArgs)
        If TouchConfirm("Are you sure you want to Logout?") Then
            IsLoggingOut = True ' Prevent backup on logout
            Me.Hide()
            Dim f As New frmLogin()
            f.Show()
            Me.Close()
        End If
    End Sub

    Public Sub ExitApp_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Application.Exit raises FormClosing on open forms, so this path also runs
        ' CheckAndBackup, because IsLoggingOut is still False.
        If TouchConfirm("Are you sure you want to completely" & vbCrLf & "exit the POS System?") Then
            Application.Exit()
        End If
    End Sub

    Private Sub frmMainDashboard_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Triggers backup when closing from the X button (unless we are logging out)
        If Not IsLoggingOut Then
            CheckAndBackup()
        End If
    End Sub

    Private Sub frmMainDashboard_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Fully terminates the desktop application when closed
        If Not IsLoggingOut Then
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Searches every open form of the application, not only MDI children. TypeOf also matches
    ''' subclasses of T. The first match is activated and True is returned; with no match nothing is
    ''' activated.
    ''' </summary>
    Public Function CheckOpen(Of T As Form)() As Boolean
        For Each f As Form In Application.OpenForms
            If TypeOf f Is T Then
                f.Activate()
                Return True
            End If
        Next
        Return False
    End Function
#End Region

#Region "KEYBOARD SHORTCUTS & MDI EVENTS"
    ''' <summary>
    ''' Receives keys because KeyPreview is on. The F-keys call the same Open methods the sidebar
    ''' uses, with Nothing as sender.
    ''' </summary>
    Private Sub frmMainDashboard_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Keys.F1 : OpenPOS(Nothing, Nothing)
            Case Keys.F2 : OpenProducts(Nothing, Nothing)
            Case Keys.F3 : OpenCustomers(Nothing, Nothing)
            Case Keys.F4 : OpenSalesReport(Nothing, Nothing)
            Case Keys.F10 : Logout_Click(Nothing, Nothing)
            Case Keys.F6
                OpenPayment(Nothing, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' When no child window is active, the stats panel is shown and refreshed. While a child is
    ''' active, the panel is hidden so it does not cover the MDI area.
    ''' </summary>
    Private Sub frmMainDashboard_MdiChildActivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.MdiChildActivate
        If pnlDashboardStats Is Nothing OrElse pnlHeader Is Nothing Then Return
        If Me.ActiveMdiChild Is Nothing Then
            pnlDashboardStats.Visible = True
            pnlDashboardStats.BringToFront()
            LoadDashboardStats(Nothing, Nothing)
            pnlHeader.BackColor = ThemeHeader
        Else
            pnlDashboardStats.Visible = False
        End If
    End Sub
#End Region

    Private Sub UpdateTime(ByVal sender As Object, ByVal e As EventArgs)
        ' Uses a 12-hour clock with AM/PM and no seconds, so the text changes only once a minute
        ' even though the timer ticks every second.
        If lblClock IsNot Nothing Then lblClock.Text = Date.Now.ToString("dd-MMM-yyyy hh:mm tt")
    End Sub

    ''' <summary>
    ''' Shows a borderless, topmost 550-by-250 dialog with large buttons for touch screens. Each
    ''' button's DialogResult closes the dialog with that result, so the method returns True only
    ''' when YES was pressed.
    ''' </summary>
    Private Function TouchConfirm(ByVal message As String) As Boolean
        Dim f As New Form
        f.Width = 550 : f.Height = 250 : f.FormBorderStyle = FormBorderStyle.None : f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = Color.FromArgb(40, 44, 52) : f.TopMost = True
        Dim lbl As New Label With {.Text = message, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.White, .Dock = DockStyle.Top, .Height = 110, .TextAlign = ContentAlignment.MiddleCenter}
        f.Controls.Add(lbl)
        Dim btnY As New Button With {.Text = "✅ YES", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Size = New Size(220, 90), .Location = New Point(35, 120), .FlatStyle = FlatStyle.Flat, .DialogResult = DialogResult.Yes}
        f.Controls.Add(btnY)
        Dim btnN As New Button With {.Text = "❌ NO", .Font = New Font("Segoe UI", 16, FontStyle.Bold), .BackColor = Color.IndianRed, .ForeColor = Color.White, .Size = New Size(220, 90), .Location = New Point(295, 120), .FlatStyle = FlatStyle.Flat, .DialogResult = DialogResult.No}
        f.Controls.Add(btnN)
        Dim ok As Boolean = (f.ShowDialog() = DialogResult.Yes)
        f.Dispose() : lbl.Font.Dispose() : btnY.Font.Dispose() : btnN.Font.Dispose()
        Return ok
    End Function

#Region "RESPONSIVE LAYOUT & DYNAMIC RESIZING"

    ''' <summary>
    ''' Stacks the logo and the four texts vertically, centred in the panel. For a 1000-by-600
    ''' panel: the logo goes to x (1000-120)\2=440 and y Max(20,(600-350)\2)=125; the welcome text
    ''' goes to y 245+20=265, the managed-by text to 325+10=335, the link to 365+10=375 and the
    ''' contact to 405+5=410.
    ''' </summary>
    Private Sub RepositionDashboardControls()
        ' Returns when the panel does not exist yet. This covers the Resize raised in Load by
        ' maximizing before the layout is built.
        If pnlDashboardStats Is Nothing OrElse pnlDashboardStats.Controls.Count = 0 Then Return

        ' 1. Identify Controls
        Dim logo As PictureBox = pnlDashboardStats.Controls.OfType(Of PictureBox)().FirstOrDefault()
        ' OfType(Of Label) also returns the LinkLabel, since LinkLabel derives from Label. The
        ' substring searches below still pick the right labels because the link text contains none
        ' of them.
        Dim labels = pnlDashboardStats.Controls.OfType(Of Label)().ToList()
        Dim link As LinkLabel = pnlDashboardStats.Controls.OfType(Of LinkLabel)().FirstOrDefault()

        ' Find specific labels by their unique text content
        Dim welcomeLbl = labels.FirstOrDefault(Function(l) l.Text.Contains("Welcome to"))
        Dim managedLbl = labels.FirstOrDefault(Function(l) l.Text.Contains("Managed by"))
        Dim contactLbl = labels.FirstOrDefault(Function(l) l.Text.Contains("Contact:"))

        ' 2. Centering Logic: VERTICAL STACKING
        If logo IsNot Nothing Then
            logo.Size = New Size(120, 120) ' Adjust size as needed
            ' Integer division, with the top held at 20 or more. For a panel 300 pixels high,
            ' (300-350)\2 is -25, so Max puts the logo at y 20.
            logo.Location = New Point((pnlDashboardStats.Width - 120) \ 2, Math.Max(20, (pnlDashboardStats.Height - 350) \ 2))
        End If

        If welcomeLbl IsNot Nothing Then
            ' AutoSize is turned off so each label can take the full panel width and centre its
            ' text with TextAlign. With AutoSize on, the width would snap back to the text's
            ' width.
            welcomeLbl.AutoSize = False
            welcomeLbl.Width = pnlDashboardStats.Width
            welcomeLbl.Height = 60
            welcomeLbl.TextAlign = ContentAlignment.MiddleCenter
            welcomeLbl.Location = New Point(0, If(logo IsNot Nothing, logo.Bottom + 20, 100))
        End If

        If managedLbl IsNot Nothing Then
            managedLbl.AutoSize = False
            managedLbl.Width = pnlDashboardStats.Width
            managedLbl.Height = 30
            managedLbl.TextAlign = ContentAlignment.MiddleCenter
            managedLbl.Location = New Point(0, If(welcomeLbl IsNot Nothing, welcomeLbl.Bottom + 10, 170))
        End If

        If link IsNot Nothing Then
            link.AutoSize = False
            link.Width = pnlDashboardStats.Width
            link.Height = 30
            link.TextAlign = ContentAlignment.MiddleCenter
            link.Location = New Point(0, If(managedLbl IsNot Nothing, managedLbl.Bottom + 10, 210))
        End If

        If contactLbl IsNot Nothing Then
            contactLbl.AutoSize = False
            contactLbl.Width = pnlDashboardStats.Width
            contactLbl.Height = 30
            contactLbl.TextAlign = ContentAlignment.MiddleCenter
            contactLbl.Location = New Point(0, If(link IsNot Nothing, link.Bottom + 5, 245))
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the centred positions from the panel's new size, which its anchors have already
    ''' stretched to the form.
    ''' </summary>
    Private Sub frmMainDashboard_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        ' Call the reposition function every time the screen size changes
        RepositionDashboardControls()
    End Sub

#End Region

End Class
