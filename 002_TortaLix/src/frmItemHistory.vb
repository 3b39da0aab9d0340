Imports MySql.Data.MySqlClient
Public Class frmItemHistory

    ''' <summary>
    ''' CustomerID and ProductID must be set before the form is shown, because Load queries with
    ''' them at once. SelectedPrice stays 0 unless a row is picked.
    ''' </summary>
    Public CustomerID As Integer
    Public ProductID As Integer
    Public SelectedPrice As Decimal = 0

    Private Sub frmItemHistory_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = "Previous Sales History"
        Me.Size = New Size(600, 400)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True

        ' The grid is built in code and named gridHistory because LoadHistory and SelectPrice find
        ' it through Me.Controls by that name rather than through a field.
        Dim gridHistory As New DataGridView
        gridHistory.Name = "gridHistory"
        gridHistory.Dock = DockStyle.Fill
        gridHistory.ReadOnly = True
        gridHistory.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridHistory.RowHeadersVisible = False
        gridHistory.AllowUserToAddRows = False
        Me.Controls.Add(gridHistory)

        AddHandler gridHistory.CellDoubleClick, AddressOf SelectPrice
        AddHandler gridHistory.KeyDown, AddressOf Grid_KeyDown

        LoadHistory()
    End Sub

    Public Sub LoadHistory()
        Try
            ' Closes any connection left open before ConnectDB runs; the Finally closes it again
            ' whatever happens.
            DisconnectDB()
            If ConnectDB() Then
                ' Returns at most the 10 most recent invoice lines for this customer and product,
                ' newest invoice date first. With no match, the grid is bound to an empty table.
                Dim q As String = "SELECT h.invoice_date, h.invoice_no, d.unit_name, d.qty, d.rate " &
                                  "FROM sales_details d JOIN sales_header h ON d.invoice_id = h.invoice_id " &
                                  "WHERE h.cust_id = @cid AND d.prod_id = @pid " &
                                  "ORDER BY h.invoice_date DESC LIMIT 10"
                Dim cmd As New MySqlCommand(q, dbConn)
                cmd.Parameters.AddWithValue("@cid", CustomerID)
                cmd.Parameters.AddWithValue("@pid", ProductID)

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                Dim g As DataGridView = Me.Controls("gridHistory")
                g.DataSource = dt

                g.Columns("invoice_date").HeaderText = "Date"
                g.Columns("invoice_no").HeaderText = "Inv #"
                g.Columns("rate").HeaderText = "Price"
                g.Columns("rate").DefaultCellStyle.Format = "N2"
                g.Columns("rate").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Public Sub SelectPrice(sender As Object, e As EventArgs)
        Dim g As DataGridView = Me.Controls("gridHistory")
        If g.SelectedRows.Count > 0 Then
            ' Double-click and the Enter key both end here; the price comes from the rate cell of
            ' the selected row.
            SelectedPrice = CDec(g.SelectedRows(0).Cells("rate").Value)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Grid_KeyDown(sender As Object, e As KeyEventArgs)
        ' Enter takes the selected row's price, and Handled marks the key as consumed. Escape
        ' closes without setting DialogResult, so SelectedPrice stays 0.
        If e.KeyCode = Keys.Enter Then
            SelectPrice(Nothing, Nothing)
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub


End Class
