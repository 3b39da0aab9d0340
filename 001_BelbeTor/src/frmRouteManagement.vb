Public Class frmRouteManagement

    ''' <summary>
    ''' Builds the whole screen at load time, because InitializeComponent only sizes and names the
    ''' form; the fields declared in the designer file stay Nothing until this runs, so nothing may
    ''' use them earlier.
    ''' </summary>
    Private Sub frmRouteManagement_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Manage Routes & Territories"
        Me.Size = New Size(500, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.BackColor = Color.WhiteSmoke

        ' 1. TOP PANEL (Add Route)
        pnlTop = New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Me.Controls.Add(pnlTop)

        Dim lblName As New Label With {.Text = "New Route Name:", .Location = New Point(15, 20), .AutoSize = True}
        pnlTop.Controls.Add(lblName)

        txtRouteName = New TextBox With {.Location = New Point(130, 18), .Width = 200, .Font = New Font("Segoe UI", 10)}
        pnlTop.Controls.Add(txtRouteName)

        ' btnSave and btnDelete are WithEvents fields, so assigning the new buttons to them
        ' attaches btnSave_Click and btnDelete_Click through their Handles clauses; buttons held
        ' only in local variables would never reach those handlers.
        btnSave = New Button With {.Text = "➕ ADD ROUTE", .Location = New Point(340, 17), .Size = New Size(120, 30), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        pnlTop.Controls.Add(btnSave)

        btnDelete = New Button With {.Text = "🗑 DELETE", .Location = New Point(340, 50), .Size = New Size(120, 25), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        pnlTop.Controls.Add(btnDelete)

        ' 2. GRID
        gridRoutes = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .BackgroundColor = Color.White}
        Me.Controls.Add(gridRoutes)
        ' Docking lays out controls from the back of the z-order forward, so bringing the Fill
        ' grid to the front makes it dock last and take only the space below the 80-pixel top
        ' panel.
        gridRoutes.BringToFront()

        ' ApplyTheme is called once all controls have been added to Me, so it gets the complete
        ' control tree.
        ApplyTheme(Me)

        LoadRoutes()
    End Sub

    ''' <summary>
    ''' Binds the grid to a fresh DataTable; it runs on load and after each add or delete. If
    ''' ConnectDB returns False or the query throws, the grid keeps its previous rows; a thrown
    ''' error is shown in a message.
    ''' </summary>
    Private Sub LoadRoutes()
        Try
            If ConnectDB() Then
                Dim dt As New DataTable
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter("SELECT route_id, route_name AS 'Route / Territory' FROM routes", dbConn)
                da.Fill(dt)
                gridRoutes.DataSource = dt
                ' Index 0 is route_id because of the SELECT order; it is hidden but must stay
                ' first, since btnDelete_Click reads the id from Cells(0).
                gridRoutes.Columns(0).Visible = False
                gridRoutes.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Empty or whitespace-only names are ignored without a message.
        If txtRouteName.Text.Trim() = "" Then Exit Sub

        Try
            If ConnectDB() Then
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("INSERT INTO routes (route_name) VALUES (@r)", dbConn)
                ' Stores the trimmed, uppercased name, so " north " is saved as "NORTH"; the log
                ' text recomputes the same value, which only works before txtRouteName is cleared.
                cmd.Parameters.AddWithValue("@r", txtRouteName.Text.Trim().ToUpper())
                cmd.ExecuteNonQuery()
                LogActivity("ROUTE_ADD", "Added New Route: " & txtRouteName.Text.Trim().ToUpper())
                ' The textbox is cleared only after both the insert and the log succeed, so on an
                ' error the typed name stays for another try.
                txtRouteName.Clear()
                LoadRoutes()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        If gridRoutes.SelectedRows.Count = 0 Then Exit Sub
        Dim id As Integer = CInt(gridRoutes.SelectedRows(0).Cells(0).Value)
        If MsgBox("Delete this Route?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim deleted As Boolean = False
            Try
                If ConnectDB() Then
                    ' The name is read before the delete because LoadRoutes rebinds the grid
                    ' afterwards and the selected row is gone.
                    Dim rName As String = gridRoutes.SelectedRows(0).Cells(1).Value.ToString()
                    Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("DELETE FROM routes WHERE route_id=@id", dbConn)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                    deleted = True
                    LogActivity("ROUTE_DELETE", "Deleted Route: " & rName & " (ID: " & id & ")")
                    LoadRoutes()
                End If
            Catch ex As Exception
                ' If the delete already ran, the error is shown and the grid is reloaded;
                ' otherwise the error is shown as the reason the route was not deleted.
                If deleted Then
                    MsgBox(ex.Message)
                    LoadRoutes()
                Else
                    MsgBox("Cannot delete. " & ex.Message)
                End If
            End Try
        End If
    End Sub
End Class
