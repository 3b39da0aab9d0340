Imports MySql.Data.MySqlClient

Public Class frmCustomerLookup
    ''' <summary>
    ''' Holds the chosen customer's number for the caller; it stays 0 unless SelectItem runs while a
    ''' grid row is selected, so callers should read it only after the form returns DialogResult.OK.
    ''' </summary>
    Public SelectedCustID As Integer = 0

    Private txtSearch As TextBox
    Private gridData As DataGridView
    Private btnAddNew As Button

    Private Sub frmCustomerLookup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' These settings replace the designer's size and fixed border; with no border the window
        ' has no system title bar, so the header panel built below supplies dragging and closing.
        Me.Size = New Size(950, 650)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.None
        Me.KeyPreview = True
        Dim pnlTop As New Panel With {
        .Dock = DockStyle.Top, .Height = 120
    }
        Me.Controls.Add(pnlTop)

        ' 1. ACTION BAR (Select / Edit / New)
        Dim pnlAction As New FlowLayoutPanel With {
        .Dock = DockStyle.Top, .Height = 60, .Padding = New Padding(5)
    }
        pnlTop.Controls.Add(pnlAction)

        ' SELECT BUTTON (Green)
        Dim btnSelect As New Button With {
        .Text = "✔ SELECT (Enter)", .Width = 300, .Height = 50, .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold)
    }
        AddHandler btnSelect.Click, Sub(s, ev)
                                        SelectItem()
                                    End Sub
        pnlAction.Controls.Add(btnSelect)

        ' EDIT BUTTON (Orange)
        Dim btnEdit As New Button With {
        .Text = "✎ EDIT SELECTED", .Width = 300, .Height = 50, .BackColor = Color.Orange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold)
    }
        AddHandler btnEdit.Click, AddressOf btnEdit_Click
        pnlAction.Controls.Add(btnEdit)

        ' NEW BUTTON (Blue)
        Dim btnNew As New Button With {
        .Text = "+ NEW CUSTOMER", .Width = 300, .Height = 50, .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold)
    }
        AddHandler btnNew.Click, AddressOf btnAddNew_Click
        pnlAction.Controls.Add(btnNew)

        ' 2. SEARCH BOX
        Dim lblSearch As New Label With {.Text = "Search Name, Phone or ID:", .Dock = DockStyle.Top, .Padding = New Padding(5)}
        pnlTop.Controls.Add(lblSearch)

        txtSearch = New TextBox With {
        .Dock = DockStyle.Top, .Font = New Font("Segoe UI", 12)
    }
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        AddHandler txtSearch.KeyDown, AddressOf txtSearch_KeyDown
        pnlTop.Controls.Add(txtSearch)
        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        Me.Controls.Add(pnlHead)
        modTheme.MakeDraggable(pnlHead)
        Dim lblTitle As New Label With {.Text = "Find Customer", .ForeColor = Color.White, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlHead.Controls.Add(lblTitle)
        modTheme.MakeDraggable(lblTitle)
        Dim btnClose As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnClose.FlatAppearance.BorderSize = 0
        ' Close takes no arguments, but Visual Basic's relaxed delegates let it serve as a Click
        ' handler directly.
        AddHandler btnClose.Click, AddressOf Me.Close
        pnlHead.Controls.Add(btnClose)

        gridData = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AllowUserToAddRows = False}
        gridData.RowTemplate.Height = 40
        gridData.DefaultCellStyle.Font = New Font("Segoe UI", 11)
        gridData.AlternatingRowsDefaultCellStyle.BackColor = Color.WhiteSmoke
        ' SelectItem uses the grid's current selection, not the row index of the clicked cell.
        AddHandler gridData.CellDoubleClick, Sub(s, ev) SelectItem()
        AddHandler gridData.KeyDown, AddressOf gridData_KeyDown
        Me.Controls.Add(gridData)
        ' A Fill-docked control must sit in front of the Top-docked panels in z-order so that it
        ' takes only the space they leave.
        gridData.BringToFront()

        ' An empty keyword becomes the pattern "%%", which matches every non-null value, so the
        ' form opens with up to 50 active customers.
        LoadData("")
        txtSearch.Focus()
    End Sub

    ' --- NAVIGATION LOGIC ---

    Private Sub btnAddNew_Click(sender As Object, e As EventArgs)
        ' Opens the Customer Form
        Dim f As New frmCustomer() With {.IsDialogMode = True}
        ' Reloading with the current search text keeps the user's filter, so a newly added
        ' customer appears only if it matches that filter.
        If f.ShowDialog() = DialogResult.OK Then
            LoadData(txtSearch.Text)
        End If
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs)
        Try
            If gridData.SelectedRows.Count > 0 Then
                ' The "cust_id" column exists only because LoadData's SELECT names it; the Object
                ' value converts implicitly to Integer.
                Dim id As Integer = gridData.SelectedRows(0).Cells("cust_id").Value
                Dim f As New frmCustomer() With {
                .IsDialogMode = True,
                .PreloadedCustID = id
            }
                If f.ShowDialog() = DialogResult.OK Then
                    LoadData(txtSearch.Text)
                End If
            Else
                MsgBox("Please select a customer to edit.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            MsgBox("Error opening edit form: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' --- DATA LOADING ---
    Public Sub LoadData(keyword As String)
        Try
            ' Disconnecting first and again in Finally means each load starts and ends with the
            ' shared dbConn released, whether the query succeeds or throws.
            DisconnectDB()
            If ConnectDB() Then
                ' The single @k pattern is tested against all three columns, and cust_id is
                ' compared as text: typing "12" matches customers 12, 112 and 120. Without ORDER
                ' BY, which 50 rows come back is left to the server.
                Dim sql = "SELECT cust_id, name, phone, current_balance FROM customers WHERE is_active = 1 AND (name LIKE @k OR phone LIKE @k OR cust_id LIKE @k) LIMIT 50"
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@k", "%" & keyword & "%")

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                ' The column widths and formats are reapplied after every bind, so they hold after
                ' each new search.
                gridData.DataSource = dt
                gridData.Columns("cust_id").Width = 80
                gridData.Columns("name").Width = 460
                gridData.Columns("name").FillWeight = 200
                gridData.Columns("phone").Width = 250
                ' N2 shows two decimals with group separators; under an English culture, 1234.5 is
                ' shown as 1,234.50.
                gridData.Columns("current_balance").DefaultCellStyle.Format = "N2"
            End If
        Catch ex As Exception
            gridData.DataSource = Nothing
            MsgBox("Error loading customers: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            ' A failed query empties the grid and shows a message, so no rows from an earlier
            ' search remain to be picked.
            DisconnectDB()
        End Try
    End Sub

    ' --- SEARCH & KEYBOARD HANDLERS ---
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs)
        ' Every keystroke runs a fresh query with the whole box text.
        LoadData(txtSearch.Text)
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        ' Focus moves only when there are rows, so the Down arrow does nothing on an empty result.
        If e.KeyCode = Keys.Down And gridData.Rows.Count > 0 Then gridData.Focus()
        ' Enter picks whichever grid row is currently selected, so the user can accept a match
        ' without leaving the search box.
        If e.KeyCode = Keys.Enter Then SelectItem()
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub gridData_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            SelectItem()
            ' Marking the key handled stops the grid's own Enter behaviour of moving the selection
            ' down a row.
            e.Handled = True
        End If
    End Sub

    Public Sub SelectItem()
        If gridData.SelectedRows.Count > 0 Then
            ' The ID is stored before DialogResult is set, so it is already in place when
            ' ShowDialog returns to the caller.
            SelectedCustID = CInt(gridData.SelectedRows(0).Cells("cust_id").Value)
            ' On a modal form, setting DialogResult closes it; the explicit Close also ends the
            ' form when it is shown without ShowDialog.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub
End Class
