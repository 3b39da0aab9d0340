Imports MySql.Data.MySqlClient

''' <summary>
''' Expense list and entry screen; every control is created in code by SetupLayout at load time, and
''' each database action opens the connection through ConnectDB and closes it in a Finally block.
''' </summary>
Public Class frmExpenseEntry
    ''' <summary>
    ''' Selects the entry mode: 0 means the entry card adds a new expense, and any other value is
    ''' the exp_id being edited. ShowNewEntry and ShowEditEntry set it, and SaveExpense reads it to
    ''' choose INSERT or UPDATE.
    ''' </summary>
    Dim CurrentExpID As Integer = 0

    Private Sub frmExpenseEntry_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Empties the control collection so the screen holds only what SetupLayout builds next.
        Me.Controls.Clear()
        Me.Text = "Business Expenses Management"
        Me.Size = New Size(800, 650)
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.WindowState = FormWindowState.Maximized
        Me.BackColor = Color.WhiteSmoke

        SetupLayout()
        modTheme.ApplyTheme(Me)

        ' The default range runs from the 1st of the current month to today, so the first list
        ' shows month-to-date spending.
        dtpFrom.Value = New Date(Now.Year, Now.Month, 1)
        dtpTo.Value = Now.Date

        ' Both pickers are set before this call because LoadHistory reads them for its query
        ' parameters.
        LoadCategories()
        LoadHistory()
    End Sub

#Region "Classic UX Layout"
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
    ''' Declared WithEvents so the Handles clause on btnNewCat_Click binds when SetupLayout assigns
    ''' the button; the other buttons are wired with AddHandler instead.
    ''' </summary>
    Private WithEvents btnNewCat As Button
    Private txtAmount, txtDescription As TextBox
    Private cmbPayMode As ComboBox
    Private btnSave, btnCancel As Button

    Sub SetupLayout()
        ' --- LIST PANEL ---
        pnlList = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.WhiteSmoke}
        Me.Controls.Add(pnlList)

        Dim pnlFilters = New Panel With {.Dock = DockStyle.Top, .Height = 85, .BackColor = Color.White}
        pnlList.Controls.Add(pnlFilters)
        Dim lblF = New Label With {.Text = "From:", .Location = New Point(10, 30), .AutoSize = True, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        dtpFrom = New DateTimePicker With {.Location = New Point(65, 26), .Width = 140, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 12)}
        Dim lblT = New Label With {.Text = "To:", .Location = New Point(210, 30), .AutoSize = True, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        dtpTo = New DateTimePicker With {.Location = New Point(250, 26), .Width = 140, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 12)}
        btnLoad = New Button With {.Text = "🔍 LOAD", .Location = New Point(420, 24), .Size = New Size(100, 35), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        ' LoadHistory takes optional sender and e parameters, so it can be a Click handler here
        ' and can also be called directly after a save or void.
        AddHandler btnLoad.Click, AddressOf LoadHistory
        pnlFilters.Controls.AddRange({lblF, dtpFrom, lblT, dtpTo, btnLoad})

        ' With right-to-left flow the first control added sits rightmost, so VOID is on the far
        ' right and NEW EXPENSE is leftmost.
        Dim pnlActions = New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 380, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(5, 20, 5, 0)}
        pnlFilters.Controls.Add(pnlActions)

        btnDelete = New Button With {.Text = "❌ VOID", .Size = New Size(70, 45), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Margin = New Padding(5, 0, 5, 0), .Cursor = Cursors.Hand}
        btnEdit = New Button With {.Text = "✏️ EDIT", .Size = New Size(70, 45), .BackColor = Color.DarkOrange, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Margin = New Padding(5, 0, 5, 0), .Cursor = Cursors.Hand}
        btnNew = New Button With {.Text = "➕ NEW EXPENSE", .Size = New Size(70, 45), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Margin = New Padding(5, 0, 5, 0), .Cursor = Cursors.Hand}

        AddHandler btnNew.Click, AddressOf ShowNewEntry
        AddHandler btnEdit.Click, AddressOf ShowEditEntry
        AddHandler btnDelete.Click, AddressOf VoidExpense

        pnlActions.Controls.AddRange({btnDelete, btnEdit, btnNew})

        ' --- GRID ---
        gridHistory = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .ReadOnly = True, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.WhiteSmoke, .BorderStyle = BorderStyle.None, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        gridHistory.EnableHeadersVisualStyles = False
        gridHistory.ColumnHeadersHeight = 50
        gridHistory.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52) : gridHistory.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridHistory.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        gridHistory.RowTemplate.Height = 40 : gridHistory.DefaultCellStyle.Font = New Font("Segoe UI", 12)
        gridHistory.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        ' Docking is applied from the back of the z-order to the front, so bringing the Fill grid
        ' to the front makes it take only the space the top filter panel and bottom footer leave
        ' free.
        pnlList.Controls.Add(gridHistory) : gridHistory.BringToFront()

        ' --- FOOTER ---
        Dim pnlFooter = New Panel With {.Dock = DockStyle.Bottom, .Height = 50, .BackColor = Color.White}
        lblTotal = New Label With {.Text = "Total Expenses: AED 0.00", .Dock = DockStyle.Right, .AutoSize = False, .Width = 400, .TextAlign = ContentAlignment.MiddleRight, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .ForeColor = Color.IndianRed, .Padding = New Padding(0, 0, 20, 0)}
        pnlFooter.Controls.Add(lblTotal)
        pnlList.Controls.Add(pnlFooter)

        ' --- ENTRY CARD PANEL ---
        pnlEntry = New Panel With {.Size = New Size(500, 600), .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        ' Centres the card using the form's size at the moment SetupLayout runs; with Anchor set
        ' to None it keeps its relative position when the form is resized.
        pnlEntry.Location = New Point((Me.Width - pnlEntry.Width) \ 2, (Me.Height - pnlEntry.Height) \ 2)
        pnlEntry.Anchor = AnchorStyles.None : pnlEntry.Visible = False
        ' The card is added straight to the form, not to pnlList, and brought to the front so it
        ' draws over the list while it is visible.
        Me.Controls.Add(pnlEntry) : pnlEntry.BringToFront()

        lblEntryTitle = New Label With {.Text = "RECORD EXPENSE", .Dock = DockStyle.Top, .Height = 50, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White}
        pnlEntry.Controls.Add(lblEntryTitle)

        ' Each field row takes 80 pixels, with the label at y and its input 25 pixels below; the
        ' description row takes 120 because its multiline box is 80 pixels tall.
        Dim y = 80
        Dim lblFont = New Font("Segoe UI", 11, FontStyle.Bold) : Dim fieldFont = New Font("Segoe UI", 14)

        Dim lblD = New Label With {.Text = "Date:", .Location = New Point(40, y), .AutoSize = True, .Font = lblFont}
        dtpDate = New DateTimePicker With {.Location = New Point(40, y + 25), .Width = 420, .Format = DateTimePickerFormat.Short, .Font = fieldFont}
        pnlEntry.Controls.AddRange({lblD, dtpDate})

        y += 80
        Dim lblC = New Label With {.Text = "Category:", .Location = New Point(40, y), .AutoSize = True, .Font = lblFont}
        cmbCategory = New ComboBox With {.Location = New Point(40, y + 25), .Width = 350, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = fieldFont}
        btnNewCat = New Button With {.Text = "+", .Location = New Point(400, y + 24), .Size = New Size(60, 32), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        pnlEntry.Controls.AddRange({lblC, cmbCategory, btnNewCat})

        y += 80
        Dim lblAmt = New Label With {.Text = "Amount (AED):", .Location = New Point(40, y), .AutoSize = True, .Font = lblFont}
        txtAmount = New TextBox With {.Location = New Point(40, y + 25), .Width = 200, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .BackColor = Color.LightYellow}

        Dim lblP = New Label With {.Text = "Pay Mode:", .Location = New Point(260, y), .AutoSize = True, .Font = lblFont}
        cmbPayMode = New ComboBox With {.Location = New Point(260, y + 25), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = fieldFont}
        ' These two strings are the only pay modes offered; SaveExpense stores the selected text
        ' as is, and ShowEditEntry selects it again by matching that text.
        cmbPayMode.Items.AddRange({"CASH", "CARD"})
        pnlEntry.Controls.AddRange({lblAmt, txtAmount, lblP, cmbPayMode})

        y += 80
        Dim lblDesc = New Label With {.Text = "Description / Remarks:", .Location = New Point(40, y), .AutoSize = True, .Font = lblFont}
        txtDescription = New TextBox With {.Location = New Point(40, y + 25), .Width = 420, .Height = 80, .Multiline = True, .Font = fieldFont}
        pnlEntry.Controls.AddRange({lblDesc, txtDescription})

        y += 120
        btnSave = New Button With {.Text = "💾 SAVE EXPENSE", .Location = New Point(40, y), .Size = New Size(250, 50), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        btnCancel = New Button With {.Text = "CANCEL", .Location = New Point(310, y), .Size = New Size(150, 50), .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}

        AddHandler btnSave.Click, AddressOf SaveExpense
        ' Cancel only hides the card and leaves CurrentExpID unchanged, but ShowNewEntry and
        ' ShowEditEntry both set it again before the card is next shown.
        AddHandler btnCancel.Click, Sub() pnlEntry.Visible = False

        pnlEntry.Controls.AddRange({btnSave, btnCancel})
    End Sub

    Private Sub LoadCategories()
        Try
            If ConnectDB() Then
                ' Also runs again after a new category is added, so the bound list always matches
                ' the table and is sorted by name.
                Dim da As New MySqlDataAdapter("SELECT cat_id, cat_name FROM expense_categories ORDER BY cat_name", dbConn)
                Dim dt As New DataTable() : da.Fill(dt)

                ' Binding cat_id as ValueMember makes SelectedValue return the id that SaveExpense
                ' stores and that ShowEditEntry uses to select a row.
                cmbCategory.DataSource = dt : cmbCategory.DisplayMember = "cat_name" : cmbCategory.ValueMember = "cat_id"
                ' Leaves no category selected, so SaveExpense's first check makes the user choose
                ' one.
                cmbCategory.SelectedIndex = -1
            End If
        Catch ex As Exception
            MsgBox("Error loading categories: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub btnNewCat_Click(sender As Object, e As EventArgs) Handles btnNewCat.Click
        ' InputBox returns an empty string when the user cancels, so cancelling and entering a
        ' blank name both stop at the next check.
        Dim catName = InputBox("Enter New Expense Category Name:", "New Category", "")
        If catName.Trim() = "" Then Exit Sub
        Try
            If ConnectDB() Then
                Dim cmd As New MySqlCommand("INSERT INTO expense_categories (cat_name) VALUES (@n)", dbConn)
                cmd.Parameters.AddWithValue("@n", catName.Trim())
                ' After the reload, setting Text to the trimmed name selects the new category in
                ' the drop-down.
                cmd.ExecuteNonQuery() : LoadCategories() : cmbCategory.Text = catName.Trim()
            End If
        Catch ex As Exception
            MsgBox("Category might already exist or error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub LoadHistory(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            If ConnectDB() Then
                ' The LEFT JOIN keeps expenses whose category row is missing and shows them as
                ' 'Uncategorized'. DATE() drops the time that SaveExpense stores, so every entry
                ' on the To day is included. The aliases become grid column names, and
                ' ShowEditEntry and VoidExpense read cells by the names exp_id, Amount and
                ' Category.
                Dim sql = "SELECT e.exp_id, DATE_FORMAT(e.exp_date, '%d-%m-%Y') AS Date, " &
                          "IFNULL(c.cat_name, 'Uncategorized') AS Category, e.amount AS Amount, " &
                          "e.payment_mode AS Mode, IFNULL(e.description, '') AS Description " &
                          "FROM expenses e LEFT JOIN expense_categories c ON e.cat_id = c.cat_id " &
                          "WHERE DATE(e.exp_date) BETWEEN @d1 AND @d2 ORDER BY e.exp_date DESC"
                Dim cmd As New MySqlCommand(sql, dbConn)
                ' Both bounds are sent as yyyy-MM-dd text, so the time part of each picker has no
                ' effect on the range.
                cmd.Parameters.AddWithValue("@d1", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@d2", dtpTo.Value.ToString("yyyy-MM-dd"))

                Dim da As New MySqlDataAdapter(cmd) : Dim dt As New DataTable() : da.Fill(dt)
                gridHistory.DataSource = dt

                ' Columns are generated from the DataTable, so each one is checked for by name
                ' before styling; exp_id stays in the grid but hidden because edit and void read
                ' it from the selected row.
                If gridHistory.Columns.Contains("exp_id") Then gridHistory.Columns("exp_id").Visible = False
                If gridHistory.Columns.Contains("Amount") Then
                    ' N2 changes only how the amount is displayed; the cell still holds the raw
                    ' decimal value.
                    gridHistory.Columns("Amount").DefaultCellStyle.Format = "N2"
                    gridHistory.Columns("Amount").DefaultCellStyle.ForeColor = Color.IndianRed
                End If

                ' The total is summed from the fetched DataTable rather than the grid cells. For
                ' example, rows of 12.50 and 7.25 show "Total Expenses: AED 19.75", and an empty
                ' range shows 0.00.
                Dim total As Decimal = 0
                For Each row As DataRow In dt.Rows
                    total += Convert.ToDecimal(row("Amount"))
                Next
                lblTotal.Text = "Total Expenses: AED " & total.ToString("N2")
            End If
        Catch ex As Exception
            MsgBox("Error loading history: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub ShowNewEntry(sender As Object, e As EventArgs)
        ' Resets the card for a new entry: id 0 selects the INSERT path, the date defaults to the
        ' current date and time, and pay mode defaults to its first item, CASH.
        CurrentExpID = 0 : lblEntryTitle.Text = "➕ ADD NEW EXPENSE"
        dtpDate.Value = Now : cmbCategory.SelectedIndex = -1
        txtAmount.Text = "0.00" : cmbPayMode.SelectedIndex = 0 : txtDescription.Clear()
        pnlEntry.Visible = True
    End Sub

    Private Sub ShowEditEntry(sender As Object, e As EventArgs)
        ' FullRowSelect means clicking any cell selects the whole row, so this only stops when the
        ' grid is empty or nothing is selected.
        If gridHistory.SelectedRows.Count = 0 Then MsgBox("Please select an expense to edit.", MsgBoxStyle.Exclamation) : Exit Sub
        ' Editing is allowed for the ADMIN role or when CanEditItems is set.
        If CurrentUserRole <> "ADMIN" And Not CanEditItems Then MsgBox("Access Denied. You do not have permission to edit expenses.", MsgBoxStyle.Exclamation) : Exit Sub

        ' The id comes from the hidden exp_id column and is re-read from the database, so the card
        ' shows stored values rather than the formatted grid text.
        CurrentExpID = Convert.ToInt32(gridHistory.SelectedRows(0).Cells("exp_id").Value)
        lblEntryTitle.Text = "✏️ EDIT EXPENSE"

        Try
            If ConnectDB() Then
                Dim cmdRead As New MySqlCommand("SELECT * FROM expenses WHERE exp_id=@eid", dbConn)
                cmdRead.Parameters.AddWithValue("@eid", CurrentExpID)
                Dim r = cmdRead.ExecuteReader()
                If r.Read() Then
                    dtpDate.Value = Convert.ToDateTime(r("exp_date"))
                    ' Matches the stored cat_id against the combo's ValueMember to select the
                    ' right category.
                    cmbCategory.SelectedValue = r("cat_id")
                    ' The amount is shown with two decimals, so 1234.5 appears as 1,234.50 under
                    ' the current culture's grouping.
                    txtAmount.Text = Convert.ToDecimal(r("amount")).ToString("N2")
                    cmbPayMode.Text = r("payment_mode").ToString()
                    txtDescription.Text = r("description").ToString()
                End If
                r.Close()
            End If
        Catch ex As Exception
            MsgBox("Error loading expense: " & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        Finally
            DisconnectDB()
        End Try
        ' The card is shown after a read attempt that raised no error; when a row is found its
        ' fields hold that expense's stored values.
        pnlEntry.Visible = True
    End Sub

    Private Sub SaveExpense(sender As Object, e As EventArgs)
        ' All three checks run before any connection is opened, so invalid input never reaches the
        ' database.
        If cmbCategory.SelectedIndex = -1 Then MsgBox("Please select a category.", MsgBoxStyle.Exclamation) : Exit Sub
        If GetSafeDec(txtAmount.Text) <= 0 Then MsgBox("Amount must be greater than zero.", MsgBoxStyle.Exclamation) : Exit Sub
        If cmbPayMode.Text = "" Then MsgBox("Please select a payment mode.", MsgBoxStyle.Exclamation) : Exit Sub

        Try
            If ConnectDB() Then
                ' The user id stored on a new row falls back to 1 when CurrentUserID is not
                ' positive.
                Dim uid = If(CurrentUserID > 0, CurrentUserID, 1)
                ' The full date and time are stored. A new entry gets the current time from
                ' ShowNewEntry, and an edited entry keeps the time it was read with unless the
                ' picker changes it.
                Dim expDate = dtpDate.Value.ToString("yyyy-MM-dd HH:mm:ss")

                If CurrentExpID = 0 Then
                    ' INSERT
                    Dim sql = "INSERT INTO expenses (exp_date, cat_id, amount, payment_mode, description, user_id) VALUES (@d, @c, @a, @p, @desc, @uid)"
                    Dim cmd As New MySqlCommand(sql, dbConn)
                    cmd.Parameters.AddWithValue("@d", expDate)
                    cmd.Parameters.AddWithValue("@c", cmbCategory.SelectedValue)
                    cmd.Parameters.AddWithValue("@a", GetSafeDec(txtAmount.Text))
                    cmd.Parameters.AddWithValue("@p", cmbPayMode.Text)
                    cmd.Parameters.AddWithValue("@desc", txtDescription.Text.Trim())
                    cmd.Parameters.AddWithValue("@uid", uid)
                    cmd.ExecuteNonQuery()
                    ' The log records the category's display name and the amount as typed, not the
                    ' parsed value.
                    modDatabase.LogActivity("EXPENSE_ADD", "Added " & cmbCategory.Text & " exp: AED " & txtAmount.Text)
                    MsgBox("Expense Saved Successfully!", MsgBoxStyle.Information)
                Else
                    ' UPDATE
                    Dim sql = "UPDATE expenses SET exp_date=@d, cat_id=@c, amount=@a, payment_mode=@p, description=@desc WHERE exp_id=@eid"
                    Dim cmd As New MySqlCommand(sql, dbConn)
                    cmd.Parameters.AddWithValue("@d", expDate)
                    cmd.Parameters.AddWithValue("@c", cmbCategory.SelectedValue)
                    cmd.Parameters.AddWithValue("@a", GetSafeDec(txtAmount.Text))
                    cmd.Parameters.AddWithValue("@p", cmbPayMode.Text)
                    cmd.Parameters.AddWithValue("@desc", txtDescription.Text.Trim())
                    cmd.Parameters.AddWithValue("@eid", CurrentExpID)
                    cmd.ExecuteNonQuery()
                    modDatabase.LogActivity("EXPENSE_EDIT", "Edited Exp ID " & CurrentExpID & " to AED " & txtAmount.Text)
                    MsgBox("Expense Updated Successfully!", MsgBoxStyle.Information)
                End If

                ' The card is hidden and the list reloaded only after the insert or update
                ' succeeds; if it throws, the card stays open with the user's input intact.
                pnlEntry.Visible = False
                LoadHistory(Nothing, Nothing)
            End If
        Catch ex As Exception
            MsgBox("Error Saving Expense: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub VoidExpense(sender As Object, e As EventArgs)
        If gridHistory.SelectedRows.Count = 0 Then MsgBox("Please select an expense to void.", MsgBoxStyle.Exclamation) : Exit Sub

        ' SECURITY: Only authorized users can Void
        If Not HasPermissionOrPIN("Void Expense", CanDeleteTransactions) Then Exit Sub

        ' The id, amount and category are read from the grid before the delete so the log entry
        ' can still describe the removed row.
        Dim expId = Convert.ToInt32(gridHistory.SelectedRows(0).Cells("exp_id").Value)
        ' Amount here is the raw cell value, not the N2 text shown in the grid.
        Dim amount = gridHistory.SelectedRows(0).Cells("Amount").Value.ToString()
        Dim catName = gridHistory.SelectedRows(0).Cells("Category").Value.ToString()

        ' Nothing is changed unless the user answers Yes; choosing No leaves the record and the
        ' list as they are.
        If MsgBox("Are you sure you want to completely VOID this expense?" & vbCrLf & vbCrLf & "This will permanently remove it from the system and automatically recalculate your P&L and Z-Reports.", MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Confirm Void") = MsgBoxResult.Yes Then
            Try
                If ConnectDB() Then
                    ' Voiding deletes the row outright; no status column is updated and nothing is
                    ' kept in the expenses table.
                    Dim cmd As New MySqlCommand("DELETE FROM expenses WHERE exp_id=@eid", dbConn)
                    cmd.Parameters.AddWithValue("@eid", expId)
                    cmd.ExecuteNonQuery()
                    modDatabase.LogActivity("EXPENSE_VOID", "Voided Expense ID: " & expId & " | Category: " & catName & " | Amount: " & amount)
                    MsgBox("Expense Voided Successfully. Reports updated.", MsgBoxStyle.Information)
                    ' Reloading refreshes both the grid and the footer total so the removed amount
                    ' is no longer counted.
                    LoadHistory(Nothing, Nothing)
                End If
            Catch ex As Exception
                MsgBox("Error Voiding: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                DisconnectDB()
            End Try
        End If
    End Sub
#End Region
End Class
