Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Full-screen board that shows every row of restaurant_kot_master as a clickable card. It redraws
''' from the database whenever the filter changes, or after a card action other than loading
''' finishes.
''' </summary>
Public Class frmKOTList
    ''' <summary>
    ''' Holds the Tag of the last clicked filter button. "ALL" means the query gets no WHERE clause;
    ''' any other value becomes a LIKE pattern in LoadActiveOrders and decides which button
    ''' UpdateFilterUI highlights.
    ''' </summary>
    Private currentFilter As String = "ALL"
    ''' <summary>
    ''' Read by the caller after the form closes with DialogResult.OK. It stays 0 unless a card's
    ''' action selector returned "LOAD", so 0 means no ticket was chosen.
    ''' </summary>
    Public SelectedInvoiceID As Integer = 0

    ''' <summary>
    ''' Builds every control in code, then styles the filter bar and loads the cards, so the board
    ''' is already populated when it is first shown.
    ''' </summary>
    Public Sub New()
        ' This method handles setup seamlessly without modifying frmKOTList.Designer.vb!
        Me.Text = "KITCHEN ORDER TICKETS (KOT)"
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterParent
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.FromArgb(240, 242, 245)

        ' 1. Initialize and configure the header interface
        Me.pnlHeader = New System.Windows.Forms.Panel()
        With Me.pnlHeader
            .Dock = DockStyle.Top
            .Height = 70
            .BackColor = Color.FromArgb(41, 128, 185)
            Me.Controls.Add(Me.pnlHeader)

        End With

        Dim lblTitle As New Label() With {
            .Text = "📋 ACTIVE KITCHEN ORDERS (KOT)",
            .ForeColor = Color.White,
            .Font = New System.Drawing.Font("Segoe UI", 16, FontStyle.Bold),
            .AutoSize = True,
            .Location = New System.Drawing.Point(25, 20)
        }
        Me.pnlHeader.Controls.Add(lblTitle)

        Me.btnClose = New System.Windows.Forms.Button()
        With Me.btnClose
            .Text = "❌ CLOSE"
            .Dock = DockStyle.Right
            .Width = 150
            .BackColor = Color.IndianRed
            .ForeColor = Color.White
            .FlatStyle = FlatStyle.Flat
            .Font = New System.Drawing.Font("Segoe UI", 12, FontStyle.Bold)
            .FlatAppearance.BorderSize = 0
            ' Closing this way leaves DialogResult unset, so the caller does not get OK and
            ' SelectedInvoiceID keeps its current value.
            AddHandler .Click, Sub() Me.Close()
            Me.pnlHeader.Controls.Add(Me.btnClose)

        End With

        ' 2. Initialize and structure the filter bar panel
        Me.flowFilters = New System.Windows.Forms.FlowLayoutPanel()
        With Me.flowFilters
            .Dock = DockStyle.Top
            .Height = 60
            .BackColor = Color.White
            .Padding = New Padding(15, 10, 15, 10)
            .FlowDirection = FlowDirection.LeftToRight
            Me.Controls.Add(Me.flowFilters)

        End With

        ' Dynamic UI generator function inside the class frame
        Dim CreateFilterButton = Function(txt As String, filterTag As String) As System.Windows.Forms.Button
            ' Builds one filter button, wires it to the shared FilterButton_Click handler and adds
            ' it to the bar immediately, so the buttons appear left to right in the order they are
            ' created.
            Dim btn As New System.Windows.Forms.Button()
            With btn
                .Text = txt
                .Size = New System.Drawing.Size(160, 40)
                .FlatStyle = FlatStyle.Flat
                .Font = New System.Drawing.Font("Segoe UI Semibold", 11)
                .Cursor = Cursors.Hand
                .Tag = filterTag ' Stores the filter key inside the button tag
                .Margin = New Padding(0, 0, 15, 0)

                With btn
                    .FlatAppearance.BorderSize = 1
                    AddHandler .Click, AddressOf Me.FilterButton_Click
                    Me.flowFilters.Controls.Add(btn)

                End With
                Return btn
            End With
        End Function
        ' Build actual filter buttons dynamically
        Me.btnFilterAll = CreateFilterButton("ALL ORDERS", "ALL")
        Me.btnFilterDineIn = CreateFilterButton("DINE-IN 🍽️", "DINE-IN")
        Me.btnFilterTakeaway = CreateFilterButton("TAKEAWAY 🛍️", "TAKEAWAY")
        Me.btnFilterDelivery = CreateFilterButton("DELIVERY 🛵", "DELIVERY")
        Me.btnFilterOnline = CreateFilterButton("ONLINE 🌐", "ONLINE")

        ' 3. Initialize and set up the cards scroller panel
        Me.flowOrders = New System.Windows.Forms.FlowLayoutPanel()
        With Me.flowOrders
            ' Fill has to be laid out after both top-docked panels. BringToFront moves this panel
            ' to the front of the z-order, which WinForms docks last, so it takes only the space
            ' left below the header and the filter bar.
            .Dock = DockStyle.Fill
            .AutoScroll = True
            .Padding = New Padding(20)
            .FlowDirection = FlowDirection.LeftToRight
            .WrapContents = True
            Me.Controls.Add(Me.flowOrders)
            Me.flowOrders.BringToFront() ' Prevents docking collision overlaps

        End With

        ' Must run after all five buttons exist, because it styles each of them. With
        ' currentFilter at its "ALL" default, only ALL ORDERS starts highlighted.
        UpdateFilterUI()
        LoadActiveOrders()

    End Sub

    Private Sub FilterButton_Click(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)
        ' The Tag set in CreateFilterButton is the key, so the DELIVERY button sets "DELIVERY".
        ' Clicking the button that is already active simply reloads the same list.
        currentFilter = btn.Tag.ToString()
        UpdateFilterUI()
        LoadActiveOrders()
    End Sub

    Private Sub UpdateFilterUI()
        Dim ActiveColor = Color.FromArgb(41, 128, 185)
        Dim InactiveColor = Color.White
        Dim ActiveText = Color.White
        Dim InactiveText = Color.FromArgb(40, 44, 52)

        ' Active buttons take the header colour with a matching border, and inactive ones are
        ' white with a light grey border. Exactly one button matches when currentFilter holds one
        ' of the five keys.
        Dim StyleButton = Sub(btn As System.Windows.Forms.Button, isActive As Boolean)
                              If isActive Then
                                  btn.BackColor = ActiveColor
                                  btn.ForeColor = ActiveText
                                  btn.FlatAppearance.BorderColor = ActiveColor
                              Else
                                  btn.BackColor = InactiveColor
                                  btn.ForeColor = InactiveText
                                  btn.FlatAppearance.BorderColor = Color.LightGray
                              End If
                          End Sub
        StyleButton(Me.btnFilterAll, currentFilter = "ALL")
        StyleButton(Me.btnFilterDineIn, currentFilter = "DINE-IN")
        StyleButton(Me.btnFilterTakeaway, currentFilter = "TAKEAWAY")
        StyleButton(Me.btnFilterDelivery, currentFilter = "DELIVERY")
        StyleButton(Me.btnFilterOnline, currentFilter = "ONLINE")

    End Sub

    Private Sub LoadActiveOrders()
        ' Cards are cleared before connecting, so a failed connection or query leaves the board
        ' empty rather than showing old tickets.
        For i As Integer = flowOrders.Controls.Count - 1 To 0 Step -1
            Dim oldCtl As Control = flowOrders.Controls(i)
            Dim oldFont As Font = oldCtl.Font
            oldCtl.Dispose()
            If oldFont IsNot flowOrders.Font Then oldFont.Dispose()
        Next
        flowOrders.Controls.Clear()

        Try
            If Not ConnectDB() Then Return

            ' Active KOTs are read from the restaurant_kot_master table
            Dim sql As String = "SELECT h.kot_id as invoice_id, h.kot_no as invoice_no, h.order_date as invoice_date, h.grand_total, h.service_mode as sale_type, IFNULL(c.name, 'Walk-In') as cust_name, IFNULL(t.table_name, '-') as table_name, IFNULL(db.name, '-') as driver_name FROM restaurant_kot_master h LEFT JOIN customers c ON h.cust_id = c.cust_id LEFT JOIN dining_tables t ON h.table_id = t.table_id LEFT JOIN delivery_boys db ON h.delivery_boy_id = db.db_id"

            ' The filter is a substring match on service_mode. "DELIVERY" is sent as the parameter
            ' "%DELIVERY%" and matches any mode containing that text; the value is bound as a
            ' parameter, not concatenated into the SQL.
            If currentFilter <> "ALL" Then
                sql &= " WHERE h.service_mode LIKE @filter "
            End If

            ' Newest tickets come first, so the most recent order is the top-left card.
            sql &= " ORDER BY h.order_date DESC"

            Dim da As New MySqlDataAdapter(sql, dbConn)
            If currentFilter <> "ALL" Then
                da.SelectCommand.Parameters.AddWithValue("@filter", "%" & currentFilter & "%")
            End If
            Dim dt As New DataTable()
            da.Fill(dt)

            ' An empty result shows a single grey label instead of cards and skips the loop, and
            ' the Finally block still disconnects.
            If dt.Rows.Count = 0 Then
                Dim lblEmpty As New Label With {
                    .Text = "--- NO PENDING ORDERS IN THIS SECTION ---",
                    .Size = New Size(600, 100),
                    .TextAlign = ContentAlignment.MiddleCenter,
                    .Font = New Font("Segoe UI", 12, FontStyle.Italic),
                    .ForeColor = Color.Gray
                }
                flowOrders.Controls.Add(lblEmpty)
                Return
            End If

            For Each row As DataRow In dt.Rows
                Dim invoiceId As Integer = Convert.ToInt32(row("invoice_id"))
                ' The prefix is removed for display only, so "KOT-105" shows as "KOT #105".
                ' OrderButton_Click reads the unmodified number from the row in Tag.
                Dim invoiceNo As String = row("invoice_no").ToString().Replace("KOT-", "")
                Dim grandTotal As Decimal = Convert.ToDecimal(row("grand_total"))
                Dim saleType As String = row("sale_type").ToString().ToUpper()
                Dim isDine As Boolean = saleType.Contains("DIN")

                ' Dine-in cards show the table name and all others show the customer name. The
                ' query turns a missing customer into "Walk-In" and a missing table into "-".
                Dim targetName As String = If(isDine, row("table_name").ToString(), row("cust_name").ToString())
                ' "-" comes from IFNULL in the query and means no driver is assigned, so the
                ' driver suffix below is skipped.
                Dim driverName As String = row("driver_name").ToString()

                ' If it is a delivery order and a driver is assigned, display the driver name on this card
                If saleType.Contains("DELIV") AndAlso driverName <> "-" Then
                    targetName &= " (Driver: " & driverName & ")"
                End If

                Dim invDate As DateTime = Convert.ToDateTime(row("invoice_date"))
                ' Counts whole minutes since the ticket, rounded down. An order at 10:00 viewed at
                ' 10:07:50 gives 7.83, which shows as "7m ago". Anything under a minute, or a date
                ' ahead of the clock, gives 0 or less and shows "Just now".
                Dim mins As Integer = CInt(Math.Floor((DateTime.Now - invDate).TotalMinutes))
                Dim elapsedStr As String = If(mins <= 0, "Just now", mins & "m ago")

                ' Tag holds the whole DataRow, so OrderButton_Click gets the id, number and total
                ' without another query.
                Dim btnCard As New Button With {
                    .Width = 240,
                    .Height = 160,
                    .Text = $"KOT #{invoiceNo} ({elapsedStr})" & vbCrLf &
                            $"MODE: {saleType}" & vbCrLf &
                            $"TARGET: {targetName.ToUpper()}" & vbCrLf &
                            "-----------------------" & vbCrLf &
                            $"{grandTotal.ToString("N2")} AED" & vbCrLf &
                            $"🕒 {invDate.ToString("hh:mm tt")}",
                    .Font = New Font("Segoe UI", 10, FontStyle.Bold),
                    .FlatStyle = FlatStyle.Flat,
                    .Margin = New Padding(12),
                    .Cursor = Cursors.Hand,
                    .Tag = row
                }
                btnCard.FlatAppearance.BorderSize = 0

                ' Colour uses the same substring tests as the text, checked in order: dine-in,
                ' then delivery, then online. Any other mode, such as takeaway, falls to the last
                ' branch.
                If isDine Then
                    btnCard.BackColor = Color.FromArgb(230, 126, 34)
                    btnCard.ForeColor = Color.White
                ElseIf saleType.Contains("DELIV") Then
                    btnCard.BackColor = Color.FromArgb(155, 89, 182)
                    btnCard.ForeColor = Color.White
                ElseIf saleType.Contains("ONLIN") Then
                    btnCard.BackColor = Color.FromArgb(41, 128, 185)
                    btnCard.ForeColor = Color.White
                Else
                    btnCard.BackColor = Color.FromArgb(46, 204, 113)
                    btnCard.ForeColor = Color.White
                End If

                AddHandler btnCard.Click, AddressOf OrderButton_Click
                flowOrders.Controls.Add(btnCard)

            Next

        Catch ex As Exception
            ' Any failure, including a bad value in one row, stops the loop. Cards already added
            ' stay on the board, the remaining rows are not shown, and nothing retries.
            MessageBox.Show("Error loading orders: " & ex.Message)
        Finally
            ' Runs on every path, including the early Return for an empty result.
            DisconnectDB()
        End Try

    End Sub

    Private Sub OrderButton_Click(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)
        Dim row As DataRow = CType(btn.Tag, DataRow)

        Dim invoiceId As Integer = CInt(row("invoice_id"))
        Dim invoiceNo As String = row("invoice_no").ToString()
        Dim grandTotal As Decimal = Convert.ToDecimal(row("grand_total"))

        ' Open the action selector context menu dialog
        Using selector As New frmKOTActionSelector(invoiceId, invoiceNo, grandTotal)
            ' Only an OK result is acted on. Closing the selector with its CLOSE button or the
            ' title bar leaves the board untouched.
            If selector.ShowDialog() = DialogResult.OK Then

                ' LOAD hands the ticket id to the caller and ends this form with OK. Every other
                ' action reloads the board so a new driver name or a deleted ticket is reflected.
                If selector.SelectedAction = "LOAD" Then
                    ' If user selects Load / Edit, pass values to Billing and close the board
                    SelectedInvoiceID = invoiceId
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                Else
                    ' If another action was taken, reload the board to update the items
                    LoadActiveOrders()
                End If

            End If
        End Using

    End Sub
End Class
