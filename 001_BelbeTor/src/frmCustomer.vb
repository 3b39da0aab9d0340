Imports MySql.Data.MySqlClient
Imports System.IO

''' <summary>
''' Builds its whole interface in code on first use and runs in one of two modes. In list mode a
''' grid of active customers fills the window, and an entry panel on the right opens for New or
''' Edit. In dialog mode only the entry panel is shown, and the form closes itself after a save or a
''' cancel. CurrentCustID is the state shared between loading and saving: zero means the next save
''' inserts, and any other value means it updates that row.
''' </summary>
Public Class frmCustomer
    ''' <summary>
    ''' The caller must set this before the form loads, because Load reads it to hide the list.
    ''' SaveCustomer and CancelEntry also read it to decide whether to close the form with a
    ''' DialogResult or just hide the entry panel.
    ''' </summary>
    Public IsDialogMode As Boolean = False 'Added for Dialog Mode
    ''' <summary>
    ''' Set only after a successful insert in dialog mode, from the insert command's LastInsertedId.
    ''' It stays 0 after an edit, a cancel or an error, so a caller can treat a value above zero as
    ''' a newly created customer.
    ''' </summary>
    Public NewlyCreatedID As Integer = 0 ' Added for Dialog Mode
    ''' <summary>
    ''' 0 means add mode. LoadCustomerForEdit sets it to the loaded id, but only when the row is
    ''' found, and ShowEntry_New resets it to 0. SaveCustomer chooses between INSERT and UPDATE on
    ''' this value alone.
    ''' </summary>
    Dim CurrentCustID As Integer = 0
    ''' <summary>
    ''' Read only in dialog-mode Load. A value above zero opens that customer for editing, and zero
    ''' opens a blank new entry.
    ''' </summary>
    Public PreloadedCustID As Integer = 0 'Added for Dialog Mode
    ' --- UI Controls ---
    Private pnlList As Panel
    ''' <summary>
    ''' Docked to the right at 450 pixels in list mode. Dialog mode re-docks it to Fill so it takes
    ''' the whole window.
    ''' </summary>
    Private pnlEntry As Panel
    Private gridCustomers As DataGridView
    Private txtSearch As TextBox
    Private btnAdd As Button, btnEdit As Button, btnDelete As Button, btnRefresh As Button, btnImport As Button, btnExport As Button
    ''' <summary>
    ''' cmbRoute is bound by LoadRoutes with route_id as its value. Its first item is a placeholder
    ''' row whose id is 0.
    ''' </summary>
    Private cmbDefPayment As ComboBox, cmbRoute As ComboBox 
    Private txtName As TextBox, txtPhone As TextBox, txtTRN As TextBox, txtAddress As TextBox
    Private txtLimit As TextBox, txtOpeningBal As TextBox
    Private btnSave As Button, btnCancel As Button
    
    ''' <summary>
    ''' Guards against building the controls twice. Both Load and LoadCustomerForEdit go through
    ''' SetupLayoutInternal, so a caller can load a customer before the form is shown and Load will
    ''' not rebuild the layout.
    ''' </summary>
    Private IsLayoutSetup As Boolean = False
    
    ''' <summary>
    ''' SetupLayout must run before LoadRoutes, because cmbRoute does not exist until SetupLayout
    ''' creates it.
    ''' </summary>
    Private Sub SetupLayoutInternal()
        If Not IsLayoutSetup Then
            SetupLayout()
            LoadRoutes()
            IsLayoutSetup = True
        End If
    End Sub

    Private Sub frmCustomer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetupLayoutInternal()
        ' Runs only after SetupLayoutInternal, so all the code-built controls are already on the
        ' form when the theme is applied.
        modTheme.ApplyTheme(Me) 
        
        If IsDialogMode Then
            pnlList.Visible = False    ' This hides the grid
            ' Overrides the 1100x700 size that SetupLayout set, shrinking the window to the single
            ' entry panel.
            Me.Size = New Size(500, 680) ' This sets the window size
            pnlEntry.Location = New Point(0, 0)
            pnlEntry.Dock = DockStyle.Fill
            
            ' LoadCustomerForEdit does not show the panel itself, so the panel is made visible
            ' here. ShowEntry_New, in the other branch, makes it visible on its own.
            If PreloadedCustID > 0 Then
                Me.Text = "Edit Customer"
                LoadCustomerForEdit(PreloadedCustID)
                pnlEntry.Visible = True
            Else
                Me.Text = "Add New Customer"
                ShowEntry_New()
            End If
        Else
            ' In list mode the entry panel stays hidden, as SetupLayout left it, until New or Edit
            ' is clicked.
            LoadCustomers("") ' Standard Mode
        End If
    End Sub

    ''' <summary>
    ''' Creates every control by hand; the designer only sets a size and title, which are
    ''' overwritten here. The list side is a top strip holding the buttons and search box, with the
    ''' grid below it. The entry side is a fixed-width panel of labelled fields. All buttons are
    ''' wired to this form's methods at the end of layout.
    ''' </summary>
    Private Sub SetupLayout()
        Me.Text = "Customer Management"
        Me.Size = New Size(1100, 700)
        Me.BackColor = Color.WhiteSmoke
        Me.StartPosition = FormStartPosition.CenterScreen

        ' === LEFT PANEL (LIST) ===
        pnlList = New Panel With {.Dock = DockStyle.Fill}
        Me.Controls.Add(pnlList)

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.White}
        pnlList.Controls.Add(pnlTop)

        Dim lblTitle As New Label With {.Text = "CUSTOMERS", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.FromArgb(64, 64, 64), .Location = New Point(20, 15), .AutoSize = True}
        pnlTop.Controls.Add(lblTitle)

        ' Centered Search Box
        Dim lblSearch As New Label With {.Text = "Search:", .Location = New Point(160, 20), .AutoSize = True}
        pnlTop.Controls.Add(lblSearch)
        txtSearch = New TextBox With {.Location = New Point(210, 18), .Width = 200, .Font = New Font("Segoe UI", 10)}
        ' Every keystroke re-queries the database through LoadCustomers with the current text as
        ' the search term.
        AddHandler txtSearch.TextChanged, Sub() LoadCustomers(txtSearch.Text)
        pnlTop.Controls.Add(txtSearch)

        ' Button Sequence
        btnRefresh = CreateButton("🔄 REFRESH", Color.FromArgb(50, 50, 60), 440, pnlTop)
        AddHandler btnRefresh.Click, Sub() LoadCustomers("")
        btnAdd = CreateButton("＋ NEW", Color.SeaGreen, 550, pnlTop)
        AddHandler btnAdd.Click, AddressOf ShowEntry_New
        btnEdit = CreateButton("✎ EDIT", Color.Orange, 660, pnlTop)
        AddHandler btnEdit.Click, AddressOf ShowEntry_Edit
        btnDelete = CreateButton("🗑 DELETE", Color.IndianRed, 770, pnlTop)
        AddHandler btnDelete.Click, AddressOf DeleteCustomer
        btnExport = CreateButton("📤 EXPORT", Color.FromArgb(40, 44, 52), 880, pnlTop)
        AddHandler btnExport.Click, AddressOf ExportToCSV
        btnImport = CreateButton("📥 IMPORT", Color.FromArgb(0, 120, 215), 990, pnlTop)
        AddHandler btnImport.Click, AddressOf ImportFromCSV

        ' Grid Setup
        gridCustomers = New DataGridView With {
            .Dock = DockStyle.Fill, .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None,
            .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False,
            .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .EnableHeadersVisualStyles = False
        }
        gridCustomers.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridCustomers.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridCustomers.ColumnHeadersHeight = 40 
        gridCustomers.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        gridCustomers.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 245, 250)
        
        pnlList.Controls.Add(gridCustomers)
        ' Bringing the Fill-docked grid to the front makes it dock last, so it takes only the
        ' space left below the 60-pixel top strip instead of sliding underneath it.
        gridCustomers.BringToFront()

        ' === RIGHT PANEL (DETAILS) ===
        pnlEntry = New Panel With {.Dock = DockStyle.Right, .Width = 450, .BackColor = Color.White}
        Me.Controls.Add(pnlEntry)

        Dim lblEntryTitle As New Label With {.Text = "Customer Details", .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Location = New Point(20, 20), .AutoSize = True}
        pnlEntry.Controls.Add(lblEntryTitle)

        Dim lblN As New Label With {.Text = "Shop Name *:", .Location = New Point(30, 70), .AutoSize = True}
        pnlEntry.Controls.Add(lblN)
        txtName = New TextBox With {.Location = New Point(150, 68), .Width = 250}
        pnlEntry.Controls.Add(txtName)

        Dim lblP As New Label With {.Text = "Mobile / Phone:", .Location = New Point(30, 120), .AutoSize = True}
        pnlEntry.Controls.Add(lblP)
        txtPhone = New TextBox With {.Location = New Point(150, 118), .Width = 250}
        pnlEntry.Controls.Add(txtPhone)

        Dim lblPNote As New Label With {.Text = "Ex: 971501234567 (Country code + Number)", .Location = New Point(150, 145), .AutoSize = True, .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8, FontStyle.Italic)}
        pnlEntry.Controls.Add(lblPNote)

        Dim lblT As New Label With {.Text = "TRN Number:", .Location = New Point(30, 170), .AutoSize = True}
        pnlEntry.Controls.Add(lblT)
        txtTRN = New TextBox With {.Location = New Point(150, 168), .Width = 250}
        pnlEntry.Controls.Add(txtTRN)

        Dim lblA As New Label With {.Text = "Address:", .Location = New Point(30, 220), .AutoSize = True}
        pnlEntry.Controls.Add(lblA)
        txtAddress = New TextBox With {.Location = New Point(150, 218), .Width = 250, .Multiline = True, .Height = 50}
        pnlEntry.Controls.Add(txtAddress)

        Dim lblL As New Label With {.Text = "Credit Limit:", .Location = New Point(30, 290), .AutoSize = True}
        pnlEntry.Controls.Add(lblL)
        txtLimit = New TextBox With {.Location = New Point(150, 288), .Width = 100, .Text = "0.00"}
        pnlEntry.Controls.Add(txtLimit)

        Dim lblOB As New Label With {.Text = "Opening Bal.:", .Location = New Point(30, 340), .AutoSize = True}
        pnlEntry.Controls.Add(lblOB)
        txtOpeningBal = New TextBox With {.Location = New Point(150, 338), .Width = 100, .Text = "0.00"}
        pnlEntry.Controls.Add(txtOpeningBal)

        Dim lblDef As New Label With {.Text = "Def. Payment:", .Location = New Point(30, 390), .AutoSize = True}
        pnlEntry.Controls.Add(lblDef)
        ' DropDownList style stops free typing, so the saved default_payment can only be one of
        ' the two items added below.
        cmbDefPayment = New ComboBox With {.Location = New Point(150, 388), .Width = 150, .DropDownStyle = ComboBoxStyle.DropDownList}
        pnlEntry.Controls.Add(cmbDefPayment)
        cmbDefPayment.Items.Add("CASH")   ' Matches Sales System
        cmbDefPayment.Items.Add("CREDIT") ' Matches Sales System
        cmbDefPayment.SelectedIndex = 0

        Dim lblR As New Label With {.Text = "Assign to Route:", .Location = New Point(30, 440), .AutoSize = True}
        pnlEntry.Controls.Add(lblR)
        cmbRoute = New ComboBox With {.Location = New Point(150, 438), .Width = 250, .DropDownStyle = ComboBoxStyle.DropDownList}
        pnlEntry.Controls.Add(cmbRoute)

        btnSave = New Button With {.Text = "💾 SAVE", .Location = New Point(150, 500), .Size = New Size(115, 40), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        pnlEntry.Controls.Add(btnSave)

        btnCancel = New Button With {.Text = "✖ CANCEL", .Location = New Point(285, 500), .Size = New Size(115, 40), .BackColor = Color.Gray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        pnlEntry.Controls.Add(btnCancel)

        ' Stays hidden until ShowEntry_New, ShowEntry_Edit or dialog-mode Load makes it visible.
        pnlEntry.Visible = False

        AddHandler btnSave.Click, AddressOf SaveCustomer
        AddHandler btnCancel.Click, AddressOf CancelEntry
    End Sub

    ''' <summary>
    ''' Produces the uniform 100x35 toolbar button at height 12 in the given panel. It adds the
    ''' button to that panel and returns it so the caller can attach a Click handler.
    ''' </summary>
    Public Function CreateButton(text As String, bg As Color, x As Integer, p As Panel) As Button
        Dim b As New Button With {.Text = text, .BackColor = bg, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Size = New Size(100, 35), .Location = New Point(x, 12), .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        p.Controls.Add(b)
        Return b
    End Function

    Public Sub LoadCustomers(k As String)
        Try
            If ConnectDB() Then
                Dim q As String = ""
                If k = "" Then
                    q = "SELECT * FROM customers WHERE is_active = 1 ORDER BY cust_id DESC"
                Else
                    q = "SELECT * FROM customers WHERE is_active = 1 AND (name LIKE @k OR phone LIKE @k)"
                End If
                
                Dim cmd As New MySqlCommand(q, dbConn)
                cmd.Parameters.AddWithValue("@k", "%" & k & "%")
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                gridCustomers.DataSource = dt
                ' Hidden rather than removed, because Edit and Delete read the id from this column
                ' of the selected row.
                gridCustomers.Columns("cust_id").Visible = False 

                ' N2 shows two decimals with group separators; 12345.5 displays as 12,345.50.
                gridCustomers.Columns("current_balance").DefaultCellStyle.Format = "N2"

                gridCustomers.Columns("name").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                gridCustomers.Columns("name").HeaderText = "Customer Name"
                gridCustomers.Columns("credit_limit").HeaderText = "Limit"
                gridCustomers.Columns("current_balance").HeaderText = "Balance"
            End If
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Binds the active routes and puts a synthetic row with id 0 at index 0. Route 0 therefore
    ''' means no route everywhere: SaveCustomer stores 0 when that row is picked, and Export writes
    ''' the same label when no route row matches. If the query fails, the error is swallowed and the
    ''' combo stays unbound; SelectedValue is then Nothing and SaveCustomer stores 0.
    ''' </summary>
    Public Sub LoadRoutes()
        Try
            If ConnectDB() Then
                Dim dt As New DataTable
                Dim da As New MySqlDataAdapter("SELECT route_id, route_name FROM routes WHERE is_active=1", dbConn)
                da.Fill(dt)
                Dim row As DataRow = dt.NewRow()
                row("route_id") = 0
                row("route_name") = "--- Warehouse / Main Branch ---"
                ' InsertAt position 0 makes the placeholder the first item, which the
                ' SelectedIndex = 0 resets rely on.
                dt.Rows.InsertAt(row, 0)
                cmbRoute.DataSource = dt
                cmbRoute.DisplayMember = "route_name"
                cmbRoute.ValueMember = "route_id"
            End If
        Catch ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' Prepares a blank add. It is called by the New button, by dialog-mode Load, and nowhere else
    ''' resets the ID.
    ''' </summary>
    Public Sub ShowEntry_New()
        ' ---  Reset ID to 0 so SaveCustomer knows we are in 'Add' mode ---
        CurrentCustID = 0 

        txtName.Clear()
        txtPhone.Clear()
        txtTRN.Clear()
        txtAddress.Clear()
        ' A new customer defaults to a 5000 limit, the same default the CSV import uses when the
        ' limit column is blank.
        txtLimit.Text = "5000" ' Default Limit
        txtOpeningBal.Text = "0.00"
        ' Re-enabled here because LoadCustomerForEdit may have disabled the field for a customer
        ' with balance movement.
        txtOpeningBal.Enabled = True
        
        If cmbDefPayment.Items.Count > 0 Then cmbDefPayment.SelectedIndex = 0
        ' The Count checks let this run even if the combos were never filled, for example when
        ' LoadRoutes failed.
        If cmbRoute.Items.Count > 0 Then cmbRoute.SelectedIndex = 0
            
        pnlEntry.Visible = True
        pnlEntry.BringToFront()
    End Sub

    ''' <summary>
    ''' Takes the id from the hidden cust_id cell of the first selected row. VB's implicit
    ''' conversion turns the boxed cell value into an Integer.
    ''' </summary>
    Public Sub ShowEntry_Edit()
        If gridCustomers.SelectedRows.Count = 0 Then 
            MsgBox("Select row to edit.")
            Exit Sub
        End If
        Dim id As Integer = gridCustomers.SelectedRows(0).Cells("cust_id").Value
        LoadCustomerForEdit(id)
        pnlEntry.Visible = True
        pnlEntry.BringToFront()
    End Sub

    ''' <summary>
    ''' In dialog mode, cancelling closes the form with Cancel, so NewlyCreatedID stays 0. In list
    ''' mode it only hides the panel, and CurrentCustID keeps its last value until New or Edit
    ''' resets it.
    ''' </summary>
    Public Sub CancelEntry()
        If IsDialogMode Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Return
        End If
        pnlEntry.Visible = False
    End Sub

    ''' <summary>
    ''' Fills the entry fields from one customer row and sets CurrentCustID, but only when the row
    ''' exists. NULL balances are read as 0, and a NULL or blank default_payment falls back to the
    ''' first item, CASH. Errors are reported in a message box.
    ''' </summary>
    Public Sub LoadCustomerForEdit(id As Integer)
        ' Guarantees the text boxes and combos exist when this is called from outside before the
        ' form has loaded.
        SetupLayoutInternal()
        Try
            If ConnectDB() Then
                Using cmd As New MySqlCommand("SELECT * FROM customers WHERE cust_id=" & id, dbConn)
                    Using r As MySqlDataReader = cmd.ExecuteReader()
                        If r.Read() Then
                            CurrentCustID = id
                            txtName.Text = r("name").ToString()
                            txtPhone.Text = r("phone").ToString()
                            txtTRN.Text = r("trn").ToString()
                            txtAddress.Text = r("address").ToString()
                            txtLimit.Text = r("credit_limit").ToString()
                            
                            Dim curBal As Decimal = 0
                            Dim openBal As Decimal = 0
                            
                            If Not IsDBNull(r("current_balance")) Then
                                curBal = CDec(r("current_balance"))
                            End If
                            
                            If Not IsDBNull(r("opening_balance")) Then
                                openBal = CDec(r("opening_balance"))
                            End If
                            
                            txtOpeningBal.Text = openBal.ToString("N2")
                            ' The opening balance is editable only while current_balance still
                            ' equals opening_balance, meaning nothing has moved since the opening.
                            ' For example, opening 200 and current 200 leaves it enabled, while
                            ' current 150 disables it. SaveCustomer then leaves both balance
                            ' columns out of the UPDATE.
                            txtOpeningBal.Enabled = (curBal = openBal) 
                            
                            If Not IsDBNull(r("default_payment")) AndAlso r("default_payment").ToString() <> "" Then
                                cmbDefPayment.Text = r("default_payment").ToString()
                            Else
                                cmbDefPayment.SelectedIndex = 0
                            End If
                            
                            Dim rIdObj = r("route_id")
                            If Not IsDBNull(rIdObj) AndAlso IsNumeric(rIdObj) Then
                                ' The route is matched against the route_id ValueMember. A NULL or
                                ' non-numeric route selects the placeholder row with id 0.
                                cmbRoute.SelectedValue = CInt(rIdObj)
                            Else
                                cmbRoute.SelectedValue = 0
                            End If
                        End If
                    End Using
                End Using
            End If
        Catch ex As Exception
            MsgBox("Error loading customer data: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ' --- SAVE LOGIC (Parameterized for Apostrophe Safety) ---
    Public Sub SaveCustomer()
        ' The log action is fixed before saving, from whether a customer was loaded: a non-zero id
        ' logs an edit, zero logs an add.
        Dim action As String = If(CurrentCustID > 0, "CUST_EDIT", "CUST_ADD")
        ' The name is the only required field; every other field can be blank.
        If txtName.Text.Trim = "" Then MsgBox("Name Required", MsgBoxStyle.Exclamation) : Exit Sub
        Try
            If ConnectDB() Then
                ' Get Selected Route ID
                Dim rID As Integer = 0
                ' Falls back to route 0 when nothing is selected or the combo is unbound.
                If cmbRoute.SelectedValue IsNot Nothing AndAlso IsNumeric(cmbRoute.SelectedValue) Then rID = CInt(cmbRoute.SelectedValue)
                
                Dim q As String = ""
                ' SQL Safety: Use Parameters to prevent "John's Shop" from breaking the database
                If CurrentCustID = 0 Then
                    ' @ob fills both current_balance and opening_balance, so a new customer starts
                    ' with the two equal. That equality is what keeps the opening field editable
                    ' when the customer is reopened.
                    q = "INSERT INTO customers (name, phone, trn, address, credit_limit, current_balance, opening_balance, default_payment, route_id) VALUES (@n, @p, @t, @a, @l, @ob, @ob, @d, @r)"
                Else
                    ' The balance columns are appended only while the opening field is enabled,
                    ' and both are reset to the same value. CurrentCustID comes only from a loaded
                    ' row, so it is always an integer.
                    q = "UPDATE customers SET name=@n, phone=@p, trn=@t, address=@a, credit_limit=@l, default_payment=@d, route_id=@r" & 
                        (If(txtOpeningBal.Enabled, ", current_balance=@ob, opening_balance=@ob", "")) & " WHERE cust_id=" & CurrentCustID
                End If
                
                Dim cmd As New MySqlCommand(q, dbConn)
                cmd.Parameters.AddWithValue("@n", txtName.Text.Trim())
                cmd.Parameters.AddWithValue("@p", txtPhone.Text.Trim())
                cmd.Parameters.AddWithValue("@t", txtTRN.Text.Trim())
                cmd.Parameters.AddWithValue("@a", txtAddress.Text.Trim())
                cmd.Parameters.AddWithValue("@l", GetSafeDec(txtLimit.Text))
                ' Added for both statements, even when the UPDATE does not reference @ob.
                cmd.Parameters.AddWithValue("@ob", GetSafeDec(txtOpeningBal.Text))
                cmd.Parameters.AddWithValue("@d", cmbDefPayment.Text)
                cmd.Parameters.AddWithValue("@r", rID)
                cmd.ExecuteNonQuery()
                ' If in Dialog Mode and we just created a new one, capture the ID!
                If IsDialogMode And CurrentCustID = 0 Then
                    ' LastInsertedId is read from the same command that just ran the INSERT, so it
                    ' is the new customer's id.
                    NewlyCreatedID = cmd.LastInsertedId
                End If
            Else
                ' ConnectDB has told of the failure; nothing was saved.
                Return
            End If
            
            'ADDED LOG: Record customer master change after successful save
            DisconnectDB()
            ' The log line uses the name as typed, not the trimmed value that was saved.
            LogActivity(action, "Customer Name: " & txtName.Text & " User: " & CurrentUserName)
            
            MsgBox("Customer Saved Successfully!", MsgBoxStyle.Information)
            
            If IsDialogMode Then
                ' Closing with OK tells the caller the save succeeded and that NewlyCreatedID is
                ' valid if this was an add.
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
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
    ''' The checks run in this order: a row must be selected, customer 1 is refused, the user
    ''' confirms, any non-zero balance blocks the delete, and any history offers deactivation
    ''' instead. Only a customer with zero balance and no rows in the three history tables is
    ''' physically deleted. DisconnectDB runs in Finally on every path, including the early Exit Sub
    ''' inside the Try.
    ''' </summary>
    Public Sub DeleteCustomer()
        If gridCustomers.SelectedRows.Count = 0 Then Exit Sub
        Dim custID As Integer = gridCustomers.SelectedRows(0).Cells("cust_id").Value
        Dim custName As String = gridCustomers.SelectedRows(0).Cells("name").Value.ToString()

        ' 1. HARD BLOCK: The "Walking Customer" (ID 1) must never be deleted
        If custID = 1 Then
            MsgBox("CRITICAL PROTECTION: You cannot delete the default 'Walking Customer'." & vbCrLf &
                   "This record is required for the software to function correctly.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Confirmation is asked before any database work, so answering No touches nothing.
        If MsgBox("Are you sure you want to delete customer: " & custName & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        Try
            If ConnectDB() Then
                ' ---  BALANCE PROTECTION ---
                ' Prevent deletion if the customer still owes money
                Dim balCmd As New MySqlCommand("SELECT current_balance FROM customers WHERE cust_id = " & custID, dbConn)
                ' Any non-zero balance, whether positive or negative, blocks the deletion.
                Dim balance As Decimal = CDec(balCmd.ExecuteScalar())
                If balance <> 0 Then
                    MsgBox("STOP: You cannot delete this customer." & vbCrLf & vbCrLf &
                           "Reason: They have a balance of " & balance.ToString("N2"), MsgBoxStyle.Critical)
                    Exit Sub
                End If

                ' 2. LEDGER PROTECTION: Check across multiple tables for history
                Dim histCmd As New MySqlCommand("SELECT (SELECT COUNT(*) FROM sales_header WHERE cust_id = " & custID & ") + " & "(SELECT COUNT(*) FROM customer_ledger WHERE cust_id = " & custID & ") + " & "(SELECT COUNT(*) FROM customer_payments WHERE cust_id = " & custID & ")", dbConn)
                ' One round trip sums the counts from sales_header, customer_ledger and
                ' customer_payments. For example, 3 invoices plus 0 ledger rows plus 2 payments
                ' gives 5, which blocks the hard delete.
                Dim historyCount As Integer = CInt(histCmd.ExecuteScalar())

                If historyCount > 0 Then
                    MsgBox("STOP: You cannot delete this customer." & vbCrLf & vbCrLf & 
                           "Reason: They have " & historyCount & " historical records (invoices/ledger/payments) in the system." & vbCrLf & 
                           "Deleting them would corrupt your financial reports.", MsgBoxStyle.Critical)
                    
                    If MsgBox("Would you like to DEACTIVATE (Hide) them instead?", MsgBoxStyle.YesNo + MsgBoxStyle.Information) = MsgBoxResult.Yes Then
                        ' Deactivation sets is_active to 0. LoadCustomers, Export and the import
                        ' duplicate check all filter on is_active = 1, so the customer vanishes
                        ' from all of them while the history rows stay.
                        Dim deactivateCmd As New MySqlCommand("UPDATE customers SET is_active = 0 WHERE cust_id = " & custID, dbConn)
                        deactivateCmd.ExecuteNonQuery()
                        MsgBox("Customer Deactivated.", MsgBoxStyle.Information)
                        LoadCustomers("")
                    End If
                Else
                    ' If balance is 0 and NO records exist, it is safe to truly delete
                    Dim cmd As New MySqlCommand("DELETE FROM customers WHERE cust_id=" & custID, dbConn)
                    cmd.ExecuteNonQuery()
                    ' Only the hard-delete path writes an activity log entry.
                    LogActivity("CUST_DELETE", "Deleted Customer ID: " & custID & " User " & CurrentUserName)
                    MsgBox("Customer Deleted Successfully.", MsgBoxStyle.Information)
                    LoadCustomers("")
                End If
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.ApplicationModal)
        Finally
            DisconnectDB()
        End Try
    End Sub


    ''' <summary>
    ''' Writes active customers, except id 1, to a UTF-8 CSV, one row per customer, with columns in
    ''' the same order that ImportFromCSV reads by position. Text fields go through CleanCSV; the
    ''' numeric columns are written as their raw values. After writing, the file is handed to
    ''' explorer.exe to open.
    ''' </summary>
    Private Sub ExportToCSV(sender As Object, e As EventArgs)
        Dim sfd As New SaveFileDialog() With {
            .Filter = "Excel CSV File|*.csv",
            .FileName = "Customer_List_" & Now.ToString("yyyyMMdd") & ".csv"
        }

        If sfd.ShowDialog() = DialogResult.OK Then
            Try
                Dim sb As New System.Text.StringBuilder()
                ' Header matching the Import format
                sb.AppendLine("Shop Name,Phone,TRN,Address,Credit Limit,Opening Balance,Default Payment,Route Name")

                If ConnectDB() Then
                    ' SQL: JOIN with routes to get the Route Name alongside the ID
                    ' --- Filter out "Walking Customer" (ID 1) ---
                    Dim q As String = "SELECT c.name, c.phone, c.trn, c.address, c.credit_limit, c.current_balance, c.default_payment, " &
                          "COALESCE(r.route_name, '--- Warehouse / Main Branch ---') as r_name " &
                          "FROM customers c LEFT JOIN routes r ON c.route_id = r.route_id " &
                          "WHERE c.is_active = 1 AND c.cust_id > 1 " &
                          "ORDER BY c.name"
                    
                    Dim rdr As MySqlDataReader = New MySqlCommand(q, dbConn).ExecuteReader()
                    While rdr.Read()
                        ' Note: We use Route Name here so the Import function can 
                        ' match it using GetOrInsertLookup logic.
                        Dim line As String = $"{CleanCSV(rdr("name"))},{CleanCSV(rdr("phone"))},{CleanCSV(rdr("trn"))},{CleanCSV(rdr("address"))},{rdr("credit_limit")},{rdr("current_balance")},{CleanCSV(rdr("default_payment"))},{CleanCSV(rdr("r_name"))}"
                        sb.AppendLine(line)
                    End While
                    ' The reader is closed before Finally disconnects, since the connection cannot
                    ' run another command while a reader is open.
                    rdr.Close()
                End If

                ' Encoding.UTF8 writes a byte-order mark, and ImportFromCSV reads the file back
                ' with the same encoding.
                File.WriteAllText(sfd.FileName, sb.ToString(), System.Text.Encoding.UTF8)
                MsgBox("Export Successful!", MsgBoxStyle.Information)
                Process.Start("explorer.exe", sfd.FileName)
            Catch ex As Exception
                MsgBox("Export Failed: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Admin-only. The first line is treated as a header and skipped, and every later line becomes
    ''' one customer, read by column position. Each row is matched against active customers by name
    ''' or non-blank phone. A match can be updated in protected mode, added as a new customer, or
    ''' skipped. One bad row is caught, counted and reported without stopping the loop.
    ''' </summary>
    Private Sub ImportFromCSV(sender As Object, e As EventArgs)
        If CurrentUserRole <> "ADMIN" Then
            MsgBox("Access Denied. Only Admins can bulk import.", MsgBoxStyle.Critical)
            Exit Sub
        End If
        
        Dim ofd As New OpenFileDialog With {
            .Filter = "Excel CSV File|*.csv",
            .Title = "Select Customer CSV File"
        }
        
        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                If ConnectDB() Then
                    Dim lines As String() = File.ReadAllLines(ofd.FileName, System.Text.Encoding.UTF8)
                    ' Exit Sub inside the Try still runs the Finally block, so the connection is
                    ' released.
                    If lines.Length <= 1 Then MsgBox("File is empty or has no data!", MsgBoxStyle.Exclamation) : Exit Sub

                    Dim addedCount As Integer = 0, updatedCount As Integer = 0, skippedCount As Integer = 0
                    Dim errorList As New List(Of String)
                    
                    '--- BULK ACTION Variable (Track duplicate actions) ---
                    Dim globalDupeAction As String = "ASK" ' States: ASK, UPDATE_ALL, SAVE_NEW_ALL, SKIP_ALL

                    For i As Integer = 1 To lines.Length - 1
                        ' i is the 0-based array index and the header is file row 1, so the first
                        ' data row is reported as Row 2.
                        Dim currentRow As Integer = i + 1
                        Dim line As String = lines(i).Trim()
                        If line = "" Then Continue For
                        
                        Try
                            ' Fields are taken by position; quoted fields (as CleanCSV writes them)
                            ' keep their commas. Each field has its double quotes stripped below.
                            Dim parts As String() = (New FileIO.TextFieldParser(New StringReader(line)) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}).ReadFields()
                            If parts.Length < 1 Then errorList.Add($"Row {currentRow}: Missing data") : skippedCount += 1 : Continue For

                            Dim sName As String = parts(0).Trim().Replace("""", "")
                            If sName = "" Then errorList.Add($"Row {currentRow}: Name is empty") : skippedCount += 1 : Continue For

                            ' --- DATA PREPARATION ---
                            Dim phone As String = If(parts.Length > 1, parts(1).Trim().Replace("""", ""), "")
                            Dim trn As String = If(parts.Length > 2, parts(2).Trim().Replace("""", ""), "")
                            Dim addr As String = If(parts.Length > 3, parts(3).Trim().Replace("""", ""), "")
                            ' The defaults for missing or blank columns are a 5000 limit, a 0
                            ' balance, CASH, and route 0.
                            Dim limit As Decimal = 5000D
                            If parts.Length > 4 AndAlso parts(4).Trim() <> "" Then limit = GetSafeDec(parts(4).Trim().Replace("""", ""))
                            Dim openBal As Decimal = 0D
                            If parts.Length > 5 AndAlso parts(5).Trim() <> "" Then openBal = GetSafeDec(parts(5).Trim().Replace("""", ""))
                            Dim payMode As String = "CASH"
                            If parts.Length > 6 AndAlso parts(6).Trim() <> "" Then payMode = parts(6).Trim().Replace("""", "").ToUpper()
                            ' Anything other than CASH or CREDIT after upper-casing becomes CASH;
                            ' for example, "credit" is accepted as CREDIT and "card" becomes CASH.
                            If payMode <> "CASH" And payMode <> "CREDIT" Then payMode = "CASH"
                            ' Route Logic
                            Dim routeName As String = ""
                            If parts.Length > 7 AndAlso parts(7).Trim() <> "" Then routeName = parts(7).Trim().Replace("""", "")
                            Dim rId As Integer = 0
                            ' A route name not yet in the table is inserted as a new active route.
                            ' The placeholder label written by Export maps back to 0 instead.
                            If routeName <> "" And routeName <> "--- Warehouse / Main Branch ---" Then rId = GetOrInsertLookup("routes", "route_id", "route_name", routeName, Nothing)
                            ' --- CHECK FOR EXISTING (Match by Name OR Phone) ---
                            Dim existingId As Object = Nothing
                            Dim dbName As String = "", dbPhone As String = ""
                            Dim currentBalance As Decimal = 0D
                            
                            ' Blank phones are excluded from the match, so customers without a
                            ' phone are not treated as duplicates of each other. LIMIT 1 takes
                            ' only the first match.
                            Using checkCmd As New MySqlCommand("SELECT cust_id, name, phone, current_balance FROM customers WHERE (name=@n OR (phone=@p AND phone <> '')) AND is_active=1 LIMIT 1", dbConn)
                                checkCmd.Parameters.AddWithValue("@n", sName)
                                checkCmd.Parameters.AddWithValue("@p", phone)
                                Using exR As MySqlDataReader = checkCmd.ExecuteReader()
                                    If exR.Read() Then 
                                        existingId = exR("cust_id")
                                        dbName = exR("name").ToString()
                                        dbPhone = exR("phone").ToString()
                                        currentBalance = If(IsDBNull(exR("current_balance")), 0D, CDec(exR("current_balance")))
                                    End If
                                End Using
                            End Using

                            ' --- BULK ACTION / MESSAGE BOX LOGIC ---
                            Dim userChoice As MsgBoxResult = MsgBoxResult.No
                            If existingId IsNot Nothing Then
                                ' The first duplicate asks two questions. If the answer to "apply
                                ' to all" is Yes, the choice is stored and later duplicates are
                                ' handled without prompts. For example, Cancel then Yes sets
                                ' SKIP_ALL, and every later duplicate is skipped and listed in the
                                ' report.
                                If globalDupeAction = "ASK" Then
                                    userChoice = MsgBox($"Customer '{dbName}' or Phone '{dbPhone}' already exists." & 
                                                        vbCrLf & "Update (Yes), Save as New (No), or Skip (Cancel)?" & 
                                                        vbCrLf & vbCrLf & "NOTE: 'Update' only fills empty fields and protects your balance.", 
                                                        MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "Duplicate Found")
                                    Dim applyAll As MsgBoxResult = MsgBox("Apply this choice to all remaining duplicates?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Bulk Action")
                                    If applyAll = MsgBoxResult.Yes Then
                                        Select Case userChoice
                                            Case MsgBoxResult.Yes : globalDupeAction = "UPDATE_ALL"
                                            Case MsgBoxResult.No : globalDupeAction = "SAVE_NEW_ALL"
                                            Case MsgBoxResult.Cancel : globalDupeAction = "SKIP_ALL"
                                        End Select
                                    End If
                                Else
                                    ' Apply previously selected bulk action
                                    Select Case globalDupeAction
                                        Case "UPDATE_ALL" : userChoice = MsgBoxResult.Yes
                                        Case "SAVE_NEW_ALL" : userChoice = MsgBoxResult.No
                                        Case "SKIP_ALL" : userChoice = MsgBoxResult.Cancel
                                    End Select
                                End If
                            Else
                                ' Rows that match no active customer are always inserted.
                                userChoice = MsgBoxResult.No ' Not a duplicate, save as new
                            End If

                            ' --- EXECUTE CHOICE ---
                            If userChoice = MsgBoxResult.Yes Then
                                ' USER CHOSE TO UPDATE (PROTECTED MODE)
                                Dim updateFields As New List(Of String)
                                Dim cmdUpd As New MySqlCommand("", dbConn)
                                
                                If phone <> "" Then updateFields.Add("phone=@p") : cmdUpd.Parameters.AddWithValue("@p", phone)
                                If trn <> "" Then updateFields.Add("trn=@t") : cmdUpd.Parameters.AddWithValue("@t", trn)
                                If addr <> "" Then updateFields.Add("address=@a") : cmdUpd.Parameters.AddWithValue("@a", addr)
                                
                                ' Update credit limit/settings only if provided
                                If parts.Length > 4 AndAlso parts(4).Trim() <> "" Then updateFields.Add("credit_limit=@l") : cmdUpd.Parameters.AddWithValue("@l", limit)
                                If parts.Length > 6 AndAlso parts(6).Trim() <> "" Then updateFields.Add("default_payment=@d") : cmdUpd.Parameters.AddWithValue("@d", payMode)
                                If parts.Length > 7 AndAlso parts(7).Trim() <> "" Then updateFields.Add("route_id=@r") : cmdUpd.Parameters.AddWithValue("@r", rId)
                                If currentBalance = 0D AndAlso openBal <> 0D Then
                                    updateFields.Add("current_balance=@ob, opening_balance=@ob")
                                    cmdUpd.Parameters.AddWithValue("@ob", openBal)
                                End If
                                
                                If updateFields.Count > 0 Then
                                    ' The SQL text is built after the parameters are collected, so
                                    ' only the placeholders actually added appear in it.
                                    cmdUpd.CommandText = "UPDATE customers SET " & String.Join(", ", updateFields) & " WHERE cust_id=@id"
                                    cmdUpd.Parameters.AddWithValue("@id", existingId)
                                    cmdUpd.ExecuteNonQuery()
                                    updatedCount += 1
                                Else
                                    ' A duplicate row with nothing to fill counts as skipped but
                                    ' adds no detail line.
                                    skippedCount += 1 ' Recorded as skipped because there was nothing to update
                                End If

                            ElseIf userChoice = MsgBoxResult.No Then
                                ' USER CHOSE TO SAVE AS NEW
                                Dim addQ As String = "INSERT INTO customers (name, phone, trn, address, credit_limit, current_balance, opening_balance, default_payment, route_id, is_active) VALUES (@n, @p, @t, @a, @l, @ob, @ob, @d, @r, 1)"
                                Using cmdAdd As New MySqlCommand(addQ, dbConn)
                                    cmdAdd.Parameters.AddWithValue("@n", sName) : cmdAdd.Parameters.AddWithValue("@p", phone) : cmdAdd.Parameters.AddWithValue("@t", trn) : cmdAdd.Parameters.AddWithValue("@a", addr)
                                    cmdAdd.Parameters.AddWithValue("@l", limit) : cmdAdd.Parameters.AddWithValue("@ob", openBal) : cmdAdd.Parameters.AddWithValue("@d", payMode) : cmdAdd.Parameters.AddWithValue("@r", rId)
                                    cmdAdd.ExecuteNonQuery()
                                End Using
                                addedCount += 1
                            Else
                                ' USER CLICKED CANCEL / SKIP
                                errorList.Add($"{sName} (Skipped)")
                                skippedCount += 1
                            End If
                            
                        Catch ex As Exception
                            errorList.Add($"Row {currentRow} ({line}): {ex.Message}")
                            skippedCount += 1
                        End Try
                    Next

                    ' --- DETAILED REPORTING ---
                    Dim report As String = $"Import Finished.{vbCrLf}Added: {addedCount}{vbCrLf}Updated: {updatedCount}{vbCrLf}Skipped/Failed: {skippedCount}"
                    If errorList.Count > 0 Then
                        report &= $"{vbCrLf}{vbCrLf}Details of Skipped/Failed Rows:{vbCrLf}" & String.Join($"{vbCrLf}", errorList.Take(15))
                        If errorList.Count > 15 Then report &= vbCrLf & "... and " & (errorList.Count - 15) & " more."
                    End If
                    MsgBox(report, MsgBoxStyle.Information)
                    
                    ' One summary entry is logged for the whole import, not one per row.
                    LogActivity("CUST_IMPORT", $"Bulk customer import finished. Added: {addedCount}, Updated: {updatedCount}, Skipped: {skippedCount}")
                    
                    ' Reloads the full list so rows added or updated by the import appear in the
                    ' grid.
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
    ''' Returns the id of the first row whose name column equals nameValue, or inserts a new active
    ''' row and returns its id. Table and column names are put into the SQL text directly, so only
    ''' fixed names from this code are passed in. An empty value returns 0 without touching the
    ''' database. The existence check ignores is_active, so an inactive route with that name is
    ''' reused. Passing Nothing as txn runs both commands outside any transaction.
    ''' </summary>
    Private Function GetOrInsertLookup(tableName As String, idCol As String, nameCol As String, nameValue As String, txn As MySqlTransaction) As Integer
        If nameValue = "" Then Return 0
        Dim checkCmd As New MySqlCommand($"SELECT {idCol} FROM {tableName} WHERE {nameCol} = @n", dbConn, txn)
        checkCmd.Parameters.AddWithValue("@n", nameValue)
        Dim result = checkCmd.ExecuteScalar()
        If result IsNot Nothing AndAlso Not IsDBNull(result) Then Return CInt(result)
        Dim insCmd As New MySqlCommand($"INSERT INTO {tableName} ({nameCol}, is_active) VALUES (@n, 1)", dbConn, txn)
        insCmd.Parameters.AddWithValue("@n", nameValue)
        insCmd.ExecuteNonQuery()
        ' LastInsertedId is read from the insert just executed and narrowed to Integer.
        Return CInt(insCmd.LastInsertedId)
    End Function

    ''' <summary>
    ''' Turns Nothing or DBNull into an empty string and trims everything else. A value containing a
    ''' comma is wrapped in double quotes; for example, Shop A, Block 3 is written as "Shop A, Block
    ''' 3".
    ''' </summary>
    Public Function CleanCSV(input As Object) As String
        If input Is Nothing OrElse IsDBNull(input) Then Return ""
        ' A line break becomes a space, so each customer stays on the one line ImportFromCSV reads.
        Dim s As String = input.ToString().Trim().Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        If s.Contains(",") Then Return """" & s & """"
        Return s
    End Function

End Class
