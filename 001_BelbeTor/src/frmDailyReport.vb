Imports MySql.Data.MySqlClient

Public Class frmDailyReport


    ''' <summary>
    ''' Read in Load and SetupLayout, so it must be set before the form is shown: true swaps the
    ''' title, shows the edit button and hides the action button, and double-clicking a row picks
    ''' that bill.
    ''' </summary>
    Public IsSelectionMode As Boolean = False ' Default False
    ''' <summary>
    ''' Holds the picked bill's invoice_id after SelectForEdit; stays 0 if the form closes any other
    ''' way, so check the dialog result before using it.
    ''' </summary>
    Public SelectedInvoiceID As Integer = 0

    ''' <summary>
    ''' The filter controls and grid are built in code by SetupLayout rather than by the designer,
    ''' so they are Nothing until Load has run it.
    ''' </summary>
    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker
    Private txtSearch As TextBox
    Private gridReport As DataGridView
    Private lblTotalSales As Label
    Private btnAction As Button
    Private btnReprint As Button
    Private btnEdit As Button

    ''' <summary>
    ''' The order matters: SetupLayout creates the pickers, so their values can only be set after
    ''' it, and LoadReport must follow so the first query uses the 30-day range instead of the
    ''' pickers' defaults.
    ''' </summary>
    Private Sub frmDailyReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = New Size(800, 650)
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.WindowState = FormWindowState.Normal
        ' With no border there is no system caption bar, so the title panel built in SetupLayout
        ' supplies the close button.
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.WhiteSmoke

        SetupLayout()
        ApplyTheme(Me)

        dtpFrom.Value = Now.AddDays(-30)
        dtpTo.Value = Now

        LoadReport()

        ' This overrides the Visible value set in SetupLayout; in selection mode btnEdit is the
        ' visible route to SelectForEdit.
        If IsSelectionMode Then
            btnAction.Visible = False
        End If
    End Sub

    Private Sub SetupLayout()
        Dim pnlFilter As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Color.White}
        Me.Controls.Add(pnlFilter)

        ' Puts a bold caption at y=10 and its control below at y=30 in the same column, so each
        ' filter is a labelled column at the x passed in.
        Dim AddFilterCol As Action(Of String, Integer, Control) = Sub(lbl, x, ctrl)
                                                                      Dim l As New Label With {.Text = lbl, .Location = New Point(x, 10), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
                                                                      pnlFilter.Controls.Add(l)
                                                                      ctrl.Location = New Point(x, 30)
                                                                      pnlFilter.Controls.Add(ctrl)
                                                                  End Sub

        dtpFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110}
        AddFilterCol("From Date:", 20, dtpFrom)

        dtpTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110}
        AddFilterCol("To Date:", 140, dtpTo)

        txtSearch = New TextBox With {.Width = 200}
        AddFilterCol("Search (Name/Inv/ID):", 260, txtSearch)
        ' Every keystroke reruns the whole query, opening and closing the connection each time.
        AddHandler txtSearch.TextChanged, Sub() LoadReport()

        Dim btnRef As New Button With {.Text = "REFRESH", .Location = New Point(470, 28), .Size = New Size(50, 25), .BackColor = Color.DimGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnRef.Click, Sub() LoadReport()
        pnlFilter.Controls.Add(btnRef)

        lblTotalSales = New Label With {.Text = "AED 0.00", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 100, 0), .Location = New Point(530, 10), .AutoSize = True}
        pnlFilter.Controls.Add(lblTotalSales)

        ' Its text, colour, visibility and click handler depend on IsSelectionMode and are set
        ' further down.
        btnAction = New Button With {.Location = New Point(760, 20), .Size = New Size(150, 40), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlFilter.Controls.Add(btnAction)

        ' --- NEW: Reprint Button ---
        btnReprint = New Button
        btnReprint.Text = "🖨 Reprint"
        btnReprint.Size = New Size(100, 40)
        btnReprint.Location = New Point(530, 25) ' Adjust position as needed next to other buttons
        btnReprint.BackColor = Color.Orange
        btnReprint.ForeColor = Color.White
        btnReprint.FlatStyle = FlatStyle.Flat
        btnReprint.Cursor = Cursors.Hand

        AddHandler btnReprint.Click, AddressOf ReprintSelectedBill
        pnlFilter.Controls.Add(btnReprint)
        ' ---------------------------
        ' --- Edit Button ---
        btnEdit = New Button
        btnEdit.Text = "📝 EDIT"
        btnEdit.Size = New Size(100, 40)
        btnEdit.Location = New Point(650, 25)
        btnEdit.BackColor = Color.SeaGreen
        btnEdit.ForeColor = Color.White
        btnEdit.FlatStyle = FlatStyle.Flat
        btnEdit.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btnEdit.Cursor = Cursors.Hand
        btnEdit.Visible = IsSelectionMode

        AddHandler btnEdit.Click, AddressOf SelectForEdit
        pnlFilter.Controls.Add(btnEdit)
        ' ------------------------
        If IsSelectionMode Then
            btnAction.Text = "EDIT BILL"
            btnAction.BackColor = Color.Orange
            AddHandler btnAction.Click, AddressOf SelectForEdit
        Else
            btnAction.Text = "DELETE BILL"
            btnAction.BackColor = Color.IndianRed
            btnAction.ForeColor = Color.White
            ' Outside selection mode the delete button is visible only when CanDeleteTransactions
            ' is true.
            btnAction.Visible = CanDeleteTransactions ' Hide button if not allowed
            AddHandler btnAction.Click, AddressOf DeleteSale
        End If

        ' Both panels dock to Top, and the one added later docks first, so this title panel sits
        ' above the filter panel.
        Dim pnlTitle As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(199, 195, 206)}
        Me.Controls.Add(pnlTitle)
        MakeDraggable(pnlTitle)

        Dim lblTitle As New Label With {.Text = If(Not IsSelectionMode, "Daily Sales Report", "History - Select Bill to Edit"), .ForeColor = Color.White, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        pnlTitle.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlTitle.Controls.Add(btnClose)

        gridReport = New DataGridView With {.Dock = DockStyle.Fill, .BackgroundColor = Color.WhiteSmoke, .ReadOnly = True, .RowHeadersVisible = False, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Me.Controls.Add(gridReport)
        ' Bringing the Fill-docked grid to the front makes it dock last, so it takes only the
        ' space left below the two top panels.
        gridReport.BringToFront()
        AddHandler gridReport.CellDoubleClick, AddressOf Grid_DblClick
    End Sub

    ' --- REPRINT SUB (Pulls Data from DB) ---
    Private Sub ReprintSelectedBill(sender As Object, e As EventArgs)
        ' Reprinting needs a selected row because the ID, and later the return flag, are read from
        ' it.
        If gridReport.SelectedRows.Count = 0 Then Alert("Please select a bill to reprint.", "") : Return

        Dim invID As Integer = 0
        Try
            ' Uses the hidden invoice_id column that LoadReport keeps in the grid; column 0 is
            ' only a fallback if that column is absent.
            If gridReport.Columns.Contains("invoice_id") Then
                invID = Convert.ToInt32(gridReport.SelectedRows(0).Cells("invoice_id").Value)
            Else
                invID = Convert.ToInt32(gridReport.SelectedRows(0).Cells(0).Value) ' Fallback
            End If
        Catch ex As Exception
            Alert("Error getting Bill ID: " & ex.Message, "")
            Return
        End Try

        ' Calls the integer overload, which reads the bill from the database again instead of from
        ' the grid's display values.
        ReprintSelectedBill(invID)
    End Sub

    ' Overload that actually does the work
    Private Sub ReprintSelectedBill(invID As Integer)

        Try
            ' A Return inside this Try still passes through Finally, so DisconnectDB runs on every
            ' exit path.
            If ConnectDB() Then
                ' 2. Reset Global Variables
                modPrinting.ResetPrintingVariables()

                ' 3. Fetch Header Details
                Dim qHead As String = "SELECT s.*, IFNULL(c.name, 'Cash Customer') as cname, IFNULL(c.phone, '') as cphone, IFNULL(c.address, '') as caddress, IFNULL(c.trn, '') as ctrn, IFNULL(c.current_balance, 0) as cbal FROM sales_header s LEFT JOIN customers c ON s.cust_id = c.cust_id WHERE s.invoice_id=@id"
                Dim cmdH As New MySqlCommand(qHead, dbConn)
                cmdH.Parameters.AddWithValue("@id", invID)
                ' Connector/NET allows one open reader per connection, so this reader is closed on
                ' both branches before the items command runs on the same dbConn.
                Dim rdrH As MySqlDataReader = cmdH.ExecuteReader()

                If rdrH.Read() Then
                    ' -- Populate Global Variables from DB --
                    modPrinting.PrintInvoiceNo = rdrH("invoice_no").ToString()
                    ' The date is formatted for print with a 24-hour clock, e.g. 14:05 rather than
                    ' 2:05 PM.
                    modPrinting.PrintDate = Convert.ToDateTime(rdrH("invoice_date")).ToString("dd-MM-yyyy HH:mm")
                    modPrinting.PrintCustomer = rdrH("cname").ToString()
                    modPrinting.PrintCustPhone = rdrH("cphone").ToString()
                    modPrinting.PrintCustAddress = rdrH("caddress").ToString()
                    modPrinting.PrintCustTRN = rdrH("ctrn").ToString()

                    ' Totals
                    modPrinting.PrintTotal = Format(rdrH("grand_total"), "0.00")
                    modPrinting.PrintSubTotal = Format(rdrH("total_amount_excl_vat"), "0.00")
                    modPrinting.PrintVAT = Format(rdrH("total_vat_amount"), "0.00")
                    ' A NULL round-off prints as 0.00; values are fixed to two decimals, so 12.5
                    ' becomes "12.50".
                    modPrinting.PrintRoundOff = Format(If(IsDBNull(rdrH("round_off")), 0, rdrH("round_off")), "0.00")
                    modPrinting.PrintRemark = If(IsDBNull(rdrH("remarks")), "", rdrH("remarks").ToString())

                    ' Old Balance from the customer's current balance
                    modPrinting.PrintOldBalance = Format(rdrH("cbal"), "0.00")

                    ' Payment Mode for correct header logic on Thermal printout.
                    modPrinting.PrintPaymentMode = rdrH("payment_type").ToString()

                Else
                    rdrH.Close()
                    Alert("Error: Invoice not found.", "")
                    Return
                End If
                rdrH.Close()

                ' 4. Fetch Items
                modPrinting.PrintItems = New DataTable()
                ' The column order here must match the argument order of Rows.Add below, since
                ' rows are added by position.
                modPrinting.PrintItems.Columns.Add("colName")
                modPrinting.PrintItems.Columns.Add("colArabicName")
                modPrinting.PrintItems.Columns.Add("colQty")
                modPrinting.PrintItems.Columns.Add("colPrice")
                modPrinting.PrintItems.Columns.Add("colTotal")
                modPrinting.PrintItems.Columns.Add("colBarcode")
                modPrinting.PrintItems.Columns.Add("colMark")
                modPrinting.PrintItems.Columns.Add("colSNo")

                Dim qItems As String = "SELECT d.*, p.item_name as pName, p.barcode as pBarcode FROM sales_details d LEFT JOIN products p ON d.prod_id = p.prod_id WHERE d.invoice_id=@id"
                Dim cmdI As New MySqlCommand(qItems, dbConn)
                cmdI.Parameters.AddWithValue("@id", invID)
                Dim rdrI As MySqlDataReader = cmdI.ExecuteReader()

                Dim sn As Integer = 1
                While rdrI.Read()
                    ' Items whose product row is missing from the LEFT JOIN print as "Unknown
                    ' Item" with an empty barcode.
                    Dim iName As String = If(Not IsDBNull(rdrI("pName")), rdrI("pName").ToString(), "Unknown Item")
                    Dim iArab As String = If(Not IsDBNull(rdrI("arabic_name")), rdrI("arabic_name").ToString(), "")
                    ' GRAB BARCODE HERE ---
                    Dim iBarcode As String = If(Not IsDBNull(rdrI("pBarcode")), rdrI("pBarcode").ToString(), "")

                    ' Use 'qty' to match the column name in the details table
                    modPrinting.PrintItems.Rows.Add(iName, iArab, rdrI("qty"), rdrI("rate"), rdrI("total_amt"), iBarcode, "NO", sn)
                    sn += 1
                End While
                rdrI.Close()

                ' 5. Handle Return vs Sale
                Dim isRet As Boolean = False
                ' The return flag comes from the selected grid row rather than the header query,
                ' so it is only right while that row is the bill being reprinted.
                If gridReport.Columns.Contains("is_return") Then
                    If Not IsDBNull(gridReport.SelectedRows(0).Cells("is_return").Value) Then
                        isRet = Convert.ToBoolean(gridReport.SelectedRows(0).Cells("is_return").Value)
                    End If
                End If
                ' IsReturnReceipt is shared state read during printing, so it is set just before
                ' PrintReceipt and cleared after it.
                IsReturnReceipt = isRet

                ' 6. PRINT
                PrintReceipt()

                ' 7. Cleanup
                IsReturnReceipt = False
            End If
        Catch ex As Exception
            Alert("Reprint Error: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch on each call and recomputes the total label from the same
    ''' rows.
    ''' </summary>
    Public Sub LoadReport()
        Try
            If ConnectDB() = True Then
                ' Joined with 'customers' table to get names and handle empty cust_id
                Dim sql As String = "SELECT h.invoice_id, h.invoice_no AS 'Invoice No', DATE_FORMAT(h.invoice_date, '%d-%m-%Y %H:%i') AS 'Date', " &
                               "IFNULL(c.name, 'Cash Customer') AS 'Customer', h.grand_total AS 'Total', h.payment_type AS 'Mode', IFNULL(h.is_return, 0) AS is_return " &
                               "FROM sales_header h LEFT JOIN customers c ON h.cust_id = c.cust_id " &
                               "WHERE DATE(h.invoice_date) BETWEEN @d1 AND @d2 AND IFNULL(h.remarks, '') != 'VAT_HIDDEN' "

                ' The extra condition and its @s parameter are both added only for non-blank
                ' search text, so the query and its parameters stay in step.
                If txtSearch.Text.Trim() <> "" Then sql &= "AND (h.invoice_no LIKE @s OR c.name LIKE @s) "
                sql &= "ORDER BY h.invoice_id DESC"

                Dim cmd As New MySqlCommand(sql, dbConn)
                ' Only the date part of each picker is sent, so the pickers' time of day has no
                ' effect.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))
                ' The % on both sides makes a contains match, so the search can hit anywhere in an
                ' invoice number or a customer name.
                If txtSearch.Text.Trim() <> "" Then cmd.Parameters.AddWithValue("@s", "%" & GetCleanInvoiceNo(txtSearch.Text) & "%")

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                gridReport.DataSource = dt

                ' These columns are hidden but kept, because reprint, edit and return highlighting
                ' read them by name.
                If gridReport.Columns.Contains("invoice_id") Then gridReport.Columns("invoice_id").Visible = False
                If gridReport.Columns.Contains("is_return") Then gridReport.Columns("is_return").Visible = False
                ' N2 shows two decimals with grouping, e.g. 1234.5 shows as 1,234.50 in a culture
                ' that uses comma grouping.
                If gridReport.Columns.Contains("Total") Then gridReport.Columns("Total").DefaultCellStyle.Format = "N2"

                ' Highlight Returns
                For Each row As DataGridViewRow In gridReport.Rows
                    ' IFNULL in the query turns a missing flag into 0, so only rows stored as
                    ' returns turn red.
                    If Not IsDBNull(row.Cells("is_return").Value) AndAlso Convert.ToInt32(row.Cells("is_return").Value) = 1 Then row.DefaultCellStyle.ForeColor = Color.IndianRed
                Next

                ' Calculate Total
                Dim total As Decimal = 0
                ' Sums every loaded row's Total as stored, returns included, so with sales of 100
                ' and 50 and a return stored as -20 the label shows AED 130.00.
                For Each r As DataRow In dt.Rows : total += Convert.ToDecimal(r("Total")) : Next
                If lblTotalSales IsNot Nothing Then lblTotalSales.Text = "AED " & total.ToString("N2")
            End If
        Catch ex As Exception
            Alert("Error loading daily report: " & ex.Message, "")
        Finally
            DisconnectDB()
        End Try
    End Sub

    Public Sub SelectForEdit()
        If gridReport.SelectedRows.Count = 0 Then Alert("Select a bill first.", "") : Return
        ' Reads the hidden invoice_id column, so the grid must have been loaded by LoadReport.
        SelectedInvoiceID = CInt(gridReport.SelectedRows(0).Cells("invoice_id").Value)
        ' Setting DialogResult lets a caller that opened this form modally read SelectedInvoiceID
        ' when the result is OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Grid_DblClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Double-clicking does nothing outside selection mode; inside it, the currently selected
        ' row is used, not the clicked cell.
        If IsSelectionMode Then SelectForEdit() ' Double click to select
    End Sub

    Public Sub DeleteSale()
        If gridReport.SelectedRows.Count = 0 Then Return
        Dim id As Integer = CInt(gridReport.SelectedRows(0).Cells("invoice_id").Value)
        ' No record is changed here; the prompt only points staff to the History route, and its
        ' answer is not acted on.
        Confirm("Use POS 'History' to Void/Edit safely?", "")
    End Sub
End Class
