Imports MySql.Data.MySqlClient
Imports System.IO

''' <summary>
''' A single form with two modes, chosen by PreSelectedCustID at load. In list mode it shows a
''' filtered payment grid with an entry panel that overlays it. In speed-entry mode it opens
''' straight into the entry panel for one customer and closes after a save or cancel. Every database
''' step opens the shared dbConn through ConnectDB and closes it through DisconnectDB. SavePayment
''' also calls helpers that do the same after it commits.
''' </summary>
Public Class frmCustomerPayment
    ' --- DATA VARIABLES ---
    Public PreSelectedCustID As Integer = 0
    ''' <summary>
    ''' The customer the entry panel will post to. It is set only by LoadCustomerDetails, and 0
    ''' means none is chosen, so SavePayment refuses to run. Edit mode also uses it for the balance
    ''' adjustments.
    ''' </summary>
    Private SelectedCustID As Integer = 0
    ''' <summary>
    ''' Holds the receipt number of the payment being edited or just created. The edit ledger
    ''' reference, the activity log, the success message and the receipt print all read it after the
    ''' save.
    ''' </summary>
    Private ReceiptNoToPrint As String = ""
    ''' <summary>
    ''' Raised only for the length of one SaveAndSharePayment call. SavePayment reads it to pass to
    ''' the thermal print and to decide whether to open the WhatsApp sender.
    ''' </summary>
    Private SendWhatsAppOnSave As Boolean = False

    ' --- CONTROLS ---
    Private pnlList As Panel
    Private pnlEntry As Panel
    Private gridHistory As DataGridView

    Private btnNew As Button
    Private btnEdit As Button
    Private btnDelete As Button

    ' --- FILTER CONTROLS ---
    Private dtpFilterFrom As DateTimePicker
    Private dtpFilterTo As DateTimePicker
    Private btnSearchCustomerHistory As Button
    Private lblFilterCustomer As Label
    ''' <summary>
    ''' 0 means the history is not filtered by customer; any other value adds a cust_id condition in
    ''' LoadPaymentHistory.
    ''' </summary>
    Private SelectedFilterCustID As Integer = 0
    Private btnFilterRefresh As Button
    Private btnPrintHistory As Button
    Private ctxMenu As ContextMenuStrip

    ' --- EDIT MODE VARIABLE ---
    Private EditPaymentID As Integer = 0
    ''' <summary>
    ''' The amount stored before editing. SavePayment adds it back to the customer balance before
    ''' taking off the new amount, so the balance reflects only the edited figure.
    ''' </summary>
    Private OriginalAmount As Decimal = 0

    ' --- INPUT CONTROLS ---
    Private txtSearch As TextBox
    Private lstSearchResults As ListBox

    Private lblCustName As Label
    Private lblCustBalance As Label

    Private txtAmount As TextBox
    Private txtRemarks As TextBox
    Private dtpDate As DateTimePicker
    Private cmbMode As ComboBox
    Private cmbReceiver As ComboBox

    Private btnSave As Button
    Private btnCancel As Button

    Private Sub frmCustomerPayment_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Removes every control already on the form before SetupLayout builds the whole UI in
        ' code.
        Me.Controls.Clear()
        ApplyTheme(Me)
        SetupLayout()
        ' Receivers must be loaded before any payment is shown, because edit loading and saving
        ' both use cmbReceiver.SelectedValue.
        LoadReceivers()

        ' A caller that sets PreSelectedCustID before showing the form gets a one-customer entry
        ' screen with no list. CancelEntry and SavePayment then close the form instead of
        ' returning to the list.
        If PreSelectedCustID > 0 Then
            ' Speed Entry Mode
            pnlList.Visible = False
            ShowEntry_New()
            ' Runs after ShowEntry_New because ShowEntry_New resets SelectedCustID to 0 and clears
            ' the labels that this call then fills.
            LoadCustomerDetails(PreSelectedCustID)

            ' Enable Enter Navigation
            SetupSpeedEntry()

            ' Start inside amount box
            Me.ActiveControl = txtAmount
        Else
            ' Normal Mode
            pnlList.Visible = True
            Call LoadPaymentHistory()
        End If
    End Sub

    ''' <summary>
    ''' Wired only in speed-entry mode. Enter moves amount → date → mode (with its list dropped
    ''' open) → receiver → remarks, and Enter in remarks clicks Save. SuppressKeyPress stops the key
    ''' from also reaching the focused control, for example as a newline or a beep.
    ''' </summary>
    Private Sub SetupSpeedEntry()
        AddHandler txtAmount.KeyDown, Sub(sender, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              dtpDate.Focus()
                                          End If
                                      End Sub

        AddHandler dtpDate.KeyDown, Sub(sender, e)
                                        If e.KeyCode = Keys.Enter Then
                                            e.SuppressKeyPress = True
                                            cmbMode.Focus()
                                            cmbMode.DroppedDown = True
                                        End If
                                    End Sub

        AddHandler cmbMode.KeyDown, Sub(sender, e)
                                        If e.KeyCode = Keys.Enter Then
                                            e.SuppressKeyPress = True
                                            cmbReceiver.Focus()
                                        End If
                                    End Sub

        AddHandler cmbReceiver.KeyDown, Sub(sender, e)
                                            If e.KeyCode = Keys.Enter Then
                                                e.SuppressKeyPress = True
                                                txtRemarks.Focus()
                                            End If
                                        End Sub

        AddHandler txtRemarks.KeyDown, Sub(sender, e)
                                           If e.KeyCode = Keys.Enter Then
                                               e.SuppressKeyPress = True
                                               ' PerformClick goes through btnSave's handler, so
                                               ' the plain SavePayment runs without the WhatsApp
                                               ' flag.
                                               btnSave.PerformClick()
                                           End If
                                       End Sub
    End Sub

#Region "UI SETUP"
    ''' <summary>
    ''' Builds every control in code. The list side is pnlList, holding the header buttons, the
    ''' filter bar and the grid. The entry side is pnlEntry, a fixed 500x600 box added straight to
    ''' the form and kept in front of the list.
    ''' </summary>
    Private Sub SetupLayout()
        Me.Text = "Customer Payments"
        Me.Size = New Size(800, 650)
        Me.BackColor = Color.WhiteSmoke
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.FormBorderStyle = FormBorderStyle.None
        ' Combined with no border and a location of 0,0, the form covers the whole screen.
        Me.WindowState = FormWindowState.Maximized

        ' 1. MAIN LIST PANEL
        pnlList = New Panel With {.Dock = DockStyle.Fill}
        Me.Controls.Add(pnlList)

        ' 2. HEADER
        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.White}
        pnlList.Controls.Add(pnlHead)

        Dim lblHeader As New Label With {.Text = "CUST PAYMENT", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Location = New Point(20, 15), .AutoSize = True}
        pnlHead.Controls.Add(lblHeader)

        ' --- TOP BUTTONS: NEW | EDIT | DELETE ---
        btnNew = New Button With {.Text = "+ NEW PAYMENT", .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Size = New Size(150, 35), .Location = New Point(210, 12), .FlatStyle = FlatStyle.Flat}
        AddHandler btnNew.Click, AddressOf OpenPayment
        pnlHead.Controls.Add(btnNew)

        btnEdit = New Button With {.Text = "✏️ EDIT", .BackColor = Color.DarkOrange, .ForeColor = Color.White, .Size = New Size(100, 35), .Location = New Point(370, 12), .FlatStyle = FlatStyle.Flat}
        AddHandler btnEdit.Click, AddressOf EditPayment_Click
        pnlHead.Controls.Add(btnEdit)

        btnDelete = New Button With {.Text = "❌ DELETE", .BackColor = Color.Crimson, .ForeColor = Color.White, .Size = New Size(120, 35), .Location = New Point(480, 12), .FlatStyle = FlatStyle.Flat}
        AddHandler btnDelete.Click, AddressOf DeletePayment_Click
        pnlHead.Controls.Add(btnDelete)

        ' 3. GRID
        gridHistory = New DataGridView With {.Dock = DockStyle.Fill, .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .EnableHeadersVisualStyles = False, .ColumnHeadersHeight = 40}
        gridHistory.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridHistory.ColumnHeadersDefaultCellStyle.ForeColor = Color.White

        ' Context Menu
        Me.ctxMenu = New ContextMenuStrip()
        ctxMenu.Items.Add("✏️ Edit Payment", Nothing, AddressOf EditPayment_Click)
        ctxMenu.Items.Add("❌ Void / Delete Payment", Nothing, AddressOf DeletePayment_Click)
        gridHistory.ContextMenuStrip = Me.ctxMenu

        pnlList.Controls.Add(gridHistory)
        ' Brought to the front so that, in docking order, the grid takes only the space left over
        ' by the top-docked header and filter panels.
        gridHistory.BringToFront()

        ' 4. FILTER PANEL
        Dim pnlFilter As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.FromArgb(240, 240, 240)}

        Dim lblF1 As New Label With {.Text = "From:", .Location = New Point(10, 15), .AutoSize = True}
        pnlFilter.Controls.Add(lblF1)

        dtpFilterFrom = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(60, 12), .Width = 110}
        ' The filter starts at the first day of the current month and runs to today, the picker's
        ' default.
        dtpFilterFrom.Value = New Date(Now.Year, Now.Month, 1)
        pnlFilter.Controls.Add(dtpFilterFrom)

        Dim lblF2 As New Label With {.Text = "To:", .Location = New Point(180, 15), .AutoSize = True}
        pnlFilter.Controls.Add(lblF2)

        dtpFilterTo = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(210, 12), .Width = 110}
        pnlFilter.Controls.Add(dtpFilterTo)

        btnSearchCustomerHistory = New Button With {
            .Text = "🔍 Select Customer",
            .Location = New Point(330, 10), .Size = New Size(130, 28),
            .BackColor = Color.DarkOrange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnSearchCustomerHistory.Click, AddressOf SelectFilterCustomer
        pnlFilter.Controls.Add(btnSearchCustomerHistory)

        lblFilterCustomer = New Label With {
            .Text = "All Customers", .Location = New Point(750, 15), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        pnlFilter.Controls.Add(lblFilterCustomer)

        btnFilterRefresh = New Button With {.Text = "🔄 Refresh", .Location = New Point(470, 10), .Size = New Size(100, 28), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        ' Refresh re-reads the grid with the current dates and customer filter. The date pickers
        ' have no change handlers, so the grid only updates when this button or a customer
        ' selection triggers a reload.
        AddHandler btnFilterRefresh.Click, Sub() Call LoadPaymentHistory()
        pnlFilter.Controls.Add(btnFilterRefresh)

        btnPrintHistory = New Button With {.Text = "🖨️ Print (Thermal)", .Location = New Point(580, 10), .Size = New Size(160, 28), .BackColor = Color.Teal, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnPrintHistory.Click, AddressOf PrintThermalHistory
        pnlFilter.Controls.Add(btnPrintHistory)

        pnlList.Controls.Add(pnlFilter)


        ' 5. ENTRY PANEL
        pnlEntry = New Panel With {.Size = New Size(500, 600), .Location = New Point((Me.Width - 500) \ 2, (Me.Height - 600) \ 2), .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Visible = False, .Anchor = AnchorStyles.None}
        Me.Controls.Add(pnlEntry)
        pnlEntry.BringToFront()

        Dim pnlEntryHead As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.FromArgb(0, 120, 215)}
        Dim lblEntryTitle As New Label With {.Text = "RECEIVE PAYMENT", .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(15, 15), .AutoSize = True}
        pnlEntryHead.Controls.Add(lblEntryTitle)
        pnlEntry.Controls.Add(pnlEntryHead)

        Dim FormFlowPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(40, 20, 0, 0)}
        pnlEntry.Controls.Add(FormFlowPanel)
        FormFlowPanel.BringToFront()

        Dim lblSearch As New Label With {.Text = "Search Customer (Name/Mobile):", .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        FormFlowPanel.Controls.Add(lblSearch)

        txtSearch = New TextBox With {.Width = 400, .Font = New Font("Segoe UI", 11), .BackColor = Color.LightYellow}
        AddHandler txtSearch.KeyUp, AddressOf Search_KeyUp
        FormFlowPanel.Controls.Add(txtSearch)

        lstSearchResults = New ListBox With {.Width = 400, .Height = 80, .Visible = False}
        AddHandler lstSearchResults.Click, AddressOf Search_Select
        FormFlowPanel.Controls.Add(lstSearchResults)

        Dim pnlCust As New Panel With {.Size = New Size(400, 60), .BackColor = Color.AliceBlue}
        lblCustName = New Label With {.Text = "Customer: -", .Location = New Point(10, 8), .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        lblCustBalance = New Label With {.Text = "Balance: AED 0.00", .Location = New Point(10, 30), .AutoSize = True, .ForeColor = Color.DarkRed, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        pnlCust.Controls.AddRange({lblCustName, lblCustBalance})
        FormFlowPanel.Controls.Add(pnlCust)

        ' Adds a bold caption above a control and sets the control's width and font, so every
        ' entry field lines up in the top-down flow panel.
        Dim AddLabeledControl = Sub(lbl As String, ByRef ctrl As Control)
                                    Dim l As New Label With {.Text = lbl, .AutoSize = True, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Margin = New Padding(0, 10, 0, 0)}
                                    FormFlowPanel.Controls.Add(l)
                                    ctrl.Width = 400
                                    ctrl.Font = New Font("Segoe UI", 10)
                                    FormFlowPanel.Controls.Add(ctrl)
                                End Sub

        txtAmount = New TextBox With {.Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        AddLabeledControl("Amount Received (AED):", txtAmount)

        dtpDate = New DateTimePicker With {.Format = DateTimePickerFormat.Short}
        AddLabeledControl("Payment Date:", dtpDate)

        cmbMode = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cmbMode.Items.AddRange({"CASH", "CARD"})
        ' Defaults to CASH. The mode is saved as the combo's text, so the stored values are
        ' exactly these item strings.
        cmbMode.SelectedIndex = 0
        AddLabeledControl("Payment Mode:", cmbMode)

        cmbReceiver = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        AddLabeledControl("Received By (Staff):", cmbReceiver)

        txtRemarks = New TextBox
        AddLabeledControl("Remarks / Reference:", txtRemarks)

        Dim btnPnl As New FlowLayoutPanel With {.AutoSize = True, .Margin = New Padding(0, 20, 0, 0)}

        btnSave = New Button With {.Text = "SAVE", .BackColor = Color.SeaGreen, .ForeColor = Color.White, .Size = New Size(120, 40), .FlatStyle = FlatStyle.Flat}
        ' The lambda drops the click arguments because SavePayment takes none.
        AddHandler btnSave.Click, Sub() Call SavePayment()
        btnPnl.Controls.Add(btnSave)

        Dim btnShare As New Button With {.Text = "WHATSAPP && SAVE", .BackColor = Color.FromArgb(37, 211, 102), .ForeColor = Color.White, .Size = New Size(170, 40), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(10, 0, 0, 0)}
        AddHandler btnShare.Click, AddressOf SaveAndSharePayment
        btnPnl.Controls.Add(btnShare)

        btnCancel = New Button With {.Text = "CANCEL", .BackColor = Color.Gray, .ForeColor = Color.White, .Size = New Size(100, 40), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(10, 0, 0, 0)}
        AddHandler btnCancel.Click, AddressOf CancelEntry
        btnPnl.Controls.Add(btnCancel)

        FormFlowPanel.Controls.Add(btnPnl)
    End Sub

    ''' <summary>
    ''' Binds the receiver list to active users, showing full_name and storing user_id. It
    ''' preselects CurrentUserID so the logged-in user is the default receiver. Any failure is
    ''' swallowed and leaves the list empty.
    ''' </summary>
    Public Sub LoadReceivers()
        Try
            If ConnectDB() Then
                Dim da As New MySqlDataAdapter("SELECT user_id, full_name FROM users WHERE is_active=1", dbConn)
                Dim dt As New DataTable
                da.Fill(dt)
                cmbReceiver.DataSource = dt
                cmbReceiver.DisplayMember = "full_name"
                cmbReceiver.ValueMember = "user_id"
                cmbReceiver.SelectedValue = CurrentUserID
            End If
        Catch
        End Try
    End Sub

    ' OPEN CUSTOMER SELECTION FOR CREATE NEW PAYMENTS
    Private Sub OpenPayment(ByVal sender As Object, ByVal e As EventArgs)
        ' Opens a separate, modal instance of this form in speed-entry mode for the chosen
        ' customer. The list in this instance is not reloaded afterwards.
        Dim f As New frmCustomerLookup
        If f.ShowDialog() = DialogResult.OK Then
            Dim payWindow As New frmCustomerPayment With {.PreSelectedCustID = f.SelectedCustID}
            payWindow.ShowDialog()
        End If
    End Sub
#End Region


#Region "EDIT & DELETE FUNCTIONALITY"
    ' --- EDIT ACTION (POPULATE FORM) ---
    Private Sub EditPayment_Click(sender As Object, e As EventArgs)
        ' Needs a selected grid row. The hidden ID column holds payment_id from
        ' LoadPaymentHistory.
        If gridHistory.CurrentRow Is Nothing Then Return

        ' Get ID
        EditPaymentID = Convert.ToInt32(gridHistory.CurrentRow.Cells("ID").Value)

        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT * FROM customer_payments WHERE payment_id=" & EditPaymentID, dbConn)
                Dim r As MySqlDataReader = cmd.ExecuteReader()

                If r.Read() Then
                    ' 1. Show Entry Panel
                    pnlEntry.Visible = True
                    pnlEntry.BringToFront() ' Brings Entry Panel to the FRONT (covering the list)

                    ' 2. Load Data
                    dtpDate.Value = Convert.ToDateTime(r("payment_date"))
                    txtAmount.Text = Convert.ToDecimal(r("amount")).ToString("N2")
                    ' Captured from the stored amount rather than the formatted text, so the later
                    ' balance revert uses the exact original value.
                    OriginalAmount = Convert.ToDecimal(r("amount"))
                    cmbMode.Text = r("payment_mode").ToString()
                    cmbReceiver.SelectedValue = Convert.ToInt32(r("received_by_user_id"))
                    txtRemarks.Text = r("remarks").ToString()

                    ReceiptNoToPrint = r("receipt_no").ToString()

                    Dim localCustId As Integer = Convert.ToInt32(r("cust_id"))
                    ' The reader is closed before LoadCustomerDetails because a MySQL connection
                    ' allows only one open data reader, and that method runs its own command on
                    ' dbConn.
                    r.Close()

                    ' Load Customer Details
                    LoadCustomerDetails(localCustId)
                Else
                    r.Close()
                End If
            End If
        Catch ex As Exception
            MsgBox("Error loading payment: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ' --- DELETE / VOID ACTION ---
    Private Sub DeletePayment_Click(sender As Object, e As EventArgs)
        If gridHistory.CurrentRow Is Nothing Then Return

        ' The default answer of the Critical/YesNo box continues. Only an explicit No stops here.
        If MsgBox("Are you sure you want to VOID this payment? This will reverse the customer's balance and remove the payment record.", MsgBoxStyle.Critical + vbYesNo) = vbNo Then Return

        Dim id As Integer = Convert.ToInt32(gridHistory.CurrentRow.Cells("ID").Value)
        Dim tx As MySqlTransaction = Nothing

        Try
            If ConnectDB() Then
                ' All four steps — read, balance restore, ledger row, delete — run in one
                ' transaction. A failure at any step rolls back the whole void, leaving the
                ' balance and the payment row untouched.
                tx = dbConn.BeginTransaction()

                ' 1. Get Payment Details
                Dim cmd As New MySqlCommand("SELECT cust_id, amount, receipt_no, payment_mode FROM customer_payments WHERE payment_id=" & id, dbConn, tx)
                Dim r As MySqlDataReader = cmd.ExecuteReader()
                ' Throwing here sends control to the catch, which rolls back the still-empty
                ' transaction and shows the message.
                If Not r.Read() Then
                    r.Close() : Throw New Exception("Payment not found.")
                End If

                Dim cust_id As Integer = Convert.ToInt32(r("cust_id"))
                Dim amount As Decimal = Convert.ToDecimal(r("amount"))
                Dim receiptNo As String = r("receipt_no").ToString()
                Dim mode As String = r("payment_mode").ToString()
                r.Close()

                ' 2. Revert Balance (Increase AR)
                Dim cmdBal As New MySqlCommand("UPDATE customers SET current_balance = current_balance + @a WHERE cust_id=@c", dbConn, tx)
                cmdBal.Parameters.AddWithValue("@a", amount)
                cmdBal.Parameters.AddWithValue("@c", cust_id)
                cmdBal.ExecuteNonQuery()

                ' 3. Get Current Balance for Ledger
                Dim cmdBalGet As New MySqlCommand("SELECT current_balance FROM customers WHERE cust_id=" & cust_id, dbConn, tx)
                Dim newBal As Decimal = Convert.ToDecimal(cmdBalGet.ExecuteScalar())

                ' 4. --- RECORD VOID IN LEDGER ---
                Dim cmdLedger As New MySqlCommand("INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) VALUES (@c, @d, 'Payment Void', @r, @desc, @a, 0, @b)", dbConn, tx)
                cmdLedger.Parameters.AddWithValue("@c", cust_id)
                cmdLedger.Parameters.AddWithValue("@d", Now)
                cmdLedger.Parameters.AddWithValue("@r", receiptNo & "-VOID") ' Appended -VOID to reference
                cmdLedger.Parameters.AddWithValue("@desc", "Payment Voided (" & mode & ")")
                cmdLedger.Parameters.AddWithValue("@a", amount) ' Shows Debit of equal amount to ZERO IT OUT
                cmdLedger.Parameters.AddWithValue("@b", newBal)
                cmdLedger.ExecuteNonQuery()

                ' 5. Delete Record
                Dim cmdDel As New MySqlCommand("DELETE FROM customer_payments WHERE payment_id=" & id, dbConn, tx)
                cmdDel.ExecuteNonQuery()

                tx.Commit()
                ' Logged and the grid reloaded only after a successful commit.
                LogActivity("PAYMENT_VOID", "Reversed Receipt: " & receiptNo & " | Amount: " & amount)
                MsgBox("Payment Voided Successfully.", MsgBoxStyle.Information)
                LoadPaymentHistory()
            End If
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            MsgBox("Error voiding payment: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub
#End Region

    Private Sub PrintThermalHistory(sender As Object, e As EventArgs)
        ' Checks the grid rather than the database, so it prints what the current filter last
        ' loaded.
        If gridHistory.Rows.Count = 0 Then
            MsgBox("No data to print.", MsgBoxStyle.Exclamation)
            Return
        End If
        ' Passes the current filter dates, the filter label text (a customer name or "All
        ' Customers"), the filter customer id and the grid itself. The final argument is the fixed
        ' party type "CUSTOMER".
        PrintPaymentHistory_Thermal(dtpFilterFrom.Value, dtpFilterTo.Value, lblFilterCustomer.Text, SelectedFilterCustID, gridHistory, "CUSTOMER")
    End Sub

    ''' <summary>
    ''' SelectedCustID is set before the query runs, so it changes even when the customer row is not
    ''' found or the read fails. In those cases the labels keep their previous text, because errors
    ''' are swallowed.
    ''' </summary>
    Public Sub LoadCustomerDetails(id As Integer)
        SelectedCustID = id
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT name, current_balance FROM customers WHERE cust_id=" & id, dbConn)
                Dim r As MySqlDataReader = cmd.ExecuteReader()
                If r.Read() Then
                    lblCustName.Text = "Customer: " & r("name").ToString
                    lblCustBalance.Text = "Balance: AED " & Convert.ToDecimal(r("current_balance")).ToString("N2")
                    ' Putting the name in the search box shows which customer is chosen. Its KeyUp
                    ' search only runs on a key press, so this does not trigger a new lookup.
                    txtSearch.Text = r("name").ToString
                End If
                r.Close()
            End If
        Catch
        End Try
    End Sub

    Public Sub LoadPaymentHistory()
        Try
            If ConnectDB() Then
                ' The trailing spaces matter because the fragments are joined directly after
                ' "WHERE 1=1 ". The 1=1 lets every filter start with AND whether or not the
                ' customer filter is present.
                Dim custFilter As String = If(SelectedFilterCustID > 0, "AND p.cust_id=" & SelectedFilterCustID & " ", "")
                ' DATE() strips the time, so both ends are inclusive whole days. A From and To
                ' both set to the same day return every payment on that day, whatever its time.
                Dim dateFilter As String = "AND DATE(p.payment_date) >= '" & dtpFilterFrom.Value.ToString("yyyy-MM-dd") & "' AND DATE(p.payment_date) <= '" & dtpFilterTo.Value.ToString("yyyy-MM-dd") & "' "
                Dim filter As String = custFilter & dateFilter

                ' The column aliases ID, Customer and Amount are the names the grid formatting
                ' below relies on. EditPayment_Click and DeletePayment_Click also read the hidden
                ' ID column by that name.
                Dim sql As String = "SELECT p.payment_id as 'ID', p.payment_date as 'Date', c.name as 'Customer', " &
                                    "p.receipt_no as 'Rec #', p.amount as 'Amount', " &
                                    "p.payment_mode as 'Mode', u.full_name as 'Receiver' " &
                                    "FROM customer_payments p " &
                                    "JOIN customers c ON p.cust_id = c.cust_id " &
                                    "JOIN users u ON p.received_by_user_id = u.user_id " &
                                    "WHERE 1=1 " & filter &
                                    "ORDER BY p.payment_date DESC"

                Dim da As New MySqlDataAdapter(sql, dbConn)
                Dim dt As New DataTable
                da.Fill(dt)
                gridHistory.DataSource = dt

                ' Formatting is applied after binding, when the aliased columns exist. ID is
                ' hidden but kept in the row for edit and void.
                If gridHistory.Columns.Count > 0 Then
                    gridHistory.Columns("Amount").DefaultCellStyle.Format = "N2"
                    gridHistory.Columns("Customer").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    gridHistory.Columns("ID").Visible = False
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the lookup clears the customer filter back to all customers instead of keeping
    ''' the previous one. Both paths reload the grid.
    ''' </summary>
    Private Sub SelectFilterCustomer(sender As Object, e As EventArgs)
        Dim f As New frmCustomerLookup
        If f.ShowDialog() = DialogResult.OK Then
            Dim newFilterCustID As Integer = f.SelectedCustID
            Try
                If ConnectDB() Then
                    Dim name As String = Convert.ToString(New MySqlCommand("SELECT name FROM customers WHERE cust_id=" & newFilterCustID, dbConn).ExecuteScalar())
                    SelectedFilterCustID = newFilterCustID
                    lblFilterCustomer.Text = name
                    ' LoadPaymentHistory is called while this method's connection is open, and its
                    ' own Finally disconnects before this method's Finally runs.
                    LoadPaymentHistory()
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                DisconnectDB()
            End Try
        Else
            SelectedFilterCustID = 0
            lblFilterCustomer.Text = "All Customers"
            LoadPaymentHistory()
        End If
    End Sub

    ''' <summary>
    ''' Resets every edit-mode field (EditPaymentID and OriginalAmount to 0) so the next save is an
    ''' insert. It also clears the chosen customer. The date, mode and receiver keep whatever values
    ''' they last had.
    ''' </summary>
    Public Sub ShowEntry_New()
        pnlEntry.Visible = True
        pnlEntry.BringToFront()
        SelectedCustID = 0
        EditPaymentID = 0
        OriginalAmount = 0
        txtSearch.Clear()
        txtAmount.Clear()
        txtRemarks.Clear()
        lblCustName.Text = "Customer: -"
        lblCustBalance.Text = "Balance: -"
        lstSearchResults.Visible = False
    End Sub

    Public Sub CancelEntry()
        ' In speed-entry mode there is no list to return to, so cancelling closes the form.
        If PreSelectedCustID > 0 Then
            Me.Close()
        Else
            pnlEntry.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Raises the flag only around this one save. The flag is also cleared when validation stops
    ''' SavePayment early or the user answers No, so a later plain save never sends a message.
    ''' </summary>
    Public Sub SaveAndSharePayment()
        SendWhatsAppOnSave = True
        SavePayment()
        SendWhatsAppOnSave = False
    End Sub

    ''' <summary>
    ''' Checks run in order before any database work: a customer must be chosen, then
    ''' GetSafeDec(txtAmount.Text) must be above 0, then the user must confirm.
    ''' </summary>
    Public Sub SavePayment()
        If SelectedCustID = 0 Then
            MsgBox("Select Customer")
            Return
        End If
        Dim amt As Decimal = GetSafeDec(txtAmount.Text)
        If amt <= 0 Then
            MsgBox("Enter valid amount")
            Return
        End If
        If MsgBox("Save Payment?", vbQuestion + vbYesNo) = vbNo Then Return

        Dim tx As MySqlTransaction = Nothing

        Try
            If ConnectDB() Then
                ' Both branches write the payment, the balance change and a ledger row inside this
                ' transaction, so they commit or roll back together.
                tx = dbConn.BeginTransaction()

                If EditPaymentID > 0 Then
                    ' --- EDIT MODE ---
                    Dim cmdOrig As New MySqlCommand("SELECT cust_id FROM customer_payments WHERE payment_id=@id", dbConn, tx)
                    cmdOrig.Parameters.AddWithValue("@id", EditPaymentID)
                    Dim origCustID As Integer = Convert.ToInt32(cmdOrig.ExecuteScalar())
                    Dim cmdRevert As New MySqlCommand("UPDATE customers SET current_balance = current_balance + @oa WHERE cust_id = @c", dbConn, tx)
                    cmdRevert.Parameters.AddWithValue("@oa", OriginalAmount)
                    cmdRevert.Parameters.AddWithValue("@c", origCustID)
                    cmdRevert.ExecuteNonQuery()

                    Dim cmdNew As New MySqlCommand("UPDATE customers SET current_balance = current_balance - @na WHERE cust_id = @c", dbConn, tx)
                    cmdNew.Parameters.AddWithValue("@na", amt)
                    cmdNew.Parameters.AddWithValue("@c", SelectedCustID)
                    cmdNew.ExecuteNonQuery()

                    Dim sql As String = "UPDATE customer_payments SET payment_date=@d, cust_id=@c, amount=@a, payment_mode=@m, received_by_user_id=@rv, remarks=@rem WHERE payment_id=" & EditPaymentID
                    Dim cmdP As New MySqlCommand(sql, dbConn, tx)
                    cmdP.Parameters.AddWithValue("@c", SelectedCustID)
                    cmdP.Parameters.AddWithValue("@d", dtpDate.Value)
                    cmdP.Parameters.AddWithValue("@a", amt)
                    cmdP.Parameters.AddWithValue("@m", cmbMode.Text)
                    cmdP.Parameters.AddWithValue("@rv", cmbReceiver.SelectedValue)
                    cmdP.Parameters.AddWithValue("@rem", txtRemarks.Text)
                    cmdP.ExecuteNonQuery()

                    ' --- ADD LEDGER ENTRY FOR EDIT ---
                    Dim newBal As Decimal = Convert.ToDecimal(New MySqlCommand("SELECT current_balance FROM customers WHERE cust_id=" & SelectedCustID, dbConn, tx).ExecuteScalar())
                    ' The edit ledger row carries zero debit and zero credit. It records only the
                    ' resulting balance, with the old and new amounts written in its description.
                    Dim cmdLog As New MySqlCommand("INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) VALUES (@c, @d, 'Payment Edit', @r, @desc, 0, 0, @b)", dbConn, tx)
                    cmdLog.Parameters.AddWithValue("@c", SelectedCustID)
                    cmdLog.Parameters.AddWithValue("@d", dtpDate.Value)
                    cmdLog.Parameters.AddWithValue("@r", ReceiptNoToPrint & "-EDIT")
                    cmdLog.Parameters.AddWithValue("@desc", "Payment Edited (Old Amt: " & OriginalAmount & ", New Amt: " & amt & ")")
                    cmdLog.Parameters.AddWithValue("@b", newBal)
                    cmdLog.ExecuteNonQuery()

                Else
                    ' --- CREATE MODE ---
                    Dim newReceiptNo As String = "RCP-" & Now.ToString("yyyyMMdd-HHmmss")
                    ReceiptNoToPrint = newReceiptNo

                    Dim sql As String = "INSERT INTO customer_payments (receipt_no, payment_date, cust_id, amount, payment_mode, received_by_user_id, entered_by_user_id, remarks) VALUES (@r, @d, @c, @a, @m, @rv, @e, @rem)"
                    Dim cmd As New MySqlCommand(sql, dbConn, tx)
                    cmd.Parameters.AddWithValue("@r", newReceiptNo)
                    cmd.Parameters.AddWithValue("@d", dtpDate.Value)
                    cmd.Parameters.AddWithValue("@c", SelectedCustID)
                    cmd.Parameters.AddWithValue("@a", amt)
                    cmd.Parameters.AddWithValue("@m", cmbMode.Text)
                    cmd.Parameters.AddWithValue("@rv", cmbReceiver.SelectedValue)
                    cmd.Parameters.AddWithValue("@e", CurrentUserID)
                    cmd.Parameters.AddWithValue("@rem", txtRemarks.Text)
                    cmd.ExecuteNonQuery()

                    ' A payment lowers what the customer owes. For example, a balance of 1,200
                    ' with a payment of 200 becomes 1,000.
                    Dim cmdBal As New MySqlCommand("UPDATE customers SET current_balance = current_balance - @a WHERE cust_id = @c", dbConn, tx)
                    cmdBal.Parameters.AddWithValue("@a", amt)
                    cmdBal.Parameters.AddWithValue("@c", SelectedCustID)
                    cmdBal.ExecuteNonQuery()

                    Dim newBal As Decimal = Convert.ToDecimal(New MySqlCommand("SELECT current_balance FROM customers WHERE cust_id=" & SelectedCustID, dbConn, tx).ExecuteScalar())
                    ' Recorded as a credit equal to the payment, with the balance re-read after
                    ' the update (1,000 in the example above).
                    Dim cmdLog As New MySqlCommand("INSERT INTO customer_ledger (cust_id, txn_date, txn_type, reference_no, description, debit, credit, balance) VALUES (@c, @d, 'Payment', @r, @desc, 0, @a, @b)", dbConn, tx)
                    cmdLog.Parameters.AddWithValue("@c", SelectedCustID)
                    cmdLog.Parameters.AddWithValue("@d", dtpDate.Value)
                    cmdLog.Parameters.AddWithValue("@r", newReceiptNo)
                    cmdLog.Parameters.AddWithValue("@desc", "Payment Received (" & cmbMode.Text & ")")
                    cmdLog.Parameters.AddWithValue("@a", amt)
                    cmdLog.Parameters.AddWithValue("@b", newBal)
                    cmdLog.ExecuteNonQuery()
                End If

                tx.Commit()
                ' Cleared right after commit so that an exception in the later logging, printing
                ' or WhatsApp steps does not try to roll back a committed transaction in the
                ' catch.
                tx = Nothing
                LogActivity("PAYMENT_IN", "Receipt: " & ReceiptNoToPrint & " | Customer: " & lblCustName.Text & " | Amount: " & txtAmount.Text)

                MsgBox("Payment Saved Successfully!" & vbCrLf & "Receipt No: " & ReceiptNoToPrint, MsgBoxStyle.Information)

                ' POP UP THE PAYMENT IMAGE
                ' A save path is passed only when bills are saved locally
                Dim sPath As String = ""
                ' Takes the name back out of the label that LoadCustomerDetails filled, dropping
                ' its "Customer: " prefix.
                Dim customerName As String = lblCustName.Text.Replace("Customer: ", "").Trim()

                If My.Settings.SaveBillsLocally Then
                    ' Removes the characters \ / : * ? " < > | from the customer name so it can be
                    ' a folder name. For example, a bill folder setting of "D:\Bills\" and a
                    ' customer "A/B Traders" give D:\Bills\AB Traders\ plus the receipt number and
                    ' .png.
                    Dim cleanFolder As String = System.Text.RegularExpressions.Regex.Replace(customerName, "[\\/:*?""<>|]", "").Trim()
                    ' An empty folder setting falls back to the built-in folder. Trailing
                    ' backslashes are trimmed so the join below never doubles them.
                    Dim basePath As String = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder).TrimEnd("\"c)
                    Dim fullFolderPath As String = Path.Combine(basePath, cleanFolder)
                    If Not Directory.Exists(fullFolderPath) Then Directory.CreateDirectory(fullFolderPath)
                    sPath = Path.Combine(fullFolderPath, ReceiptNoToPrint.Replace(":", "-") & ".png")
                End If

                ' An empty sPath is passed when bills are not saved locally. The amount is parsed
                ' again from the text box, which the earlier validation already accepted.
                ExecutePaymentThermalPrint(ReceiptNoToPrint, customerName, GetSafeDec(txtAmount.Text), dtpDate.Value, cmbMode.Text, txtRemarks.Text, True, SendWhatsAppOnSave, sPath)

                ' --- FIRE WHATSAPP ONLY IF TRIGGERED ---
                If SendWhatsAppOnSave Then
                    ' Called before any reset of the entry state, so SelectedCustID and txtAmount
                    ' still hold this payment's customer and amount.
                    LaunchWhatsAppOnly()
                    SendWhatsAppOnSave = False ' Reset flag
                End If

                ' Speed-entry mode reports OK to its caller and closes. List mode hides the
                ' overlay and reloads the grid to show the change.
                If PreSelectedCustID > 0 Then
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                Else
                    pnlEntry.Visible = False
                    LoadPaymentHistory()
                End If

            End If
        Catch ex As Exception
            ' Only reached with a live transaction when the failure happened before the commit.
            If tx IsNot Nothing Then tx.Rollback()
            MsgBox("Error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the chosen customer's phone, normalizes it to digits with a leading 971, builds a
    ''' web WhatsApp URL with the amount, and hands the URL, phone and text to the modal sender
    ''' form. All errors end in a warning message, so the already committed save stands.
    ''' </summary>
    Private Sub LaunchWhatsAppOnly()
        Try
            ' 1. Get Phone Number
            Dim phone As String = ""
            If ConnectDB() Then
                Using cmdP As New MySqlCommand("SELECT phone FROM customers WHERE cust_id=" & SelectedCustID, dbConn)
                    Dim res = cmdP.ExecuteScalar()
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                        phone = res.ToString().Trim()
                    End If
                End Using
                ' Disconnected here because SavePayment's Finally runs only after this whole
                ' method has returned.
                DisconnectDB()
            End If

            ' 2. Format Phone
            If phone.StartsWith("05") Then phone = "971" & phone.Substring(1)
            If phone.Trim() = "" Then phone = ""

            ' 3. Format Text (NO IMAGE UPLOAD)
            Dim msgText As String = "Payment Received: AED " & GetSafeDec(txtAmount.Text).ToString("N2") & "%0A"

            Dim finalPhone As String = System.Text.RegularExpressions.Regex.Replace(phone, "[^0-9]", "")
            ' A 9-digit number without the prefix also gets it. For example, "50-123-4567" becomes
            ' "501234567" and then "971501234567". Any other length is left unchanged.
            If Not finalPhone.StartsWith("971") AndAlso finalPhone.Length = 9 Then finalPhone = "971" & finalPhone

            ' Pure WhatsApp URL
            Dim waUrl As String = "https://web.whatsapp.com/send?phone=" & finalPhone & "&text=" & msgText

            ' 4. Launch the automated sender popup
            Dim waForm As New frmWhatsAppWait()
            waForm.TargetUrl = waUrl
            waForm.TargetPhone = finalPhone
            waForm.TargetText = msgText
            waForm.ShowDialog()

        Catch ex As Exception
            MsgBox("Error Launching WhatsApp: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub Search_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim kw As String = txtSearch.Text.Trim()
        ' Searches start at two characters after trimming. Anything shorter hides the result list.
        If kw.Length < 2 Then
            lstSearchResults.Visible = False
            Exit Sub
        End If
        Try
            If ConnectDB() Then
                ' Matches the keyword anywhere in the name or phone, and returns at most 5
                ' customers. For example, "ab" finds any name or phone containing "ab".
                Dim da As New MySqlDataAdapter("SELECT cust_id, name, current_balance FROM customers WHERE name LIKE @k OR phone LIKE @k LIMIT 5", dbConn)
                da.SelectCommand.Parameters.AddWithValue("@k", "%" & kw & "%")
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    lstSearchResults.DataSource = dt
                    lstSearchResults.DisplayMember = "name"
                    lstSearchResults.ValueMember = "cust_id"
                    lstSearchResults.Visible = True
                Else
                    lstSearchResults.Visible = False
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The list is bound to a DataTable, so each item is a DataRowView. Clicking empty space leaves
    ''' SelectedIndex at -1 and does nothing.
    ''' </summary>
    Private Sub Search_Select(ByVal sender As Object, ByVal e As EventArgs)
        If lstSearchResults.SelectedIndex <> -1 Then
            Dim row As DataRowView = CType(lstSearchResults.SelectedItem, DataRowView)
            LoadCustomerDetails(CInt(row("cust_id")))
            lstSearchResults.Visible = False
        End If
    End Sub
End Class
