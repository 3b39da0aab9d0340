' BelbeTor's licence screen, after TortaLix's frmActivation: the machine ID, a key box, and the way
' to the database settings before the program is activated. No key is made here.
Partial Public Class frmActivation
    Private pnlCard As Panel
    Private txtMachineID, txtLicenseKey As TextBox

    Private Sub frmActivation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Controls.Clear()
        Me.Text = "Software Activation"
        Me.Size = New Size(600, 450)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.FromArgb(230, 230, 230)
        Me.KeyPreview = True

        pnlCard = New Panel With {.Size = New Size(500, 350), .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.White}
        pnlCard.Location = New Point(CInt((Me.Width - 500) / 2), CInt((Me.Height - 350) / 2))
        Me.Controls.Add(pnlCard)

        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(45, 45, 48)}
        pnlHeader.Controls.Add(New Label With {.Text = "🔒 LICENSE ACTIVATION", .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .AutoSize = True, .Location = New Point(130, 15)})
        pnlCard.Controls.Add(pnlHeader)

        pnlCard.Controls.Add(New Label With {.Text = "This computer is not authorized to run this software." & vbCrLf & "Please send the Machine ID below to your administrator.",
                             .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 10), .ForeColor = Color.DimGray, .Size = New Size(400, 50), .Location = New Point(50, 70)})
        pnlCard.Controls.Add(New Label With {.Text = "Your Machine ID:", .Location = New Point(50, 130), .Font = New Font("Segoe UI", 9, FontStyle.Bold), .AutoSize = True})
        txtMachineID = New TextBox With {.Location = New Point(50, 150), .Width = 400, .Font = New Font("Consolas", 12, FontStyle.Bold), .ReadOnly = True, .TextAlign = HorizontalAlignment.Center, .BackColor = Color.WhiteSmoke}
        txtMachineID.Text = modLicense.GetMachineID()
        pnlCard.Controls.Add(txtMachineID)
        pnlCard.Controls.Add(New Label With {.Text = "Enter Activation Key:", .Location = New Point(50, 190), .Font = New Font("Segoe UI", 9, FontStyle.Bold), .AutoSize = True})
        txtLicenseKey = New TextBox With {.Location = New Point(50, 210), .Width = 400, .Font = New Font("Segoe UI", 12), .TextAlign = HorizontalAlignment.Center}
        pnlCard.Controls.Add(txtLicenseKey)

        AddCardButton("ACTIVATE NOW", New Rectangle(50, 255, 250, 40), Color.FromArgb(0, 120, 215), AddressOf btnActivate_Click)
        AddCardButton("CLOSE", New Rectangle(310, 305, 90, 35), Color.Gray, Sub() Me.Close())
        AddCardButton("EXIT", New Rectangle(410, 305, 80, 35), Color.IndianRed, Sub() Application.Exit())

        AddTopButton("⚙️ DB Setup", New Rectangle(10, 10, 100, 30), Color.DarkGray, AddressOf OpenServerConfig)
        AddTopButton("🛠️ Query Editor", New Rectangle(115, 10, 130, 30), Color.FromArgb(0, 120, 215), Sub() Call New frmQueryEditor().ShowDialog())
    End Sub

    Private Sub AddCardButton(text As String, bounds As Rectangle, backColor As Color, onClick As EventHandler)
        Dim btn As New Button With {.Text = text, .Bounds = bounds, .BackColor = backColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        AddHandler btn.Click, onClick
        pnlCard.Controls.Add(btn)
    End Sub

    Private Sub AddTopButton(text As String, bounds As Rectangle, backColor As Color, onClick As EventHandler)
        Dim btn As New Button With {.Text = text, .Bounds = bounds, .BackColor = backColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btn.Click, onClick
        Me.Controls.Add(btn)
        btn.BringToFront()
    End Sub

    Private Sub btnActivate_Click(sender As Object, e As EventArgs)
        Dim key As String = txtLicenseKey.Text.Trim()
        If key = "" Then
            MsgBox("Please enter the License Key.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim mId As String = modLicense.GetMachineID()
        If Not modLicense.ValidateKey(mId, key) Then
            MsgBox("❌ Invalid or Expired Activation Key." & vbCrLf & "Please check with your administrator.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        Try
            Dim srv As String = If(My.Settings.db_server = "", "localhost", My.Settings.db_server)
            Dim dbN As String = If(My.Settings.db_name = "", "inventory_db", My.Settings.db_name)
            Dim usr As String = If(My.Settings.db_user = "", "root", My.Settings.db_user)
            Dim prt As String = If(My.Settings.db_port = "", "3309", My.Settings.db_port)
            modDatabaseBuilder.CreateTables($"Server={srv};Port={prt};Database={dbN};Uid={usr};Pwd={My.Settings.db_pass};Charset=utf8;")
            modLicense.ActivateApp(key, mId)
            MsgBox("✅ Activation Successful!" & vbCrLf & "The application will now restart.", MsgBoxStyle.Information)
            Application.Restart()
        Catch ex As Exception
            MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub OpenServerConfig(sender As Object, e As EventArgs)
        Using f As New frmServerConfig()
            f.ShowDialog()
        End Using
    End Sub

    Private Sub frmActivation_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.D Then
            e.Handled = True
            e.SuppressKeyPress = True
            OpenServerConfig(Me, EventArgs.Empty)
        End If
    End Sub

End Class
