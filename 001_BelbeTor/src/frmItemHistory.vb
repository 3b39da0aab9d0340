Imports MySql.Data.MySqlClient

Partial Public Class frmItemHistory
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The caller sets CustomerID and ProductID before showing the form, because Load runs the
    ''' query with them straight away.
    ''' </summary>
    Public CustomerID As Integer
    Public ProductID As Integer
    ''' <summary>
    ''' Holds the rate of the chosen row. It is 0 unless a row was picked and the dialog returned
    ''' OK.
    ''' </summary>
    Public SelectedPrice As Decimal = 0

    Private Sub frmItemHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Previous Sales History"
        Me.Size = New Size(600, 400)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True

        Dim grid As New DataGridView()
        ' LoadHistory and SelectPrice look the grid up by this name, since no field keeps a
        ' reference to it.
        grid.Name = "gridHistory"
        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        Me.Controls.Add(grid)

        AddHandler grid.CellDoubleClick, AddressOf SelectPrice

        AddHandler grid.KeyDown, AddressOf Grid_KeyDown

        LoadHistory()
    End Sub

    Public Sub LoadHistory()
        Try
            ' Closes the shared connection first, so ConnectDB starts from a closed state whatever
            ' the caller left behind.
            DisconnectDB()
            If ConnectDB() Then
                ' Returns at most the ten most recent lines for this product on this customer's
                ' invoices, newest date first.
                Dim sql As String = "SELECT h.invoice_date, h.invoice_no, d.unit_name, d.qty, d.rate " &
                                    "FROM sales_details d " &
                                    "JOIN sales_header h ON d.invoice_id = h.invoice_id " &
                                    "WHERE h.cust_id = @cid AND d.prod_id = @pid " &
                                    "ORDER BY h.invoice_date DESC LIMIT 10"

                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@cid", CustomerID)
                cmd.Parameters.AddWithValue("@pid", ProductID)

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)

                Dim grid = CType(Me.Controls("gridHistory"), DataGridView)
                grid.DataSource = dt
                grid.Columns("invoice_date").HeaderText = "Date"
                grid.Columns("invoice_no").HeaderText = "Inv #"
                ' unit_name and qty keep their raw column names as headers; only these three are
                ' renamed.
                grid.Columns("rate").HeaderText = "Price"
                grid.Columns("rate").DefaultCellStyle.Format = "N2"
                grid.Columns("rate").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)

            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Takes plain EventArgs so it can handle a double-click and also be called with Nothing from
    ''' the Enter key. With no selected row it does nothing and the form stays open.
    ''' </summary>
    Public Sub SelectPrice(sender As Object, e As EventArgs)
        Dim grid = CType(Me.Controls("gridHistory"), DataGridView)
        If grid.SelectedRows.Count > 0 Then
            SelectedPrice = CDec(grid.SelectedRows(0).Cells("rate").Value)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Grid_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            SelectPrice(Nothing, Nothing)
            ' Marking the key handled stops the grid from acting on Enter itself after the price
            ' has been taken.
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub
End Class
