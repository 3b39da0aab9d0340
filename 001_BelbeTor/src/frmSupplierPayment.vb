Imports MySql.Data.MySqlClient

''' <summary>
''' Lets a user browse payments made to suppliers and record, edit or void them, keeping each
''' supplier's balance and ledger in step. All controls are built in code: a list panel with a
''' history grid and a date and supplier filter bar, plus an entry panel laid over it. When
''' PreSelectedSuppID is above zero the form skips the list and opens straight into entry for that
''' supplier, and saving or cancelling then closes the form. Form-level fields carry state between
''' steps: the chosen supplier, the filter supplier and, when editing, the payment id and its stored
''' amount, which SavePayment uses to undo the old amount before applying the new one. Every
''' database change runs inside one transaction that is rolled back on any exception.
''' </summary>
Public Class frmSupplierPayment

    ''' <summary>
    ''' Set by the caller before showing the form; any value above zero switches to single-entry
    ''' mode, where the list panel stays hidden and both save and cancel close the form.
    ''' </summary>
    Public PreSelectedSuppID As Integer = 0

    ''' <summary>
    ''' Supplier the entry panel is working on; zero means none, and SavePayment refuses to run
    ''' while it is zero.
    ''' </summary>
    Private SelectedSuppID As Integer = 0
    Private ReceiptNoToPrint As String = ""
    Private pnlList As Panel
    Private pnlEntry As Panel
    Private gridHistory As DataGridView
    Private btnNew, btnEdit, btnDelete As Button
    Private dtpFilterFrom, dtpFilterTo As DateTimePicker
    Private btnSearchSupplierHistory As Button
    Private lblFilterSupplier As Label
    ''' <summary>
    ''' Supplier used to narrow the history list; zero means all suppliers and adds no supplier
    ''' condition to the query.
    ''' </summary>
    Private SelectedFilterSuppID As Integer = 0
    Private btnFilterRefresh, btnPrintHistory As Button
    Private ctxMenu As ContextMenuStrip
    ''' <summary>
    ''' Pay_id of the payment being edited; zero means the entry panel is recording a new payment,
    ''' and SavePayment picks its insert or update path from this value.
    ''' </summary>
    Private EditPaymentID As Integer = 0
    ''' <summary>
    ''' Stored amount of the payment being edited, read from the database rather than the grid, so
    ''' SavePayment can give it back to the balance before taking off the new amount.
    ''' </summary>
    Private OriginalAmount As Decimal = 0

    ' Entry Controls
    Private txtSearch As TextBox
    Private lblSuppName, lblSuppBalance As Label
    Private txtAmount As TextBox
    Private txtRemarks As TextBox
    Private dtpDate As DateTimePicker
    Private cmbMode As ComboBox
    Private btnSave, btnCancel As Button

    Private Sub frmSupplierPayment_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Clearing first means SetupLayout builds the whole interface itself, on top of nothing
        ' left from the designer.
        Me.Controls.Clear()
        Me.Text = "Supplier Payments (Outward)"
        Me.Size = New Size(800, 650)
        Me.BackColor = Color.WhiteSmoke
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.WindowState = FormWindowState.Maximized
        ApplyTheme(Me)

        SetupLayout()

        ' In single-entry mode the history is never loaded; ShowEntry_New must run before
        ' LoadSupplierDetails because it resets SelectedSuppID to zero and would undo the supplier
        ' just loaded.
        If PreSelectedSuppID > 0 Then
            pnlList.Visible = False
            ShowEntry_New()
            LoadSupplierDetails(PreSelectedSuppID)
        Else
            pnlList.Visible = True
            LoadPaymentHistory()
        End If
    End Sub

    Private Sub SetupLayout()
        ' The list panel holds the header, grid and filter bar, so hiding it hides the whole
        ' history view while the entry panel stays on the form.
        pnlList = New Panel With {.Dock = DockStyle.Fill}
        Me.Controls.Add(pnlList)

        ' Header
        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.White}
        pnlList.Controls.Add(pnlHead)

        Dim lblTitle As New Label With {.Text = "SUPPLIER PAYMENT HISTORY", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Location = New Point(20, 15), .AutoSize = True}
        pnlHead.Controls.Add(lblTitle)

        btnNew = New Button With {.Text = "+ NEW PAYMENT", .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Size = New Size(150, 35), .Location = New Point(380, 12), .FlatStyle = FlatStyle.Flat}
        AddHandler btnNew.Click, AddressOf OpenSupplierLookup
        pnlHead.Controls.Add(btnNew)

        btnEdit = New Button With {.Text = "✏️ EDIT", .BackColor = Color.DarkOrange, .ForeColor = Color.White, .Size = New Size(100, 35), .Location = New Point(540, 12), .FlatStyle = FlatStyle.Flat}
        AddHandler btnEdit.Click, AddressOf EditPayment_Click
        pnlHead.Controls.Add(btnEdit)

        btnDelete = New Button With {.Text = "❌ DELETE", .BackColor = Color.Crimson, .ForeColor = Color.White, .Size = New Size(120, 35), .Location = New Point(650, 12), .FlatStyle = FlatStyle.Flat}
        AddHandler btnDelete.Click, AddressOf DeletePayment_Click
        pnlHead.Controls.Add(btnDelete)


        ' Full-row, read-only selection lets the edit and void handlers take the payment from
        ' CurrentRow's hidden ID cell; with user row adding off there is no placeholder row, so an
        ' empty result really gives zero rows.
        gridHistory = New DataGridView With {.Dock = DockStyle.Fill, .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .EnableHeadersVisualStyles = False}
        gridHistory.ColumnHeadersHeight = 40
        gridHistory.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridHistory.ColumnHeadersDefaultCellStyle.ForeColor = Color.White

        ctxMenu = New ContextMenuStrip()
        ' The menu items use the same handlers as the header buttons, so right-click and the
        ' buttons act on the current row the same way.
        ctxMenu.Items.Add("✏️ Edit Payment", Nothing, AddressOf EditPayment_Click)
        ctxMenu.Items.Add("❌ Void / Delete Payment", Nothing, AddressOf DeletePayment_Click)
        gridHistory.ContextMenuStrip = ctxMenu

        pnlList.Controls.Add(gridHistory)
        ' Bringing the grid to the front makes WinForms dock it last, so it fills only the space
        ' left between the top header and the bottom filter panel.
        gridHistory.BringToFront()

        ' Filter Panel
        Dim pnlFilter As New Panel With {.Dock = DockStyle.Bottom, .Height = 50, .BackColor = Color.FromArgb(240, 240, 240)}
        pnlList.Controls.Add(pnlFilter)

        Dim lblFrom As New Label With {.Text = "From:", .Location = New Point(10, 15), .AutoSize = True}
        pnlFilter.Controls.Add(lblFrom)
        dtpFilterFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(60, 12), .Width = 110}
        ' The range starts on the first day of the current month and the To picker keeps its
        ' default of today, so the first load shows this month's payments so far.
        dtpFilterFrom.Value = New Date(Now.Year, Now.Month, 1)
        pnlFilter.Controls.Add(dtpFilterFrom)

        Dim lblTo As New Label With {.Text = "To:", .Location = New Point(180, 15), .AutoSize = True}
        pnlFilter.Controls.Add(lblTo)
        dtpFilterTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(210, 12), .Width = 110}
        pnlFilter.Controls.Add(dtpFilterTo)

        btnSearchSupplierHistory = New Button With {.Text = "🔍 Select Supplier", .Location = New Point(330, 10), .Size = New Size(130, 28), .BackColor = Color.DarkOrange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnSearchSupplierHistory.Click, AddressOf SelectFilterSupplier
        pnlFilter.Controls.Add(btnSearchSupplierHistory)

        lblFilterSupplier = New Label With {.Text = "All Suppliers", .Location = New Point(470, 15), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        pnlFilter.Controls.Add(lblFilterSupplier)

        btnFilterRefresh = New Button With {.Text = "🔄 Refresh", .Location = New Point(570, 10), .Size = New Size(100, 28), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        ' Refresh reruns the query with the current pickers and supplier filter; changing a picker
        ' alone does not reload the grid.
        AddHandler btnFilterRefresh.Click, Sub() LoadPaymentHistory()
        pnlFilter.Controls.Add(btnFilterRefresh)

        btnPrintHistory = New Button With {.Text = "🖨️ Print (Thermal)", .Location = New Point(680, 10), .Size = New Size(100, 28), .BackColor = Color.Teal, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnPrintHistory.Click, AddressOf PrintThermalHistory
        pnlFilter.Controls.Add(btnPrintHistory)

        ' Entry Panel
        pnlEntry = New Panel With {.Size = New Size(500, 600), .Location = New Point((Me.Width - 500) \ 2, (Me.Height - 600) \ 2), .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Visible = False}
        pnlEntry.Anchor = AnchorStyles.None
        Me.Controls.Add(pnlEntry)
        pnlEntry.BringToFront()

        Dim pEHead As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.DarkOrange}
        Dim lblEHead As New Label With {.Text = "MAKE PAYMENT", .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(15, 15), .AutoSize = True}
        pEHead.Controls.Add(lblEHead)
        pnlEntry.Controls.Add(pEHead)

        Dim inputPnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(40, 20, 0, 0)}
        pnlEntry.Controls.Add(inputPnl)
        ' Same docking rule as the grid: bringing the fill panel to the front makes it take the
        ' space below the orange header.
        inputPnl.BringToFront()

        Dim lblSearch As New Label With {.Text = "Selected Supplier:", .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        inputPnl.Controls.Add(lblSearch)
        txtSearch = New TextBox With {.Width = 400, .Font = New Font("Segoe UI", 11), .BackColor = Color.LightYellow, .ReadOnly = True}
        inputPnl.Controls.Add(txtSearch)

        Dim pnlInfo As New Panel With {.Size = New Size(400, 60), .BackColor = Color.AliceBlue}
        lblSuppName = New Label With {.Text = "Supplier: -", .Location = New Point(10, 8), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        lblSuppBalance = New Label With {.Text = "Balance: AED 0.00", .Location = New Point(10, 30), .AutoSize = True, .ForeColor = Color.DarkRed, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        pnlInfo.Controls.AddRange({lblSuppName, lblSuppBalance})
        inputPnl.Controls.Add(pnlInfo)

        ' Adds a bold caption and then the control to the top-down flow panel, giving the control
        ' a width of 400 and a common font, so the order of the AddInput calls is the order of the
        ' fields on screen.
        Dim AddInput = Sub(lbl As String, ByRef ctrl As Control)
                           Dim l As New Label With {.Text = lbl, .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Margin = New Padding(0, 10, 0, 0)}
                           inputPnl.Controls.Add(l)
                           ctrl.Width = 400
                           ctrl.Font = New Font("Segoe UI", 10)
                           inputPnl.Controls.Add(ctrl)
                       End Sub

        txtAmount = New TextBox With {.Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        AddInput("Amount Paying (AED):", txtAmount)

        dtpDate = New DateTimePicker With {.Format = DateTimePickerFormat.Short}
        AddInput("Payment Date:", dtpDate)

        cmbMode = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ' The drop-down list allows only these two values, and the chosen text is what gets stored
        ' as pay_mode and written into ledger descriptions.
        cmbMode.Items.AddRange(New Object() {"CASH", "CARD"})
        cmbMode.SelectedIndex = 0
        AddInput("Payment Mode:", cmbMode)

        txtRemarks = New TextBox()
        AddInput("Remarks / Cheque No:", txtRemarks)

        Dim btnPnl As New FlowLayoutPanel With {.AutoSize = True, .Margin = New Padding(0, 20, 0, 0)}
        btnSave = New Button With {.Text = "SAVE PAYMENT", .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Size = New Size(190, 40), .FlatStyle = FlatStyle.Flat}
        AddHandler btnSave.Click, AddressOf SavePayment
        btnCancel = New Button With {.Text = "CANCEL", .BackColor = Color.Gray, .ForeColor = Color.White, .Size = New Size(190, 40), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(10, 0, 0, 0)}
        AddHandler btnCancel.Click, AddressOf CancelEntry
        btnPnl.Controls.AddRange({btnSave, btnCancel})
        inputPnl.Controls.Add(btnPnl)

        ' The key handlers are wired only after every entry control exists, because each one moves
        ' focus to the next control.
        SetupSpeedEntry()
    End Sub

    Private Sub SetupSpeedEntry()
        ' Enter walks the fields in screen order: amount, date, mode with its list opened,
        ' remarks, and finally presses Save; SuppressKeyPress stops the Enter key from also
        ' reaching the focused control.
        AddHandler txtAmount.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              dtpDate.Focus()
                                          End If
                                      End Sub

        AddHandler dtpDate.KeyDown, Sub(s, e)
                                        If e.KeyCode = Keys.Enter Then
                                            e.SuppressKeyPress = True
                                            cmbMode.Focus()
                                            cmbMode.DroppedDown = True
                                        End If
                                    End Sub

        AddHandler cmbMode.KeyDown, Sub(s, e)
                                        If e.KeyCode = Keys.Enter Then
                                            e.SuppressKeyPress = True
                                            txtRemarks.Focus()
                                        End If
                                    End Sub

        AddHandler txtRemarks.KeyDown, Sub(s, e)
                                           If e.KeyCode = Keys.Enter Then
                                               e.SuppressKeyPress = True
                                               btnSave.PerformClick()
                                           End If
                                       End Sub
    End Sub

    ''' <summary>
    ''' Picks the supplier for the history filter; cancelling the picker clears the filter back to
    ''' all suppliers and reloads.
    ''' </summary>
    Private Sub SelectFilterSupplier(sender As Object, e As EventArgs)
        Dim f As New frmSupplierList()
        If f.ShowDialog() = DialogResult.OK Then
            SelectedFilterSuppID = f.SelectedID
            Try
                If ConnectDB() Then
                    ' If this lookup throws, the empty Catch leaves the label unchanged and skips
                    ' the reload, although SelectedFilterSuppID already holds the new id.
                    Dim name As String = Convert.ToString(New MySqlCommand("SELECT company_name FROM suppliers WHERE supp_id=" & SelectedFilterSuppID, dbConn).ExecuteScalar)
                    lblFilterSupplier.Text = name
                    LoadPaymentHistory()
                End If
            Catch
            Finally
                DisconnectDB()
            End Try
        Else
            SelectedFilterSuppID = 0
            lblFilterSupplier.Text = "All Suppliers"
            LoadPaymentHistory()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from a fresh query and replaces its DataSource, so saves and voids show
    ''' only after this runs again.
    ''' </summary>
    Public Sub LoadPaymentHistory()
        Try
            If ConnectDB() Then
                ' The WHERE 1=1 in the query lets both optional fragments start with AND; this one
                ' is empty when no filter supplier is set.
                Dim supID As String = If(SelectedFilterSuppID > 0, "AND p.supp_id=" & SelectedFilterSuppID & " ", "")
                ' DATE() drops the time of day, so both ends are inclusive whole days: From and To
                ' on the same day match every payment made at any time that day.
                Dim dateF As String = "AND DATE(p.pay_date) >= '" & dtpFilterFrom.Value.ToString("yyyy-MM-dd") & "' AND DATE(p.pay_date) <= '" & dtpFilterTo.Value.ToString("yyyy-MM-dd") & "' "

                ' The aliases become the grid's column names, and the formatting below and both
                ' row handlers look columns up by them, so renaming an alias breaks those lookups;
                ' newest pay_id comes first.
                Dim sql As String = "SELECT p.pay_id as 'ID', p.pay_date as 'Date', s.company_name as 'Supplier', " &
                                    "p.amount as 'Amount', p.pay_mode as 'Mode', p.remarks as 'Remarks' " &
                                    "FROM supplier_payments p " &
                                    "JOIN suppliers s ON p.supp_id = s.supp_id " &
                                    "WHERE 1=1 " & supID & dateF &
                                    "ORDER BY p.pay_id DESC"
                Dim da As New MySqlDataAdapter(sql, dbConn)
                Dim dt As New DataTable()
                da.Fill(dt)
                gridHistory.DataSource = dt
                ' Columns exist only once a table is bound; the ID column is hidden but its value
                ' is still read from CurrentRow.
                If gridHistory.Columns.Count > 0 Then
                    gridHistory.Columns("Amount").DefaultCellStyle.Format = "N2"
                    gridHistory.Columns("Supplier").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    gridHistory.Columns("ID").Visible = False
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub PrintThermalHistory(sender As Object, e As EventArgs)
        ' Refuses to print an empty list, since a zero row count means no payment matched the
        ' filter.
        If gridHistory.Rows.Count = 0 Then
            MsgBox("No data to print.", MsgBoxStyle.Exclamation)
            Return
        End If
        ' Hands the filter range, the supplier label text and id, the grid itself and the SUPPLIER
        ' kind to the shared thermal print routine.
        Call PrintPaymentHistory_Thermal(dtpFilterFrom.Value, dtpFilterTo.Value, lblFilterSupplier.Text, SelectedFilterSuppID, gridHistory, "SUPPLIER")
    End Sub

    ''' <summary>
    ''' A new payment starts only if a supplier was picked; cancelling the picker leaves the list as
    ''' it was.
    ''' </summary>
    Private Sub OpenSupplierLookup(sender As Object, e As EventArgs)
        Dim f As New frmSupplierList()
        If f.ShowDialog() = DialogResult.OK Then
            ShowEntry_New()
            LoadSupplierDetails(f.SelectedID)
        End If
    End Sub

    ''' <summary>
    ''' SelectedSuppID is set before the query, so it keeps the id even if no supplier row is found
    ''' or the query fails; the labels then keep their earlier text and any error is swallowed.
    ''' </summary>
    Public Sub LoadSupplierDetails(id As Integer)
        SelectedSuppID = id
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT company_name, balance FROM suppliers WHERE supp_id=" & id, dbConn)
                Dim rdr As MySqlDataReader = cmd.ExecuteReader
                If rdr.Read Then
                    Dim sName As String = rdr("company_name").ToString
                    Dim bal As Decimal = Convert.ToDecimal(rdr("balance"))

                    lblSuppName.Text = "Supplier: " & sName
                    ' N2 shows two decimals with group separators, so a balance of 1234.5 reads
                    ' "Balance: AED 1,234.50".
                    lblSuppBalance.Text = "Balance: AED " & bal.ToString("N2")
                    txtSearch.Text = sName

                    txtAmount.Focus()
                End If
                rdr.Close()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Zeroing EditPaymentID and OriginalAmount is what makes SavePayment insert a new row; the
    ''' date and mode are not reset and keep their last values.
    ''' </summary>
    Public Sub ShowEntry_New()
        pnlEntry.Visible = True
        pnlEntry.BringToFront()
        SelectedSuppID = 0
        EditPaymentID = 0
        OriginalAmount = 0
        txtSearch.Clear()
        txtAmount.Clear()
        txtRemarks.Clear()
        lblSuppName.Text = "Supplier: -"
        lblSuppBalance.Text = "Balance: -"
    End Sub

    Private Sub EditPayment_Click(sender As Object, e As EventArgs)
        If gridHistory.CurrentRow Is Nothing Then Exit Sub

        ' EditPaymentID is set before anything else, so SavePayment will update this payment
        ' rather than insert one.
        EditPaymentID = Convert.ToInt32(gridHistory.CurrentRow.Cells("ID").Value)

        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT * FROM supplier_payments WHERE pay_id=" & EditPaymentID, dbConn)
                Dim rdr As MySqlDataReader = cmd.ExecuteReader

                If rdr.Read Then
                    ' The panel is shown without ShowEntry_New, which would clear EditPaymentID
                    ' and the supplier.
                    pnlEntry.Visible = True
                    pnlEntry.BringToFront()
                    dtpDate.Value = Convert.ToDateTime(rdr("pay_date"))
                    txtAmount.Text = Convert.ToDecimal(rdr("amount")).ToString("N2")
                    ' OriginalAmount keeps the stored Decimal, separate from the formatted text in
                    ' txtAmount that the user may change.
                    OriginalAmount = Convert.ToDecimal(rdr("amount"))
                    cmbMode.Text = rdr("pay_mode").ToString
                    txtRemarks.Text = rdr("remarks").ToString

                    Dim sID As Integer = Convert.ToInt32(rdr("supp_id"))
                    ' The reader is closed before LoadSupplierDetails runs its own query, as a
                    ' MySQL connection serves only one open reader at a time.
                    rdr.Close()
                    LoadSupplierDetails(sID)
                Else
                    rdr.Close()
                End If
            End If
        Catch ex As Exception
            MsgBox("Error loading payment: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub DeletePayment_Click(sender As Object, e As EventArgs)
        If gridHistory.CurrentRow Is Nothing Then Return
        ' Only an explicit No cancels; the prompt offers just Yes and No.
        If MsgBox("Are you sure you want to VOID this payment? This will increase the supplier's balance and remove the payment record.", MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        Dim pid As Integer = Convert.ToInt32(gridHistory.CurrentRow.Cells("ID").Value)
        Dim tr As MySqlTransaction = Nothing

        Try
            If ConnectDB() Then
                tr = dbConn.BeginTransaction()

                ' Reading the payment inside the transaction means the supplier, amount and mode
                ' used below come from the stored row, not from the grid's displayed values.
                Dim sCmd As New MySqlCommand("SELECT supp_id, amount, pay_mode FROM supplier_payments WHERE pay_id=" & pid, dbConn, tr)
                Dim sRdr As MySqlDataReader = sCmd.ExecuteReader
                If Not sRdr.Read Then
                    sRdr.Close()
                    ' Throwing sends a missing payment through the same rollback and error message
                    ' as a database failure.
                    Throw New Exception("Payment not found.")
                End If
                Dim sID As Integer = Convert.ToInt32(sRdr("supp_id"))
                Dim amt As Decimal = Convert.ToDecimal(sRdr("amount"))
                Dim mode As String = sRdr("pay_mode").ToString
                sRdr.Close()

                ' 1. Add money back to Supplier
                Dim updCmd As New MySqlCommand("UPDATE suppliers SET balance = balance + @a WHERE supp_id=@s", dbConn, tr)
                ' Voiding gives the amount back: a supplier at 700 with a voided payment of 300
                ' returns to 1000.
                updCmd.Parameters.AddWithValue("@a", amt) : updCmd.Parameters.AddWithValue("@s", sID)
                updCmd.ExecuteNonQuery()

                ' 2. Fetch new balance for Ledger
                Dim nBalCmd As New MySqlCommand("SELECT balance FROM suppliers WHERE supp_id=" & sID, dbConn, tr)
                ' Read after the update so the ledger row records the post-void balance, 1000 in
                ' that example.
                Dim newBal As Decimal = Convert.ToDecimal(nBalCmd.ExecuteScalar)

                ' 3. Add Void Entry to Ledger (Credit)
                Dim lgCmd As New MySqlCommand("INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance) VALUES (@s, @d, @desc, 0, @a, @b)", dbConn, tr)
                lgCmd.Parameters.AddWithValue("@s", sID)
                ' The void entry is dated now, not with the original payment date.
                lgCmd.Parameters.AddWithValue("@d", Now)
                lgCmd.Parameters.AddWithValue("@desc", "Payment Voided (" & mode & ")")
                lgCmd.Parameters.AddWithValue("@a", amt)
                lgCmd.Parameters.AddWithValue("@b", newBal)
                lgCmd.ExecuteNonQuery()

                ' 4. Delete payment record
                Dim delCmd As New MySqlCommand("DELETE FROM supplier_payments WHERE pay_id=" & pid, dbConn, tr)
                ' The payment row goes last; all four steps share tr, so either all of them apply
                ' or none do.
                delCmd.ExecuteNonQuery()

                tr.Commit()

                ' Logging and the reload happen only after commit, so a failed void leaves no
                ' activity entry.
                LogActivity("PAYMENT_VOID_SUPP", "Voided Supplier Payment. Amount: " & amt)
                MsgBox("Payment Voided Successfully.", MsgBoxStyle.Information)
                LoadPaymentHistory()
            End If
        Catch ex As Exception
            ' tr is still Nothing if the connection or BeginTransaction failed, so rollback is
            ' guarded.
            If tr IsNot Nothing Then tr.Rollback()
            MsgBox("Error voiding payment: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' With a preselected supplier there is no list to return to, so cancelling closes the form
    ''' instead of just hiding the panel.
    ''' </summary>
    Public Sub CancelEntry()
        pnlEntry.Visible = False
        If PreSelectedSuppID > 0 Then Me.Close()
    End Sub

    Public Sub SavePayment()
        ' All checks run before connecting: a supplier must be chosen, the parsed amount must be
        ' above zero, and the user must confirm.
        If SelectedSuppID = 0 Then
            MsgBox("Select Supplier")
            Return
        End If

        Dim amt As Decimal = GetSafeDec(txtAmount.Text)
        If amt <= 0 Then
            MsgBox("Enter valid amount")
            Return
        End If
        If MsgBox("Confirm Payment to Supplier?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Return

        Dim tr As MySqlTransaction = Nothing

        Try
            If ConnectDB() Then
                tr = dbConn.BeginTransaction()

                If EditPaymentID > 0 Then
                    ' --- EDIT MODE ---
                    Dim revertCmd As New MySqlCommand("UPDATE suppliers SET balance = balance + @oa WHERE supp_id = @s", dbConn, tr)
                    ' Editing gives the old amount back and then takes the new one off, so the
                    ' balance moves by the difference: at 950 with an old 200 and a new 250 it
                    ' goes to 1150, then to 900.
                    revertCmd.Parameters.AddWithValue("@oa", OriginalAmount)
                    revertCmd.Parameters.AddWithValue("@s", SelectedSuppID)
                    revertCmd.ExecuteNonQuery()

                    Dim newDeductCmd As New MySqlCommand("UPDATE suppliers SET balance = balance - @na WHERE supp_id = @s", dbConn, tr)
                    newDeductCmd.Parameters.AddWithValue("@na", amt)
                    newDeductCmd.Parameters.AddWithValue("@s", SelectedSuppID)
                    newDeductCmd.ExecuteNonQuery()

                    ' The row keeps its pay_id and supplier; only date, amount, mode, remarks and
                    ' user are overwritten.
                    Dim sqlEdit As String = "UPDATE supplier_payments SET pay_date=@d, amount=@a, pay_mode=@m, remarks=@rem, user_id=@u WHERE pay_id=" & EditPaymentID
                    Dim editCmd As New MySqlCommand(sqlEdit, dbConn, tr)
                    editCmd.Parameters.AddWithValue("@d", dtpDate.Value)
                    editCmd.Parameters.AddWithValue("@a", amt)
                    editCmd.Parameters.AddWithValue("@m", cmbMode.Text)
                    editCmd.Parameters.AddWithValue("@rem", txtRemarks.Text)
                    editCmd.Parameters.AddWithValue("@u", CurrentUserID)
                    editCmd.ExecuteNonQuery()

                    ' Read after both balance updates, giving the final balance that the edit's
                    ' ledger row records.
                    Dim newBalCmd As New MySqlCommand("SELECT balance FROM suppliers WHERE supp_id=" & SelectedSuppID, dbConn, tr)
                    Dim currentBal As Decimal = Convert.ToDecimal(newBalCmd.ExecuteScalar)

                    ' The edit ledger row has zero debit and credit; the change shows only in its
                    ' description and in the balance column, 900 in the example above.
                    Dim sqlLedgerEdit As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance) VALUES (@sid, @date, @desc, 0, 0, @bal)"
                    Dim lgEditCmd As New MySqlCommand(sqlLedgerEdit, dbConn, tr)
                    lgEditCmd.Parameters.AddWithValue("@sid", SelectedSuppID)
                    lgEditCmd.Parameters.AddWithValue("@date", dtpDate.Value)
                    lgEditCmd.Parameters.AddWithValue("@desc", "Payment Edited (Old Amt: " & OriginalAmount & ", New Amt: " & amt & ")")
                    lgEditCmd.Parameters.AddWithValue("@bal", currentBal)
                    lgEditCmd.ExecuteNonQuery()

                Else
                    ' --- NEW MODE ---
                    Dim sqlPayment As String = "INSERT INTO supplier_payments (supp_id, pay_date, amount, pay_mode, remarks, user_id) VALUES (@sid, @date, @amt, @mode, @rem, @uid)"
                    Dim cmdPayment As New MySqlCommand(sqlPayment, dbConn, tr)
                    cmdPayment.Parameters.AddWithValue("@sid", SelectedSuppID)
                    cmdPayment.Parameters.AddWithValue("@date", dtpDate.Value)
                    cmdPayment.Parameters.AddWithValue("@amt", amt)
                    cmdPayment.Parameters.AddWithValue("@mode", cmbMode.Text)
                    cmdPayment.Parameters.AddWithValue("@rem", txtRemarks.Text)
                    cmdPayment.Parameters.AddWithValue("@uid", CurrentUserID)
                    cmdPayment.ExecuteNonQuery()

                    Dim newBalCmd As New MySqlCommand("SELECT balance FROM suppliers WHERE supp_id=" & SelectedSuppID, dbConn, tr)
                    ' The balance is read before the supplier update further down, so subtracting
                    ' amt gives the balance after payment: at 1000 with a 300 payment the ledger
                    ' records 700, matching what the update then writes.
                    Dim currentBal As Decimal = Convert.ToDecimal(newBalCmd.ExecuteScalar) - amt

                    Dim sqlLedger As String = "INSERT INTO supplier_ledger (supp_id, txn_date, description, debit, credit, balance) VALUES (@sid, @date, @desc, @deb, 0, @bal)"
                    Dim cmdLedger As New MySqlCommand(sqlLedger, dbConn, tr)
                    cmdLedger.Parameters.AddWithValue("@sid", SelectedSuppID)
                    cmdLedger.Parameters.AddWithValue("@date", dtpDate.Value)
                    cmdLedger.Parameters.AddWithValue("@desc", "Payment Out: " & cmbMode.Text)
                    cmdLedger.Parameters.AddWithValue("@deb", amt)
                    cmdLedger.Parameters.AddWithValue("@bal", currentBal)
                    cmdLedger.ExecuteNonQuery()

                    ' This update must stay after the balance read above; moving it earlier would
                    ' make the ledger take the amount off twice.
                    Dim sqlSupp As String = "UPDATE suppliers SET balance = balance - @amt WHERE supp_id=@sid"
                    Dim cmdSupp As New MySqlCommand(sqlSupp, dbConn, tr)
                    cmdSupp.Parameters.AddWithValue("@amt", amt)
                    cmdSupp.Parameters.AddWithValue("@sid", SelectedSuppID)
                    cmdSupp.ExecuteNonQuery()
                End If

                tr.Commit()

                ' The log uses the raw amount text and the label text, which includes its
                ' "Supplier: " prefix.
                LogActivity("PAYMENT_OUT", "Paid to: " & lblSuppName.Text & " | Amount: " & txtAmount.Text & " | Mode: " & cmbMode.Text)
                MsgBox("Payment Saved Successfully!", MsgBoxStyle.Information)

                ' In single-entry mode the caller gets DialogResult.OK and the form closes;
                ' otherwise the panel hides and the list reloads to show the saved payment.
                If PreSelectedSuppID > 0 Then
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                Else
                    pnlEntry.Visible = False
                    LoadPaymentHistory()
                End If
            End If
        Catch ex As Exception
            ' Any failure rolls back the whole transaction, so none of the balance, payment or
            ' ledger steps of this save take effect.
            If tr IsNot Nothing Then tr.Rollback()
            MsgBox("Error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

End Class
