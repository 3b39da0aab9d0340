Imports MySql.Data.MySqlClient

''' <summary>
''' Builds and runs the expense screen entirely in code: on load it creates a list view (date-range
''' filter, action buttons, grid and total) and a hidden entry panel laid over it, then fills the
''' category list and the grid. The list buttons lead to ShowNewEntry, ShowEditEntry and
''' VoidExpense; the first two fill and reveal the entry panel, and SaveExpense then inserts or
''' updates depending on CurrentExpID. Every database step opens a connection through ConnectDB and
''' releases it in a Finally with DisconnectDB. Each successful save or void logs through
''' LogActivity and reloads the grid so the total stays current. The grid's exp_id, Amount and
''' Category column aliases link the query in LoadHistory to the edit and void handlers.
''' </summary>
Public Class frmExpenseEntry
    ''' <summary>
    ''' Zero means the entry panel is adding a new expense, and a positive value is the exp_id being
    ''' edited. ShowNewEntry and ShowEditEntry set it, and SaveExpense reads it to choose INSERT or
    ''' UPDATE. Cancel leaves it as it is, but both Show methods reset it before the panel opens
    ''' again.
    ''' </summary>
    Private CurrentExpID As Integer = 0

    Private pnlList As Panel
    Private pnlEntry As Panel

    Private dtpFrom, dtpTo As DateTimePicker
    Private btnLoad As Button
    Private gridHistory As DataGridView
    Private btnNew, btnEdit, btnDelete As Button
    Private lblTotal As Label

    Private lblEntryTitle As Label
    Private dtpDate As DateTimePicker
    Private cmbCategory As ComboBox
    ''' <summary>
    ''' Declared WithEvents so its Click can be wired with a Handles clause; the other buttons are
    ''' created at run time and wired with AddHandler in SetupLayout.
    ''' </summary>
    Private WithEvents btnNewCat As Button
    Private txtAmount As TextBox
    Private txtDescription As TextBox
    Private cmbPayMode As ComboBox
    Private btnSave, btnCancel As Button

    Private Sub frmExpenseEntry_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Removes any existing controls so the layout built below is the form's only content.
        Me.Controls.Clear()
        Me.Text = "Business Expenses Management"
        Me.Size = New Size(800, 650)
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.WhiteSmoke

        ' SetupLayout must run first, because it creates the pickers, combo boxes and grid that
        ' the following lines and both loaders use.
        SetupLayout()
        ApplyTheme(Me)

        ' The default range is the current month to date: on the 17th it covers the 1st through
        ' the 17th.
        dtpFrom.Value = New Date(Now.Year, Now.Month, 1)
        dtpTo.Value = Now.Date

        LoadCategories()
        LoadHistory()
    End Sub

    Private Sub SetupLayout()
        ' --- LIST PANEL ---
        pnlList = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.WhiteSmoke}
        Me.Controls.Add(pnlList)

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 85, .BackColor = Color.White}
        pnlList.Controls.Add(pnlTop)

        Dim lblFrom As New Label With {.Text = "From:", .Location = New Point(10, 30), .AutoSize = True, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        dtpFrom = New DateTimePicker With {.Location = New Point(65, 26), .Width = 140, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 12)}
        Dim lblTo As New Label With {.Text = "To:", .Location = New Point(210, 30), .AutoSize = True, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        dtpTo = New DateTimePicker With {.Location = New Point(250, 26), .Width = 140, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 12)}

        btnLoad = New Button With {.Text = "🔍 LOAD", .Location = New Point(420, 24), .Size = New Size(100, 35), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        ' LoadHistory takes an optional sender and e, so the same method can serve as this Click
        ' handler and also be called directly with no arguments.
        AddHandler btnLoad.Click, AddressOf LoadHistory
        pnlTop.Controls.AddRange({lblFrom, dtpFrom, lblTo, dtpTo, btnLoad})

        ' TOP RIGHT BUTTONS
        Dim pnlActionBtns As New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 380, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(5, 20, 5, 0)}
        pnlTop.Controls.Add(pnlActionBtns)

        btnDelete = New Button With {.Text = "❌ VOID", .Size = New Size(70, 45), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Margin = New Padding(5, 0, 5, 0), .Cursor = Cursors.Hand}
        btnEdit = New Button With {.Text = "✏️ EDIT", .Size = New Size(70, 45), .BackColor = Color.DarkOrange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Margin = New Padding(5, 0, 5, 0), .Cursor = Cursors.Hand}
        btnNew = New Button With {.Text = "➕ NEW EXPENSE", .Size = New Size(70, 45), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Margin = New Padding(5, 0, 5, 0), .Cursor = Cursors.Hand}

        AddHandler btnNew.Click, AddressOf ShowNewEntry
        AddHandler btnEdit.Click, AddressOf ShowEditEntry
        AddHandler btnDelete.Click, AddressOf VoidExpense
        pnlActionBtns.Controls.AddRange({btnDelete, btnEdit, btnNew})

        ' GRID AUDIT TRAIL
        gridHistory = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        gridHistory.EnableHeadersVisualStyles = False
        gridHistory.ColumnHeadersHeight = 50
        gridHistory.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridHistory.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridHistory.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        gridHistory.RowTemplate.Height = 40
        gridHistory.DefaultCellStyle.Font = New Font("Segoe UI", 12)
        gridHistory.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        pnlList.Controls.Add(gridHistory)
        ' Bringing the Fill-docked grid to the front makes it dock last, so it takes only the
        ' space left after the top and bottom panels.
        gridHistory.BringToFront()

        ' BOTTOM PANEL
        Dim pnlBottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 50, .BackColor = Color.White}
        lblTotal = New Label With {.Text = "Total Expenses: AED 0.00", .Dock = DockStyle.Right, .AutoSize = False, .Width = 400, .TextAlign = ContentAlignment.MiddleRight, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.IndianRed, .Padding = New Padding(0, 0, 20, 0)}
        pnlBottom.Controls.Add(lblTotal)
        pnlList.Controls.Add(pnlBottom)


        ' --- ENTRY POPUP PANEL ---
        pnlEntry = New Panel With {.Size = New Size(500, 600), .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        ' Centred from the form's size at this moment; with Anchor set to None, the panel keeps
        ' its relative position as the form is resized.
        pnlEntry.Location = New Point((Me.Width - pnlEntry.Width) \ 2, (Me.Height - pnlEntry.Height) \ 2)
        pnlEntry.Anchor = AnchorStyles.None
        pnlEntry.Visible = False
        ' Added to the form, not to pnlList, and brought to the front so that when shown it floats
        ' over the list instead of being docked with it.
        Me.Controls.Add(pnlEntry)
        pnlEntry.BringToFront()

        lblEntryTitle = New Label With {.Text = "RECORD EXPENSE", .Dock = DockStyle.Top, .Height = 50, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White}
        pnlEntry.Controls.Add(lblEntryTitle)

        ' Each field row steps 80 pixels down, with the label at yPos and the input 25 below. The
        ' description row steps 120 because its multiline box is 80 high, so from a start of 80
        ' the buttons land at 440.
        Dim yPos As Integer = 80
        Dim xPos As Integer = 40
        Dim fLabel As New Font("Segoe UI", 11, FontStyle.Bold)
        Dim fInput As New Font("Segoe UI", 14) ' LARGER FONT for inputs

        Dim lblDate As New Label With {.Text = "Date:", .Location = New Point(xPos, yPos), .AutoSize = True, .Font = fLabel}
        dtpDate = New DateTimePicker With {.Location = New Point(xPos, yPos + 25), .Width = 420, .Format = DateTimePickerFormat.Short, .Font = fInput}
        pnlEntry.Controls.AddRange({lblDate, dtpDate})

        yPos += 80
        Dim lblCat As New Label With {.Text = "Category:", .Location = New Point(xPos, yPos), .AutoSize = True, .Font = fLabel}
        cmbCategory = New ComboBox With {.Location = New Point(xPos, yPos + 25), .Width = 350, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = fInput}
        btnNewCat = New Button With {.Text = "+", .Location = New Point(400, yPos + 24), .Size = New Size(60, 32), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        pnlEntry.Controls.AddRange({lblCat, cmbCategory, btnNewCat})

        yPos += 80
        Dim lblAmt As New Label With {.Text = "Amount (AED):", .Location = New Point(xPos, yPos), .AutoSize = True, .Font = fLabel}
        txtAmount = New TextBox With {.Location = New Point(xPos, yPos + 25), .Width = 200, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .BackColor = Color.LightYellow}
        Dim lblMode As New Label With {.Text = "Pay Mode:", .Location = New Point(xPos + 220, yPos), .AutoSize = True, .Font = fLabel}
        cmbPayMode = New ComboBox With {.Location = New Point(xPos + 220, yPos + 25), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = fInput}
        ' A fixed list; ShowNewEntry selects index 0, so CASH is the default.
        cmbPayMode.Items.AddRange({"CASH", "CARD"})
        pnlEntry.Controls.AddRange({lblAmt, txtAmount, lblMode, cmbPayMode})

        yPos += 80
        Dim lblDesc As New Label With {.Text = "Description / Remarks:", .Location = New Point(xPos, yPos), .AutoSize = True, .Font = fLabel}
        txtDescription = New TextBox With {.Location = New Point(xPos, yPos + 25), .Width = 420, .Height = 80, .Multiline = True, .Font = fInput}
        pnlEntry.Controls.AddRange({lblDesc, txtDescription})

        yPos += 120
        btnSave = New Button With {.Text = "💾 SAVE EXPENSE", .Location = New Point(xPos, yPos), .Size = New Size(250, 50), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        btnCancel = New Button With {.Text = "CANCEL", .Location = New Point(xPos + 270, yPos), .Size = New Size(150, 50), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}

        AddHandler btnSave.Click, AddressOf SaveExpense
        AddHandler btnCancel.Click, Sub() pnlEntry.Visible = False

        pnlEntry.Controls.AddRange({btnSave, btnCancel})
    End Sub

    ''' <summary>
    ''' Binds the categories with cat_id as the value, which SaveExpense writes as cat_id and
    ''' ShowEditEntry uses to select a stored category. Setting the index to -1 afterwards leaves
    ''' nothing selected, so SaveExpense will not accept the form until the user picks one.
    ''' </summary>
    Private Sub LoadCategories()
        Try
            If ConnectDB() Then
                Dim sql As String = "SELECT cat_id, cat_name FROM expense_categories ORDER BY cat_name"
                Dim adp As New MySqlDataAdapter(sql, dbConn)
                Dim dt As New DataTable()
                adp.Fill(dt)
                cmbCategory.DataSource = dt
                cmbCategory.DisplayMember = "cat_name"
                cmbCategory.ValueMember = "cat_id"
                cmbCategory.SelectedIndex = -1
            End If
        Catch ex As Exception
            MsgBox("Error loading categories: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub btnNewCat_Click(sender As Object, e As EventArgs) Handles btnNewCat.Click
        ' Cancel or blank input gives an empty or whitespace string, which the Trim check below
        ' turns into an early return.
        Dim newCat As String = InputBox("Enter New Expense Category Name:", "New Category", "", -1, -1)
        If newCat.Trim() = "" Then Return
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO expense_categories (cat_name) VALUES (@n)", dbConn)
                cmd.Parameters.AddWithValue("@n", newCat.Trim())
                cmd.ExecuteNonQuery()
                ' Reloads after the insert so the new row and its cat_id are in the bound list
                ' before the next line selects it by name.
                LoadCategories()
                cmbCategory.Text = newCat.Trim()
            End If
        Catch ex As Exception
            ' Any failure of the insert ends here, for example the database rejecting the name,
            ' and the combo is not reloaded.
            MsgBox("Category might already exist or error: " & ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub LoadHistory(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                ' Pulled up the exact Exp_ID so we can use it invisibly for Update & Void
                Dim sql As String = "SELECT e.exp_id, DATE_FORMAT(e.exp_date, '%d-%m-%Y') AS Date, IFNULL(c.cat_name, 'Uncategorized') AS Category, e.amount AS Amount, e.payment_mode AS Mode, IFNULL(e.description, '') AS Description " &
                                    "FROM expenses e LEFT JOIN expense_categories c ON e.cat_id = c.cat_id " &
                                    "WHERE DATE(e.exp_date) BETWEEN @d1 AND @d2 ORDER BY e.exp_date DESC"

                ' DATE() drops the time part, so both ends of the range are whole inclusive days:
                ' with From the 1st and To the 15th, an expense at 18:30 on the 15th is included.
                ' The aliases become the grid's column names, and the LEFT JOIN keeps expenses
                ' whose category row is missing, showing them as Uncategorized.
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))

                Dim adp As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                adp.Fill(dt)
                gridHistory.DataSource = dt

                ' Hide ID column from UI
                If gridHistory.Columns.Contains("exp_id") Then gridHistory.Columns("exp_id").Visible = False

                If gridHistory.Columns.Contains("Amount") Then
                    ' N2 changes only how the cell is displayed; the cell value stays the raw
                    ' decimal, which VoidExpense logs.
                    gridHistory.Columns("Amount").DefaultCellStyle.Format = "N2"
                    gridHistory.Columns("Amount").DefaultCellStyle.ForeColor = Color.IndianRed
                End If

                ' Calculate Total
                Dim total As Decimal = 0
                ' The total is summed from the DataTable, so it covers exactly the rows loaded for
                ' the range: 12.50 and 30 give "Total Expenses: AED 42.50".
                For Each row As DataRow In dt.Rows
                    total += Convert.ToDecimal(row("Amount"))
                Next
                lblTotal.Text = "Total Expenses: AED " & total.ToString("N2")
            End If
        Catch ex As Exception
            MsgBox("Error loading history: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Resets every field for an insert. The amount starts at 0.00, which SaveExpense rejects, so a
    ''' real amount must be typed.
    ''' </summary>
    Private Sub ShowNewEntry(sender As Object, e As EventArgs)
        CurrentExpID = 0
        lblEntryTitle.Text = "➕ ADD NEW EXPENSE"
        dtpDate.Value = Now
        cmbCategory.SelectedIndex = -1
        txtAmount.Text = "0.00"
        cmbPayMode.SelectedIndex = 0
        txtDescription.Clear()
        pnlEntry.Visible = True
    End Sub

    Private Sub ShowEditEntry(sender As Object, e As EventArgs)
        ' The grid is read-only with full-row selection, so SelectedRows holds the highlighted
        ' row; if nothing is loaded or selected, the method stops here.
        If gridHistory.SelectedRows.Count = 0 Then MsgBox("Please select an expense to edit.", MsgBoxStyle.Exclamation, Nothing) : Return

        ' Passes when the role is ADMIN or CanEditItems is True; VB's And evaluates both sides.
        If CurrentUserRole <> "ADMIN" And CanEditItems = False Then
            MsgBox("Access Denied. You do not have permission to edit expenses.", MsgBoxStyle.Exclamation, Nothing)
            Return
        End If

        ' Reads the hidden exp_id column filled by LoadHistory, then reloads the record from the
        ' database. The grid holds only a dd-mm-yyyy date and the category name, while the form
        ' needs the stored date-time and cat_id.
        CurrentExpID = Convert.ToInt32(gridHistory.SelectedRows(0).Cells("exp_id").Value)
        lblEntryTitle.Text = "✏️ EDIT EXPENSE"

        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("SELECT * FROM expenses WHERE exp_id=@eid", dbConn)
                cmd.Parameters.AddWithValue("@eid", CurrentExpID)
                Dim rd = cmd.ExecuteReader()
                If rd.Read() Then
                    dtpDate.Value = Convert.ToDateTime(rd("exp_date"))
                    ' Setting SelectedValue picks the item whose cat_id matches, relying on the
                    ' ValueMember bound in LoadCategories.
                    cmbCategory.SelectedValue = rd("cat_id")
                    txtAmount.Text = Convert.ToDecimal(rd("amount")).ToString("N2")
                    cmbPayMode.Text = rd("payment_mode").ToString()
                    txtDescription.Text = rd("description").ToString()
                End If
                rd.Close()
            End If
        Catch ex As Exception
            MsgBox("Error loading expense: " & ex.Message, MsgBoxStyle.Critical, Nothing)
            Return
        Finally
            DisconnectDB()
        End Try

        pnlEntry.Visible = True
    End Sub

    Private Sub SaveExpense(sender As Object, e As EventArgs)
        If cmbCategory.SelectedIndex = -1 Then MsgBox("Please select a category.", MsgBoxStyle.Exclamation, Nothing) : Return
        ' Checks run in order (category, amount, pay mode) and stop at the first failure. The
        ' value GetSafeDec returns for the amount text must be above zero.
        If modHelpers.GetSafeDec(txtAmount.Text) <= 0 Then MsgBox("Amount must be greater than zero.", MsgBoxStyle.Exclamation, Nothing) : Return
        If cmbPayMode.Text = "" Then MsgBox("Please select a payment mode.", MsgBoxStyle.Exclamation, Nothing) : Return
        ' The open shift may not be known yet in this login (only the POS loads it).
        If GlobalEnableShift AndAlso ActiveShiftID = 0 Then LoadActiveShift()

        Try
            If ConnectDB() Then
                ' Falls back to user 1 when CurrentUserID is not positive, so user_id always gets
                ' a value.
                Dim uID As Integer = If(CurrentUserID > 0, CurrentUserID, 1)
                ' The full picker value, time included, is stored; LoadHistory later shows only
                ' the day.
                Dim expDate As String = dtpDate.Value.ToString("yyyy-MM-dd HH:mm:ss")

                If CurrentExpID = 0 Then
                    ' LINKED TO SHIFT SYSTEM and USER (ADD)
                    Dim sql As String = "INSERT INTO expenses (exp_date, cat_id, amount, payment_mode, description, user_id, shift_id) VALUES (@d, @c, @a, @p, @desc, @uid, @shift)"
                    Dim cmd As New MySqlCommand(sql, dbConn)
                    cmd.Parameters.AddWithValue("@d", expDate)
                    cmd.Parameters.AddWithValue("@c", cmbCategory.SelectedValue)
                    cmd.Parameters.AddWithValue("@a", modHelpers.GetSafeDec(txtAmount.Text))
                    cmd.Parameters.AddWithValue("@p", cmbPayMode.Text)
                    cmd.Parameters.AddWithValue("@desc", txtDescription.Text.Trim())
                    cmd.Parameters.AddWithValue("@uid", uID)
                    ' The shift is stored only when shift tracking is on and a shift is active,
                    ' and NULL otherwise. CType to Object gives both branches of If a common type,
                    ' so DBNull.Value can be returned.
                    cmd.Parameters.AddWithValue("@shift", If(GlobalEnableShift AndAlso ActiveShiftID > 0, CType(ActiveShiftID, Object), DBNull.Value))
                    cmd.ExecuteNonQuery()
                    ' The log records the amount text as typed, not the parsed value.
                    LogActivity("EXPENSE_ADD", "Added " & cmbCategory.Text & " exp: AED " & txtAmount.Text)
                    MsgBox("Expense Saved Successfully!", MsgBoxStyle.Information, Nothing)
                Else
                    ' UPDATE 
                    Dim sql As String = "UPDATE expenses SET exp_date=@d, cat_id=@c, amount=@a, payment_mode=@p, description=@desc WHERE exp_id=@eid"
                    ' The UPDATE leaves user_id and shift_id untouched, so an edited expense stays
                    ' with the user and shift that first recorded it.
                    Dim cmd As New MySqlCommand(sql, dbConn)
                    cmd.Parameters.AddWithValue("@d", expDate)
                    cmd.Parameters.AddWithValue("@c", cmbCategory.SelectedValue)
                    cmd.Parameters.AddWithValue("@a", modHelpers.GetSafeDec(txtAmount.Text))
                    cmd.Parameters.AddWithValue("@p", cmbPayMode.Text)
                    cmd.Parameters.AddWithValue("@desc", txtDescription.Text.Trim())
                    cmd.Parameters.AddWithValue("@eid", CurrentExpID)
                    cmd.ExecuteNonQuery()
                    LogActivity("EXPENSE_EDIT", "Edited Exp ID " & CurrentExpID & " to AED " & txtAmount.Text)
                    MsgBox("Expense Updated Successfully!", MsgBoxStyle.Information, Nothing)
                End If

                ' The panel is hidden and the list reloaded only after a successful write. On an
                ' exception the Catch shows the error and the panel stays open with the user's
                ' input.
                pnlEntry.Visible = False
                LoadHistory()
            End If
        Catch ex As Exception
            MsgBox("Error Saving Expense: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub VoidExpense(sender As Object, e As EventArgs)
        If gridHistory.SelectedRows.Count = 0 Then MsgBox("Please select an expense to void.", MsgBoxStyle.Exclamation, Nothing) : Return

        ' Stops unless HasPermissionOrPIN allows the action; the confirmation prompt is shown only
        ' after this check passes.
        If HasPermissionOrPIN("Void Expense", CanDeleteTransactions) = False Then Return

        ' The id, amount and category are copied from the grid before the delete, so the log entry
        ' can still describe a row that no longer exists.
        Dim expId As Integer = Convert.ToInt32(gridHistory.SelectedRows(0).Cells("exp_id").Value)
        Dim amt As String = gridHistory.SelectedRows(0).Cells("Amount").Value.ToString()
        Dim catName As String = gridHistory.SelectedRows(0).Cells("Category").Value.ToString()

        Dim ans = MsgBox("Are you sure you want to completely VOID this expense?" & vbCrLf & vbCrLf &
                         "This will permanently remove it from the system and automatically recalculate your P&L and Z-Reports.",
                         vbYesNo Or vbCritical, "Confirm Void")

        If ans <> vbYes Then Return

        Try
            If ConnectDB() Then
                ' The row is deleted outright rather than flagged, so it drops out of every later
                ' query; LoadHistory afterwards refreshes the grid and the total.
                Dim cmdDel As New MySqlCommand("DELETE FROM expenses WHERE exp_id=@eid", dbConn)
                cmdDel.Parameters.AddWithValue("@eid", expId)
                cmdDel.ExecuteNonQuery()
                LogActivity("EXPENSE_VOID", "Voided Expense ID: " & expId & " | Category: " & catName & " | Amount: " & amt)
                MsgBox("Expense Voided Successfully. Reports updated.", MsgBoxStyle.Information, Nothing)
                LoadHistory()
            End If
        Catch ex As Exception
            MsgBox("Error Voiding: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

End Class
