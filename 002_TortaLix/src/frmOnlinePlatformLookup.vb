Public Class frmOnlinePlatformLookup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stays empty unless a listed platform or a non-blank custom name is chosen, so a caller
    ''' should read it only after the dialog returns OK; closing via the close button leaves it
    ''' empty.
    ''' </summary>
    Public SelectedPlatform As String = ""

    ''' <summary>
    ''' The whole dialog is built here at load time rather than in a designer, so every control and
    ''' handler below exists only after the form is shown.
    ''' </summary>
    Private Sub frmOnlinePlatformLookup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Select Online Platform"
        Me.Size = New Size(400, 520)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.FromArgb(30, 33, 40)

        Dim lblTitle As New Label With {
            .Text = "🌐 SELECT ONLINE PLATFORM",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = Color.Orange,
            .Location = New Point(20, 20),
            .Size = New Size(360, 30),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Me.Controls.Add(lblTitle)

        Dim panelPlatforms As New FlowLayoutPanel With {
            .Location = New Point(20, 60),
            .Size = New Size(360, 350),
            .Padding = New Padding(0),
            .FlowDirection = FlowDirection.TopDown
        }
        Me.Controls.Add(panelPlatforms)

        ' Load platforms from DB
        Dim platforms As New List(Of String)
        ' Any exception from connecting or querying is swallowed, and the Finally still runs
        ' DisconnectDB, so a database failure just leaves the list empty.
        Try
            If ConnectDB() Then
                Dim dt = GetDataTable("SELECT platform_name FROM online_platforms ORDER BY platform_name")
                For Each row As DataRow In dt.Rows
                    platforms.Add(row("platform_name").ToString())
                Next
            End If
        Catch ex As Exception
        Finally
            DisconnectDB()
        End Try

        ' Fallback if DB missing or empty
        If platforms.Count = 0 Then
            platforms.AddRange({"Talabat", "Deliveroo", "UberEats", "HungerStation", "Jahez", "Own Website"})
        End If

        ' Scrolling lets a long stored list stay inside the 350-pixel panel instead of running
        ' past the close button.
        panelPlatforms.AutoScroll = True

        For Each platform In platforms
            Dim btn As New Button With {
                .Text = platform.ToUpper(),
                .Width = 330,
                .Height = 48,
                .Font = New Font("Segoe UI", 11, FontStyle.Bold),
                .BackColor = Color.FromArgb(60, 64, 67),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Margin = New Padding(0, 5, 0, 5),
                .Cursor = Cursors.Hand
            }
            btn.FlatAppearance.BorderSize = 0
            ' Each iteration's platform is captured by the lambda, so every button reports its own
            ' name, in its stored casing, not the uppercased caption.
            AddHandler btn.Click, Sub(s, ev)
                                      ' For example, the button captioned UBEREATS stores
                                      ' UberEats.
                                      SelectedPlatform = platform
                                      Me.DialogResult = DialogResult.OK
                                      Me.Close()
                                  End Sub
            panelPlatforms.Controls.Add(btn)
        Next

        ' Other option with custom input
        Dim btnOther As New Button With {
            .Text = "📝 OTHER / CUSTOM",
            .Width = 350,
            .Height = 48,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .BackColor = Color.FromArgb(70, 80, 95),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Margin = New Padding(0, 5, 0, 5),
            .Cursor = Cursors.Hand
        }
        btnOther.FlatAppearance.BorderSize = 0
        ' SelectCustomPlatform takes no parameters; VB's relaxed delegate conversion still lets it
        ' serve as the Click handler.
        AddHandler btnOther.Click, AddressOf SelectCustomPlatform

        panelPlatforms.Controls.Add(btnOther)

        ' Close button
        Dim btnClose As New Button With {
            .Text = "✖ CLOSE",
            .Width = 350,
            .Height = 48,
            .Location = New Point(20, 420),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub() Me.Close()
        ' This button sits on the form at a fixed position just below the panel, which ends at
        ' 410, so it stays visible when the list scrolls.
        Me.Controls.Add(btnClose)

        ' Apply theme
        ApplyTheme(Me)
        ' These two colours are set again after ApplyTheme so they keep these values whatever the
        ' theme assigns.
        lblTitle.ForeColor = Color.Orange
        btnClose.BackColor = Color.IndianRed

    End Sub

    Private Sub SelectCustomPlatform()
        ' InputBox returns an empty string when cancelled, so cancel and blank entry are handled
        ' alike.
        Dim custom As String = InputBox("Enter Custom Online Platform Name:", "Custom Platform", "", -1, -1)
        ' Whitespace-only input is ignored and the dialog stays open; otherwise a value like "
        ' Foo  " is stored as "Foo".
        If custom.Trim <> "" Then
            SelectedPlatform = custom.Trim
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

End Class
