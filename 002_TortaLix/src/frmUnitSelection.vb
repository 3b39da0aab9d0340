Imports System.Drawing
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

Public Class frmUnitSelection
    ''' <summary>
    ''' Until a row is chosen these defaults hold, so a cancelled dialog yields an empty unit, price
    ''' 0 and multiplier 1.
    ''' </summary>
    Public SelectedUnit As String = ""
    Public SelectedPrice As Decimal = 0
    Public SelectedMultiplier As Decimal = 1
    Private ProductID As Integer
    Private gridUnits As DataGridView

    ''' <summary>
    ''' Only stores the product ID; the grid is built and filled later, in the Load handler.
    ''' </summary>
    Public Sub New(pid As Integer)
        InitializeComponent()
        ProductID = pid
    End Sub

    Private Sub frmUnitSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = New Size(400, 350)
        Me.StartPosition = FormStartPosition.CenterParent
        ' With no border the form has no system title bar, so the header panel and its label are
        ' passed to MakeDraggable.
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.FromArgb(40, 44, 52)

        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        Me.Controls.Add(pnlHeader)
        MakeDraggable(pnlHeader)

        Dim lblTitle As New Label With {.Text = "Select Unit", .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlHeader.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        With btnClose
            .FlatAppearance.BorderSize = 0
            ' Closes without setting DialogResult, so ShowDialog reports Cancel and the Selected
            ' fields keep their defaults.
            AddHandler .Click, Sub() Me.Close()
        End With
        pnlHeader.Controls.Add(btnClose)

        gridUnits = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .BackgroundColor = Color.White, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        AddHandler gridUnits.DoubleClick, AddressOf SelectItem
        AddHandler gridUnits.KeyDown, AddressOf gridUnits_KeyDown
        Me.Controls.Add(gridUnits)
        gridUnits.BringToFront()

        LoadUnits()
    End Sub

    Private Sub LoadUnits()
        Try
            If ConnectDB() Then
                ' base unit and packaging from 'products' and 'product_packaging'
                Dim query As String = "SELECT (SELECT unit_name FROM units WHERE unit_id = p.unit_id) AS unit_name, p.sale_price, 1 AS multiplier FROM products p WHERE p.prod_id = @pid " &
                                      "UNION " &
                                      "SELECT pack_name AS unit_name, pack_price AS sale_price, qty_multiplier AS multiplier FROM product_packaging WHERE prod_id = @pid"
                ' The first SELECT gives the base unit at multiplier 1 and the second gives each
                ' packaging row. For example, base "Piece" at 10.00 and pack "Box" at 110.00 ×12
                ' give two rows, and choosing Box returns multiplier 12. UNION removes rows that
                ' are identical in all three columns.
                Dim cmd As New MySqlCommand(query, dbConn)
                cmd.Parameters.AddWithValue("@pid", ProductID)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)

                ' Hide null unit names from display (e.g. empty pack rows)
                Dim dv As New DataView(dt)
                ' Also hides the base row when its unit_id matches no units row, because the
                ' subquery then yields NULL.
                dv.RowFilter = "unit_name IS NOT NULL AND unit_name <> ''"
                gridUnits.DataSource = dv
                ' Columns only exist once the DataView is bound, so the headings are set after the
                ' DataSource assignment.
                If gridUnits.Columns.Count > 0 Then
                    gridUnits.Columns("unit_name").HeaderText = "Available Units"
                    gridUnits.Columns("sale_price").HeaderText = "Price"
                    gridUnits.Columns("sale_price").DefaultCellStyle.Format = "N2"
                    ' Hidden columns keep their values, so SelectItem can still read the
                    ' multiplier.
                    gridUnits.Columns("multiplier").Visible = False
                End If
            End If
        Catch ex As Exception
            MsgBox("Error loading units: " & ex.Message, MsgBoxStyle.OkOnly, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub SelectItem(sender As Object, e As EventArgs)
        ' With no row selected, a double-click or Enter does nothing and the dialog stays open.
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
            ' SelectItem ignores its arguments, so Nothing is passed for both.
            SelectItem(Nothing, Nothing)
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            ' Escape closes the dialog as a cancel, the same way the close button does.
            Me.Close()
        End If
    End Sub
End Class
