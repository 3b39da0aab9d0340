Public Class frmDeliveryBoyLookup
    ''' <summary>
    ''' Both keep 0 and "" unless a driver button is clicked, so callers should check for
    ''' DialogResult.OK before reading them.
    ''' </summary>
    Public SelectedID As Integer = 0
    Public SelectedName As String = ""

    Private Sub frmDeliveryBoyLookup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Select Delivery Boy"
        Me.Size = New Size(400, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog

        ' Use a FlowLayoutPanel for nice button stacking
        Dim flPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10)
        }
        Me.Controls.Add(flPanel)

        Try
            If ConnectDB() Then
                ' One button is made per active driver, in whatever order the query returns them,
                ' since it has no ORDER BY.
                Dim dt As DataTable = GetDataTable("SELECT db_id, name FROM delivery_boys WHERE is_active=1")
                For Each r As DataRow In dt.Rows
                    Dim btn As New Button
                    btn.Text = r("name").ToString()
                    btn.Width = 360
                    btn.Height = 60
                    btn.Font = New Font("Segoe UI", 12, FontStyle.Bold)
                    btn.BackColor = Color.FromArgb(60, 64, 67)
                    btn.ForeColor = Color.White
                    btn.FlatStyle = FlatStyle.Flat
                    ' The Tag holds db_id so the shared click handler knows the driver without
                    ' another query.
                    btn.Tag = r("db_id")

                    AddHandler btn.Click, Sub(s, ev)
                                              ' The handler reads the clicked button from sender
                                              ' rather than the loop row, so each button reports
                                              ' its own driver; setting DialogResult to OK and
                                              ' closing ends ShowDialog.
                                              SelectedID = CInt(CType(s, Button).Tag)
                                              SelectedName = CType(s, Button).Text
                                              Me.DialogResult = DialogResult.OK
                                              Me.Close()
                                          End Sub
                    flPanel.Controls.Add(btn)
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Could not load delivery boys: " & ex.Message, "Select Delivery Boy", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs whether or not the connection opened or the query failed.
            DisconnectDB()
        End Try
    End Sub

End Class
