' Shows a full-screen sign-in form, but only after the license check passes; otherwise it hands
' off to the activation dialog and closes. On load it reads the company settings, builds every
' control in code, and starts a background table-creation job against the configured MySQL server.
' Sign-in checks the typed name and password against the users table and copies the role,
' permission flags and printer choices into session variables declared outside this class. It then
' logs the login, cleans up old logs, runs the morning backup, and opens either the POS form or
' the dashboard.
Imports MySql.Data.MySqlClient

Public Class frmLogin

    ' --- UI COMPONENTS ---
    Private pnlLeft, pnlRight, pnlLoginCard As Panel
    ''' <summary>
    ''' These are assigned only in SetupLayout, which unpacks them from the Tag of the panels
    ''' CreateInput returns, so they stay Nothing until layout has run.
    ''' </summary>
    Private txtUser, txtPass As TextBox
    Private btnSignIn, btnClose As Button

    ' --- COLORS ---
    ' Brand Color (Your Windows Blue)
    Private BrandColor As Color = Color.FromArgb(0, 120, 215)
    ' Light Gray for Virtual Lines
    Private GrayColor As Color = Color.FromArgb(224, 224, 224)

    Private Sub frmLogin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Return straight after Close so none of the layout or database setup below runs on a form
        ' that is being closed.
        If Not modLicense.IsAppActivated() Then
            Me.Hide()
            Dim f As New frmActivation()
            f.ShowDialog()
            Me.Close()
            Return
        End If

        ' The window is maximized before SetupLayout so the half-width and centring sums below use
        ' full-screen sizes.
        Me.FormBorderStyle = FormBorderStyle.None
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.White

        ' 1. LOAD SETTINGS
        modSettings.LoadGlobalCompanySettings()

        ' The company settings must be loaded first because SetupLayout reads the global company
        ' name into the top label.
        SetupLayout()
        Me.ActiveControl = txtUser
        ' KeyPreview lets the form's KeyDown see Ctrl+Shift+D even while one of the text boxes has
        ' focus.
        Me.KeyPreview = True

        ' Table creation runs on a worker thread so the form shows at once; nothing here waits for
        ' it, so the user can sign in before it finishes.
        Task.Run(Sub()
                     Try
                         Dim s = My.Settings.db_server
                         Dim d = My.Settings.db_name
                         Dim u = My.Settings.db_user
                         Dim p = My.Settings.db_pass
                         ' Default port if none is configured
                         Dim port = If(String.IsNullOrEmpty(My.Settings.db_port), "3309", My.Settings.db_port)

                         ' The connection string is built only from saved settings, using the port
                         ' from the settings or the default when that setting is empty.
                         modDatabaseBuilder.CreateTables($"Server={s};Port={port};Database={d};Uid={u};Pwd={p};")
                     Catch ex As Exception
                         MsgBox("Database Builder Error: " & ex.Message, MsgBoxStyle.Critical, "Debug Info")
                     End Try
                 End Sub)
    End Sub

    Private Sub frmLogin_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' CTRL + SHIFT + D opens Server Config
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.D Then
            ' Both flags are set so the D keystroke neither reaches the focused text box nor types
            ' a letter.
            e.Handled = True
            e.SuppressKeyPress = True
            Dim f As New frmServerConfig
            f.ShowDialog()
        End If
    End Sub

    Private Sub txtUser_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress stops the Enter key from beeping or reaching the text box, and
            ' focus moves on to the password field.
            e.SuppressKeyPress = True
            txtPass.Focus()
        End If
    End Sub

    Private Sub txtPass_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            ' Enter in the password box runs the same handler as clicking the sign-in button.
            btnSignIn.PerformClick()
        End If
    End Sub

    Private Sub SetupLayout()
        ' Clearing first means every control on the form comes from this method, and the fields
        ' below are replaced on each call.
        Me.Controls.Clear()

        ' ==============================================================
        ' LEFT SIDE (Branding)
        ' ==============================================================
        pnlLeft = New Panel() With {
            .Dock = DockStyle.Left,
            .Width = Me.Width / 2,
            .BackColor = Color.FromArgb(245, 247, 250)
        }
        ' The left half is docked and must be added before the fill panel so the right side takes
        ' only the space left over.
        Me.Controls.Add(pnlLeft)

        ' 1. Company Name (Top - Dynamic from Settings)
        Dim lblCompany As New Label() With {
            .Text = If(String.IsNullOrEmpty(modSettings.GlobalCompanyName), "Your Company Name", modSettings.GlobalCompanyName),
            .Font = New Font("Segoe UI", 26, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 44, 52),
            .TextAlign = ContentAlignment.TopCenter,
            .AutoSize = False
        }
        ' Layout is computed once here from the panel size at this moment; on resize only
        ' pnlLeft's width and the card's location are recomputed, so this label, the logo and the
        ' footer keep their first positions.
        lblCompany.Size = New Size(pnlLeft.Width - 40, 100)
        lblCompany.Location = New Point(20, 80)
        pnlLeft.Controls.Add(lblCompany)

        ' 2. Logo
        Dim logo As New PictureBox() With {
            .Image = My.Resources.BelbeTor5,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Size = New Size(280, 280),
            .Location = New Point((pnlLeft.Width - 280) / 2, (pnlLeft.Height - 280) / 2)
        }
        ' Centring uses `/`, which gives a Double that is rounded when stored: a 683-pixel-wide
        ' panel puts the logo at x = (683 - 280) / 2 = 201.5, which rounds to 202.
        pnlLeft.Controls.Add(logo)

        ' 3. Divider Calculation
        Dim FooterStartY As Integer = pnlLeft.Height - 160
        ' The footer block starts 160 pixels above the panel bottom, and the two labels below sit
        ' 45 and 75 pixels lower than that.
        Dim TitleColor As Color = Color.FromArgb(40, 44, 52)

        ' 4. Software Name (Main Title)
        Dim lblTitle As New Label() With {
            .Text = "GarreNorPOS",
            .Font = New Font("Segoe UI", 22, FontStyle.Bold),
            .ForeColor = TitleColor,
            .AutoSize = True,
            .Location = New Point((pnlLeft.Width - 200) / 2, FooterStartY)
        }
        pnlLeft.Controls.Add(lblTitle)

        ' 5. Company Info (Small Text)
        Dim lblInfo As New Label() With {
            .Text = "Managed by GarreNor Solutions FZE , UAE",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .Location = New Point((pnlLeft.Width - 350) / 2, FooterStartY + 45)
        }
        pnlLeft.Controls.Add(lblInfo)

        ' 6. Website & Phone
        Dim lblContact As New Label() With {
            .Text = "🌐 www.garrenor.example  |  📞 +971500000000",
            .Font = New Font("Segoe UI", 11, FontStyle.Regular),
            .ForeColor = Color.Gray,
            .AutoSize = True,
            .Location = New Point((pnlLeft.Width - 360) / 2, FooterStartY + 75)
        }
        pnlLeft.Controls.Add(lblContact)

        ' ==============================================================
        ' RIGHT SIDE (Login)
        ' ==============================================================
        pnlRight = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        Me.Controls.Add(pnlRight)
        ' Docking is laid out in reverse z-order, so bringing the fill panel to the front makes it
        ' dock last and fill only what pnlLeft leaves.
        pnlRight.BringToFront()

        ' 7. Close Button (Top Right)
        Dim btnClose As New Button() With {
            .Text = "✕",
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Arial", 16, FontStyle.Bold),
            .ForeColor = Color.Gray,
            .Size = New Size(50, 50),
            .Location = New Point(pnlRight.Width - 60, 10),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Cursor = Cursors.Hand
        }
        ' The top-right anchor keeps this button pinned to the right edge when the panel resizes,
        ' although its first position is taken from the width at setup.
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, AddressOf btnClose_Click
        pnlRight.Controls.Add(btnClose)

        ' 8. Login Card
        pnlLoginCard = New Panel() With {
            .Size = New Size(400, 500),
            .BackColor = Color.White,
            .Location = New Point((pnlRight.Width - 400) / 2, (pnlRight.Height - 500) / 2)
        }
        ' The card is a fixed 400 by 500 box centred in the right panel; frmLogin_Resize repeats
        ' this same sum to keep it centred.
        pnlRight.Controls.Add(pnlLoginCard)

        ' --- ADD ELEMENTS TO CARD ---
        ' Header
        Dim lblW As New Label() With {
            .Text = "Welcome Back",
            .Font = New Font("Segoe UI", 26, FontStyle.Bold),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .AutoSize = True,
            .Location = New Point(0, 0)
        }
        pnlLoginCard.Controls.Add(lblW)

        Dim lblSub As New Label() With {
            .Text = "Please sign in to continue",
            .Font = New Font("Segoe UI", 11),
            .ForeColor = Color.Gray,
            .AutoSize = True,
            .Location = New Point(5, 50)
        }
        pnlLoginCard.Controls.Add(lblSub)

        ' Container 1: Username
        Dim ctnUser = CreateInput("Username", "👤", 100)
        ' CreateInput returns the outer panel, and the actual text box travels in its Tag, so the
        ' cast is needed to reach it.
        txtUser = CType(ctnUser.Tag, TextBox)
        AddHandler txtUser.KeyDown, AddressOf txtUser_KeyDown
        pnlLoginCard.Controls.Add(ctnUser)

        ' Container 2: Password
        Dim ctnPass = CreateInput("Password", "🔒", 180, True)
        ' Key handlers are attached here, not in CreateInput, so Enter moves from name to password
        ' and then signs in.
        txtPass = CType(ctnPass.Tag, TextBox)
        AddHandler txtPass.KeyDown, AddressOf txtPass_KeyDown
        pnlLoginCard.Controls.Add(ctnPass)

        ' Login Button
        btnSignIn = New Button() With {
            .Text = "LOGIN",
            .BackColor = BrandColor,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New Size(380, 50),
            .Location = New Point(10, 280),
            .Cursor = Cursors.Hand
        }
        ' With a zero border and flat style, the brand colour is the only visible edge of the
        ' button.
        btnSignIn.FlatAppearance.BorderSize = 0
        AddHandler btnSignIn.Click, AddressOf btnSignIn_Click
        pnlLoginCard.Controls.Add(btnSignIn)

        ' Footer (Version)
        Dim lblBy As New Label() With {
            .Text = "v1.0.0 Licensed to Your Company",
            .Font = New Font("Segoe UI", 8),
            .ForeColor = Color.LightGray,
            .AutoSize = True,
            .Location = New Point(100, 450)
        }
        pnlLoginCard.Controls.Add(lblBy)
    End Sub

    ''' <summary>
    ''' Builds one 380 by 50 input row at the given top: an icon label, a borderless text box and a
    ''' 2-pixel underline, returned as a panel whose Tag holds the text box.
    ''' </summary>
    Public Function CreateInput(placeholder As String, icon As String, topY As Integer, Optional isPass As Boolean = False) As Panel

        Dim ctn As New Panel()
        ctn.Size = New Size(380, 50)
        ctn.Location = New Point(10, topY)
        ctn.BackColor = Color.White

        Dim lblIcon As New Label()
        lblIcon.Text = icon
        lblIcon.Font = New Font("Segoe UI Symbol", 14)
        lblIcon.ForeColor = Color.Gray
        lblIcon.AutoSize = True
        lblIcon.Location = New Point(0, 10)
        ctn.Controls.Add(lblIcon)

        Dim txt As New TextBox()
        txt.BorderStyle = BorderStyle.None
        txt.Font = New Font("Segoe UI", 12)
        txt.ForeColor = Color.Gray
        ' The placeholder is real text, not a cue banner, so any reader of Text sees "Username" or
        ' "Password" until the user types.
        txt.Text = placeholder
        txt.Size = New Size(330, 30)
        txt.Location = New Point(40, 12)

        ' The text box Tag only records which kind of field it is; the mask itself is switched on
        ' in the focus handler.
        If isPass Then
            txt.Tag = "PASS"
        Else
            txt.Tag = "USER"
        End If
        ctn.Controls.Add(txt)

        Dim line As New Panel()
        line.Size = New Size(380, 2)
        line.Location = New Point(0, 45)
        line.BackColor = GrayColor
        ctn.Controls.Add(line)
        ' On focus, placeholder text is cleared and turned black, the password mask is switched on
        ' for password rows, and the underline takes the brand colour.
        AddHandler txt.GotFocus, Sub(s, e)
                                     If txt.Text = placeholder Then
                                         txt.Text = ""
                                         txt.ForeColor = Color.Black
                                         If isPass Then txt.PasswordChar = "*"c
                                     End If
                                     line.BackColor = BrandColor
                                 End Sub

        ' On leaving an empty box, the placeholder comes back in grey and PasswordChar is reset to
        ' Chr(0), which shows the text unmasked again.
        AddHandler txt.LostFocus, Sub(s, e)
                                      If txt.Text = "" Then
                                          txt.Text = placeholder
                                          txt.ForeColor = Color.Gray
                                          txt.PasswordChar = Chr(0)
                                      End If
                                      line.BackColor = GrayColor
                                  End Sub
        ' The text box is handed back through the panel's Tag because the function returns only
        ' the container.
        ctn.Tag = txt
        Return ctn
    End Function

    Private Sub frmLogin_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Resize fires before SetupLayout has run, for example when Load changes the border style
        ' and window state, so the panels may still be Nothing.
        If pnlLeft IsNot Nothing Then
            pnlLeft.Width = Me.Width / 2
        End If
        If pnlLoginCard IsNot Nothing And pnlRight IsNot Nothing Then
            pnlLoginCard.Location = New Point((pnlRight.Width - 400) / 2, (pnlRight.Height - 500) / 2)
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs)
        ' This ends the whole application rather than closing just this form.
        Application.Exit()
    End Sub

    Private Sub btnSignIn_Click(sender As Object, e As EventArgs)
        Dim u As String = txtUser.Text
        Dim p As String = txtPass.Text

        ' Because the placeholder lives in Text, a name equal to "Username" is treated as empty
        ' and a password still showing "Password" counts as not entered.
        If u = "Username" Or u = "" Or p = "Password" Then
            MsgBox("Please enter valid credentials.", MsgBoxStyle.Exclamation)
            Return
        End If

        ' When ConnectDB returns False nothing more happens in this method; the Finally below runs
        ' only for a connection that was opened.
        If ConnectDB() Then
            Try
                ' LOGIN QUERY (Now fetching ALL permissions + Printer info)
                Dim sql As String = "SELECT * FROM users WHERE username=@user AND password_hash=@pass AND is_active=1"

                ' Values go in as parameters, so quotes in the name or password cannot change the
                ' query, which matches active users only.
                dbCmd = New MySqlCommand(sql, dbConn)
                dbCmd.Parameters.AddWithValue("@user", u)
                dbCmd.Parameters.AddWithValue("@pass", p)

                dbReader = dbCmd.ExecuteReader()
                If dbReader.Read() Then

                    ' 1. SET SESSION VARIABLES
                    CurrentUserID = Convert.ToInt32(dbReader("user_id"))
                    CurrentUserName = dbReader("username").ToString()

                    ' A NULL role falls back to "Staff", which then takes the column-by-column
                    ' permission path below.
                    If Not IsDBNull(dbReader("role")) Then
                        CurrentUserRole = dbReader("role").ToString()
                    Else
                        CurrentUserRole = "Staff"
                    End If
                    ' ==============================================================
                    ' 2. SET PERMISSIONS (SUPERUSER ADMIN LOGIC)
                    ' ==============================================================
                    If CurrentUserRole.ToUpper() = "ADMIN" Then
                        ' If user is ADMIN, Automatically Grant ALL Permissions
                        CanViewReports = True
                        ' The admin role test ignores case, so "admin" and "Admin" both get all 14
                        ' flags without reading the permission columns.
                        CanEditItems = True
                        CanDeleteTransactions = True
                        CanAccessSettings = True
                        CanGiveDiscount = True
                        CanOpenSales = True
                        CanOpenPurchases = True
                        CanOpenPayments = True
                        CanOpenInventory = True
                        CanOpenAccounts = True
                        CanOpenVanSale = True
                        CanEditPrice = True
                        CanEditSales = True
                        CanEditPurchases = True
                    Else
                        ' Comprehensive Permission Reading
                        Dim GetPerm = Function(colName As String) As Boolean
                                          Try
                                              ' A flag is True only for a trimmed, lower-cased
                                              ' value of "1", "true" or "-1": " True " gives True,
                                              ' while "0", "yes" or NULL give False; a missing
                                              ' column shows the error box and counts as False.
                                              If IsDBNull(dbReader(colName)) Then Return False
                                              Dim val As String = dbReader(colName).ToString().Trim().ToLower()
                                              Return (val = "1" OrElse val = "true" OrElse val = "-1")
                                          Catch ex As Exception
                                              MsgBox($"CRITICAL ERROR: Could not read column '{colName}'.{vbCrLf}{ex.Message}", MsgBoxStyle.Critical)
                                              Return False
                                          End Try
                                      End Function

                        CanViewReports = GetPerm("can_access_reports")
                        CanEditItems = GetPerm("can_edit_items")
                        CanAccessSettings = GetPerm("can_settings")
                        CanGiveDiscount = GetPerm("can_discount")
                        CanOpenSales = GetPerm("can_open_sales")
                        CanOpenPurchases = GetPerm("can_open_purchases")
                        CanOpenPayments = GetPerm("can_open_payments")
                        CanOpenInventory = GetPerm("can_open_inventory")
                        CanOpenAccounts = GetPerm("can_open_accounts")
                        CanOpenVanSale = GetPerm("can_open_vansale")
                        CanEditPrice = GetPerm("can_edit_price")
                        CanEditSales = GetPerm("can_edit_sales")
                        CanEditPurchases = GetPerm("can_edit_purchases")
                        CanDeleteTransactions = GetPerm("can_delete_transactions")
                    End If
                    ' 3. SET PRINTER SETTINGS
                    If Not IsDBNull(dbReader("assigned_printer")) Then
                        ' These two settings change only when the column is not NULL, so a NULL
                        ' keeps whatever value the session variable already held.
                        UserPrinter = dbReader("assigned_printer").ToString()
                    End If

                    If Not IsDBNull(dbReader("print_template")) Then
                        UserPaperType = dbReader("print_template").ToString()
                    End If

                    If CurrentUserRole.ToUpper() <> "ADMIN" AndAlso Not IsDBNull(dbReader("can_open_vansale")) Then
                        ' This overrides the value GetPerm just read. Convert.ToBoolean treats any
                        ' nonzero number as True, but a string must be "True" or "False",
                        ' otherwise the exception goes to the outer Catch.
                        CanOpenVanSale = Convert.ToBoolean(dbReader("can_open_vansale"))
                    End If
                    dbReader.Close() ' Close reader before running other queries

                    ' Load Company Name (This runs a new query, so reader must be closed)
                    LoadGlobalCompanySettings()

                    ' --- LOG USER LOGIN ---
                    LogActivity("LOGIN", "User " & CurrentUserName & " logged in successfully.")

                    ' --- AUTO CLEANUP OLD LOGS (30 DAYS) ---
                    CleanupOldLogs()

                    ' --- SERVER PC: FIRST SIGN-IN OF THE DAY MAKES THE MORNING BACKUP ---
                    PerformAutoBackup("Morning")

                    ' 4. OPEN POS
                    If My.Settings.CounterMode Then
                        ' The CounterMode setting decides whether the user goes straight to the
                        ' POS screen or to the dashboard.
                        Dim f As New frmPOS
                        f.Show()
                    Else
                        Dim d As New frmMainDashboard()
                        d.Show()
                    End If
                    ' The login form is hidden, not closed, once the next form is showing.
                    Me.Hide()
                Else
                    ' The reader is closed before logging because this same connection is used for
                    ' the failed-login entry.
                    dbReader.Close()

                    ' The failed attempt is logged with the typed username, and the message does
                    ' not say whether the name or the password was wrong.
                    LogActivity("LOGIN_FAIL", "Failed login attempt for username: " & u)

                    MsgBox("Invalid Username or Password", MsgBoxStyle.Critical)
                End If
            Catch ex As Exception
                MsgBox("System Error during Login: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                ' Runs on success, failure and error alike, so the connection opened by ConnectDB
                ' is always released here.
                DisconnectDB()
            End Try
        End If
    End Sub
End Class
