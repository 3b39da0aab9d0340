Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Builds its whole interface in code when it loads, so the designer's InitializeComponent only
''' supplies dialog defaults, which Load then overrides with a maximized, borderless window.
''' </summary>
Public Class frmServerConfig

    ' Declare Controls Globally
    Dim pnlCard As Panel
    ''' <summary>
    ''' These are set by SetupLayout through the AddField helper and stay Nothing until Load runs,
    ''' so LoadSettings and the click handlers depend on Load having run first.
    ''' </summary>
    Dim txtServer, txtDatabase, txtUser, txtPass As TextBox
    Dim txtPort As TextBox
    Dim chkIsServer As CheckBox
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach automatically when SetupLayout assigns new
    ''' Button instances; the maintenance buttons are locals and use AddHandler instead.
    ''' </summary>
    Private WithEvents btnTest, btnSave, btnCancel As Button
    Dim lblStatus As Label

    ''' <summary>
    ''' The order matters: the controls must exist before ApplyTheme walks them, and the colour
    ''' lines after ApplyTheme overwrite whatever it set, so they must stay after it.
    ''' </summary>
    Private Sub frmServerConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Clear old tool bar/controls from this form
        Me.Controls.Clear()
        Me.Text = "Server Configuration"
        ' Setting Maximized raises Resize before SetupLayout has built the card, which is why the
        ' Resize handler checks pnlCard for Nothing.
        Me.WindowState = FormWindowState.Maximized
        Me.FormBorderStyle = FormBorderStyle.None

        ' 2. Set Clean Background
        Me.BackColor = Color.FromArgb(230, 230, 230)

        ' 3. Build UI
        SetupLayout()

        ' 4. Apply Theme & Load Saved Data
        ApplyTheme(Me)
        ' Mono does not maximise a fixed-border dialog: there it takes the screen's working area.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Me.Bounds = Screen.PrimaryScreen.WorkingArea
        ' Save is coloured here even though it starts disabled; btnTest_Click later switches it
        ' between SeaGreen and Gray.
        btnSave.BackColor = Color.SeaGreen
        btnTest.BackColor = Color.FromArgb(0, 120, 215) ' Blue for Test
        btnCancel.BackColor = Color.Gray
        pnlCard.BackColor = Color.White

        ' Runs last because it writes into the text boxes that SetupLayout created.
        LoadSettings()
    End Sub

    Private Sub SetupLayout()
        ' Main Card
        pnlCard = New Panel()
        pnlCard.Size = New Size(850, 550) ' Slightly taller for "Warning" text
        ' Integer-divided centring: with a 1920-wide form, (1920 - 850) \ 2 = 535. If the form is
        ' narrower or shorter than the card, the result is negative and the card starts past the
        ' left or top edge.
        pnlCard.Location = New Point((Me.Width - pnlCard.Width) \ 2, (Me.Height - pnlCard.Height) \ 2)
        pnlCard.BackColor = Color.White
        ' With Anchor None the card does not stretch or stick to an edge; the Resize handler moves
        ' it instead.
        pnlCard.Anchor = AnchorStyles.None
        Me.Controls.Add(pnlCard)

        ' --- HEADER ---
        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.FromArgb(216, 221, 231)}
        pnlCard.Controls.Add(pnlHeader)

        Dim lblTitle As New Label With {.Text = "Database Connection", .ForeColor = Color.White, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .AutoSize = True, .Location = New Point(25, 15)}
        pnlHeader.Controls.Add(lblTitle)
        Dim lblSubTitle As New Label With {.Text = "Configure your MySQL settings below", .ForeColor = Color.LightGray, .Font = New Font("Segoe UI", 10, FontStyle.Regular), .AutoSize = True, .Location = New Point(25, 45)}
        pnlHeader.Controls.Add(lblSubTitle)

        ' --- FORM AREA ---
        Dim flowForm As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(40, 30, 40, 0),
            .FlowDirection = FlowDirection.TopDown
        }
        pnlCard.Controls.Add(flowForm)
        ' Docking is laid out from the back of the z-order forward, so the Fill panel is brought
        ' to the front to be docked last and take only the space left between the header and the
        ' footer added later.
        flowForm.BringToFront()

        ' Helper function to add fields nicely
        Dim AddField = Sub(label As String, ByRef box As TextBox, isPass As Boolean)
                           Dim lbl As New Label With {.Text = label, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .AutoSize = True, .Margin = New Padding(0, 15, 0, 5)}
                           ' Because the parameter is ByRef, the new TextBox is stored straight
                           ' into the class field passed in, which is how txtServer and the others
                           ' get set.
                           box = New TextBox With {.Width = 350, .Font = New Font("Segoe UI", 11), .BorderStyle = BorderStyle.FixedSingle}
                           If isPass Then box.PasswordChar = "●"c
                           flowForm.Controls.Add(lbl)
                           flowForm.Controls.Add(box)
                       End Sub

        ' The call order sets the top-down order of the label and box pairs in the flow panel; the
        ' checkbox, status label and maintenance group follow them.
        AddField("Server IP (e.g. localhost):", txtServer, False)
        AddField("MySQL Port (e.g. 3306 or 3309):", txtPort, False)
        AddField("Database Name:", txtDatabase, False)
        AddField("Username (e.g. root):", txtUser, False)
        AddField("Password:", txtPass, True)

        ' Checkbox
        chkIsServer = New CheckBox With {.Text = "This is the Server PC (Enables All Backup Features)", .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 215), .AutoSize = True, .Margin = New Padding(0, 20, 0, 10), .Cursor = Cursors.Hand}
        flowForm.Controls.Add(chkIsServer)

        ' Status Label
        lblStatus = New Label With {.Text = "Ready", .ForeColor = Color.Gray, .AutoSize = True, .Margin = New Padding(0, 10, 0, 0)}
        flowForm.Controls.Add(lblStatus)

        ' --- FOOTER BUTTONS ---
        Dim pnlFooter As New Panel With {.Dock = DockStyle.Bottom, .Height = 80, .BackColor = Color.WhiteSmoke}
        pnlCard.Controls.Add(pnlFooter)

        ' 1. Test Button
        btnTest = New Button With {.Text = "Test Connection", .Size = New Size(130, 40), .Location = New Point(20, 20), .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .Cursor = Cursors.Hand}
        ' 2. Save Button (Disabled until test passes)
        btnSave = New Button With {.Text = "Save && Connect", .Size = New Size(150, 40), .Location = New Point(160, 20), .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .Cursor = Cursors.Hand, .Enabled = False}
        ' 3. Cancel
        btnCancel = New Button With {.Text = "Exit", .Size = New Size(80, 40), .Location = New Point(340, 20), .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .Cursor = Cursors.Hand}

        ' The footer buttons use fixed positions rather than a flow layout: Test at x 20, Save at
        ' x 160 and Exit at x 340.
        pnlFooter.Controls.AddRange({btnTest, btnSave, btnCancel})

        ' NEW: Maintenance / Developer Tools
        Dim grpDev As New GroupBox With {.Text = "Maintenance Tools", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .Height = 80, .Width = 350}
        ' Added to the flow panel after the status label, so the group sits below it.
        flowForm.Controls.Add(grpDev)

        Dim btnReset As New Button With {
            .Text = "⚠ Factory Reset",
            .Size = New Size(140, 40),
            .Location = New Point(20, 25),
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        grpDev.Controls.Add(btnReset)
        ' btnReset is a local variable, so its handler is attached here rather than with Handles.
        AddHandler btnReset.Click, AddressOf btnReset_Click

        ' NEW: Restore Button
        Dim btnRestore As New Button With {.Text = "♻ Restore Backup", .Size = New Size(140, 40), .Location = New Point(180, 25),
            .BackColor = Color.Orange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        grpDev.Controls.Add(btnRestore)
        AddHandler btnRestore.Click, AddressOf btnRestore_Click

        ' Add Repair Button
        Dim btnRepair As New Button With {
            .Text = "🔧 Auto-Repair Service",
            .Size = New Size(300, 40),
            .Location = New Point(20, 75),
            .BackColor = Color.FromArgb(0, 120, 215),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        ' Raised from 80 so the repair button, at y 75 with height 40 and a bottom edge at 115,
        ' fits inside the group.
        grpDev.Height = 130
        grpDev.Controls.Add(btnRepair)
        AddHandler btnRepair.Click, AddressOf btnRepair_Click

    End Sub

    Private Sub frmServerConfig_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Resize can fire before SetupLayout has created the card, as it does when Load sets the
        ' window to Maximized.
        If pnlCard IsNot Nothing Then
            pnlCard.Location = New Point((Me.Width - pnlCard.Width) \ 2, (Me.Height - pnlCard.Height) \ 2)
        End If
    End Sub

    ' Load data from the saved settings
    Public Sub LoadSettings()
        ' Any exception is swallowed and leaves the remaining boxes as they were, so a bad setting
        ' never stops the form from opening.
        Try
            txtServer.Text = My.Settings.db_server
            txtPort.Text = My.Settings.db_port
            txtDatabase.Text = My.Settings.db_name
            txtUser.Text = My.Settings.db_user
            txtPass.Text = My.Settings.db_pass
            chkIsServer.Checked = My.Settings.IsServer


            ' Fallbacks if empty
            If txtServer.Text = "" Then txtServer.Text = "localhost"
            ' Empty values fall back to defaults, so a blank saved port shows 3309. The password
            ' has no fallback, so an empty password is kept.
            If txtPort.Text = "" Then txtPort.Text = "3309"
            If txtDatabase.Text = "" Then txtDatabase.Text = "inventory_db"
            If txtUser.Text = "" Then txtUser.Text = "root"
        Catch
            ' Ignore
        End Try
    End Sub

    ' TEST BUTTON LOGIC
    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        lblStatus.Text = "Testing connection..."
        lblStatus.ForeColor = Color.Blue
        ' DoEvents repaints the status label before Open blocks the UI thread while it waits for
        ' the server.
        Application.DoEvents()

        ' Built from the boxes as they are now, so the test checks unsaved input. The database is
        ' left out: on a new server it does not exist yet and Save offers to create it.
        Dim tConn As String = $"Server={txtServer.Text};Port={txtPort.Text};Uid={txtUser.Text};Pwd={txtPass.Text};"

        Try
            ' Opening the connection is the whole test; Using closes and disposes it afterwards.
            Using c As New MySql.Data.MySqlClient.MySqlConnection(tConn)
                c.Open()

                ' SUCCESS
                lblStatus.Text = "✔ Connection Successful!"
                lblStatus.ForeColor = Color.Green
                ' Save starts disabled, so a passing test is the only way it gets enabled.
                btnSave.Enabled = True
                btnSave.BackColor = Color.SeaGreen
                MsgBox("Connection Successful! You can now Save.", MsgBoxStyle.Information)
            End Using
        Catch ex As Exception
            ' FAIL
            lblStatus.Text = "❌ Connection Failed."
            lblStatus.ForeColor = Color.Red
            ' Any failure, such as a wrong port, database name or password, disables Save again.
            btnSave.Enabled = False
            btnSave.BackColor = Color.Gray

            Dim msg = "Error: " & ex.Message & vbCrLf & vbCrLf &
                  "Possible Causes:" & vbCrLf &
                  "1. MySQL Service is not running." & vbCrLf &
                  "2. Port " & txtPort.Text & " is blocked by Firewall." & vbCrLf & vbCrLf &
                  "Would you like to try Auto-Repair Service now?"

            ' Answering Yes runs the same repair as the maintenance button, with the port typed in
            ' the box and the fixed service name.
            If MsgBox(msg, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Connection Failed") = MsgBoxResult.Yes Then
                ' Run the repair logic immediately
                ' Pass current Port and the standard Service Name
                RepairMySQLService(txtPort.Text, "GarreNorDB")
            End If
        End Try
    End Sub

    ' SAVE BUTTON LOGIC
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Settings are written and saved before the table prompt, so they persist even if
        ' CreateTables throws; in that case the Catch shows the error and no restart happens.
        Try
            ' 1. Save to Config Permanently
            My.Settings.db_server = txtServer.Text
            ' The port is stored as the typed text, with no numeric check.
            My.Settings.db_port = txtPort.Text
            My.Settings.db_name = txtDatabase.Text
            My.Settings.db_user = txtUser.Text
            My.Settings.db_pass = txtPass.Text
            My.Settings.IsServer = chkIsServer.Checked
            My.Settings.Save()

            ' 2. Build the new connection string
            Dim newConn = $"Server={txtServer.Text};Port={txtPort.Text};Database={txtDatabase.Text};Uid={txtUser.Text};Pwd={txtPass.Text};"

            ' 3. OFFER TO CREATE TABLES
            If MsgBox("Configuration Saved." & vbCrLf & vbCrLf &
                   "Is this a NEW installation? Do you want to auto-create the tables now?",
                  MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                ' Uses the freshly built string rather than reading the settings back, so it
                ' targets exactly what was just entered.
                CreateTables(newConn)
            End If

            MsgBox("Setup Complete! The application will now restart.", MsgBoxStyle.Information)
            ' Restart relaunches the application, so startup runs again with the newly saved
            ' settings.
            Application.Restart()

        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    ' Reset data (transactions only or full wipe)
    Private Sub btnReset_Click(sender As Object, e As EventArgs)
        ' 1. Ask for Mode
        Dim choice = MessageBox.Show(
        "Which Reset Mode do you want?" & vbCrLf & vbCrLf &
        "[YES] = Reset Transactions ONLY (Keeps Products, Customers & Current Stock)" & vbCrLf &
        "[NO] = FULL WIPE (Deletes Everything - Keeps only Admin & Walking Customer)" & vbCrLf &
        "[CANCEL] = Do Nothing",
        "Select Reset Mode", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

        ' With a YesNoCancel box, closing the dialog with the window's close button also returns
        ' Cancel.
        If choice = DialogResult.Cancel Then Return

        ' Yes means transactions only and No means a full wipe; this flag is passed straight to
        ' FactoryResetData.
        Dim isTransOnly As Boolean = (choice = DialogResult.Yes)
        Dim actionName As String = If(isTransOnly, "TRANSACTIONS ONLY", "FULL FACTORY RESET")

        ' 2. Final Security Check
        If MsgBox("⚠ WARNING: You are about to perform a " & actionName & "." & vbCrLf &
               "This cannot be undone." & vbCrLf & vbCrLf &
               "Are you sure?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical) = MsgBoxResult.Yes Then

            ' 3. Confirmation Check
            Dim pass = InputBox("Type 'DELETE' to confirm:", "Security Check")
            ' Three steps must all pass: the mode choice, the Yes/No warning, then this exact
            ' text. Cancelling the InputBox returns an empty string, which falls to the Else
            ' branch.
            If pass = "DELETE" Then
                Me.Cursor = Cursors.WaitCursor
                FactoryResetData(isTransOnly) ' Call modDatabase with the flag
                Me.Cursor = Cursors.Default
            Else
                MsgBox("Incorrect confirmation. Cancelled.")
            End If
        End If
    End Sub

    ' New Restore Logic
    Private Sub btnRestore_Click(sender As Object, e As EventArgs)
        Dim ofd As New OpenFileDialog()
        ' Only .sql files are offered in the dialog.
        ofd.Filter = "SQL Backup Files (*.sql)|*.sql"
        ofd.Title = "Select Backup File to Restore"

        If ofd.ShowDialog() = DialogResult.OK Then
            If MsgBox("Restoring will OVERWRITE current data with the backup." & vbCrLf &
                   "Continue?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                Me.Cursor = Cursors.WaitCursor
                ' Passes the current box values, not the saved settings, so unsaved edits decide
                ' which server and database are overwritten.
                RestoreDatabase(ofd.FileName, txtServer.Text, txtDatabase.Text, txtUser.Text, txtPass.Text)
                Me.Cursor = Cursors.Default
            End If
        End If
    End Sub

    ' Local Repair Logic
    Private Sub btnRepair_Click(sender As Object, e As EventArgs)
        ' Shows the port from the box, so the user sees which firewall port the repair will use.
        If MsgBox("This tool will set MySQL to start Automatically and open the Firewall Port " & txtPort.Text & "." & vbCrLf &
                  "Proceed?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Me.Cursor = Cursors.WaitCursor
            ' We attempt to repair, assuming the standard service name
            RepairMySQLService(txtPort.Text, "GarreNorDB")
            Me.Cursor = Cursors.Default
            ' Shown whenever the call returns, since no result from RepairMySQLService is checked.
            MsgBox("Repair Attempt Complete! Please try 'Test Connection' again.", MsgBoxStyle.Information)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If MsgBox("Exit application?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' Ends the whole application, not just this form.
            Application.Exit()
        End If
    End Sub

End Class
