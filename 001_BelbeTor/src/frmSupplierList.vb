Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
''' <summary>
''' Holds the pick in SelectedID and SelectedName, which the caller can read after the dialog closes
''' with DialogResult.OK; both stay at 0 and "" if the user closes it any other way.
''' </summary>
Public Class frmSupplierList
    ' Public Results
    Public SelectedID As Integer = 0
    Public SelectedName As String = ""

    ''' <summary>
    ''' Builds every control at run time and assigns the txtSearch, gridData and btnNew fields here,
    ''' so the first LoadData call must come after txtSearch exists because it reads its text.
    ''' </summary>
    Private Sub frmSupplierList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Select Supplier"
        Me.Size = New Size(800, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow 'Pop-up style

        ' 1. Search Panel
        Dim pnl As New Panel() : pnl.Dock = DockStyle.Top : pnl.Height = 60 : pnl.BackColor = Color.White
        Me.Controls.Add(pnl)

        Dim lbl As New Label() : lbl.Text = "Search (Name / Mobile / TRN):" : lbl.Location = New Point(20, 20) : lbl.AutoSize = True : lbl.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        pnl.Controls.Add(lbl)

        txtSearch = New TextBox() : txtSearch.Location = New Point(250, 18) : txtSearch.Width = 350 : txtSearch.Font = New Font("Segoe UI", 11)
        ' Reruns the database query on every keystroke, so the grid follows the typed text.
        AddHandler txtSearch.TextChanged, AddressOf LoadData
        ' The search box shares the grid's key handler, so Enter there picks the highlighted row
        ' and Down moves focus into the grid.
        AddHandler txtSearch.KeyDown, AddressOf Grid_KeyDown
        pnl.Controls.Add(txtSearch)

        ' Add New Button
        btnNew = New Button() : btnNew.Text = "+ NEW" : btnNew.Location = New Point(620, 16) : btnNew.Size = New Size(100, 32)
        btnNew.BackColor = Color.SeaGreen : btnNew.ForeColor = Color.White : btnNew.FlatStyle = FlatStyle.Flat : btnNew.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        AddHandler btnNew.Click, AddressOf CreateNewSupplier
        pnl.Controls.Add(btnNew)

        ' 2. Grid
        gridData = New DataGridView() : gridData.Parent = Me : gridData.Dock = DockStyle.Fill : gridData.BackgroundColor = Color.White : gridData.BorderStyle = BorderStyle.None
        gridData.SelectionMode = DataGridViewSelectionMode.FullRowSelect : gridData.EnableHeadersVisualStyles = False : gridData.ColumnHeadersHeight = 40
        gridData.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(60, 60, 60) : gridData.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridData.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill : gridData.DefaultCellStyle.Font = New Font("Segoe UI", 12) : gridData.RowTemplate.Height = 35
        gridData.AllowUserToAddRows = False

        AddHandler gridData.CellDoubleClick, Sub() SelectItem()
        AddHandler gridData.KeyDown, AddressOf Grid_KeyDown

        ' Putting the Fill-docked grid at the front makes it take only the space left below the
        ' top-docked panel.
        Me.Controls.Add(gridData) : gridData.BringToFront()
        modTheme.ApplyTheme(Me)
        ' With an empty box the pattern becomes "%%", which lists the first 50 suppliers by name.
        LoadData(Nothing, Nothing)
        txtSearch.Focus()
    End Sub

    Sub LoadData(sender As Object, e As EventArgs)
        ' Any failure while connecting or querying is reported to the user, leaving the previous
        ' rows on screen.
        Try
            If ConnectDB() = True Then
                Dim filter = txtSearch.Text.Trim()
                'Query: Get ID, Name, Phone, TRN
                Dim sql As String = "SELECT supp_id, company_name, phone, trn FROM suppliers " &
                                    "WHERE company_name LIKE @k OR phone LIKE @k OR trn LIKE @k " &
                                    "ORDER BY company_name LIMIT 50"

                Dim cmd As New MySqlCommand(sql, dbConn)
                ' One parameter serves all three LIKE tests; typing 050 gives %050%, matching that
                ' text anywhere in name, phone or TRN.
                cmd.Parameters.AddWithValue("@k", "%" & filter & "%")
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                gridData.DataSource = dt

                ' The column setup is applied again after each reload, once the new table has been
                ' bound.
                If gridData.Columns.Count > 0 Then
                    gridData.Columns("supp_id").Visible = False
                    gridData.Columns("company_name").Width = 300
                    gridData.Columns("company_name").HeaderText = "Supplier Name"
                    gridData.Columns("trn").HeaderText = "TRN No"
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Search failed: " & ex.Message, "Select Supplier", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub SelectItem()
        ' With no row selected nothing happens and the dialog stays open.
        If gridData.SelectedRows.Count > 0 Then
            SelectedID = CInt(gridData.SelectedRows(0).Cells("supp_id").Value)
            SelectedName = gridData.SelectedRows(0).Cells("company_name").Value.ToString()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ' --- Create Supplier Button Logic ---
    Private Sub CreateNewSupplier(sender As Object, e As EventArgs)
        ' 1. Open the Supplier Form in "Dialog Mode"
        Dim f As New frmSupplier()
        f.IsDialogMode = True

        ' 2. Wait for the user to Save the new supplier
        If f.ShowDialog() = DialogResult.OK Then

            ' 3. The new supplier is created. Get their ID.
            Me.SelectedID = f.NewlyCreatedID
            Me.SelectedName = f.txtName.Text

            ' 4. Close THIS list immediately with OK result.
            Me.DialogResult = DialogResult.OK
            ' Code after Close still runs, so the reload below happens even when the form is
            ' closing.
            Me.Close()
        End If

        ' 5. Refresh this list.
        LoadData(Nothing, Nothing)
    End Sub

    Private Sub Grid_KeyDown(sender As Object, e As KeyEventArgs)
        ' Marking the key handled stops Enter from also moving the grid to the next row.
        If e.KeyCode = Keys.Enter Then SelectItem() : e.Handled = True
        If e.KeyCode = Keys.Down And gridData.Rows.Count > 0 Then gridData.Focus()
        ' Escape closes without setting OK, so SelectedID keeps its last value.
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub
End Class
