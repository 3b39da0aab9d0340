Imports System.Drawing.Printing
Imports System.IO
Imports System.Net
Imports System.Text
Imports MySql.Data.MySqlClient

Partial Public Class frmSettings

    ''' <summary>
    ''' Load removes every control already on the form and rebuilds the whole screen in code through
    ''' SetupLayout. LoadCompanyData must run last, because it writes into controls that exist only
    ''' after SetupLayout has created them. Setting WindowState to Maximized here can raise Resize
    ''' while pnlCard is still Nothing, which is why frmSettings_Resize checks for it before
    ''' centring.
    ''' </summary>
    Private Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Controls.Clear()
        Text = "System Settings"
        BackColor = Color.WhiteSmoke
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        WindowState = FormWindowState.Maximized

        SetupLayout()
        ApplyTheme(Me)
        ' Mono does not maximise a dialog (the first-time wizard shows this one): there it takes the screen's working area.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Me.Modal Then Me.Bounds = Screen.PrimaryScreen.WorkingArea

        ' These colours are assigned after ApplyTheme(Me), so they are the last values set on the
        ' card and the three buttons, whatever the theme assigned to them.
        pnlCard.BackColor = Color.White
        btnSave.BackColor = Color.SeaGreen
        btnBackup.BackColor = Color.FromArgb(0, 120, 215)
        btnCancel.BackColor = Color.Gray

        LoadCompanyData()
    End Sub

    ''' <summary>
    ''' Creates every field control on the form; nothing else in this class constructs them. The
    ''' card holds a header docked to the top, with Save and Cancel in it, and a three-tab control
    ''' that fills the rest of the card. Each tab holds one top-down flow panel, and the inputs are
    ''' appended to it in display order.
    ''' </summary>
    Private Sub SetupLayout()
        AutoScroll = True
        pnlCard = New Panel()
        pnlCard.Size = New Size(780, 620)

        Dim margin = 10
        ' Centres the 780x620 card and never lets it start closer than 10 pixels to the edge. For
        ' a 1024x768 client area, x = (1024-780)\2 = 122 and y = (768-620)\2 = 74. For a 700-wide
        ' area, (700-780)\2 = -40, so Math.Max gives 10 and the form's AutoScroll reaches the
        ' overflow.
        Dim newX = Math.Max(margin, (ClientSize.Width - pnlCard.Width) \ 2)
        Dim newY = Math.Max(margin, (ClientSize.Height - pnlCard.Height) \ 2)
        pnlCard.Location = New Point(newX, newY)
        Controls.Add(pnlCard)

        ' The header is added before tabMain, and both are docked, so the z-order decides which
        ' one takes space first.
        Dim pnlHeader As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 90,
            .BackColor = Color.FromArgb(244, 249, 255)
        }
        pnlCard.Controls.Add(pnlHeader)

        Dim lblHeader As New Label With {
            .Text = "System Configuration",
            .ForeColor = Color.Black,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(20, 15)
        }
        pnlHeader.Controls.Add(lblHeader)

        Dim lblSub As New Label With {
            .Text = "Manage settings optimized for 1024x768",
            .ForeColor = Color.DimGray,
            .Font = New Font("Segoe UI", 9),
            .AutoSize = True,
            .Location = New Point(22, 48)
        }
        pnlHeader.Controls.Add(lblSub)

        ' btnSave is declared WithEvents, so assigning the new button to it attaches btnSave_Click
        ' through its Handles clause. It sits at x = 780-240 = 540. Cancel, at x = 410 and 120
        ' wide, ends at 530, which leaves a 10-pixel gap.
        btnSave = New Button With {
            .Text = "💾 SAVE SETTINGS",
            .Size = New Size(220, 60),
            .Location = New Point(pnlCard.Width - 240, 15),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White
        }

        btnCancel = New Button With {
            .Text = "CANCEL",
            .Size = New Size(120, 60),
            .Location = New Point(pnlCard.Width - 370, 15),
            .BackColor = Color.Gray,
            .ForeColor = Color.White
        }

        pnlHeader.Controls.AddRange({btnSave, btnCancel})

        ' --- 3. Tab Control ---
        Dim tabMain As New TabControl()
        tabMain.Dock = DockStyle.Fill
        tabMain.ItemSize = New Size(240, 50)
        tabMain.SizeMode = TabSizeMode.Fixed
        tabMain.Font = New Font("Segoe UI", 10, FontStyle.Bold)

        pnlCard.Controls.Add(tabMain)
        ' BringToFront puts tabMain at the front of the z-order, so it is docked last and its Fill
        ' takes only the area left below the 90-pixel header instead of sliding under it.
        tabMain.BringToFront()

        Dim tabStore As New TabPage("  STORE PROFILE  ") With {.BackColor = Color.White}
        Dim tabHardware As New TabPage("  HARDWARE & FLOW  ") With {.BackColor = Color.White}
        Dim tabSystem As New TabPage("  SYSTEM & SECURITY  ") With {.BackColor = Color.White}

        tabMain.TabPages.AddRange({tabStore, tabHardware, tabSystem})

        ' With a TopDown flow and WrapContents False, each tab is a single column, and AutoScroll
        ' adds a vertical scrollbar when the fields run past the tab's height.
        Dim CreateFlowPanel = Function() As FlowLayoutPanel
                                  Dim fl As New FlowLayoutPanel With {
                                      .Dock = DockStyle.Fill,
                                      .Padding = New Padding(30, 20, 30, 20),
                                      .FlowDirection = FlowDirection.TopDown,
                                      .WrapContents = False
                                  }
                                  fl.AutoScroll = True
                                  Return fl
                              End Function

        Dim flowStore = CreateFlowPanel()
        tabStore.Controls.Add(flowStore)

        Dim flowHardware = CreateFlowPanel()
        tabHardware.Controls.Add(flowHardware)

        Dim flowSystem = CreateFlowPanel()
        tabSystem.Controls.Add(flowSystem)

        ' Appends a bold caption and a text box to the panel, and hands the new box back through
        ' the ByRef parameter into the form field passed in. Every box is 660 wide (card width
        ' minus 120). Multiline boxes are 80 high with a vertical scrollbar; single-line boxes are
        ' 35 high.
        Dim AddInput = Sub(p As FlowLayoutPanel, label As String, ByRef txt As TextBox, isMultiLine As Boolean)
                           Dim lbl As New Label With {
                         .Text = label,
                         .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                         .ForeColor = Color.DimGray,
                         .AutoSize = True,
                         .Margin = New Padding(0, 15, 0, 5)
                     }

                           txt = New TextBox With {
                         .Width = pnlCard.Width - 120,
                         .Font = New Font("Segoe UI", 11),
                         .BorderStyle = BorderStyle.FixedSingle,
                         .BackColor = Color.WhiteSmoke
                     }

                           If isMultiLine Then
                               txt.Multiline = True
                               txt.Height = 80
                               txt.ScrollBars = ScrollBars.Vertical
                           Else
                               txt.Height = 35
                           End If

                           p.Controls.Add(lbl)
                           p.Controls.Add(txt)
                       End Sub

        ' txtCompanyName is a WithEvents field, so VB treats it as a property and passes it ByRef
        ' by copying the value back after the call. That copy-back runs the setter, which is what
        ' connects txtCompanyName_Leave to the new box.
        AddInput(flowStore, "Company Name (appears on top of receipt):", txtCompanyName, False)
        AddInput(flowStore, "اسم الشركة (Company Name Arabic):", txtCompanyNameArabic, False)
        ' RightToLeft can only be set after AddInput returns, because the box does not exist until
        ' AddInput assigns it.
        txtCompanyNameArabic.RightToLeft = RightToLeft.Yes
        AddInput(flowStore, "TRN / Tax Number:", txtTRN, False)
        AddInput(flowStore, "Shop Address / Location:", txtAddress, True)
        AddInput(flowStore, "عنوان المحل (Address Arabic):", txtAddressArabic, True)
        txtAddressArabic.RightToLeft = RightToLeft.Yes
        AddInput(flowStore, "Receipt Footer / Terms (appears at bottom):", txtFooter, True)

        Dim lblLogo As New Label With {
            .Text = "Company Logo (Thermal Print):",
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .Margin = New Padding(0, 20, 0, 8)
        }
        flowStore.Controls.Add(lblLogo)

        Dim pnlLogo As New Panel With {.Size = New Size(pnlCard.Width - 120, 130)}
        flowStore.Controls.Add(pnlLogo)

        picLogo = New PictureBox With {
            .Size = New Size(120, 120),
            .Location = New Point(0, 0),
            .BorderStyle = BorderStyle.FixedSingle,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.White
        }
        pnlLogo.Controls.Add(picLogo)

        btnSelectLogo = New Button With {
            .Text = "📷 Select Logo",
            .Location = New Point(130, 10),
            .Size = New Size(150, 45),
            .BackColor = Color.FromArgb(0, 120, 215),
            .ForeColor = Color.White
        }

        btnClearLogo = New Button With {
            .Text = "❌ Clear",
            .Location = New Point(130, 65),
            .Size = New Size(150, 45),
            .BackColor = Color.Gray,
            .ForeColor = Color.White
        }

        Dim lblLogoHint As New Label With {
            .Text = "Recommended: B&W Image, 200x200px",
            .Font = New Font("Segoe UI", 8, FontStyle.Italic),
            .ForeColor = Color.Gray,
            .AutoSize = True,
            .Location = New Point(300, 15)
        }

        AddHandler btnSelectLogo.Click, AddressOf btnSelectLogo_Click
        ' Clearing only empties the picture box. On Save, an empty picture is written as DBNull in
        ' logo_data, and GlobalLogo becomes Nothing.
        AddHandler btnClearLogo.Click, Sub(s, ev) picLogo.Image = Nothing

        pnlLogo.Controls.AddRange({btnSelectLogo, btnClearLogo, lblLogoHint})

        lblDefaultPrinter = New Label With {
            .Text = "Default Thermal Printer:",
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .Margin = New Padding(0, 15, 0, 5)
        }
        flowHardware.Controls.Add(lblDefaultPrinter)


        ' DropDownList allows only listed entries. Index 0 is a placeholder, and the installed
        ' printer names follow from index 1 on, so btnSave_Click treats any index above 0 as a
        ' real printer.
        cmbDefaultPrinter = New ComboBox() With {
            .Width = pnlCard.Width - 120,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Segoe UI", 11)
        }
        ' ADD PLACEHOLDER FIRST
        cmbDefaultPrinter.Items.Add("--- Select Default Printer ---")
        For Each p As String In PrinterSettings.InstalledPrinters
            cmbDefaultPrinter.Items.Add(p)
        Next
        ' The placeholder means the list always has an item, so the combo starts on the
        ' placeholder. LoadCompanyData later selects the saved printer only if that printer is
        ' still installed.
        If cmbDefaultPrinter.Items.Count > 0 Then cmbDefaultPrinter.SelectedIndex = 0
        flowHardware.Controls.Add(cmbDefaultPrinter)

        lblBarcodePrinter = New Label With {
            .Text = "Dedicated Barcode Printer:",
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .Margin = New Padding(0, 20, 0, 5)
        }
        flowHardware.Controls.Add(lblBarcodePrinter)

        cmbBarcodePrinter = New ComboBox() With {
            .Width = pnlCard.Width - 120,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Segoe UI", 11)
        }
        ' ADD PLACEHOLDER FIRST
        cmbBarcodePrinter.Items.Add("--- Select Barcode Printer ---")
        For Each p As String In PrinterSettings.InstalledPrinters
            cmbBarcodePrinter.Items.Add(p)
        Next
        If cmbBarcodePrinter.Items.Count > 0 Then cmbBarcodePrinter.SelectedIndex = 0
        flowHardware.Controls.Add(cmbBarcodePrinter)

        ' chkCounterMode and chkUseFifoPricing are only shown here. Their values come from
        ' LoadCompanyData and are written back only by btnSave_Click.
        chkCounterMode = New CheckBox With {
            .Text = "Enable Counter Mode (Auto-open POS after login)",
            .AutoSize = True,
            .Font = New Font("Segoe UI", 11),
            .Margin = New Padding(0, 25, 0, 10)
        }
        flowHardware.Controls.Add(chkCounterMode)

        chkUseFifoPricing = New CheckBox With {
            .Text = "Enable Batch-Specific (FIFO) Pricing",
            .AutoSize = True,
            .Font = New Font("Segoe UI", 11),
            .Margin = New Padding(0, 10, 0, 10)
        }
        flowHardware.Controls.Add(chkUseFifoPricing)

        Dim lblSecurity As New Label With {
            .Text = "Security & Admin Override",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Margin = New Padding(0, 10, 0, 5)
        }
        flowSystem.Controls.Add(lblSecurity)

        ' MaxLength caps typed input at four characters, and the mask hides them. If the box is
        ' left empty, Save stores a fixed default PIN, not a blank.
        AddInput(flowSystem, "Admin Master PIN (4 Digits):", txtAdminPIN, False)
        txtAdminPIN.MaxLength = 4
        txtAdminPIN.PasswordChar = "●"c
        SetPlaceholder(txtAdminPIN, "1234")

        AddInput(flowSystem, "Default VAT Rate (%):", txtVATRate, False)
        SetPlaceholder(txtVATRate, "5.00")

        chkEnableShift = New CheckBox With {
            .Text = "Enable Shift Management & Drawer Reconciliation",
            .AutoSize = True,
            .Font = New Font("Segoe UI", 11),
            .Margin = New Padding(0, 15, 0, 10)
        }
        ' Below license tier 3 the box is disabled and its label is extended. LoadCompanyData
        ' still sets its Checked state, and Save still writes that state.
        If modLicense.CurrentLicenseTier < 3 Then
            chkEnableShift.Enabled = False
            chkEnableShift.Text &= " (Premium Tier Only)"
        End If
        flowSystem.Controls.Add(chkEnableShift)

        lblBackup = New Label With {
            .Text = "Database Management",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Margin = New Padding(0, 25, 0, 5)
        }
        flowSystem.Controls.Add(lblBackup)

        btnBackup = New Button With {
            .Text = "📥 BACKUP DATABASE NOW",
            .Size = New Size(260, 55),
            .BackColor = Color.FromArgb(0, 120, 215),
            .ForeColor = Color.White
        }
        flowSystem.Controls.Add(btnBackup)

        Dim lblPaths As New Label With {
             .Text = "Data Storage Paths",
             .Font = New Font("Segoe UI", 12, FontStyle.Bold),
             .Margin = New Padding(0, 30, 0, 5)
         }
        flowSystem.Controls.Add(lblPaths)

        Dim lblBackupPath As New Label With {
            .Text = "Auto-Backup Location:",
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .Margin = New Padding(0, 10, 0, 5)
        }
        flowSystem.Controls.Add(lblBackupPath)

        ' Each path row is a fixed 660x45 panel. The read-only box is 660-130 = 530 wide, and the
        ' Browse button sits at x = 540, one pixel above the top, so it lines up with the box.
        Dim pnlBackup As New Panel With {.Size = New Size(pnlCard.Width - 120, 45)}
        flowSystem.Controls.Add(pnlBackup)

        ' ReadOnly means the folder can change only through the Browse dialog or LoadCompanyData's
        ' defaults.
        txtBackupPath = New TextBox With {
            .Location = New Point(0, 0),
            .Width = pnlBackup.Width - 130,
            .Height = 35,
            .ReadOnly = True,
            .BackColor = Color.White
        }

        btnBrowsePath = New Button With {
            .Text = "📂 Browse",
            .Location = New Point(txtBackupPath.Width + 10, -1),
            .Size = New Size(120, 38)
        }
        AddHandler btnBrowsePath.Click, AddressOf btnBrowsePath_Click
        pnlBackup.Controls.AddRange({txtBackupPath, btnBrowsePath})

        Dim lblBillPath As New Label With {
            .Text = "Customer Bills Save Location:",
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .Margin = New Padding(0, 20, 0, 5)
        }
        flowSystem.Controls.Add(lblBillPath)

        chkSaveBillsLocally = New CheckBox With {
            .Text = "Save local copy of WhatsApp bills",
            .AutoSize = True,
            .Font = New Font("Segoe UI", 10),
            .Margin = New Padding(0, 0, 0, 10)
        }
        flowSystem.Controls.Add(chkSaveBillsLocally)

        Dim pnlBill As New Panel With {.Size = New Size(pnlCard.Width - 120, 45)}
        flowSystem.Controls.Add(pnlBill)

        txtBillPath = New TextBox With {
            .Location = New Point(0, 0),
            .Width = pnlBill.Width - 130,
            .Height = 35,
            .ReadOnly = True,
            .BackColor = Color.White
        }

        btnBrowseBillPath = New Button With {
            .Text = "📂 Browse",
            .Location = New Point(txtBillPath.Width + 10, -1),
            .Size = New Size(120, 38)
        }
        AddHandler btnBrowseBillPath.Click, AddressOf btnBrowseBillPath_Click

        ' Keeps the bill-folder controls usable only while local saving is on. LoadCompanyData
        ' also sets Enabled directly, because assigning Checked the value it already has raises no
        ' CheckedChanged. A stored False on a fresh unchecked box would otherwise leave the
        ' controls enabled.
        AddHandler chkSaveBillsLocally.CheckedChanged, Sub(s, ev)
                                                           txtBillPath.Enabled = chkSaveBillsLocally.Checked
                                                           btnBrowseBillPath.Enabled = chkSaveBillsLocally.Checked
                                                       End Sub
        pnlBill.Controls.AddRange({txtBillPath, btnBrowseBillPath})


        Dim lblPurchasePath As New Label With {
    .Text = "Purchase Invoices Location:",
    .Font = New Font("Segoe UI", 9, FontStyle.Bold),
    .ForeColor = Color.DimGray,
    .AutoSize = True,
    .Margin = New Padding(0, 20, 0, 5)
}
        flowSystem.Controls.Add(lblPurchasePath)

        chkEnablePurchaseDocs = New CheckBox With {
            .Text = "Save local copy of purchase invoice document images",
            .AutoSize = True,
            .Font = New Font("Segoe UI", 10),
            .Margin = New Padding(0, 0, 0, 10)
        }
        flowSystem.Controls.Add(chkEnablePurchaseDocs)

        Dim pnlPurchasePath As New Panel With {.Size = New Size(pnlCard.Width - 120, 45)}
        flowSystem.Controls.Add(pnlPurchasePath)

        txtPurchaseDocsFolder = New TextBox With {
            .Location = New Point(0, 0),
            .Width = pnlPurchasePath.Width - 130,
            .Height = 35,
            .ReadOnly = True,
            .BackColor = Color.White
        }

        btnBrowsePurchaseDocsFolder = New Button With {
            .Text = "📂 Browse",
            .Location = New Point(txtPurchaseDocsFolder.Width + 10, -1),
            .Size = New Size(120, 38)
        }
        ' The dialog is disposed by Using. Cancelling leaves the current folder text unchanged.
        AddHandler btnBrowsePurchaseDocsFolder.Click, Sub(s, ev)
                                                          Using fbd As New FolderBrowserDialog()
                                                              If fbd.ShowDialog() = DialogResult.OK Then
                                                                  txtPurchaseDocsFolder.Text = fbd.SelectedPath
                                                              End If
                                                          End Using
                                                      End Sub

        ' Same enable-with-checkbox rule as the bill folder. LoadCompanyData repeats the Enabled
        ' assignment for the same reason.
        AddHandler chkEnablePurchaseDocs.CheckedChanged, Sub(s, ev)
                                                             txtPurchaseDocsFolder.Enabled = chkEnablePurchaseDocs.Checked
                                                             btnBrowsePurchaseDocsFolder.Enabled = chkEnablePurchaseDocs.Checked
                                                         End Sub
        pnlPurchasePath.Controls.AddRange({txtPurchaseDocsFolder, btnBrowsePurchaseDocsFolder})

        Dim lblEmail As New Label With {
            .Text = "Email Notifications",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Margin = New Padding(0, 30, 0, 5)
        }
        flowSystem.Controls.Add(lblEmail)

        ' The recipient text is stored exactly as typed and handed unchanged to modEmail.SendEmail
        ' by the test button.
        AddInput(flowSystem, "Owner Email Recipients:", txtOwnerEmails, True)
        SetPlaceholder(txtOwnerEmails, "owner1@example.com, owner2@example.com")

        AddInput(flowSystem, "SMTP Host:", txtSmtpHost, False)
        SetPlaceholder(txtSmtpHost, "smtp.gmail.com")

        AddInput(flowSystem, "SMTP Port:", txtSmtpPort, False)
        SetPlaceholder(txtSmtpPort, "587")

        AddInput(flowSystem, "SMTP User:", txtSmtpUser, False)
        SetPlaceholder(txtSmtpUser, "reports@yourshop.com")

        AddInput(flowSystem, "SMTP Password:", txtSmtpPass, False)
        ' UseSystemPasswordChar masks the password on screen only. The plain text is still what
        ' Save stores and what SmtpPass receives.
        txtSmtpPass.UseSystemPasswordChar = True

        chkSmtpSSL = New CheckBox With {
            .Text = "Use SSL / TLS",
            .AutoSize = True,
            .Font = New Font("Segoe UI", 11),
            .Margin = New Padding(0, 10, 0, 10)
        }
        flowSystem.Controls.Add(chkSmtpSSL)

        btnTestEmail = New Button With {
            .Text = "📧 SEND TEST EMAIL",
            .Size = New Size(220, 45),
            .BackColor = Color.Orange,
            .ForeColor = Color.White
        }
        AddHandler btnTestEmail.Click, AddressOf btnTestEmail_Click
        flowSystem.Controls.Add(btnTestEmail)

    End Sub

    ''' <summary>
    ''' A copy of the chosen file's image becomes the picture box image. The format on disk does not matter
    ''' for storage, because btnSave_Click redraws whatever image is shown and saves it as PNG.
    ''' </summary>
    Private Sub btnSelectLogo_Click(sender As Object, e As EventArgs)
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "Image Files|*.jpg;*.jpeg;*.png;*.bmp"
        If ofd.ShowDialog() = DialogResult.OK Then
            Dim oldImage = picLogo.Image
            Using loaded = Image.FromFile(ofd.FileName)
                picLogo.Image = New Bitmap(loaded)
            End Using
            If oldImage IsNot Nothing AndAlso oldImage IsNot GlobalLogo Then oldImage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The chosen backup folder lives only in the text box until Save copies it into
    ''' My.Settings.BackupFolder. This dialog does not back anything up.
    ''' </summary>
    Private Sub btnBrowsePath_Click(sender As Object, e As EventArgs)
        Dim fbd As New FolderBrowserDialog()
        fbd.Description = "Select a folder for Daily Auto-Backups (e.g., USB Drive)"
        If fbd.ShowDialog() = DialogResult.OK Then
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
    ''' Fills the form from the first company_info row, from My.Settings and from module-level
    ''' globals. Only ConnectDB returning True leads to any loading. Any exception is shown in a
    ''' message box, and the connection is released in Finally either way.
    ''' </summary>
    Sub LoadCompanyData()
        Try
            If ConnectDB() Then
                ' LIMIT 1 means only the first row is ever shown, even if the table holds more
                ' than one.
                Dim sql = "SELECT * FROM company_info LIMIT 1"
                Dim cmd As New MySqlCommand(sql, dbConn)
                Dim reader = cmd.ExecuteReader()

                ' The profile fields are loaded only when a row exists; the paths, printers,
                ' checkboxes, email fields and globals are loaded either way.
                If reader.Read Then
                    txtCompanyName.Text = reader("company_name").ToString
                    txtCompanyNameArabic.Text = reader("company_name_arabic").ToString
                    txtTRN.Text = reader("trn_number").ToString
                    txtAddress.Text = reader("address").ToString
                    txtAddressArabic.Text = reader("address_arabic").ToString

                    ' Both an empty value and a database NULL become an empty string through
                    ' ToString, so both fall back to the standard thank-you footer.
                    Dim f = reader("terms_conditions").ToString
                    If String.IsNullOrEmpty(f) Then
                        txtFooter.Text = "THANK YOU FOR CHOOSING US"
                    Else
                        txtFooter.Text = f
                    End If
                Else
                    ' With no row yet, only the footer gets its default. Save will then INSERT the
                    ' first row.
                    txtFooter.Text = "THANK YOU FOR CHOOSING US"
                End If

                    ' An empty stored folder shows a fixed default path in the box. Saving without
                    ' browsing then stores that default into My.Settings.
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

                    ' If reading the stored setting throws, local bill saving falls back to on.
                    Try
                        chkSaveBillsLocally.Checked = My.Settings.SaveBillsLocally
                    Catch ex As Exception
                        chkSaveBillsLocally.Checked = True
                    End Try

                    ' If reading the stored setting throws, counter mode falls back to off.
                    Try
                        chkCounterMode.Checked = My.Settings.CounterMode
                    Catch ex As Exception
                        chkCounterMode.Checked = False
                    End Try

                    txtBillPath.Enabled = chkSaveBillsLocally.Checked
                    btnBrowseBillPath.Enabled = chkSaveBillsLocally.Checked

                    ' LOAD PRINTERS
                    If Not String.IsNullOrEmpty(My.Settings.BarcodePrinter) Then
                        ' Contains guards against a printer that has since been removed. In that
                        ' case the placeholder stays selected, and Save would then clear the
                        ' stored name.
                        If cmbBarcodePrinter.Items.Contains(My.Settings.BarcodePrinter) Then
                            cmbBarcodePrinter.SelectedItem = My.Settings.BarcodePrinter
                        End If
                    End If
                    If Not String.IsNullOrEmpty(My.Settings.DefaultPrinter) Then
                        If cmbDefaultPrinter.Items.Contains(My.Settings.DefaultPrinter) Then
                            cmbDefaultPrinter.SelectedItem = My.Settings.DefaultPrinter
                        End If
                    End If

                    ' LOGO
                    If GlobalLogo IsNot Nothing Then picLogo.Image = GlobalLogo

                    ' SMTP
                    txtSmtpHost.Text = SmtpHost
                    ' The SMTP, FIFO, PIN, VAT, shift and purchase-document fields show the
                    ' in-memory globals, not columns from this reader's row, so they reflect
                    ' whatever those globals held when the form opened.
                    txtSmtpPort.Text = SmtpPort.ToString
                    txtSmtpUser.Text = SmtpUser
                    txtSmtpPass.Text = SmtpPass
                    chkSmtpSSL.Checked = SmtpSSL
                    txtOwnerEmails.Text = OwnerEmails

                    ' The backup section is made visible only on this path, after a row has been
                    ' read.
                    lblBackup.Visible = True
                    btnBackup.Visible = True

                    ' FIFO & PIN LOAD
                    chkUseFifoPricing.Checked = UseFifoPricing
                    txtAdminPIN.Text = AdminOverridePIN
                    ' The rate is always shown with two decimals, for example 5 becomes "5.00" and
                    ' 7.5 becomes "7.50".
                    txtVATRate.Text = GlobalVATRate.ToString("0.00")
                    chkEnableShift.Checked = GlobalEnableShift
                    chkEnablePurchaseDocs.Checked = GlobalEnablePurchaseImages
                    ' An empty stored folder shows a default path, which Save then writes back to
                    ' purchase_image_folder.
                    txtPurchaseDocsFolder.Text = If(GlobalPurchaseImageFolder = "", "C:\POS_PurchaseDocs", GlobalPurchaseImageFolder)
                    txtPurchaseDocsFolder.Enabled = chkEnablePurchaseDocs.Checked
                    btnBrowsePurchaseDocsFolder.Enabled = chkEnablePurchaseDocs.Checked

                ' The reader is closed here, before Finally calls DisconnectDB.
                reader.Close()
            End If
        Catch ex As Exception
            MsgBox("Error loading settings: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the form to the database first. Only after that write succeeds does it update the
    ''' module globals and My.Settings, so a failed query leaves memory and local settings
    ''' unchanged. A blank company name stops everything before the connection opens.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If txtCompanyName.Text.Trim = "" Then
            MsgBox("Company Name is required.")
            Return
        End If

        Try
            If ConnectDB() Then
                Dim sqlCheck = "SELECT COUNT(*) FROM company_info"
                Dim cmdC As New MySqlCommand(sqlCheck, dbConn)
                ' The row count decides whether the settings go in as the first row or replace the
                ' existing data.
                Dim count As Integer = Convert.ToInt32(cmdC.ExecuteScalar())

                Dim sql As String = ""
                If count = 0 Then
                    sql = "INSERT INTO company_info (company_name, company_name_arabic, trn_number, address, address_arabic, terms_conditions, logo_data, smtp_host, smtp_port, smtp_user, smtp_pass, smtp_ssl, owner_emails, use_fifo_pricing, admin_override_pin, vat_rate, enable_shift_management, enable_purchase_images, purchase_image_folder) VALUES (@name, @nameAr, @trn, @addr, @addrAr, @foot, @logo, @host, @port, @user, @pass, @ssl, @owners, @fifo, @pin, @vat, @enshift, @enpur, @purf)"
                Else
                    ' The UPDATE has no WHERE clause, so it writes every row in company_info.
                    ' LoadCompanyData reads back only the first.
                    sql = "UPDATE company_info SET company_name=@name, company_name_arabic=@nameAr, trn_number=@trn, address=@addr, address_arabic=@addrAr, terms_conditions=@foot, logo_data=@logo, smtp_host=@host, smtp_port=@port, smtp_user=@user, smtp_pass=@pass, smtp_ssl=@ssl, owner_emails=@owners, use_fifo_pricing=@fifo, admin_override_pin=@pin, vat_rate=@vat, enable_shift_management=@enshift, enable_purchase_images=@enpur, purchase_image_folder=@purf"
                End If

                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@name", txtCompanyName.Text)
                cmd.Parameters.AddWithValue("@nameAr", txtCompanyNameArabic.Text)
                cmd.Parameters.AddWithValue("@trn", txtTRN.Text)
                cmd.Parameters.AddWithValue("@addr", txtAddress.Text)
                cmd.Parameters.AddWithValue("@addrAr", txtAddressArabic.Text)
                cmd.Parameters.AddWithValue("@foot", txtFooter.Text)

                ' SMTP params
                cmd.Parameters.AddWithValue("@host", txtSmtpHost.Text)
                ' The port is used only if the text is numeric. "25" gives 25, while "" or "abc"
                ' gives 587. The same expression is repeated below for the SmtpPort global and in
                ' the test-email handler.
                cmd.Parameters.AddWithValue("@port", If(IsNumeric(txtSmtpPort.Text), CInt(txtSmtpPort.Text), 587))
                cmd.Parameters.AddWithValue("@user", txtSmtpUser.Text)
                cmd.Parameters.AddWithValue("@pass", txtSmtpPass.Text)
                cmd.Parameters.AddWithValue("@ssl", If(chkSmtpSSL.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@owners", txtOwnerEmails.Text)

                Dim imgBytes As Byte() = Nothing
                If picLogo.Image IsNot Nothing Then
                    Using ms As New MemoryStream()
                        ' The shown image is redrawn into a new Bitmap, and that copy is encoded
                        ' as PNG bytes. With no image, @logo is sent as DBNull.
                        Using bmp As New Bitmap(picLogo.Image)
                            bmp.Save(ms, Imaging.ImageFormat.Png)
                        End Using
                        imgBytes = ms.ToArray()
                    End Using
                End If
                cmd.Parameters.AddWithValue("@logo", If(imgBytes IsNot Nothing, imgBytes, DBNull.Value))

                cmd.Parameters.AddWithValue("@fifo", If(chkUseFifoPricing.Checked, 1, 0))
                ' An empty PIN box stores the same fixed default that is later given to
                ' AdminOverridePIN, so the database and memory always agree.
                cmd.Parameters.AddWithValue("@pin", If(String.IsNullOrEmpty(txtAdminPIN.Text), "1234", txtAdminPIN.Text))
                ' "7.5" is stored as 7.5, while blank or non-numeric text stores 5.00.
                ' GlobalVATRate below uses the identical rule.
                cmd.Parameters.AddWithValue("@vat", If(IsNumeric(txtVATRate.Text), CDec(txtVATRate.Text), 5.00D))
                cmd.Parameters.AddWithValue("@enshift", If(chkEnableShift.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@enpur", If(chkEnablePurchaseDocs.Checked, 1, 0))
                cmd.Parameters.AddWithValue("@purf", txtPurchaseDocsFolder.Text.Trim())

                ' Everything after this line runs only if the write succeeds. An exception jumps
                ' to the Catch, which skips the global and My.Settings updates.
                cmd.ExecuteNonQuery()

                ' Sync to Memory
                GlobalCompanyName = txtCompanyName.Text
                GlobalCompanyNameArabic = txtCompanyNameArabic.Text
                GlobalTRN = txtTRN.Text
                GlobalAddress = txtAddress.Text
                GlobalAddressArabic = txtAddressArabic.Text
                GlobalFooter = txtFooter.Text
                ' GlobalLogo is given the picture box's Image object itself, not the PNG bytes
                ' just written.
                GlobalLogo = picLogo.Image

                GlobalVATRate = If(IsNumeric(txtVATRate.Text), CDec(txtVATRate.Text), 5.00D)
                GlobalEnableShift = chkEnableShift.Checked
                GlobalEnablePurchaseImages = chkEnablePurchaseDocs.Checked
                GlobalPurchaseImageFolder = txtPurchaseDocsFolder.Text.Trim()

                ' The folders, bill saving and counter mode are stored only in local settings,
                ' never in company_info.
                My.Settings.BackupFolder = txtBackupPath.Text
                My.Settings.BillSaveFolder = txtBillPath.Text
                My.Settings.SaveBillsLocally = chkSaveBillsLocally.Checked
                My.Settings.CounterMode = chkCounterMode.Checked

                ' Index 0 is the placeholder, so choosing it, or having a saved printer that is no
                ' longer installed, stores an empty name.
                If cmbBarcodePrinter.SelectedIndex > 0 Then
                    My.Settings.BarcodePrinter = cmbBarcodePrinter.SelectedItem.ToString()
                Else
                    My.Settings.BarcodePrinter = ""
                End If

                If cmbDefaultPrinter.SelectedIndex > 0 Then
                    My.Settings.DefaultPrinter = cmbDefaultPrinter.SelectedItem.ToString()
                    ' UserPrinter is kept in step with the stored default printer, and is emptied
                    ' when the placeholder is chosen.
                    UserPrinter = My.Settings.DefaultPrinter
                Else
                    My.Settings.DefaultPrinter = ""
                    UserPrinter = ""
                End If

                SmtpHost = txtSmtpHost.Text
                SmtpPort = If(IsNumeric(txtSmtpPort.Text), CInt(txtSmtpPort.Text), 587)
                SmtpUser = txtSmtpUser.Text
                SmtpPass = txtSmtpPass.Text
                SmtpSSL = chkSmtpSSL.Checked
                OwnerEmails = txtOwnerEmails.Text

                UseFifoPricing = chkUseFifoPricing.Checked
                AdminOverridePIN = If(String.IsNullOrEmpty(txtAdminPIN.Text), "1234", txtAdminPIN.Text)

                ' Save persists the My.Settings values changed above. Without it they would last
                ' only for the current run.
                My.Settings.Save()

                LogActivity("SETTINGS_UPDATE", "Company and system configuration updated by Admin.")
                MsgBox("Settings Saved Successfully!", vbInformation)
                ' A modal caller gets DialogResult.OK and the form closes. A non-modal form stays
                ' open after saving.
                If Me.Modal Then
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            MsgBox("Error saving: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a target .sql file, then hands the actual backup to modDatabase.PerformBackup. That
    ''' call returns the string "Success" or error text, and only a success is logged as a BACKUP
    ''' activity.
    ''' </summary>
    Private Sub btnBackup_Click(sender As Object, e As EventArgs) Handles btnBackup.Click
        Dim sfd As New SaveFileDialog()
        sfd.Filter = "SQL Database Backup|*.sql"
        ' The suggested name follows the pattern Backup_yyyy-MM-dd_HH-mm.sql, taken from the
        ' current time, so two backups in the same minute suggest the same name.
        sfd.FileName = "Backup_" & Now.ToString("yyyy-MM-dd_HH-mm") & ".sql"
        sfd.Title = "Save Backup To..."

        If sfd.ShowDialog() = DialogResult.OK Then
            Cursor = Cursors.WaitCursor
            Dim result As String = modDatabase.PerformBackup(sfd.FileName)
            Cursor = Cursors.Default

            If result = "Success" Then
                MsgBox("Backup Created Successfully!" & vbCrLf & "Saved to: " & sfd.FileName, vbInformation)
                modDatabase.LogActivity("BACKUP", "Manual Backup created to: " & sfd.FileName)
            Else
                MsgBox("Backup Failed." & vbCrLf & result, vbCritical)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closing discards unsaved edits. The only exception is the SMTP values the test-email button
    ''' has already copied into the globals.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Re-centres the card with the same 10-pixel minimum margin used in SetupLayout. The Nothing
    ''' check covers Resize events raised before SetupLayout has created the card.
    ''' </summary>
    Private Sub frmSettings_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If pnlCard IsNot Nothing Then
            Dim margin = 10
            Dim newX = Math.Max(margin, (Me.ClientSize.Width - pnlCard.Width) \ 2)
            Dim newY = Math.Max(margin, (Me.ClientSize.Height - pnlCard.Height) \ 2)
            pnlCard.Location = New Point(newX, newY)
        End If
    End Sub

    ' --- TEST EMAIL HANDLER ---
    Private Sub btnTestEmail_Click(sender As Object, e As EventArgs)
        ' Host, user and recipients must all be non-empty. Port, password and SSL are not checked,
        ' because they always have usable values.
        If txtSmtpHost.Text = "" Or txtSmtpUser.Text = "" Or txtOwnerEmails.Text = "" Then
            MsgBox("Please fill in SMTP Host, User and Owner Emails first.", vbExclamation)
            Return
        End If

        Try
            Cursor = Cursors.WaitCursor
            ' The SMTP globals are overwritten before sending, so SendEmail uses the values on
            ' screen. They stay in memory afterwards, even if the settings are never saved.
            SmtpHost = txtSmtpHost.Text
            SmtpPort = If(IsNumeric(txtSmtpPort.Text), CInt(txtSmtpPort.Text), 587)
            SmtpUser = txtSmtpUser.Text
            SmtpPass = txtSmtpPass.Text
            SmtpSSL = chkSmtpSSL.Checked

            ' The recipients are passed as the raw text from the box. The result is either
            ' "Success" or the text shown in the failure message.
            Dim result = modEmail.SendEmail("Test Email from Maple Corner Market", "This is a test email from your POS system. Email configuration is successful!", txtOwnerEmails.Text)
            Cursor = Cursors.Default

            If result = "Success" Then
                MsgBox("Test email sent successfully!", vbInformation)
            Else
                MsgBox("Failed to send: " & result, vbCritical)
            End If
        Catch ex As Exception
            ' Restores the cursor on an exception, because the normal reset after SendEmail is
            ' skipped when it throws.
            Cursor = Cursors.Default
            MsgBox("Error: " & ex.Message, vbCritical)
        End Try
    End Sub


    ''' <summary>
    ''' Fills the Arabic name automatically only when the English name has text and the Arabic box
    ''' is empty, so an entered or loaded Arabic name is never overwritten.
    ''' </summary>
    Private Sub txtCompanyName_Leave(sender As Object, e As EventArgs) Handles txtCompanyName.Leave
        If txtCompanyName.Text.Trim <> "" AndAlso txtCompanyNameArabic.Text.Trim = "" Then
            txtCompanyNameArabic.Text = "Translating..."
            ' DoEvents repaints the "Translating..." text before the blocking web request starts.
            ' If no translation comes back, the box is cleared, not left with that text.
            Application.DoEvents()

            Dim arabicText = TranslateToArabic(txtCompanyName.Text.Trim)
            If arabicText <> "" Then
                txtCompanyNameArabic.Text = arabicText
            Else
                txtCompanyNameArabic.Clear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the text to a public translation endpoint, from English (en) to Arabic (ar), and
    ''' returns the first quoted string in the reply. Any failure, network or parsing, returns an
    ''' empty string.
    ''' </summary>
    Private Function TranslateToArabic(text As String) As String
        Try
            ' EscapeDataString keeps the query intact for spaces and symbols, for example "A & B"
            ' becomes "A%20%26%20B".
            Dim url = $"https://translate.googleapis.com/translate_a/single?client=gtx&sl=en&tl=ar&dt=t&q={Uri.EscapeDataString(text)}"
            Using client As New WebClient()
                client.Encoding = Encoding.UTF8
                Dim result = client.DownloadString(url)
                ' Takes the text between the first two double quotes. For a reply starting
                ' [[["X","Y", that gives X. With no quote at all, IndexOf returns -1, so startIdx
                ' is 0 and the check below rejects it.
                Dim startIdx = result.IndexOf("""") + 1
                Dim endIdx = result.IndexOf("""", startIdx)
                If startIdx > 0 AndAlso endIdx > startIdx Then Return result.Substring(startIdx, endIdx - startIdx)
            End Using
        Catch ex As Exception
        End Try
        ' Reached on an exception or an unparsable reply. The caller treats the empty string as
        ' "no translation".
        Return ""
    End Function

End Class
