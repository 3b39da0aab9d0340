Public Class frmUnitSelection
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Results the caller reads after the dialog closes; they are set only when a row is picked, so
    ''' closing with the close button or Escape leaves these defaults (empty name, zero price,
    ''' multiplier 1).
    ''' </summary>
    Public SelectedUnit As String = ""
    Public SelectedPrice As Decimal = 0
    Public SelectedMultiplier As Decimal = 1
    Private ProductID As Integer
    Private gridUnits As DataGridView
    
    Public Sub New(ByVal pid As Integer)
        InitializeComponent()
        ' Kept for the Load handler, which queries the units only after the form is shown, not in
        ' this constructor.
        ProductID = pid
    End Sub
    
    Private Sub frmUnitSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' These settings replace the size, position and border style set in InitializeComponent,
        ' so the dialog shows with no system title bar.
        Me.Size = New Size(400, 350)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.BackColor = Color.FromArgb(40, 44, 52)
        
        ' Top Bar
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        Me.Controls.Add(pnlTop)
        modTheme.MakeDraggable(pnlTop)
        
        Dim lblTitle As New Label With {.Text = "Select Unit", .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlTop.Controls.Add(lblTitle)
        modTheme.MakeDraggable(lblTitle)
        
        Dim btnClose As New Button With {
            .Text = ChrW(10006),
            .Dock = DockStyle.Right,
            .Width = 60,
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        ' Closes without setting DialogResult, so a modal caller gets Cancel and the default
        ' selection values.
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlTop.Controls.Add(btnClose)
        
        gridUnits = New DataGridView
        gridUnits.Dock = DockStyle.Fill
        gridUnits.AllowUserToAddRows = False
        gridUnits.ReadOnly = True
        gridUnits.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridUnits.RowHeadersVisible = False
        gridUnits.BackgroundColor = Color.White
        gridUnits.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        
        ' The double-click reads the currently selected row, not the clicked cell, so it also
        ' picks that row when the double-click lands outside it.
        AddHandler gridUnits.DoubleClick, AddressOf SelectItem
        AddHandler gridUnits.KeyDown, AddressOf gridUnits_KeyDown
        
        Me.Controls.Add(gridUnits)
        gridUnits.BringToFront()
        
        LoadUnits()
    End Sub
    
    Private Sub LoadUnits()
        Try
            ' When ConnectDB returns False the grid stays empty and no message is shown; the
            ' Finally block still calls DisconnectDB.
            If ConnectDB() Then
                ' Union of the base unit and the packages
                Dim query As String = "SELECT (SELECT unit_name FROM units WHERE unit_id = p.unit_id) AS unit_name, p.sale_price, 1 AS multiplier FROM products p WHERE p.prod_id = @pid UNION SELECT pack_name AS unit_name, pack_price AS sale_price, qty_multiplier AS multiplier FROM product_packaging WHERE prod_id = @pid"
                ' The first SELECT gives the base unit at the product's sale price with multiplier
                ' 1, and the second adds one row per package; for example "Piece" 10.00 ×1 plus
                ' "Box" 110.00 ×12 gives two rows. UNION drops rows identical in all three
                ' columns.
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(query, dbConn)
                ' One parameter serves both @pid occurrences in the query.
                cmd.Parameters.AddWithValue("@pid", ProductID)
                
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                
                ' Filter out empty unit names if any
                Dim dv As New DataView(dt)
                ' Drops the base row when the product's unit_id matches no unit (the subquery
                ' yields NULL), and packages with blank names.
                dv.RowFilter = "unit_name IS NOT NULL AND unit_name <> ''"
                
                gridUnits.DataSource = dv
                
                ' Format
                If gridUnits.Columns.Count > 0 Then
                    gridUnits.Columns("unit_name").HeaderText = "Available Units"
                    gridUnits.Columns("sale_price").HeaderText = "Price"
                    gridUnits.Columns("sale_price").DefaultCellStyle.Format = "N2"
                    ' The column is only hidden, so its cells stay readable by SelectItem.
                    gridUnits.Columns("multiplier").Visible = False
                End If
            End If
        Catch ex As Exception
            MsgBox("Error loading units: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub
    
    Private Sub SelectItem(sender As Object, e As EventArgs)
        ' With no selected row, for example on an empty grid, nothing happens and the dialog stays
        ' open.
        If gridUnits.SelectedRows.Count > 0 Then
            SelectedUnit = gridUnits.SelectedRows(0).Cells("unit_name").Value.ToString()
            SelectedPrice = Convert.ToDecimal(gridUnits.SelectedRows(0).Cells("sale_price").Value)
            SelectedMultiplier = Convert.ToDecimal(gridUnits.SelectedRows(0).Cells("multiplier").Value)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub
    
    Private Sub gridUnits_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Enter takes the same path as a double-click; the sender and event arguments are not
            ' used by SelectItem.
            SelectItem(Nothing, Nothing)
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub
End Class
