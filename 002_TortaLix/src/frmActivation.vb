' Shows a borderless activation card with this computer's machine ID and a key field. On a valid
' key it builds the database tables from saved connection settings, records the activation and
' restarts the application. The Load handler clears the form, builds the card in SetupLayout,
' applies the theme and then recolors the controls SetupLayout created, so that order must hold.
' When the app is already activated, the key fields start hidden behind an upgrade button that
' reveals them. Extra buttons and a Ctrl+Shift+D shortcut open database settings, a query editor
' and a server dialog, and mouse handlers let the user drag the window without a title bar.
Partial Public Class frmActivation
    ''' <summary>
    ''' isDragging is True only between a MouseDown and MouseUp on the form's own surface;
    ''' startPoint keeps where the cursor was inside the form at the press.
    ''' </summary>
    Private isDragging As Boolean = False
    Private startPoint As System.Drawing.Point

    Private Sub frmActivation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any existing controls are dropped, so only the controls built below are on the form when
        ' Load finishes.
        Me.Controls.Clear()

        ' 1. Window Setup
        Me.Text = "Software Activation"
        ' The size must be set before SetupLayout, because the card's position is computed from
        ' Me.Width and Me.Height.
        Me.Size = New Size(600, 450)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.FromArgb(230, 230, 230) ' Light Gray background

        ' 2. Build the UI
        SetupLayout()

        ' 3. Apply Theme
        modTheme.ApplyTheme(Me)

        ' 4. Events
        Me.KeyPreview = True
        ' These colors come after ApplyTheme so they override whatever the theme assigned, and
        ' after SetupLayout because these fields stay Nothing until it creates them.
        pnlCard.BackColor = Color.White
        btnActivate.BackColor = BlueColor
        btnExit.BackColor = Color.IndianRed
        txtMachineID.BackColor = Color.WhiteSmoke
        btnClose.BackColor = Color.Gray
        ' btnUpgradeMiddle exists only when SetupLayout found the app already activated, so it may
        ' still be Nothing here.
        If btnUpgradeMiddle IsNot Nothing Then
            btnUpgradeMiddle.BackColor = Color.Orange
            btnUpgradeMiddle.ForeColor = Color.White
        End If

        ' 5. Generate Machine ID
        Dim machineId As String = modLicense.GetMachineID()
        ' The box is read-only, so the ID can be selected and copied but not edited.
        txtMachineID.Text = machineId

        ' 6. DB Setup Button
        Dim btnDbSetup As New Button
        btnDbSetup.Text = "⚙️ DB Setup"
        btnDbSetup.Size = New Size(100, 30)
        btnDbSetup.Location = New Point(10, 10)
        btnDbSetup.BackColor = Color.DarkGray
        btnDbSetup.ForeColor = Color.White
        btnDbSetup.FlatStyle = FlatStyle.Flat
        AddHandler btnDbSetup.Click, AddressOf ConfigureDatabase_Click
        ' This button goes on the form itself at its top-left corner, outside the card, and
        ' BringToFront keeps it above the card panel added earlier.
        Me.Controls.Add(btnDbSetup)
        btnDbSetup.BringToFront()

        ' --- Query Editor Button ---
        Dim btnQuery As New Button
        btnQuery.Text = "🛠️ Query Editor"
        btnQuery.Size = New Size(130, 30)
        
        ' Place it right next to Setup (x=115)
        btnQuery.Location = New Point(115, 10)
        
        ' At x=115 it sits 5 pixels to the right of the 100-wide setup button placed at x=10.
        btnQuery.BackColor = Color.FromArgb(0, 120, 215) ' Blue
        btnQuery.ForeColor = Color.White
        btnQuery.FlatStyle = FlatStyle.Flat
        AddHandler btnQuery.Click, AddressOf btnQuery_Click
        Me.Controls.Add(btnQuery)
        btnQuery.BringToFront()
        
    End Sub

    Private Sub SetupLayout()
        ' --- Card ---
        pnlCard = New Panel()
        pnlCard.Size = New Size(500, 350)
        ' With the 600x450 form set in Load this gives (600-500)/2 = 50 and (450-350)/2 = 50, so
        ' the card sits at (50,50).
        pnlCard.Location = New Point(CInt((Me.Width - 500) / 2), CInt((Me.Height - 350) / 2))
        pnlCard.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(pnlCard)

        ' --- Header ---
        Dim pnlHeader As New Panel()
        pnlHeader.Dock = DockStyle.Top
        pnlHeader.Height = 60
        pnlHeader.BackColor = DarkColor
        pnlCard.Controls.Add(pnlHeader)

        ' Title in Header
        Dim lblTitle As New Label()
        lblTitle.Text = "🔒 LICENSE ACTIVATION"
        lblTitle.ForeColor = Color.White
        lblTitle.Font = New Font("Segoe UI", 14, FontStyle.Bold)
        lblTitle.AutoSize = True
        lblTitle.Location = New Point(130, 15)
        pnlHeader.Controls.Add(lblTitle)

        ' --- Main Form Fields ---
        ' This container holds the machine ID, key, and activate button
        pnlActivationControls = New Panel()
        ' This panel starts just below the 60-pixel header, so its controls use coordinates
        ' relative to the area under the title.
        pnlActivationControls.Size = New Size(500, 250)
        pnlActivationControls.Location = New Point(0, 60)
        pnlActivationControls.BackColor = Color.White
        pnlCard.Controls.Add(pnlActivationControls)

        ' Intro Text
        Dim lblInfo As New Label()
        lblInfo.Text = "This computer is not authorized to run this software." & vbCrLf & "Please send the Machine ID below to your administrator."
        lblInfo.TextAlign = ContentAlignment.MiddleCenter
        lblInfo.Font = New Font("Segoe UI", 10)
        lblInfo.ForeColor = Color.DimGray
        lblInfo.AutoSize = False
        lblInfo.Size = New Size(400, 50)
        lblInfo.Location = New Point(50, 10)
        pnlActivationControls.Controls.Add(lblInfo)

        ' Machine ID
        Dim lblMid As New Label() : lblMid.Text = "Your Machine ID:" : lblMid.Location = New Point(50, 70) : lblMid.Font = New Font("Segoe UI", 9, FontStyle.Bold) : lblMid.AutoSize = True
        pnlActivationControls.Controls.Add(lblMid)
        txtMachineID = New TextBox()
        txtMachineID.Location = New Point(50, 90) : txtMachineID.Width = 400 : txtMachineID.Font = New Font("Consolas", 12, FontStyle.Bold) : txtMachineID.ReadOnly = True : txtMachineID.TextAlign = HorizontalAlignment.Center
        pnlActivationControls.Controls.Add(txtMachineID)

        ' License Key
        Dim lblKey As New Label() : lblKey.Text = "Enter Activation Key:" : lblKey.Location = New Point(50, 130) : lblKey.Font = New Font("Segoe UI", 9, FontStyle.Bold) : lblKey.AutoSize = True
        pnlActivationControls.Controls.Add(lblKey)
        txtLicenseKey = New TextBox()
        txtLicenseKey.Location = New Point(50, 150) : txtLicenseKey.Width = 400 : txtLicenseKey.Font = New Font("Segoe UI", 12) : txtLicenseKey.TextAlign = HorizontalAlignment.Center
        pnlActivationControls.Controls.Add(txtLicenseKey)

        ' Activate Button (Centered)
        btnActivate = New Button()
        btnActivate.Text = "ACTIVATE NOW"
        btnActivate.Size = New Size(250, 45)
        ' x=125 centers the button, since (500-250)/2 = 125 within the 500-wide panel.
        btnActivate.Location = New Point(125, 195) ' Centered
        btnActivate.FlatStyle = FlatStyle.Flat
        btnActivate.ForeColor = Color.White
        btnActivate.Cursor = Cursors.Hand
        btnActivate.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        AddHandler btnActivate.Click, AddressOf btnActivate_Click
        pnlActivationControls.Controls.Add(btnActivate)

        ' --- Card Buttons ---

        ' 1. EXIT Button (Bottom Right)
        btnExit = New Button()
        btnExit.Text = "EXIT"
        btnExit.Size = New Size(80, 35)
        btnExit.Location = New Point(410, 305)
        btnExit.FlatStyle = FlatStyle.Flat
        btnExit.ForeColor = Color.White
        btnExit.Cursor = Cursors.Hand
        ' EXIT ends the whole application through btnExit_Click.
        AddHandler btnExit.Click, AddressOf btnExit_Click
        pnlCard.Controls.Add(btnExit)

        ' 2. CLOSE Button (Bottom)
        btnClose = New Button()
        btnClose.Text = "CLOSE"
        btnClose.Size = New Size(90, 35)
        btnClose.Location = New Point(310, 305) ' Left of Exit
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.ForeColor = Color.White
        btnClose.Cursor = Cursors.Hand
        ' CLOSE only closes this form, unlike EXIT.
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlCard.Controls.Add(btnClose)

        ' 3. UPGRADE Button (Middle, Conditional)
        ' Only shown if we are already activated
        If modLicense.IsAppActivated() Then
            ' Hide activation controls
            pnlActivationControls.Visible = False

            ' In the activated case the key panel is hidden and this button stands in its place;
            ' x=100 centers it because (500-300)/2 = 100.
            btnUpgradeMiddle = New Button()
            btnUpgradeMiddle.Text = "⚡ ENTER NEW ACTIVATION KEY"
            btnUpgradeMiddle.Size = New Size(300, 60)

            ' Center it in the card
            btnUpgradeMiddle.Location = New Point(100, 150)

            btnUpgradeMiddle.FlatStyle = FlatStyle.Flat
            btnUpgradeMiddle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
            btnUpgradeMiddle.Cursor = Cursors.Hand
            ' The click hides the button for good and shows the key panel, so the user can enter a
            ' new key; nothing switches back.
            AddHandler btnUpgradeMiddle.Click, Sub()
                                                   btnUpgradeMiddle.Visible = False
                                                   pnlActivationControls.Visible = True
                                               End Sub
            pnlCard.Controls.Add(btnUpgradeMiddle)
        End If
    End Sub

    ' Vars
    Private pnlCard, pnlActivationControls As Panel
    Private btnUpgradeMiddle As Button ' Middle button
    Private txtMachineID, txtLicenseKey As TextBox
    Private btnActivate As Button
    Private btnExit, btnClose As Button
    Private lblStatus As Label


    ''' <summary>
    ''' The key is trimmed and an empty entry is rejected. The machine ID is read again rather than
    ''' taken from the text box, and the key is checked against it. Tables are created before
    ''' ActivateApp, so if the database step throws, the catch shows the error and the activation is
    ''' not recorded.
    ''' </summary>
    Private Sub btnActivate_Click(sender As Object, e As EventArgs)
        Dim key As String = txtLicenseKey.Text.Trim()

        If key = "" Then
            modTheme.MsgBox("Please enter the License Key.", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If

        ' 1. Verify Key
        Dim mId As String = modLicense.GetMachineID()
        Dim isValid As Boolean = modLicense.ValidateKey(mId, key)

        If isValid Then
            ' 2. Success: Save & Restart
            Try
                ' Each empty setting falls back to a default, e.g. an empty db_port yields
                ' Port=3311. The password has no fallback and is used as stored, even if empty.
                Dim srv As String = If(My.Settings.db_server = "", "localhost", My.Settings.db_server)
                Dim dbN As String = If(My.Settings.db_name = "", "TortaLix", My.Settings.db_name)
                Dim usr As String = If(My.Settings.db_user = "", "root", My.Settings.db_user)
                Dim prt As String = If(My.Settings.db_port = "", "3311", My.Settings.db_port)
                Dim pas As String = My.Settings.db_pass

                Dim [cStr] As String = $"Server={srv};Port={prt};Database={dbN};Uid={usr};Pwd={pas};Charset=utf8;"
                ' The tables are built before the key is saved, so activation is only recorded
                ' once the database is reachable with these settings.
                modDatabaseBuilder.CreateTables([cStr])

                modLicense.ActivateApp(key, mId)

                modTheme.MsgBox("✅ Activation Successful!" & vbCrLf & "The application will now restart.", MsgBoxStyle.Information, Nothing)

                ' The restart is reached only after both calls above succeed, and it comes after
                ' the message box has been dismissed.
                Application.Restart()
            Catch ex As Exception
                modTheme.MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical, Nothing)
            End Try

        Else
            ' 3. Fail
            modTheme.MsgBox("❌ Invalid or Expired Activation Key." & vbCrLf & "Please check with your administrator.", MsgBoxStyle.Critical, Nothing)
        End If
    End Sub

    Private Sub btnQuery_Click(sender As Object, e As EventArgs)
        Dim f As New frmQueryEditor()
        ' ShowDialog keeps the editor modal, so the activation form waits until it closes.
        f.ShowDialog()
    End Sub

    Private Sub ConfigureDatabase_Click(sender As Object, e As EventArgs)
        Try
            ' Cancelling or leaving the server empty aborts without saving anything. The later
            ' prompts accept empty answers and save them, and btnActivate_Click then applies its
            ' defaults for user and database name. The port is not asked here and keeps its saved
            ' value.
            Dim srv As String = modTheme.InputBox("Enter MySQL Server IP:", "Database Setup", My.Settings.db_server, -1, -1)
            If srv = "" Then Exit Sub

            Dim usr As String = modTheme.InputBox("Enter MySQL Username:", "Database Setup", My.Settings.db_user, -1, -1)
            Dim pas As String = modTheme.InputBox("Enter MySQL Password:", "Database Setup", My.Settings.db_pass, -1, -1)
            Dim dbName As String = modTheme.InputBox("Enter Database Name:", "Database Setup", My.Settings.db_name, -1, -1)

            My.Settings.db_server = srv
            My.Settings.db_user = usr
            My.Settings.db_pass = pas
            My.Settings.db_name = dbName
            ' Save writes the settings so they are still there after the restart that follows
            ' activation.
            My.Settings.Save()

            modTheme.MsgBox("Server Settings Saved Successfully!" & vbCrLf & "You can now enter your Activation Key.", MsgBoxStyle.Information, Nothing)

        Catch ex As Exception
            modTheme.MsgBox("Error saving settings: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs)
        ' Application.Exit ends the application, not just this form as CLOSE does.
        Application.Exit()
    End Sub

    Private Sub Form_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        isDragging = True
        ' e.Location is relative to the form, so startPoint is the grab offset inside the window.
        startPoint = e.Location
    End Sub

    Private Sub Form_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        If isDragging Then
            ' Example: grabbed at (20,10) inside the form with the cursor now at screen (420,310),
            ' the form moves to (400,300), keeping the grabbed point under the cursor. Presses on
            ' child controls do not raise these form events.
            Dim p As Point = Me.PointToScreen(e.Location)
            Me.Location = New Point(p.X - startPoint.X, p.Y - startPoint.Y)
        End If
    End Sub

    Private Sub Form_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp
        isDragging = False
    End Sub

    Private Sub frmActivation_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' KeyPreview, set in Load, lets the form see this shortcut even while a text box has
        ' focus. SuppressKeyPress keeps the "D" from being typed into that box before the server
        ' dialog opens modally.
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.D Then
            e.Handled = True
            e.SuppressKeyPress = True
            Dim f As New frmServerConfig()
            f.ShowDialog()
        End If
    End Sub

End Class
