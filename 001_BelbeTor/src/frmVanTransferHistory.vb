Imports MySql.Data.MySqlClient

''' <summary>
''' Builds its whole interface in code at load time. The two grids are read-only views filled from
''' van_transfers and van_transfer_items. The only path that writes to the database is
''' btnVoid_Click, which reverses a transfer's item quantities inside one database transaction.
''' </summary>
Public Class frmVanTransferHistory

    Private Sub frmVanTransferHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Clearing first removes anything InitializeComponent added, so SetupLayout is the only
        ' source of controls; the size and title below replace the Designer's values.
        Me.Controls.Clear()
        Me.Text = "Van Stock Transfer History"
        Me.Size = New Size(1000, 700)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.WhiteSmoke

        ' Controls must exist before the theme is applied to them, and the combo and date pickers
        ' must exist before LoadTransfers reads them.
        SetupLayout()

        modTheme.ApplyTheme(Me)

        ' Vans are loaded before the first LoadTransfers, so that query already sees the "All
        ' Vans" row with value 0.
        LoadVanDropdown()
        LoadTransfers()
    End Sub

    Private Sub SetupLayout()
        ' --- 1. HEADER ---
        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 150, .BackColor = Color.FromArgb(0, 120, 215)}
        Me.Controls.Add(pnlHeader)

        Dim lblTitle As New Label With {
            .Text = "VAN TRANSFER HISTORY",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .Location = New Point(20, 20),
            .AutoSize = True
        }
        pnlHeader.Controls.Add(lblTitle)

        ' Buttons
        btnRefresh = New Button With {.Text = "↻ REFRESH", .BackColor = Color.White, .ForeColor = Color.FromArgb(0, 120, 215), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Size = New Size(100, 35), .Location = New Point(280, 18)}
        pnlHeader.Controls.Add(btnRefresh)

        ' Filters
        Dim lblFilter As New Label With {.Text = "Filter by Van:", .ForeColor = Color.White, .Location = New Point(400, 26), .AutoSize = True}
        pnlHeader.Controls.Add(lblFilter)

        Dim lblFrom As New Label With {.Text = "From:", .ForeColor = Color.White, .Location = New Point(20, 70), .AutoSize = True}
        pnlHeader.Controls.Add(lblFrom)

        ' Both pickers start at today, so the first listing covers only transfers dated today.
        dtpFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(70, 68), .Width = 130, .Value = Now.Date}
        pnlHeader.Controls.Add(dtpFrom)

        Dim lblTo As New Label With {.Text = "To:", .ForeColor = Color.White, .Location = New Point(220, 70), .AutoSize = True}
        pnlHeader.Controls.Add(lblTo)

        dtpTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(255, 68), .Width = 130, .Value = Now.Date}
        pnlHeader.Controls.Add(dtpTo)

        cmbVanFilter = New ComboBox With {.Location = New Point(500, 24), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' LoadTransfers takes optional sender and e parameters, so it can serve as this event
        ' handler and also be called directly.
        AddHandler cmbVanFilter.SelectedIndexChanged, AddressOf LoadTransfers
        pnlHeader.Controls.Add(cmbVanFilter)

        btnVoid = New Button With {.Text = "⚠ VOID TRANSFER", .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Size = New Size(140, 35), .Location = New Point(720, 18)}
        pnlHeader.Controls.Add(btnVoid)

        ' --- 2. CONTENT ---
        splitContainer = New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal, .SplitterDistance = 350}
        Me.Controls.Add(splitContainer)
        splitContainer.BringToFront()

        gridTransfers = CreateGrid()
        splitContainer.Panel1.Controls.Add(gridTransfers)

        gridItems = CreateGrid()
        splitContainer.Panel2.Controls.Add(gridItems)

        ' Each selection change in the transfer grid re-queries the items for the first selected
        ' row.
        AddHandler gridTransfers.SelectionChanged, Sub() LoadTransferItems()
    End Sub

    ''' <summary>
    ''' Both grids share this styling. They are read-only, select whole rows and show no new-row
    ''' placeholder, so SelectedRows(0) is always a data row.
    ''' </summary>
    Private Function CreateGrid() As DataGridView
        Dim grid As New DataGridView With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AllowUserToAddRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 40
        }
        grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grid.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 245, 250)
        Return grid
    End Function

    Private Sub LoadVanDropdown()
        Try
            If ConnectDB() Then
                Dim da As New MySqlDataAdapter("SELECT van_id, van_name FROM vans", dbConn)
                Dim dt As New DataTable
                da.Fill(dt)
                ' A synthetic first row with van_id 0 stands for all vans; LoadTransfers applies
                ' no van filter for any id not above 0.
                Dim allRow As DataRow = dt.NewRow
                allRow(0) = 0
                allRow(1) = "All Vans"
                dt.Rows.InsertAt(allRow, 0)

                ' The handler is detached while binding because assigning DataSource,
                ' DisplayMember and ValueMember can raise SelectedIndexChanged, and each raise
                ' would run a full query.
                RemoveHandler cmbVanFilter.SelectedIndexChanged, AddressOf LoadTransfers
                cmbVanFilter.DataSource = dt
                cmbVanFilter.DisplayMember = "van_name"
                cmbVanFilter.ValueMember = "van_id"
                AddHandler cmbVanFilter.SelectedIndexChanged, AddressOf LoadTransfers
            End If
        Catch ex As Exception
            MsgBox("Failed to load vans: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadTransfers(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                Dim vanID As Integer = 0
                ' With no selection, or a value that does not parse as an integer, vanID stays 0
                ' and every van is listed.
                If cmbVanFilter.SelectedValue IsNot Nothing Then Integer.TryParse(cmbVanFilter.SelectedValue.ToString, vanID)

                ' FORMAT DATES FOR STRICT MYSQL BETWEEN QUERY
                Dim fromStr As String = dtpFrom.Value.ToString("yyyy-MM-dd 00:00:00")
                Dim toStr As String = dtpTo.Value.ToString("yyyy-MM-dd 23:59:59")
                Dim query As String = "SELECT t.transfer_id as 'ID', t.transfer_date as 'Date & Time', " &
                                      "v.van_name as 'Van Name', t.direction as 'Type', " &
                                      "t.total_qty as 'Total Items', t.status as 'Status' " &
                                      "FROM van_transfers t " &
                                      "LEFT JOIN vans v ON t.van_id = v.van_id " &
                                      "WHERE t.transfer_date BETWEEN '" & fromStr & "' AND '" & toStr & "' "

                ' The van condition is added only for a real van id. Descending transfer_id puts
                ' the newest transfers first.
                If vanID > 0 Then query &= " AND t.van_id = " & vanID
                query &= " ORDER BY t.transfer_id DESC"

                Dim da As New MySqlDataAdapter(query, dbConn)
                Dim dt As New DataTable
                da.Fill(dt)
                gridTransfers.DataSource = dt

                ' Voided rows turn grey with strikeout, whatever their direction. Otherwise RETURN
                ' rows are red and every other type, such as LOAD, is green. The Status and Type
                ' names are the column aliases from the query.
                For Each row As DataGridViewRow In gridTransfers.Rows
                    If row.Cells("Status").Value.ToString = "Voided" Then
                        row.DefaultCellStyle.ForeColor = Color.Gray
                        row.DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Strikeout)
                    ElseIf row.Cells("Type").Value.ToString = "RETURN" Then
                        row.DefaultCellStyle.ForeColor = Color.IndianRed
                    Else
                        row.DefaultCellStyle.ForeColor = Color.SeaGreen
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox("Failed to load transfers: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadTransferItems()
        ' Nothing is selected when the grid is empty, so there is no transfer to look up.
        If gridTransfers.SelectedRows.Count = 0 Then Exit Sub

        ' The ID column alias from LoadTransfers is the key for fetching the items.
        Dim transID As Integer = Convert.ToInt32(gridTransfers.SelectedRows(0).Cells("ID").Value)
        Try
            If ConnectDB() Then
                ' The LEFT JOIN keeps item rows that have no matching product, showing them with
                ' an empty description and barcode.
                Dim query As String = "SELECT p.item_name as 'Product Description', p.barcode as 'Barcode', " &
                                      "i.qty as 'Actual Pcs Moved' " &
                                      "FROM van_transfer_items i " &
                                      "LEFT JOIN products p ON i.prod_id = p.prod_id " &
                                      "WHERE i.transfer_id = " & transID

                Dim da As New MySqlDataAdapter(query, dbConn)
                Dim dt As New DataTable
                da.Fill(dt)
                gridItems.DataSource = dt
            End If
        Catch ex As Exception
            gridItems.DataSource = Nothing
            MsgBox("Failed to load transfer items: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' =========================================================
    ' THE VOID LOGIC ENGINE
    ' =========================================================
    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        LoadTransfers()
    End Sub

    Private Sub btnVoid_Click(sender As Object, e As EventArgs) Handles btnVoid.Click
        If gridTransfers.SelectedRows.Count = 0 Then Exit Sub

        ' These values come from the grid row as LoadTransfers last loaded it, not from a fresh
        ' read.
        Dim transID As Integer = Convert.ToInt32(gridTransfers.SelectedRows(0).Cells("ID").Value)
        Dim status As String = gridTransfers.SelectedRows(0).Cells("Status").Value.ToString
        Dim direction As String = gridTransfers.SelectedRows(0).Cells("Type").Value.ToString
        Dim vanName As String = gridTransfers.SelectedRows(0).Cells("Van Name").Value.ToString

        ' A transfer that shows as voided is refused here, so this screen does not reverse its
        ' stock a second time.
        If status = "Voided" Then
            MsgBox("This transfer is already voided!", MsgBoxStyle.Exclamation) : Exit Sub
        End If

        If MsgBox("Are you sure you want to VOID Transfer #" & transID & "?" & vbNewLine & vbNewLine &
                  "This will automatically reverse the stock movements between the main warehouse and " & vanName & ".",
                  MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Confirm Void") = MsgBoxResult.No Then
            Exit Sub
        End If

        Try
            If ConnectDB() Then
                ' Every read and update below uses this one transaction, so the item reversals and
                ' the status change commit together or are all rolled back.
                Dim tran As MySqlTransaction = dbConn.BeginTransaction()
                Try
                    ' The items are buffered and the reader is closed before any UPDATE runs,
                    ' because the connection cannot run other commands while a data reader is open
                    ' on it.
                    Dim items As New List(Of KeyValuePair(Of Integer, Decimal))
                    Dim cmdItems As New MySqlCommand("SELECT prod_id, qty FROM van_transfer_items WHERE transfer_id=" & transID, dbConn, tran)
                    Dim rItems As MySqlDataReader = cmdItems.ExecuteReader
                    Do While rItems.Read
                        items.Add(New KeyValuePair(Of Integer, Decimal)(CInt(rItems("prod_id")), CDec(rItems("qty"))))
                    Loop
                    rItems.Close()

                    Dim vanID As Integer = 0
                    ' The van id is read from van_transfers because the grid shows only the van
                    ' name.
                    vanID = Convert.ToInt32(New MySqlCommand("SELECT van_id FROM van_transfers WHERE transfer_id=" & transID, dbConn, tran).ExecuteScalar)

                    For Each itm As KeyValuePair(Of Integer, Decimal) In items
                        Dim pID As Integer = itm.Key
                        Dim qty As Decimal = itm.Value

                        ' Voiding a LOAD moves stock back to the warehouse. For a LOAD of 12 pcs,
                        ' products.stock_qty rises by 12 and the van's van_inventory qty falls by
                        ' 12.
                        If direction = "LOAD" Then
                            Dim c1 As New MySqlCommand("UPDATE products SET stock_qty = stock_qty + @q WHERE prod_id=@p", dbConn, tran)
                            c1.Parameters.AddWithValue("@q", qty) : c1.Parameters.AddWithValue("@p", pID) : c1.ExecuteNonQuery()

                            Dim c2 As New MySqlCommand("UPDATE van_inventory SET qty = qty - @q WHERE van_id=@v AND prod_id=@p", dbConn, tran)
                            c2.Parameters.AddWithValue("@v", vanID) : c2.Parameters.AddWithValue("@p", pID) : c2.Parameters.AddWithValue("@q", qty) : c2.ExecuteNonQuery()
                        Else
                            ' Any other direction, such as RETURN, is reversed the other way:
                            ' warehouse stock drops and the van gets the quantity back.
                            Dim c1 As New MySqlCommand("UPDATE products SET stock_qty = stock_qty - @q WHERE prod_id=@p", dbConn, tran)
                            c1.Parameters.AddWithValue("@q", qty) : c1.Parameters.AddWithValue("@p", pID) : c1.ExecuteNonQuery()

                            ' When the insert collides with an existing unique key, qty is added
                            ' to that row; otherwise a new van_inventory row starts at qty.
                            Dim c2 As New MySqlCommand("INSERT INTO van_inventory (van_id, prod_id, qty) VALUES (@v, @p, @q) ON DUPLICATE KEY UPDATE qty = qty + @q", dbConn, tran)
                            c2.Parameters.AddWithValue("@v", vanID) : c2.Parameters.AddWithValue("@p", pID) : c2.Parameters.AddWithValue("@q", qty) : c2.ExecuteNonQuery()
                        End If
                    Next

                    ' The status change belongs to the same transaction, so a transfer is marked
                    ' Voided only if all its stock reversals succeed.
                    Dim cmdVoid As New MySqlCommand("UPDATE van_transfers SET status='Voided' WHERE transfer_id=" & transID & " AND COALESCE(status,'') <> 'Voided'", dbConn, tran)
                    If cmdVoid.ExecuteNonQuery() = 0 Then Throw New Exception("This transfer is already voided!")

                    tran.Commit()
                    ' LogActivity runs only after the commit, so it records only completed voids
                    ' and runs outside the transaction.
                    LogActivity("VAN_TRANSFER_VOID", "Voided Transfer #" & transID & " for " & vanName & ". Stock reversed.")

                    MsgBox("Transfer Voided Successfully! Stock has been reverted.", MsgBoxStyle.Information)
                    ' Reloading shows the row with the grey strikeout style of a voided transfer.
                    LoadTransfers()

                Catch ex As Exception
                    ' Rollback discards every stock change made in this attempt before the error
                    ' message is shown.
                    tran.Rollback()
                    MsgBox("Failed to void transfer: " & ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
        Catch ex As Exception
            ' This handler catches exceptions from ConnectDB or BeginTransaction, which occur
            ' before any change is made.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.ApplicationModal)
        End Try
    End Sub
End Class
