Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Text

Public Class frmCustomer
    ' --- PUBLIC CONTROL VARIABLES ---
    Public IsDialogMode As Boolean = False
    ''' <summary>
    ''' IsDialogMode and these two IDs let another form open this one as a single-customer popup.
    ''' NewlyCreatedID is written only by SaveCustomer after an insert in dialog mode, from the
    ''' command's LastInsertedId. It stays 0 after an edit or a cancel, so the caller should read it
    ''' only when the dialog closes with OK.
    ''' </summary>
    Public NewlyCreatedID As Integer = 0

    ' --- COMPONENTS ---
    Private pnlList, pnlEntry As Panel
    ''' <summary>
    ''' The grid is bound to the DataTable that LoadCustomers returns. Its hidden cust_id column is
    ''' how ShowEntry_Edit and DeleteCustomer find the selected customer's ID.
    ''' </summary>
    Private gridCustomers As DataGridView
    Private txtSearch As TextBox

    ' --- ENTRY CONTROLS ---
    Private btnAdd, btnEdit, btnDelete, btnRefresh, btnImport, btnExport As Button
    Private cmbDefPayment As ComboBox
    Private txtName, txtPhone, txtTRN As TextBox
    Private txtAddress As TextBox
    Private txtLimit, txtOpeningBal As TextBox
    Private btnSave, btnCancel As Button
    ''' <summary>
    ''' 0 means the entry panel is in insert mode; any other value is the customer being updated.
    ''' ShowEntry_New resets it, and LoadCustomerForEdit sets it only when the row is actually
    ''' found. SaveCustomer chooses between INSERT and UPDATE from it.
    ''' </summary>
    Private CurrentCustID As Integer = 0
    ''' <summary>
    ''' Read only in the Load handler, and only when IsDialogMode is True. A positive value opens
    ''' the popup in edit mode for that customer; 0 opens it as a new-customer form.
    ''' </summary>
    Public PreloadedCustID As Integer = 0
    ''' <summary>
    ''' Stops SetupLayout from building the controls twice. That could happen when
    ''' LoadCustomerForEdit runs before the form's Load event, because both paths call
    ''' SetupLayoutInternal.
    ''' </summary>
    Private IsLayoutSetup As Boolean = False ' Flag to track setup status

    ' ==========================================
    ' 1. LOAD AND FORM SETUP
    ' ==========================================
    Private Sub SetupLayoutInternal()
        ' Whichever of Load or LoadCustomerForEdit runs first builds the controls. The later call
        ' is then a no-op, so no second set of panels is added.
        If Not IsLayoutSetup Then
            SetupLayout()
            IsLayoutSetup = True
        End If
    End Sub

    ''' <summary>
    ''' The controls are created in code, so the layout must exist before ApplyTheme(Me) runs over
    ''' the form's controls. In dialog mode LoadCustomers is never called, so the grid stays unbound
    ''' and only the entry panel is used.
    ''' </summary>
    Private Sub frmCustomer_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        SetupLayoutInternal()

        ApplyTheme(Me)

        If IsDialogMode Then
            ' 1. HIDE LIST
            pnlList.Visible = False

            ' 2. CONFIGURE FORM TO FIT ONLY ENTRY PANEL
            ' Width: 450 (Panel) + 20 (Padding) + 16 (Border) = ~500
            ' Height: 680
            Me.Size = New Size(500, 680)

            ' 3. ANCHOR PANEL TO TOP LEFT
            pnlEntry.Location = New Point(0, 0) ' Pin to corner
            ' Fill docking overrides the Right dock and 450 width set in SetupLayout, so the entry
            ' panel takes the whole popup.
            pnlEntry.Dock = DockStyle.Fill      ' Make it fill the popup

            ' 4. SETUP BASED ON MODE
            If PreloadedCustID > 0 Then
                Me.Text = "Edit Customer"
                ' The panel is shown explicitly because LoadCustomerForEdit only fills fields and
                ' never changes visibility.
                LoadCustomerForEdit(PreloadedCustID)
                pnlEntry.Visible = True
            Else
                Me.Text = "Add New Customer"
                ShowEntry_New()
            End If

        Else
            ' Standard Full Page Mode
            LoadCustomers("")
        End If
    End Sub

    ''' <summary>
    ''' Builds every control at run time; the designer file contributes only the form's size and
    ''' caption. pnlList is added first with Fill and pnlEntry afterwards with Right docking, so the
    ''' entry panel takes 450 pixels on the right and the list keeps the rest. pnlEntry starts
    ''' hidden.
    ''' </summary>
    Private Sub SetupLayout()
        Me.Text = "Customer Management"
        Me.Size = New Size(1100, 700)
        Me.BackColor = Color.WhiteSmoke
        Me.StartPosition = FormStartPosition.CenterScreen

        ' --- LEFT PANEL: CUSTOMER LIST ---
        pnlList = New Panel With {
            .Dock = DockStyle.Fill
        }
        Me.Controls.Add(pnlList)

        ' Toolbar
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.White}
        pnlList.Controls.Add(pnlTop)

        ' Title
        Dim lblTitle As New Label With {.Text = "CUSTOMERS", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.FromArgb(64, 64, 64), .Location = New Point(20, 15), .AutoSize = True}
        pnlTop.Controls.Add(lblTitle)

        ' Search Box
        Dim lblLoc As New Label With {.Text = "Search:", .Location = New Point(160, 20), .AutoSize = True}
        pnlTop.Controls.Add(lblLoc)

        txtSearch = New TextBox With {.Location = New Point(210, 18), .Width = 200, .Font = New Font("Segoe UI", 10)}
        ' Every keystroke runs a new database query. Clearing the box passes an empty string,
        ' which switches LoadCustomers back to the full, ordered list.
        AddHandler txtSearch.TextChanged, Sub() LoadCustomers(txtSearch.Text)
        pnlTop.Controls.Add(txtSearch)

        ' The toolbar buttons are 100 wide and placed 110 apart (440, 550 and so on up to 990).
        ' Each leaves a 10-pixel gap, and all share CreateButton's fixed top of 12 inside the
        ' 60-high toolbar.
        btnRefresh = CreateButton("🔄 REFRESH", Color.FromArgb(50, 50, 60), 440, pnlTop)
        AddHandler btnRefresh.Click, Sub() LoadCustomers("")

        btnAdd = CreateButton("＋ NEW", Color.SeaGreen, 550, pnlTop)
        AddHandler btnAdd.Click, Sub() ShowEntry_New()

        btnEdit = CreateButton("✎ EDIT", Color.Orange, 660, pnlTop)
        AddHandler btnEdit.Click, Sub() ShowEntry_Edit()

        btnDelete = CreateButton("🗑 DELETE", Color.IndianRed, 770, pnlTop)
        AddHandler btnDelete.Click, Sub() DeleteCustomer()

        btnExport = CreateButton("📤 EXPORT", Color.FromArgb(40, 44, 52), 880, pnlTop)
        ' Export and Import take (sender, e) signatures, so they are wired with AddressOf. The
        ' other buttons use lambdas that call parameterless methods.
        AddHandler btnExport.Click, AddressOf ExportToCSV

        btnImport = CreateButton("📥 IMPORT", Color.FromArgb(0, 120, 215), 990, pnlTop)
        AddHandler btnImport.Click, AddressOf ImportFromCSV
        ' Grid
        gridCustomers = New DataGridView With {.Dock = DockStyle.Fill, .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .EnableHeadersVisualStyles = False}
        gridCustomers.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridCustomers.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridCustomers.ColumnHeadersHeight = 40
        gridCustomers.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        gridCustomers.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 245, 250)
        pnlList.Controls.Add(gridCustomers)
        ' WinForms docks controls in reverse z-order. Bringing the Fill grid to the front makes it
        ' dock last, so it takes only the space left under the 60-pixel toolbar instead of sliding
        ' beneath it.
        gridCustomers.BringToFront()

        ' --- RIGHT PANEL: ENTRY FORM ---
        pnlEntry = New Panel With {.Dock = DockStyle.Right, .Width = 450, .BackColor = Color.White}
        Me.Controls.Add(pnlEntry)

        Dim lblEntryTitle As New Label With {.Text = "Customer Details", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Location = New Point(20, 20), .AutoSize = True}
        pnlEntry.Controls.Add(lblEntryTitle)

        ' Fields
        Dim lblName As New Label With {.Text = "Shop Name *:", .Location = New Point(30, 70), .AutoSize = True}
        pnlEntry.Controls.Add(lblName)
        txtName = New TextBox With {.Location = New Point(150, 68), .Width = 250}
        pnlEntry.Controls.Add(txtName)

        Dim lblPhone As New Label With {.Text = "Mobile / Phone:", .Location = New Point(30, 120), .AutoSize = True}
        pnlEntry.Controls.Add(lblPhone)
        txtPhone = New TextBox With {.Location = New Point(150, 118), .Width = 250}
        pnlEntry.Controls.Add(txtPhone)

        ' Tip Label
        Dim lblTip As New Label With {
        .Text = "Ex: 971501234567 (Country code + Number)",
        .Location = New Point(150, 145),
        .AutoSize = True,
        .ForeColor = Color.DimGray,
        .Font = New Font("Segoe UI", 8, FontStyle.Italic)
    }
        pnlEntry.Controls.Add(lblTip)


        Dim lblTRN As New Label With {.Text = "TRN Number:", .Location = New Point(30, 170), .AutoSize = True}
        pnlEntry.Controls.Add(lblTRN)
        txtTRN = New TextBox With {.Location = New Point(150, 168), .Width = 250}
        pnlEntry.Controls.Add(txtTRN)

        Dim lblAddress As New Label With {.Text = "Address:", .Location = New Point(30, 220), .AutoSize = True}
        pnlEntry.Controls.Add(lblAddress)
        txtAddress = New TextBox With {.Location = New Point(150, 218), .Width = 250, .Multiline = True, .Height = 50}
        pnlEntry.Controls.Add(txtAddress)

        Dim lblLimit As New Label With {.Text = "Credit Limit:", .Location = New Point(30, 290), .AutoSize = True}
        pnlEntry.Controls.Add(lblLimit)
        ' This "0.00" is only the initial text. ShowEntry_New replaces it with 5000 every time a
        ' new customer is started.
        txtLimit = New TextBox With {.Location = New Point(150, 288), .Width = 100, .Text = "0.00"}
        pnlEntry.Controls.Add(txtLimit)

        Dim lblOpening As New Label With {.Text = "Opening Bal.:", .Location = New Point(30, 340), .AutoSize = True}
        pnlEntry.Controls.Add(lblOpening)
        txtOpeningBal = New TextBox With {.Location = New Point(150, 338), .Width = 100, .Text = "0.00"}
        pnlEntry.Controls.Add(txtOpeningBal)


        ' Default Payment
        Dim lblPay As New Label With {.Text = "Def. Payment:", .Location = New Point(30, 390), .AutoSize = True}
        pnlEntry.Controls.Add(lblPay)
        ' DropDownList restricts the value to the listed items. SaveCustomer stores
        ' cmbDefPayment.Text directly, so only CASH or CREDIT can be written from this screen.
        cmbDefPayment = New ComboBox With {.Location = New Point(150, 388), .Width = 150, .DropDownStyle = ComboBoxStyle.DropDownList}
        pnlEntry.Controls.Add(cmbDefPayment)
        cmbDefPayment.Items.Add("CASH")
        cmbDefPayment.Items.Add("CREDIT")
        cmbDefPayment.SelectedIndex = 0

        ' Buttons
        btnSave = New Button With {.Text = "💾 SAVE", .Location = New Point(150, 450), .Size = New Size(115, 40), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        pnlEntry.Controls.Add(btnSave)

        btnCancel = New Button With {.Text = "✖ CANCEL", .Location = New Point(285, 450), .Size = New Size(115, 40), .BackColor = Color.Gray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        pnlEntry.Controls.Add(btnCancel)

        ' Kept hidden until ShowEntry_New, ShowEntry_Edit or dialog-mode loading makes it visible.
        pnlEntry.Visible = False

        AddHandler btnSave.Click, Sub() SaveCustomer()
        AddHandler btnCancel.Click, Sub() CancelEntry()
    End Sub

    ' ==========================================
    ' 2. FUNCTION LOGIC
    ' ==========================================

    Public Function CreateButton(ByVal text As String, ByVal bg As Color, ByVal x As Integer, ByVal p As Panel) As Button
        ' Puts the button at the given x and a fixed y of 12, adds it to the panel and returns it
        ' so the caller can attach a Click handler.
        Dim b As New Button With {.Text = text, .BackColor = bg, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Size = New Size(100, 35), .Location = New Point(x, 12), .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        p.Controls.Add(b) : Return b
    End Function

    ''' <summary>
    ''' Runs only when ConnectDB() returns True. An empty term lists all active customers newest
    ''' first. A non-empty term matches the term anywhere in name or phone, because it is wrapped in
    ''' % wildcards; for example "050" matches any phone containing 050. Search results carry no
    ''' ORDER BY.
    ''' </summary>
    Public Sub LoadCustomers(searchTerm As String)
        Try
            If ConnectDB() Then
                Dim sql As String = ""
                If searchTerm = "" Then
                    sql = "SELECT * FROM customers WHERE is_active = 1 ORDER BY cust_id DESC"
                Else
                    sql = "SELECT * FROM customers WHERE is_active = 1 AND (name LIKE @k OR phone LIKE @k)"
                End If

                Dim cmd As New MySqlCommand(sql, dbConn)
                ' The search term is passed as a parameter, so quotes or % typed into the box are
                ' treated as text inside the pattern rather than as SQL.
                cmd.Parameters.AddWithValue("@k", "%" & searchTerm & "%")
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim table As New DataTable
                adapter.Fill(table)
                gridCustomers.DataSource = table

                ' These lookups by column name depend on SELECT * returning cust_id,
                ' current_balance, name and credit_limit from the customers table. The grid's
                ' Columns collection is rebuilt from the table on each bind, so the formatting is
                ' reapplied every time. "N2" shows the balance with two decimals.
                gridCustomers.Columns("cust_id").Visible = False
                gridCustomers.Columns("current_balance").DefaultCellStyle.Format = "N2"
                gridCustomers.Columns("name").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                gridCustomers.Columns("name").HeaderText = "Customer Name"
                gridCustomers.Columns("credit_limit").HeaderText = "Limit"
                gridCustomers.Columns("current_balance").HeaderText = "Balance"
            End If
        Catch : End Try
    End Sub
    ''' <summary>
    ''' Resetting CurrentCustID to 0 makes the next SaveCustomer an INSERT. This is what turns the
    ''' shared entry panel from edit into add mode.
    ''' </summary>
    Public Sub ShowEntry_New()
        ' 1. RESET ID
        CurrentCustID = 0

        ' 2. CLEAR FIELDS
        txtName.Clear()
        txtPhone.Clear()
        txtTRN.Clear()
        txtAddress.Clear()
        ' The same 5000 default is used for imported rows whose limit field is blank.
        txtLimit.Text = "5000"              ' Default Limit
        txtOpeningBal.Text = "0.00"
        ' Re-enabled here because LoadCustomerForEdit may have locked it for a customer whose
        ' balance had already moved.
        txtOpeningBal.Enabled = True
        If cmbDefPayment.Items.Count > 0 Then cmbDefPayment.SelectedIndex = 0

        ' 3. SHOW PANEL
        pnlEntry.Visible = True
        pnlEntry.BringToFront()
    End Sub

    Public Sub ShowEntry_Edit()
        ' FullRowSelect is on, so SelectedRows holds the highlighted row. Only the first selected
        ' row is edited.
        If gridCustomers.SelectedRows.Count = 0 Then
            MsgBox("Select row to edit.")
            Return
        End If

        ' LoadCustomerForEdit sets CurrentCustID only when the row is found. Saving after a failed
        ' load therefore uses whatever ID was there before.
        Dim id As Integer = CInt(gridCustomers.SelectedRows(0).Cells("cust_id").Value)
        LoadCustomerForEdit(id)
        pnlEntry.Visible = True
        pnlEntry.BringToFront()
    End Sub

    ''' <summary>
    ''' In dialog mode, cancelling closes the popup with DialogResult.Cancel, so the caller sees no
    ''' new customer. In list mode it just hides the panel and leaves the grid untouched.
    ''' </summary>
    Public Sub CancelEntry()
        If IsDialogMode Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Else
            pnlEntry.Visible = False
        End If
    End Sub

    Public Sub LoadCustomerForEdit(ByVal id As Integer)
        ' Callers may use this method before the form has loaded, so the text boxes are created
        ' first if needed.
        SetupLayoutInternal()
        Try
            If ConnectDB() Then
                Using cmd As New MySqlCommand("SELECT * FROM customers WHERE cust_id=" & id, dbConn)
                    Using reader As MySqlDataReader = cmd.ExecuteReader() ' Started "Using" block for Reader
                        If reader.Read() Then
                            ' If no row matches, nothing below runs. The fields keep their
                            ' previous contents and CurrentCustID keeps its previous value.
                            CurrentCustID = id

                            txtName.Text = reader("name").ToString()
                            txtPhone.Text = reader("phone").ToString()
                            txtTRN.Text = reader("trn").ToString()
                            txtAddress.Text = reader("address").ToString()
                            ' credit_limit is shown with its default ToString formatting. It is
                            ' converted back through GetSafeDec when saved.
                            txtLimit.Text = reader("credit_limit").ToString()

                            Dim curBal As Decimal = 0
                            Dim openBal As Decimal = 0
                            ' A NULL balance is treated as 0. Two NULLs therefore compare equal,
                            ' and the opening balance stays editable.
                            If Not IsDBNull(reader("current_balance")) Then curBal = Convert.ToDecimal(reader("current_balance"))
                            If Not IsDBNull(reader("opening_balance")) Then openBal = Convert.ToDecimal(reader("opening_balance"))

                            txtOpeningBal.Text = openBal.ToString("N2")
                            ' The opening balance can be edited only while current_balance still
                            ' equals opening_balance. For example, with opening 200 and current
                            ' 200 the box is enabled; once current becomes 350 it is locked.
                            ' SaveCustomer checks this Enabled flag to decide whether to write the
                            ' balance columns at all.
                            txtOpeningBal.Enabled = (curBal = openBal)

                            ' NULL or empty default_payment falls back to the first item, CASH.
                            ' Otherwise the stored text selects the matching list item.
                            If Not IsDBNull(reader("default_payment")) AndAlso reader("default_payment").ToString() <> "" Then
                                cmbDefPayment.Text = reader("default_payment").ToString()
                            Else
                                cmbDefPayment.SelectedIndex = 0
                            End If
                        End If
                    End Using ' Close Reader
                End Using ' Close Command
            End If
        Catch ex As Exception
            MsgBox("Error loading customer data: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Public Sub SaveCustomer()
        ' Decided before saving because CurrentCustID is 0 for a new customer. The log entry then
        ' records an add or an edit to match the SQL that runs.
        Dim logAction As String = If(CurrentCustID > 0, "CUST_EDIT", "CUST_ADD")
        If txtName.Text.Trim() = "" Then
            MsgBox("Name Required", MsgBoxStyle.Exclamation) : Return
        End If

        Try
            If ConnectDB() Then

                Dim sql As String

                ' A new customer's current_balance and opening_balance both receive @ob, so they
                ' start out equal. This equality is what keeps the opening balance editable in
                ' LoadCustomerForEdit.
                If CurrentCustID = 0 Then
                    ' INSERT MODE
                    sql = "INSERT INTO customers (name, phone, trn, address, credit_limit, current_balance, opening_balance, default_payment) " &
                          "VALUES (@n, @p, @t, @a, @l, @ob, @ob, @d)"
                Else
                    ' UPDATE MODE
                    sql = "UPDATE customers SET name=@n, phone=@p, trn=@t, address=@a, credit_limit=@l, default_payment=@d" &
                          If(txtOpeningBal.Enabled, ", current_balance=@ob, opening_balance=@ob", "") &
                          " WHERE cust_id=" & CurrentCustID
                End If


                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@n", txtName.Text.Trim())
                cmd.Parameters.AddWithValue("@p", txtPhone.Text.Trim())
                cmd.Parameters.AddWithValue("@t", txtTRN.Text.Trim())
                cmd.Parameters.AddWithValue("@a", txtAddress.Text.Trim())
                ' Limit and opening balance come from GetSafeDec rather than direct conversion of
                ' the box text. Text fields are trimmed before storing.
                cmd.Parameters.AddWithValue("@l", GetSafeDec(txtLimit.Text))
                cmd.Parameters.AddWithValue("@ob", GetSafeDec(txtOpeningBal.Text))
                cmd.Parameters.AddWithValue("@d", cmbDefPayment.Text)

                cmd.ExecuteNonQuery()
                ' --- Capture the new ID if we just created a customer ---
                If Me.IsDialogMode And CurrentCustID = 0 Then
                    Me.NewlyCreatedID = Convert.ToInt32(cmd.LastInsertedId)
                End If
            Else
                ' ConnectDB has told of the failure; nothing was saved.
                Return
            End If

            DisconnectDB()
            LogActivity(logAction, "Customer Name: " & txtName.Text & " User: " & CurrentUserName)
            MsgBox("Customer Saved Successfully!", MsgBoxStyle.Information)

            ' --- DIALOG LOGIC ---
            If Me.IsDialogMode Then
                ' Setting DialogResult to OK tells the caller the save succeeded, so it can read
                ' NewlyCreatedID for a new customer.
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                ' Standard Mode
                pnlEntry.Visible = False
                LoadCustomers("")
            End If
        Catch ex As Exception
            MsgBox("Database Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Guards run in this order: a row must be selected, ID 1 is refused, the user must confirm,
    ''' the balance must be zero, and there must be no history. Only a customer that passes all of
    ''' them is removed with DELETE; one with history can be deactivated instead.
    ''' </summary>
    Public Sub DeleteCustomer()
        If gridCustomers.SelectedRows.Count = 0 Then Return
        Dim id As Integer = CInt(gridCustomers.SelectedRows(0).Cells("cust_id").Value)
        Dim custName As String = gridCustomers.SelectedRows(0).Cells("name").Value.ToString()

        ' 1. SECURITY CHECK: DEFAULT CUSTOMER
        If id = 1 Then
            MsgBox("CRITICAL PROTECTION: You cannot delete the default 'Walking Customer'." & vbCrLf &
                   "This record is required for the software to function correctly.", MsgBoxStyle.Critical)
            Return
        End If

        ' The dialog offers only Yes and No, so anything other than No goes ahead.
        If MsgBox("Are you sure you want to delete customer: " & custName & "?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) <> MsgBoxResult.No Then
            Try
                If ConnectDB() Then

                    ' 2. BALANCE CHECK (Safety)
                    Dim cmdBal As New MySqlCommand("SELECT current_balance FROM customers WHERE cust_id = " & id, dbConn)
                    ' ExecuteScalar returns Nothing if the row is gone, and Convert.ToDecimal
                    ' turns Nothing into 0. A NULL balance comes back as DBNull, which throws and
                    ' ends up in the Catch.
                    Dim balance As Decimal = Convert.ToDecimal(cmdBal.ExecuteScalar())

                    If balance <> 0 Then
                        MsgBox("STOP: You cannot delete this customer." & vbCrLf & vbCrLf &
                               "Reason: They have a balance of " & balance.ToString("N2"), MsgBoxStyle.Critical)
                        ' Returning inside the Try still runs the Finally block, so the connection
                        ' is closed on every exit path.
                        Return
                    End If

                    ' 3. HISTORY CHECK (Integrity for sales/ledger)
                    Dim cmdHist As New MySqlCommand("SELECT (SELECT COUNT(*) FROM sales_header WHERE cust_id = " & id & ") + " &
                                                     "(SELECT COUNT(*) FROM customer_ledger WHERE cust_id = " & id & ") + " &
                                                     "(SELECT COUNT(*) FROM customer_payments WHERE cust_id = " & id & ")", dbConn)
                    Dim historyCount As Integer = Convert.ToInt32(cmdHist.ExecuteScalar())

                    If historyCount > 0 Then
                        MsgBox("STOP: You cannot delete this customer." & vbCrLf & vbCrLf &
                               "Reason: They have " & historyCount & " historical records (invoices/ledger/payments) in the system." & vbCrLf &
                               "Deleting them would corrupt your financial reports.", MsgBoxStyle.Critical)

                        ' Offer Soft Delete
                        If MsgBox("Would you like to DEACTIVATE (Hide) them instead?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                            ' Setting is_active to 0 hides the customer everywhere shown here.
                            ' LoadCustomers, the export and the import duplicate check all filter
                            ' on is_active = 1. The sales and ledger rows stay linked to the kept
                            ' record.
                            Call New MySqlCommand("UPDATE customers SET is_active = 0 WHERE cust_id = " & id, dbConn).ExecuteNonQuery()
                            MsgBox("Customer Deactivated.", MsgBoxStyle.Information)
                            LoadCustomers("")
                        End If
                        Return
                    End If

                    ' 4. HARD DELETE (If no history & zero balance)
                    Dim sqlDel As String = "DELETE FROM customers WHERE cust_id=" & id
                    Dim cmdDel As New MySqlCommand(sqlDel, dbConn)
                    cmdDel.ExecuteNonQuery()

                    ' Only a hard delete is written to the activity log; a deactivation is not
                    ' logged.
                    LogActivity("CUST_DELETE", "Deleted Customer ID: " & id & " User: " & CurrentUserName)
                    MsgBox("Customer Deleted Successfully.", MsgBoxStyle.Information)
                    LoadCustomers("")
                End If
            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.ApplicationModal)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the file only after the user picks a path. An empty result set still produces a file
    ''' with just the header row.
    ''' </summary>
    Private Sub ExportToCSV(sender As Object, e As EventArgs)
        Dim sfd As New SaveFileDialog

        sfd.Filter = "Excel CSV File|*.csv"
        ' The suggested file name is stamped with today's date as yyyyMMdd, so each day's export
        ' gets its own default name.
        sfd.FileName = "Customer_List_" & DateAndTime.Now.ToString("yyyyMMdd") & ".csv"

        If sfd.ShowDialog() = DialogResult.OK Then
            Try

                Dim sb As New StringBuilder()
                ' The column order matches the positions ImportFromCSV reads: name, phone, TRN,
                ' address, limit, balance, payment. The sixth field, headed Opening Balance, is
                ' filled from current_balance.
                sb.AppendLine("Shop Name,Phone,TRN,Address,Credit Limit,Opening Balance,Default Payment")

                If ConnectDB() Then
                    'SQL Query: Filtered to exclude the mandatory system 'cust_id 1)
                    Dim sql As String = "SELECT c.name, c.phone, c.trn, c.address, c.credit_limit, c.current_balance, c.default_payment " &
                                        "FROM customers c " &
                                        "WHERE c.is_active = 1 AND c.cust_id > 1 " &
                                        "ORDER BY c.name"

                    Dim cmd As New MySqlCommand(sql, dbConn)
                    Dim reader As MySqlDataReader = cmd.ExecuteReader()

                    While reader.Read()
                        ' Text fields go through CleanCSV, which quotes them when they contain
                        ' commas. The two numeric columns are written with their default ToString.
                        Dim line As String = $"{CleanCSV(reader("name"))},{CleanCSV(reader("phone"))},{CleanCSV(reader("trn"))},{CleanCSV(reader("address"))},{reader("credit_limit")},{reader("current_balance")},{CleanCSV(reader("default_payment"))}"
                        sb.AppendLine(line)
                    End While
                    reader.Close()
                End If

                ' Encoding.UTF8 writes a byte-order mark, which lets spreadsheet programs
                ' recognise the non-ASCII text in names and addresses.
                IO.File.WriteAllText(sfd.FileName, sb.ToString(), Encoding.UTF8)
                MsgBox("Export Successful!", MsgBoxStyle.Information)

                ' The file path is passed to explorer.exe, which opens the file in whatever
                ' program is associated with .csv.
                Process.Start("explorer.exe", sfd.FileName)

            Catch ex As Exception
                MsgBox("Export Failed: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                ' Ensure disconnection happens after successfully trying to export
                DisconnectDB()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Each data row is handled on its own: it is parsed positionally, checked against active
    ''' customers by name or phone, and then updated, inserted or skipped. Counters and error
    ''' details are gathered for one summary message. No transaction wraps the rows, so rows written
    ''' before a failure stay written.
    ''' </summary>
    Private Sub ImportFromCSV(sender As Object, e As EventArgs)
        ' The comparison is case-sensitive and exact, so only a role stored as "ADMIN" passes.
        If CurrentUserRole <> "ADMIN" Then
            MsgBox("Access Denied. Only Admins can bulk import.", MsgBoxStyle.Critical)
            Return
        End If

        Dim ofd As New OpenFileDialog With {
            .Filter = "Excel CSV File|*.csv",
            .Title = "Select Customer CSV File"
        }
        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                If ConnectDB() Then
                    Dim lines = IO.File.ReadAllLines(ofd.FileName, Encoding.UTF8)
                    ' A file containing only the header line counts as empty, because row 0 is
                    ' always skipped as the header.
                    If lines.Length <= 1 Then
                        MsgBox("File is empty or has no data!", MsgBoxStyle.Exclamation) : Return
                    End If

                    Dim addedCount As Integer = 0
                    Dim updatedCount As Integer = 0
                    Dim skippedCount As Integer = 0
                    Dim errorDetails As New List(Of String)

                    ' Duplicate choice for this import
                    Dim duplicateChoice As String = "ASK" ' Can be: "ASK", "UPDATE_ALL", "SAVE_NEW_ALL", "SKIP_ALL"

                    For i As Integer = 1 To lines.Length - 1
                        ' rowIdx is the row number as a user sees it in the file, with the header
                        ' as row 1. For example, i = 1 reports as "Row 2".
                        Dim rowIdx As Integer = i + 1
                        Dim line As String = lines(i).Trim()
                        If line = "" Then Continue For

                        Dim cName As String = ""
                        Try
                            ' Fields are read by position; quoted fields (as CleanCSV writes them)
                            ' keep their commas. Double quotes are then removed from each field.
                            Dim p = (New FileIO.TextFieldParser(New IO.StringReader(line)) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}).ReadFields()

                            ' -------------------------------
                            ' 1. DATA EXTRACTION & VALIDATION
                            ' -------------------------------
                            If p.Length < 1 Then errorDetails.Add($"Row {rowIdx}: Missing data") : skippedCount += 1 : Continue For

                            cName = p(0).Trim().Replace("""", "")
                            If cName = "" Then errorDetails.Add($"Row {rowIdx}: Name is empty") : skippedCount += 1 : Continue For

                            Dim cPhone As String = If(p.Length > 1, p(1).Trim().Replace("""", ""), "")
                            Dim cTRN As String = If(p.Length > 2, p(2).Trim().Replace("""", ""), "")
                            Dim cAddr As String = If(p.Length > 3, p(3).Trim().Replace("""", ""), "")
                            ' Missing or blank trailing fields fall back to these defaults: limit
                            ' 5000, opening balance 0 and payment CASH.
                            Dim cLimit As Decimal = 5000D

                            If p.Length > 4 AndAlso p(4).Trim() <> "" Then cLimit = GetSafeDec(p(4).Trim().Replace("""", ""))

                            Dim cOpeningBal As Decimal = 0D
                            If p.Length > 5 AndAlso p(5).Trim() <> "" Then cOpeningBal = GetSafeDec(p(5).Trim().Replace("""", ""))

                            ' --- Assignment Logic for Default Payment ---
                            Dim cDefPayment As String = "CASH"
                            ' Correct index for Payment is 6 (Shop, Phone, TRN, Address, Limit, Opening Bal, Payment)
                            If p.Length > 6 AndAlso p(6).Trim() <> "" Then cDefPayment = p(6).Trim().Replace("""", "").ToUpper()
                            ' Any payment other than CASH or CREDIT becomes CASH after
                            ' upper-casing. For example, "credit" becomes CREDIT and "card"
                            ' becomes CASH.
                            If cDefPayment <> "CASH" And cDefPayment <> "CREDIT" Then cDefPayment = "CASH"

                            ' -------------------------------
                            ' 2. DUPLICATE CHECK & CHOICE
                            ' -------------------------------
                            Dim existingId As Object = Nothing
                            Dim existingName As String = ""
                            Dim existingPhone As String = ""
                            Dim existingCurrentBal As Decimal = 0D

                            ' A row counts as a duplicate when its name matches exactly, or when
                            ' its phone matches and the stored phone is not empty. Only active
                            ' customers are checked, so a deactivated customer's details are
                            ' inserted again as a new row. LIMIT 1 takes the first match.
                            Dim sqlCheck As String = "SELECT cust_id, name, phone, current_balance " &
                                                     "FROM customers WHERE (name=@n OR (phone=@p AND phone <> '')) AND is_active=1 LIMIT 1"
                            Using cmdCheck = New MySqlCommand(sqlCheck, dbConn)
                                cmdCheck.Parameters.AddWithValue("@n", cName)
                                cmdCheck.Parameters.AddWithValue("@p", cPhone)
                                Using reader = cmdCheck.ExecuteReader()
                                    If reader.Read() Then
                                        existingId = reader("cust_id")
                                        existingName = reader("name").ToString()
                                        existingPhone = reader("phone").ToString()
                                        existingCurrentBal = If(IsDBNull(reader("current_balance")), 0D, Convert.ToDecimal(reader("current_balance")))
                                    End If
                                End Using
                            End Using

                            ' The default result of No means insert. Every row without a match
                            ' therefore goes straight to the INSERT branch.
                            Dim result As MsgBoxResult = MsgBoxResult.No
                            If existingId IsNot Nothing Then
                                ' In ASK mode each duplicate shows two dialogs. The first chooses
                                ' Update (Yes), Save as New (No) or Skip (Cancel); the second can
                                ' fix that choice for the rest of the file. Once it is fixed, the
                                ' later branches map it back to the same MsgBoxResult without
                                ' prompting.
                                If duplicateChoice = "ASK" Then
                                    result = Interaction.MsgBox($"Customer '{existingName}' or Phone '{existingPhone}' already exists." & vbCrLf &
                                                    "Update (Yes), Save as New (No), or Skip (Cancel)?" & vbCrLf & vbCrLf &
                                                    "NOTE: 'Update' only fills empty fields and protects your balance.", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "Duplicate Found")

                                    If MsgBox("Apply this choice to all remaining duplicates?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Bulk Action") = MsgBoxResult.Yes Then
                                        Select Case result
                                            Case MsgBoxResult.Yes
                                                duplicateChoice = "UPDATE_ALL"
                                            Case MsgBoxResult.No
                                                duplicateChoice = "SAVE_NEW_ALL"
                                            Case MsgBoxResult.Cancel
                                                duplicateChoice = "SKIP_ALL"
                                        End Select
                                    End If
                                ElseIf duplicateChoice = "UPDATE_ALL" Then
                                    result = MsgBoxResult.Yes
                                ElseIf duplicateChoice = "SAVE_NEW_ALL" Then
                                    result = MsgBoxResult.No
                                ElseIf duplicateChoice = "SKIP_ALL" Then
                                    result = MsgBoxResult.Cancel
                                End If
                            Else
                                result = MsgBoxResult.No
                            End If


                            ' -------------------------------
                            ' ACTION: SAVE or UPDATE
                            ' -------------------------------
                            If result = MsgBoxResult.Yes Then
                                ' UPDATE ACTION

                                ' UPDATE LOGIC: Fill Blanks and Override Payment/Limit/Address.
                                ' Do NOT overwrite Current/Opening balance on update to protect real-time balance.

                                Dim updateFieldsList As New List(Of String)
                                ' The command text is filled in only after the field list is
                                ' known. Each SET fragment gets its matching parameter on the same
                                ' line, so every placeholder used has a value.
                                Dim cmdUpdate As New MySqlCommand("", dbConn)

                                ' Update these non-balance fields when provided
                                If cPhone <> "" Then updateFieldsList.Add("phone=@p") : cmdUpdate.Parameters.AddWithValue("@p", cPhone)
                                If cTRN <> "" Then updateFieldsList.Add("trn=@t") : cmdUpdate.Parameters.AddWithValue("@t", cTRN)
                                If cAddr <> "" Then updateFieldsList.Add("address=@a") : cmdUpdate.Parameters.AddWithValue("@a", cAddr)
                                ' The raw field is tested rather than cLimit, so a blank limit
                                ' does not overwrite the stored limit with the 5000 default.
                                If p.Length > 4 AndAlso p(4).Trim() <> "" Then updateFieldsList.Add("credit_limit=@l") : cmdUpdate.Parameters.AddWithValue("@l", cLimit)
                                If p.Length > 6 AndAlso p(6).Trim() <> "" Then updateFieldsList.Add("default_payment=@d") : cmdUpdate.Parameters.AddWithValue("@d", cDefPayment)

                                ' CRITICAL BALANCE PROTECTION: 
                                ' Only update the balance/opening bal fields IF the current balance is exactly ZERO (initial setup) 
                                ' AND a new opening balance is provided in the CSV.
                                If existingCurrentBal = 0 AndAlso cOpeningBal <> 0 Then
                                    updateFieldsList.Add("current_balance=@ob, opening_balance=@ob")
                                    cmdUpdate.Parameters.AddWithValue("@ob", cOpeningBal)
                                End If

                                If updateFieldsList.Count > 0 Then
                                    cmdUpdate.CommandText = "UPDATE customers SET " & String.Join(", ", updateFieldsList) & " WHERE cust_id=@id"
                                    cmdUpdate.Parameters.AddWithValue("@id", existingId)
                                    cmdUpdate.ExecuteNonQuery()
                                    updatedCount += 1
                                Else
                                    ' A duplicate with nothing to change counts as skipped but
                                    ' adds no entry to the details list.
                                    skippedCount += 1
                                End If

                            ElseIf result = MsgBoxResult.No Then
                                ' SAVE AS NEW RECORD

                                Dim sqlSaveNew As String = "INSERT INTO customers (name, phone, trn, address, credit_limit, current_balance, opening_balance, default_payment, is_active) " &
                                                             "VALUES (@n, @p, @t, @a, @l, @ob, @ob, @d, 1)"

                                Using cmdSaveNew = New MySqlCommand(sqlSaveNew, dbConn)
                                    cmdSaveNew.Parameters.AddWithValue("@n", cName)
                                    cmdSaveNew.Parameters.AddWithValue("@p", cPhone)
                                    cmdSaveNew.Parameters.AddWithValue("@t", cTRN)
                                    cmdSaveNew.Parameters.AddWithValue("@a", cAddr)
                                    cmdSaveNew.Parameters.AddWithValue("@l", cLimit)
                                    cmdSaveNew.Parameters.AddWithValue("@ob", cOpeningBal)
                                    cmdSaveNew.Parameters.AddWithValue("@d", cDefPayment)
                                    cmdSaveNew.ExecuteNonQuery()
                                End Using

                                addedCount += 1

                            Else ' MsgBoxResult.Cancel -> SKIP
                                errorDetails.Add($"{cName} (Skipped)")
                                skippedCount += 1
                            End If

                        Catch ex As Exception
                            errorDetails.Add($"Row {rowIdx} ({cName}): {ex.Message}")
                            skippedCount += 1
                        End Try
                    Next

                    ' -------------------------------
                    ' SUMMARIZE AND LOG
                    ' -------------------------------
                    Dim finalMessage As String = "Import Finished." & vbCrLf &
                                                 $"Added: {addedCount}" & vbCrLf &
                                                 $"Updated: {updatedCount}" & vbCrLf &
                                                 $"Skipped/Failed: {skippedCount}"

                    If errorDetails.Count > 0 Then
                        ' Take(15) keeps the message box to a readable size. For example, 20
                        ' details show 15 lines followed by "... and 5 more."
                        finalMessage &= vbCrLf & vbCrLf & "Details of Skipped/Failed Rows:" & vbCrLf & String.Join(vbCrLf, errorDetails.Take(15))
                        If errorDetails.Count > 15 Then finalMessage &= vbCrLf & "... and " & (errorDetails.Count - 15) & " more."
                    End If

                    MsgBox(finalMessage, MsgBoxStyle.Information)
                    LogActivity("CUST_IMPORT", $"Bulk customer import finished. Added: {addedCount}, Updated: {updatedCount}, Skipped: {skippedCount}")
                    LoadCustomers("")
                End If
            Catch ex As Exception
                MsgBox("File Access or Import Error: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the ID for nameValue, inserting an active row when none exists; an empty name
    ''' returns 0 without touching the database. The table and column names go straight into the SQL
    ''' text, while the value is passed as a parameter. Both commands run inside the caller's
    ''' transaction, so an insert is undone if that transaction rolls back. If several rows match,
    ''' ExecuteScalar returns the first one's ID.
    ''' </summary>
    Private Function GetOrInsertLookup(tableName As String, idCol As String, nameCol As String, nameValue As String, txn As MySqlTransaction) As Integer
        If nameValue = "" Then Return 0
        ' 1. Try to find existing ID
        Dim sqlFind As String = $"SELECT {idCol} FROM {tableName} WHERE {nameCol} = @n"
        Dim cmdFind As New MySqlCommand(sqlFind, dbConn, txn)
        cmdFind.Parameters.AddWithValue("@n", nameValue)
        Dim res As Object = cmdFind.ExecuteScalar()
        If res IsNot Nothing AndAlso Not IsDBNull(res) Then
            Return Convert.ToInt32(res)
        End If
        ' 2. NOT found: Insert new record and return its ID
        Dim sqlInsert As String = $"INSERT INTO {tableName} ({nameCol}, is_active) VALUES (@n, 1)"
        Dim cmdInsert As New MySqlCommand(sqlInsert, dbConn, txn)
        cmdInsert.Parameters.AddWithValue("@n", nameValue)
        cmdInsert.ExecuteNonQuery()
        Return Convert.ToInt32(cmdInsert.LastInsertedId)
    End Function
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Nothing and DBNull both become an empty string, and other values are trimmed, with each line
    ''' break made a space so a customer stays on the one line ImportFromCSV reads. Only values
    ''' that contain a comma are wrapped in double quotes; for example, Shop 4, Main St becomes
    ''' "Shop 4, Main St", while Deira stays as it is.
    ''' </summary>
    Public Function CleanCSV(input As Object) As String
#Enable Warning IDE1006 ' Naming Styles
        If input Is Nothing OrElse IsDBNull(input) Then Return ""

        Dim data As String = input.ToString().Trim().Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")

        ' If data contains a comma, wrap the whole string in double quotes
        If data.Contains(",") Then
            Return """" & data & """"
        Else
            Return data
        End If
    End Function

End Class
