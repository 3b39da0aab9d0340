Partial Public Class frmSuccessModal
    Inherits System.Windows.Forms.Form

    Private lblMsg As Label
    Private btnOk As Button
    Private pbIcon As PictureBox

    Private Sub InitializeComponent()
        Me.Size = New Size(500, 300)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.BackColor = Color.White
        Me.TopMost = True

        ' Panel border
        Dim pnlMain As New Panel With {
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Me.Controls.Add(pnlMain)

        ' Top Bar (Green for Success)
        Dim pnlTop As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 60,
            .BackColor = Color.SeaGreen
        }
        pnlMain.Controls.Add(pnlTop)

        Dim lblTitle As New Label With {
            .Text = "✓ SUCCESS",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        pnlTop.Controls.Add(lblTitle)

        ' Message Label
        lblMsg = New Label With {
            .Text = SuccessMessage,
            .Font = New Font("Segoe UI", 14, FontStyle.Regular),
            .ForeColor = Color.FromArgb(64, 64, 64),
            .TextAlign = ContentAlignment.TopCenter,
            .Location = New Point(20, 80),
            .Size = New Size(460, 100)
        }
        pnlMain.Controls.Add(lblMsg)

        ' OK Button
        btnOk = New Button With {
            .Text = "READY FOR NEXT (ENTER)",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Location = New Point(100, 200),
            .Size = New Size(300, 70)
        }
        btnOk.FlatAppearance.BorderSize = 0
        AddHandler btnOk.Click, Sub()
                                    Me.DialogResult = DialogResult.OK
                                    Me.Close()
                                End Sub
        pnlMain.Controls.Add(btnOk)

        ' Allow closing with ESC or Enter
        Me.KeyPreview = True
        AddHandler Me.KeyDown, Sub(s, e)
                                   If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Escape Or e.KeyCode = Keys.Space Then
                                       btnOk.PerformClick()
                                   End If
                               End Sub
    End Sub

End Class
