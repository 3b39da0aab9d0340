Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing

''' <summary>
''' Settings form that builds its whole interface in code when it loads. It shows the stored company
''' profile, local settings and the module's global values, and on save writes them back to the
''' database, to My.Settings and to the in-memory globals so other screens see the change without
''' restarting.
''' </summary>
Public Class frmSettings

    Private Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Empties whatever InitializeComponent created, because SetupLayout builds every control
        ' from scratch; without this the designer's controls would sit under the generated card.
        Controls.Clear()
        Text = "System Settings"
        BackColor = Color.WhiteSmoke

        ' FORCE TOP-LEFT STARTUP
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        ' Maximizing raises Resize before SetupLayout has created pnlCard, which is why
        ' frmSettings_Resize checks pnlCard for Nothing.
        WindowState = FormWindowState.Maximized


        ' --- ADAPTIVE LAYOUT LOGIC ---
        SetupLayout()

        ' 1. APPLY THEME
        ApplyTheme(Me)

        ' 2. SPECIFIC OVERRIDES
        pnlCard.BackColor = Color.White
        ' These colors are set after ApplyTheme so they take precedence over anything the theme
        ' assigned to the same buttons.
        btnSave.BackColor = Color.SeaGreen
        btnBackup.BackColor = Color.FromArgb(0, 120, 215)
        btnCancel.BackColor = Color.Gray

        ' Must run after SetupLayout, because it writes into text boxes, combo boxes and check
        ' boxes that only exist once the layout has been built.
        LoadCompanyData()

    End Sub

    ''' <summary>
    ''' Builds the card, the header buttons and three tab pages, then fills each tab. Every
    ''' WithEvents field is assigned here, so the Handles clauses for btnSave, btnCancel and
    ''' btnBackup attach at this point. Controls that have no Handles clause get their handlers
    ''' through AddHandler instead.
    ''' </summary>
    Private Sub SetupLayout()
        ' 1. AUTO SCROLL
        Me.AutoScroll = True

        ' 2. MAIN CENTER CARD
        pnlCard = New Panel()
        ' Fixed card size; every width below is derived from it, e.g. fields are 780 - 120 = 660px
        ' wide.
        pnlCard.Size = New Size(780, 620)

        ' Center it horizontally, with a minimum 10px margin, and a minimum 10px vertical top margin before scrolling kicks in
        Dim tX As Integer = Math.Max(10, (Me.ClientSize.Width - pnlCard.Width) \ 2)
        ' On a 1024x768 client the card lands at ((1024-780)\2, (768-620)\2) = (122, 74). On a
        ' client narrower than 780 the subtraction goes negative and Math.Max clamps it to 10,
        ' leaving AutoScroll to reach the rest.
        Dim tY As Integer = Math.Max(10, (Me.ClientSize.Height - pnlCard.Height) \ 2)
        pnlCard.Location = New Point(tX, tY)

        Me.Controls.Add(pnlCard)

        ' 3. HEADER AND SAVE BUTTONS (On the Card)
        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 90, .BackColor = Color.FromArgb(244, 249, 255)}
        ' Docked to the top at 90px so the save and cancel buttons stay visible whichever tab is
        ' open.
        pnlCard.Controls.Add(pnlHead)

        Dim lblHeader As New Label() With {.Text = "System Configuration", .ForeColor = Color.Black, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .AutoSize = True, .Location = New Point(20, 15)}
        pnlHead.Controls.Add(lblHeader)

        Dim lblSub As New Label() With {.Text = "Manage settings optimized for 1024x768", .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 9), .AutoSize = True, .Location = New Point(22, 48)}
        pnlHead.Controls.Add(lblSub)

        ' Save Button
        btnSave = New Button() With {
            .Text = "💾 SAVE SETTINGS",
            .Size = New Size(220, 60),
            .Location = New Point(pnlCard.Width - 240, 15),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White
        }

        btnCancel = New Button() With {
            .Text = "CANCEL",
            .Size = New Size(120, 60),
            .Location = New Point(pnlCard.Width - 370, 15),
            .BackColor = Color.Gray,
            .ForeColor = Color.White
        }
        ' Save sits at x = 780 - 240 = 540 and ends at 760; Cancel sits at 410 and ends at 530, so
        ' a 10px gap separates them.
        pnlHead.Controls.AddRange({btnSave, btnCancel})

        ' 4. MODERN TAB CONTROL TO ORGANIZE BIG LIST
        Dim tabSettings As New TabControl With {
            .Dock = DockStyle.Fill,
            .ItemSize = New Size(240, 50),
            .SizeMode = TabSizeMode.Fixed,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        pnlCard.Controls.Add(tabSettings)
        ' BringToFront moves the tab control to the front of the z-order, so it is docked last and
        ' fills only the space left below the header instead of running underneath it.
        tabSettings.BringToFront()

        ' --- CREATE 3 TABS ---
        Dim tabGeneral As New TabPage With {.Text = "  STORE PROFILE  ", .BackColor = Color.White}
        Dim tabHardware As New TabPage With {.Text = "  HARDWARE & FLOW  ", .BackColor = Color.White}
        Dim tabSystem As New TabPage With {.Text = "  SYSTEM & SECURITY  ", .BackColor = Color.White}

        tabSettings.TabPages.AddRange({tabGeneral, tabHardware, tabSystem})

        ' --- 5. POPULATE TAB 1: STORE PROFILE ---
        Dim makeFlow = Function() As FlowLayoutPanel
                           ' A fresh panel is returned on each call, so each tab gets its own
                           ' top-down, non-wrapping, scrollable column.
                           Return New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(30, 20, 30, 20), .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
                       End Function

        Dim flowGeneral = makeFlow()
        tabGeneral.Controls.Add(flowGeneral)

        Dim flowHardware = makeFlow()
        tabHardware.Controls.Add(flowHardware)

        Dim flowSystem = makeFlow()
        tabSystem.Controls.Add(flowSystem)

        ' Reuse helper to add fields...
        Dim addField = Sub(p As FlowLayoutPanel, label As String, ByRef txt As TextBox, isMultiLine As Boolean)
                           Dim lbl As New Label() With {.Text = label, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Margin = New Padding(0, 15, 0, 5)}
                           ' The ByRef parameter assigns the new TextBox straight into the
                           ' caller's field (for example txtCompanyName), which is how the rest of
                           ' the form can reach these controls.
                           txt = New TextBox() With {.Width = pnlCard.Width - 120, .Font = New Font("Segoe UI", 11), .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.WhiteSmoke}
                           If isMultiLine Then
                               ' Multiline boxes get a fixed height of 80px and a vertical scroll
                               ' bar; single-line boxes use 35px.
                               txt.Multiline = True : txt.Height = 80 : txt.ScrollBars = ScrollBars.Vertical
                           Else
                               txt.Height = 35
                           End If
                           p.Controls.Add(lbl) : p.Controls.Add(txt)
                       End Sub

        addField(flowGeneral, "Company Name (appears on top of receipt):", txtCompanyName, False)
        addField(flowGeneral, "اسم الشركة (Company Name Arabic):", txtCompanyNameArabic, False)
        ' Set after addField because the TextBox only exists once addField returns; right-to-left
        ' makes Arabic input run the right way.
        txtCompanyNameArabic.RightToLeft = RightToLeft.Yes
        addField(flowGeneral, "TRN / Tax Number:", txtTRN, False)
        addField(flowGeneral, "Shop Address / Location:", txtAddress, True)
        addField(flowGeneral, "عنوان المحل (Address Arabic):", txtAddressArabic, True)
        txtAddressArabic.RightToLeft = RightToLeft.Yes
        addField(flowGeneral, "Receipt Footer / Terms (appears at bottom):", txtFooter, True)

        ' Logo Section
        Dim lblLH As New Label() With {.Text = "Company Logo (Thermal Print):", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Margin = New Padding(0, 20, 0, 8)}
        flowGeneral.Controls.Add(lblLH)

        ' A plain panel inside the flow layout, so the picture and its buttons can be placed by
        ' absolute coordinates side by side.
        Dim pnlLogoWrap As New Panel() With {.Size = New Size(pnlCard.Width - 120, 130)}
        flowGeneral.Controls.Add(pnlLogoWrap)

        picLogo = New PictureBox() With {.Size = New Size(120, 120), .Location = New Point(0, 0), .BorderStyle = BorderStyle.FixedSingle, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.White}
        pnlLogoWrap.Controls.Add(picLogo)

        btnSelectLogo = New Button() With {.Text = "📷 Select Logo", .Location = New Point(130, 10), .Size = New Size(150, 45), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White}
        btnClearLogo = New Button() With {.Text = "❌ Clear", .Location = New Point(130, 65), .Size = New Size(150, 45), .BackColor = Color.Gray, .ForeColor = Color.White}

        Dim lblInfo As New Label() With {.Text = "Recommended: B&W Image, 200x200px", .Font = New Font("Segoe UI", 8, FontStyle.Italic), .ForeColor = Color.Gray, .AutoSize = True, .Location = New Point(300, 15)}

        AddHandler btnSelectLogo.Click, AddressOf btnSelectLogo_Click
        AddHandler btnClearLogo.Click, Sub(s, ev)
                                           ' Clearing only empties the picture box. The stored
                                           ' logo changes only on save, where a null image is
                                           ' written as DBNull.
                                           picLogo.Image = Nothing
                                       End Sub
        pnlLogoWrap.Controls.AddRange({btnSelectLogo, btnClearLogo, lblInfo})

        ' --- 6. POPULATE TAB 2: HARDWARE & FLOW ---
        ' Clean DOM Controls for Printers
        lblDefaultPrinter = New Label() With {.Text = "Default Thermal Printer:", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Margin = New Padding(0, 15, 0, 5)}
        flowHardware.Controls.Add(lblDefaultPrinter)
        cmbDefaultPrinter = New ComboBox() With {.Width = pnlCard.Width - 120, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 11)}
        ' Index 0 is this placeholder, so btnSave_Click treats SelectedIndex > 0 as a real printer
        ' choice and anything else as none.
        cmbDefaultPrinter.Items.Add("--- Select Default Printer ---")
        For Each p As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            cmbDefaultPrinter.Items.Add(p)
        Next
        ' The placeholder means Count is at least 1, so the placeholder is selected until
        ' LoadCompanyData finds a saved printer.
        If cmbDefaultPrinter.Items.Count > 0 Then cmbDefaultPrinter.SelectedIndex = 0
        flowHardware.Controls.Add(cmbDefaultPrinter)

        lblBarcodePrinter = New Label() With {.Text = "Dedicated Barcode Printer:", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Margin = New Padding(0, 20, 0, 5)}
        flowHardware.Controls.Add(lblBarcodePrinter)
        cmbBarcodePrinter = New ComboBox() With {.Width = pnlCard.Width - 120, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 11)}
        ' Same placeholder-at-index-0 convention as the default printer list.
        cmbBarcodePrinter.Items.Add("--- Select Barcode Printer ---")
        For Each pName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            cmbBarcodePrinter.Items.Add(pName)
        Next
        If cmbBarcodePrinter.Items.Count > 0 Then cmbBarcodePrinter.SelectedIndex = 0
        flowHardware.Controls.Add(cmbBarcodePrinter)

        chkCounterMode = New CheckBox() With {.Text = "Enable Counter Mode (Auto-open POS after login)", .AutoSize = True, .Font = New Font("Segoe UI", 11), .Margin = New Padding(0, 25, 0, 10)}
        flowHardware.Controls.Add(chkCounterMode)

        ' NEW: FIFO TOGGLE IN HARDWARE TAB
        chkUseFifoPricing = New CheckBox() With {.Text = "Enable Batch-Specific (FIFO) Pricing", .AutoSize = True, .Font = New Font("Segoe UI", 11), .Margin = New Padding(0, 10, 0, 10)}
        flowHardware.Controls.Add(chkUseFifoPricing)

        ' --- 7. POPULATE TAB 3: SYSTEM & SECURITY ---
        ' ADMIN PIN OVERRIDE
        Dim lblSecHeader As New Label() With {.Text = "Security & Admin Override", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Margin = New Padding(0, 10, 0, 5)}
        flowSystem.Controls.Add(lblSecHeader)
        addField(flowSystem, "Admin Master PIN (4 Digits):", txtAdminPIN, False)
        ' Caps input at four characters; the masked box and placeholder hint at a numeric PIN, but
        ' digits are not checked here.
        txtAdminPIN.MaxLength = 4
        txtAdminPIN.PasswordChar = "●"c
        SetPlaceholder(txtAdminPIN, "1234")

        ' DATABASE MANAGEMENT
        lblBackup = New Label() With {.Text = "Database Management", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Margin = New Padding(0, 25, 0, 5)}
        flowSystem.Controls.Add(lblBackup)

        btnBackup = New Button() With {.Text = "📥 BACKUP DATABASE NOW", .Size = New Size(260, 55), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White}
        flowSystem.Controls.Add(btnBackup)

        ' DATA PATHS
        Dim lblPathsHeader As New Label() With {.Text = "Data Storage Paths", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Margin = New Padding(0, 30, 0, 5)}
        flowSystem.Controls.Add(lblPathsHeader)

        Dim lblBackPathTitle As New Label() With {.Text = "Auto-Backup Location:", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Margin = New Padding(0, 10, 0, 5)}
        flowSystem.Controls.Add(lblBackPathTitle)

        Dim pnlPathWrap As New Panel() With {.Size = New Size(pnlCard.Width - 120, 45)}
        flowSystem.Controls.Add(pnlPathWrap)

        ' Read-only, so the path can only be changed through the Browse dialog or by
        ' LoadCompanyData; 660 - 130 = 530px leaves room for the 120px button at x 540.
        txtBackupPath = New TextBox() With {.Location = New Point(0, 0), .Width = pnlPathWrap.Width - 130, .Height = 35, .ReadOnly = True, .BackColor = Color.White}
        btnBrowsePath = New Button() With {.Text = "📂 Browse", .Location = New Point(txtBackupPath.Width + 10, -1), .Size = New Size(120, 38)}
        AddHandler btnBrowsePath.Click, AddressOf btnBrowsePath_Click
        pnlPathWrap.Controls.AddRange({txtBackupPath, btnBrowsePath})

        Dim lblBillPathTitle As New Label() With {.Text = "Customer Bills Save Location:", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Margin = New Padding(0, 20, 0, 5)}
        flowSystem.Controls.Add(lblBillPathTitle)

        chkSaveBillsLocally = New CheckBox() With {.Text = "Save local copy of WhatsApp bills", .AutoSize = True, .Font = New Font("Segoe UI", 10), .Margin = New Padding(0, 0, 0, 10)}
        flowSystem.Controls.Add(chkSaveBillsLocally)

        Dim pnlBillPathWrap As New Panel() With {.Size = New Size(pnlCard.Width - 120, 45)}
        flowSystem.Controls.Add(pnlBillPathWrap)

        txtBillPath = New TextBox() With {.Location = New Point(0, 0), .Width = pnlBillPathWrap.Width - 130, .Height = 35, .ReadOnly = True, .BackColor = Color.White}
        btnBrowseBillPath = New Button() With {.Text = "📂 Browse", .Location = New Point(txtBillPath.Width + 10, -1), .Size = New Size(120, 38)}
        ' The bill path controls follow the check box: this handler enables them only when local
        ' bill saving is ticked, and LoadCompanyData sets the same state once at load.
        AddHandler btnBrowseBillPath.Click, AddressOf btnBrowseBillPath_Click

        AddHandler chkSaveBillsLocally.CheckedChanged, Sub(s, ev)
                                                           txtBillPath.Enabled = chkSaveBillsLocally.Checked
                                                           btnBrowseBillPath.Enabled = chkSaveBillsLocally.Checked
                                                       End Sub

        ' Added after the handler is wired, but the enabled state shown at first is set in
        ' LoadCompanyData, since this handler fires only when Checked changes.
        pnlBillPathWrap.Controls.AddRange({txtBillPath, btnBrowseBillPath})

        ' --- EMAIL SETTINGS (SYSTEM TAB) ---
        Dim lblEmHeader As New Label() With {.Text = "Email Notifications", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Margin = New Padding(0, 30, 0, 5)}
        flowSystem.Controls.Add(lblEmHeader)

        ' The whole text, commas included, is passed unchanged as the recipient argument to
        ' SendEmail by the test button.
        addField(flowSystem, "Owner Email Recipients:", txtOwnerEmails, True)
        SetPlaceholder(txtOwnerEmails, "owner1@example.com, owner2@example.com")
        addField(flowSystem, "SMTP Host:", txtSmtpHost, False)
        SetPlaceholder(txtSmtpHost, "smtp.gmail.com")
        addField(flowSystem, "SMTP Port:", txtSmtpPort, False)
        SetPlaceholder(txtSmtpPort, "587")
        addField(flowSystem, "SMTP User:", txtSmtpUser, False)
        SetPlaceholder(txtSmtpUser, "reports@yourshop.com")
        addField(flowSystem, "SMTP Password:", txtSmtpPass, False)
        ' Masks the password with the system character, while the PIN box uses a fixed bullet
        ' character.
        txtSmtpPass.UseSystemPasswordChar = True

        chkSmtpSSL = New CheckBox() With {.Text = "Use SSL / TLS", .AutoSize = True, .Font = New Font("Segoe UI", 11), .Margin = New Padding(0, 10, 0, 10)}
        flowSystem.Controls.Add(chkSmtpSSL)

        btnTestEmail = New Button() With {.Text = "📧 SEND TEST EMAIL", .Size = New Size(220, 45), .BackColor = Color.Orange, .ForeColor = Color.White}
        ' Wired with AddHandler because btnTestEmail is not declared WithEvents.
        AddHandler btnTestEmail.Click, AddressOf btnTestEmail_Click
        flowSystem.Controls.Add(btnTestEmail)
    End Sub
    Private Sub btnSelectLogo_Click(sender As Object, e As EventArgs)
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "Image Files|*.jpg;*.jpeg;*.png;*.bmp"
        If ofd.ShowDialog() = DialogResult.OK Then
            ' Loads the chosen file into the preview only; it reaches the database and GlobalLogo
            ' only when Save is pressed.
            Dim oldImg As Image = picLogo.Image
            Using img As Image = Image.FromFile(ofd.FileName)
                picLogo.Image = New Bitmap(img)
            End Using
            If oldImg IsNot Nothing AndAlso oldImg IsNot GlobalLogo Then oldImg.Dispose()
        End If
    End Sub

    Private Sub btnBrowsePath_Click(sender As Object, e As EventArgs)
        Dim fbd As New FolderBrowserDialog()
        fbd.Description = "Select a folder for Daily Auto-Backups (e.g., USB Drive)"
        If fbd.ShowDialog() = DialogResult.OK Then
            ' Only an OK result replaces the path, so cancelling leaves the current folder
            ' unchanged.
            txtBackupPath.Text = fbd.SelectedPath
        End If
    End Sub

    Private Sub btnBrowseBillPath_Click(sender As Object, e As EventArgs)
        Dim fbd As New FolderBrowserDialog()
        fbd.Description = "Select a folder to save Customer Bills locally"
        If fbd.ShowDialog() = DialogResult.OK Then
            txtBillPath.Text = fbd.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Opens a connection, reads the first company_info row into the profile fields, then fills the
    ''' local-settings and global-variable controls. The profile fields are filled only when a row
    ''' exists; the local settings and globals are filled either way. The Finally block
    ''' disconnects whether or not ConnectDB succeeded.
    ''' </summary>
    Public Sub LoadCompanyData()
        Try
            If ConnectDB() Then
                ' LIMIT 1 reflects the single-profile layout; btnSave_Click writes through an
                ' UPDATE with no WHERE, so every row carries the same values anyway.
                Dim sql As String = "SELECT * FROM company_info LIMIT 1"
                Dim cmd As New MySqlCommand(sql, dbConn)
                Dim rdr As MySqlDataReader = cmd.ExecuteReader()

                If rdr.Read Then
                    txtCompanyName.Text = rdr("company_name").ToString
                    txtCompanyNameArabic.Text = rdr("company_name_arabic").ToString
                    txtTRN.Text = rdr("trn_number").ToString
                    txtAddress.Text = rdr("address").ToString
                    txtAddressArabic.Text = rdr("address_arabic").ToString
                    txtFooter.Text = rdr("terms_conditions").ToString
                End If

                    ' An empty setting falls back to a default folder; the default is only shown
                    ' here and becomes stored only if the user saves.
                    If My.Settings.BackupFolder = "" Then
                        txtBackupPath.Text = "C:\POS_Backups"
                    Else
                        txtBackupPath.Text = My.Settings.BackupFolder
                    End If

                    If My.Settings.BillSaveFolder = "" Then
                        txtBillPath.Text = "C:\POS_Bills"
                    Else
                        txtBillPath.Text = My.Settings.BillSaveFolder
                    End If

                    ' Reading the setting is wrapped so any failure falls back to saving bills
                    ' locally, rather than aborting the whole load.
                    Try
                        chkSaveBillsLocally.Checked = My.Settings.SaveBillsLocally
                    Catch ex As Exception
                        chkSaveBillsLocally.Checked = True
                    End Try

                    Try
                        chkCounterMode.Checked = My.Settings.CounterMode
                    Catch ex As Exception
                        chkCounterMode.Checked = False
                    End Try

                    ' SET BUTTON STATES
                    txtBillPath.Enabled = chkSaveBillsLocally.Checked
                    ' Applied explicitly because setting Checked to the value it already has does
                    ' not raise CheckedChanged, so the handler alone would not set the starting
                    ' state.
                    btnBrowseBillPath.Enabled = chkSaveBillsLocally.Checked

                    If Not String.IsNullOrEmpty(My.Settings.BarcodePrinter) Then
                        ' A saved printer that is no longer installed is not in the list, so the
                        ' placeholder at index 0 stays selected and saving would then clear the
                        ' setting.
                        If cmbBarcodePrinter.Items.Contains(My.Settings.BarcodePrinter) Then
                            cmbBarcodePrinter.SelectedItem = My.Settings.BarcodePrinter
                        End If
                    End If

                    ' 2. LOAD DEFAULT PRINTER
                    If Not String.IsNullOrEmpty(My.Settings.DefaultPrinter) Then
                        If cmbDefaultPrinter.Items.Contains(My.Settings.DefaultPrinter) Then
                            cmbDefaultPrinter.SelectedItem = My.Settings.DefaultPrinter
                        End If
                    End If

                    ' LOAD IMAGE FROM MODULE (Which is already loaded from DB at login)
                    If GlobalLogo IsNot Nothing Then picLogo.Image = GlobalLogo

                    ' Load Email Settings
                    txtSmtpHost.Text = SmtpHost
                    ' SmtpPort is numeric in memory, so it is converted to text for the box.
                    txtSmtpPort.Text = SmtpPort.ToString()
                    txtSmtpUser.Text = SmtpUser
                    txtSmtpPass.Text = SmtpPass
                    chkSmtpSSL.Checked = SmtpSSL
                    txtOwnerEmails.Text = OwnerEmails

                    ' Show Admin Buttons
                    lblBackup.Visible = True
                    btnBackup.Visible = True

                    ' The FIFO flag and PIN come from the globals rather than from this row's
                    ' columns, so the screen shows what the running session uses.
                    chkUseFifoPricing.Checked = UseFifoPricing
                    txtAdminPIN.Text = AdminOverridePIN
                ' Closes the reader before DisconnectDB runs in Finally.
                rdr.Close()
            End If
        Catch ex As Exception
            MsgBox("Error loading settings: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Validates the name, writes the profile to company_info, then copies the same values into the
    ''' globals and My.Settings. Everything after ExecuteNonQuery is skipped if the write throws, so
    ''' memory and local settings only change once the database accepted them.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Validation
        If txtCompanyName.Text.Trim = "" Then
            MsgBox("Company Name is required.")
            Exit Sub
        End If

        Try
            If ConnectDB() Then
                Dim chkSql As String = "SELECT COUNT(*) FROM company_info"
                ' Counts rows to choose between INSERT (empty table) and UPDATE, so the first save
                ' creates the profile row and later saves overwrite it.
                Dim cnt As Integer = Convert.ToInt32(New MySqlCommand(chkSql, dbConn).ExecuteScalar())

                Dim sql As String = ""
                If cnt = 0 Then
                    ' INSERT NEW
                    sql = "INSERT INTO company_info (company_name, company_name_arabic, trn_number, address, address_arabic, terms_conditions, logo_data, smtp_host, smtp_port, smtp_user, smtp_pass, smtp_ssl, owner_emails, use_fifo_pricing, admin_override_pin) VALUES (@name, @nameAr, @trn, @addr, @addrAr, @foot, @logo, @host, @port, @user, @pass, @ssl, @owners, @fifo, @pin)"
                Else
                    ' UPDATE EXISTING
                    sql = "UPDATE company_info SET company_name=@name, company_name_arabic=@nameAr, trn_number=@trn, address=@addr, address_arabic=@addrAr, terms_conditions=@foot, logo_data=@logo, smtp_host=@host, smtp_port=@port, smtp_user=@user, smtp_pass=@pass, smtp_ssl=@ssl, owner_emails=@owners, use_fifo_pricing=@fifo, admin_override_pin=@pin"
                End If

                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@name", txtCompanyName.Text)
                cmd.Parameters.AddWithValue("@nameAr", txtCompanyNameArabic.Text)
                cmd.Parameters.AddWithValue("@trn", txtTRN.Text)
                cmd.Parameters.AddWithValue("@addr", txtAddress.Text)
                cmd.Parameters.AddWithValue("@addrAr", txtAddressArabic.Text)
                cmd.Parameters.AddWithValue("@foot", txtFooter.Text)
                cmd.Parameters.AddWithValue("@host", txtSmtpHost.Text)
                ' Non-numeric text such as "abc" falls back to 587, while "465" is stored as 465;
                ' the same rule is repeated for the global and in the test email.
                cmd.Parameters.AddWithValue("@port", If(IsNumeric(txtSmtpPort.Text), CInt(txtSmtpPort.Text), 587))
                cmd.Parameters.AddWithValue("@user", txtSmtpUser.Text)
                cmd.Parameters.AddWithValue("@pass", txtSmtpPass.Text)
                ' The flag is stored as 1 or 0 rather than as a Boolean.
                cmd.Parameters.AddWithValue("@ssl", If(chkSmtpSSL.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@owners", txtOwnerEmails.Text)

                ' Convert Image to Bytes for Storage in LONGBLOB
                Dim logoBytes As Byte() = Nothing
                If picLogo.Image IsNot Nothing Then
                    Using ms As New System.IO.MemoryStream()
                        ' Drawing into a new Bitmap gives a standalone copy to encode as PNG,
                        ' whatever format the source file had.
                        Using bmp As New Bitmap(picLogo.Image)
                            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                        End Using
                        logoBytes = ms.ToArray()
                    End Using
                End If
                ' No picture in the box stores DBNull, so clearing the logo and saving removes it
                ' from the database.
                cmd.Parameters.AddWithValue("@logo", If(logoBytes IsNot Nothing, logoBytes, DBNull.Value))
                cmd.Parameters.AddWithValue("@fifo", If(chkUseFifoPricing.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@pin", If(String.IsNullOrEmpty(txtAdminPIN.Text), "1234", txtAdminPIN.Text))
                cmd.ExecuteNonQuery()

                ' Update Globals In Memory immediately
                GlobalCompanyName = txtCompanyName.Text
                GlobalCompanyNameArabic = txtCompanyNameArabic.Text
                GlobalTRN = txtTRN.Text
                GlobalAddress = txtAddress.Text
                GlobalAddressArabic = txtAddressArabic.Text
                GlobalFooter = txtFooter.Text
                ' The global now points at the same Image object the picture box shows, not at a
                ' copy.
                GlobalLogo = picLogo.Image ' Refresh memory cache

                My.Settings.BackupFolder = txtBackupPath.Text
                My.Settings.BillSaveFolder = txtBillPath.Text

                My.Settings.SaveBillsLocally = chkSaveBillsLocally.Checked
                My.Settings.CounterMode = chkCounterMode.Checked

                ' 1. SAVE TO SETTINGS & UPDATE MEMORY
                If cmbBarcodePrinter.SelectedIndex > 0 Then
                    My.Settings.BarcodePrinter = cmbBarcodePrinter.SelectedItem.ToString()
                Else
                    My.Settings.BarcodePrinter = ""
                End If

                ' 2. SAVE DEFAULT PRINTER
                If cmbDefaultPrinter.SelectedIndex > 0 Then
                    My.Settings.DefaultPrinter = cmbDefaultPrinter.SelectedItem.ToString()
                    ' The default printer also updates UserPrinter, so prints made later in this
                    ' session use the new choice without a restart.
                    UserPrinter = My.Settings.DefaultPrinter ' Pushes the name to the global variable immediately
                Else
                    My.Settings.DefaultPrinter = ""
                    UserPrinter = "" ' Clears the global variable
                End If

                ' Update Globals In Memory immediately for Email
                SmtpHost = txtSmtpHost.Text
                ' Same fallback as the @port parameter, so the stored port and the in-memory port
                ' match.
                SmtpPort = If(IsNumeric(txtSmtpPort.Text), CInt(txtSmtpPort.Text), 587)
                SmtpUser = txtSmtpUser.Text
                SmtpPass = txtSmtpPass.Text
                SmtpSSL = chkSmtpSSL.Checked
                OwnerEmails = txtOwnerEmails.Text

                ' Update Global FIFO flag
                UseFifoPricing = chkUseFifoPricing.Checked

                ' Update Admin Override PIN
                AdminOverridePIN = If(String.IsNullOrEmpty(txtAdminPIN.Text), "1234", txtAdminPIN.Text)

                ' A single Save persists every My.Settings value assigned above; without it those
                ' changes would be lost when the application exits.
                My.Settings.Save() ' Final Save for Settings (BackupFolder, Printers, Hardware)

                ' Logged only after both the database write and the settings save have gone
                ' through.
                LogActivity("SETTINGS_UPDATE", "Company and system configuration updated by Admin.")
                MsgBox("Settings Saved Successfully!", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            MsgBox("Error saving: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub
    ' --- MANUAL BACKUP LOGIC ---
    Private Sub btnBackup_Click(sender As Object, e As EventArgs) Handles btnBackup.Click
        Dim sfd As New SaveFileDialog()
        sfd.Filter = "SQL Database Backup|*.sql"
        ' The pattern uses hyphens and an underscore instead of colons, which Windows does not
        ' allow in file names, and the minute-level stamp keeps separate backups apart.
        sfd.FileName = "Backup_" & Now.ToString("yyyy-MM-dd_HH-mm") & ".sql"
        sfd.Title = "Save Backup To..."

        If sfd.ShowDialog() = DialogResult.OK Then
            Me.Cursor = Cursors.WaitCursor
            ' PerformBackup returns the text "Success" on success and anything else is shown as
            ' the failure reason, so this comparison must match that exact word.
            Dim result As String = PerformBackup(sfd.FileName)
            Me.Cursor = Cursors.Default

            If result = "Success" Then
                MsgBox("Backup Created Successfully!" & vbCrLf & "Saved to: " & sfd.FileName, MsgBoxStyle.Information)
                ' Only successful backups are logged.
                LogActivity("BACKUP", "Manual Backup created to: " & sfd.FileName)
            Else
                MsgBox("Backup Failed." & vbCrLf & result, MsgBoxStyle.Critical)
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Re-centers the card with the same formula as SetupLayout. The Nothing check covers Resize
    ''' events raised before SetupLayout has created the card, such as the one from maximizing in
    ''' Load.
    ''' </summary>
    Private Sub frmSettings_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If pnlCard IsNot Nothing Then
            ' For example, widening the client from 1024 to 1280 moves the card from x 122 to x
            ' 250.
            Dim tX As Integer = Math.Max(10, (Me.ClientSize.Width - pnlCard.Width) \ 2)
            Dim tY As Integer = Math.Max(10, (Me.ClientSize.Height - pnlCard.Height) \ 2)
            pnlCard.Location = New Point(tX, tY)
        End If
    End Sub

    Private Sub btnTestEmail_Click(sender As Object, e As EventArgs)
        ' Or evaluates all three tests; any blank field stops the test before the globals are
        ' touched.
        If txtSmtpHost.Text = "" Or txtSmtpUser.Text = "" Or txtOwnerEmails.Text = "" Then
            MsgBox("Please fill in SMTP Host, User and Owner Emails first.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try
            Me.Cursor = Cursors.WaitCursor

            ' Update global settings from textboxes for the test
            SmtpHost = txtSmtpHost.Text
            SmtpPort = If(IsNumeric(txtSmtpPort.Text), CInt(txtSmtpPort.Text), 587)
            SmtpUser = txtSmtpUser.Text
            SmtpPass = txtSmtpPass.Text
            SmtpSSL = chkSmtpSSL.Checked

            ' SendEmail reports success with the text "Success"; any other return value is shown
            ' to the user as the error.
            Dim result As String = SendEmail("Test Email from Demo Market", "This is a test email from your POS system. Email configuration is successful!", txtOwnerEmails.Text)
            Me.Cursor = Cursors.Default

            If result = "Success" Then
                MsgBox("Test email sent successfully!", MsgBoxStyle.Information)
            Else
                MsgBox("Failed to send: " & result, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Restores the cursor here too, because an exception skips the reset after SendEmail
            ' returns.
            Me.Cursor = Cursors.Default
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
