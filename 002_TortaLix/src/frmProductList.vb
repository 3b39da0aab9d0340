Imports System.Data
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

Partial Public Class frmProductList
    Inherits System.Windows.Forms.Form

    ' Picking Properties
    Public SelectedID As Integer = 0
    ''' <summary>
    ''' SelectedID and SelectedName are set only when the form is shown modally and a row is clicked
    ''' or double-clicked. A caller reads them after ShowDialog returns DialogResult.OK; otherwise
    ''' they keep their initial values.
    ''' </summary>
    Public SelectedName As String = ""

    Private Sub frmProductList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The designer's InitializeComponent only sets form properties. Clearing the collection
        ' here means SetupLayout is the only source of child controls.
        Me.Controls.Clear()

        ' These assignments replace the designer's FixedDialog sizing and title at run time, so
        ' the screen opens maximised under its real caption.
        Me.Text = "Product Management"
        Me.WindowState = FormWindowState.Maximized
        ' Mono does not maximise a dialog (Product Entry's Find & Edit shows this one): there it takes the screen's working area,
        ' and the theme's font leaves the layout unscaled, as on Windows (the form has no AutoScaleDimensions).
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Me.Modal Then Me.AutoScaleMode = AutoScaleMode.None : Me.Bounds = Screen.PrimaryScreen.WorkingArea
        Me.BackColor = Color.WhiteSmoke

        ' The order matters: SetupLayout creates txtSearch, gridProducts and touchScroll.
        ' ApplyTheme and LoadData both work on those controls, so they must run after it.
        SetupLayout()
        ApplyTheme(Me)
        LoadData()
    End Sub

    ''' <summary>
    ''' Activated fires each time the form regains focus, including after an entry dialog closes, so
    ''' the grid is rebuilt from the product cache whenever the user returns to it, except on the
    ''' one activation that follows a failed load's message.
    ''' </summary>
    Private Sub frmProductList_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Refresh data when form is brought to front/focused
        If lastLoadFailed Then
            lastLoadFailed = False
        ElseIf txtSearch IsNot Nothing Then
            ' txtSearch is Nothing until SetupLayout has run, and LoadData dereferences it. The
            ' check skips the reload in that window.
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole screen in code: a top toolbar, a fill grid and a right-hand touch scroll
    ''' panel, all inside pnlList. It also wires the grid click events that drive picking and
    ''' editing.
    ''' </summary>
    Private Sub SetupLayout()
        ' pnlList docks to fill the form and hosts every other control, so the form itself has
        ' exactly one child.
        pnlList = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.WhiteSmoke}
        Me.Controls.Add(pnlList)

        ' 1. Toolbar (Search and action buttons)
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.White}
        pnlList.Controls.Add(pnlTop)

        Dim lblS As New Label With {.Text = "🔍 Search:", .Location = New Point(15, 23), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        txtSearch = New TextBox With {.Location = New Point(110, 23), .Width = 200, .Font = New Font("Segoe UI", 12)}
        ' LoadData's optional parameters let it match the EventHandler signature. Every keystroke
        ' in the search box therefore refilters the grid.
        AddHandler txtSearch.TextChanged, AddressOf LoadData
        pnlTop.Controls.AddRange({lblS, txtSearch})

        ' Action Buttons on the Right
        Dim pnlActions As New FlowLayoutPanel With {
            .Dock = DockStyle.Right,
            .Width = 820,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0, 12, 10, 0)
        }
        ' The flow panel is docked right inside the 70-pixel toolbar. Its top padding of 12 places
        ' the 50-pixel buttons inside that height.
        pnlTop.Controls.Add(pnlActions)

        ' The lambda captures pnlActions. Each call creates a styled button, attaches its click
        ' handler and appends it to the flow panel, so the call order below is the left-to-right
        ' order on screen.
        Dim CreateBtn = Function(txt As String, bg As Color, sz As Size, clickHandler As EventHandler) As Button
                            Dim b As New Button With {
                                .Text = txt,
                                .Size = sz,
                                .BackColor = bg,
                                .ForeColor = Color.White,
                                .FlatStyle = FlatStyle.Flat,
                                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                                .Margin = New Padding(3, 0, 3, 0)
                            }
                            AddHandler b.Click, clickHandler
                            pnlActions.Controls.Add(b)
                            Return b
                        End Function

        ' Buttons - FlowDirection.LeftToRight: first added = leftmost position
        btnImport = CreateBtn("📥 IMPORT (CSV)", Color.FromArgb(0, 120, 215), New Size(140, 50), AddressOf ImportFromCSV)
        ' Export stays available to everyone; import checks the ADMIN role itself when clicked.
        btnExport = CreateBtn("📤 EXPORT (CSV)", Color.FromArgb(40, 44, 52), New Size(140, 50), AddressOf ExportToCSV)
        btnNew = CreateBtn("➕ NEW PRODUCT", Color.SeaGreen, New Size(150, 50), AddressOf ShowNewEntry)
        btnEdit = CreateBtn("📝 EDIT PRODUCT", Color.Orange, New Size(140, 50), AddressOf ShowEditEntry)
        btnDelete = CreateBtn("🗑 DELETE", Color.IndianRed, New Size(100, 50), AddressOf DeleteProduct)
        ' A parameterless lambda is accepted as an EventHandler through Visual Basic's relaxed
        ' delegate conversion.
        btnClose = CreateBtn("❌ CLOSE", Color.DimGray, New Size(100, 50), Sub() Close())

        ' 2. Grid Setup (Fill - main area)
        gridProducts = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.WhiteSmoke,
            .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' Without disabling header visual styles, the system theme paints the headers and the
        ' BackColor and ForeColor set below are not applied.
        gridProducts.EnableHeadersVisualStyles = False
        gridProducts.ColumnHeadersHeight = 50
        gridProducts.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridProducts.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridProducts.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        ' RowTemplate height only affects rows created after it is set, so it must be in place
        ' before LoadData binds the first DataView.
        gridProducts.RowTemplate.Height = 55
        gridProducts.DefaultCellStyle.Font = New Font("Segoe UI", 14) ' Optimized for touch
        gridProducts.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        ' Both scrollbars stay available on the grid itself, alongside the separate touch scroll
        ' panel.
        gridProducts.ScrollBars = ScrollBars.Both

        ' The grid is added after the toolbar. Docking lays out children by z-order, so the
        ' BringToFront calls further down decide how the grid, scroll panel and toolbar share
        ' pnlList.
        pnlList.Controls.Add(gridProducts)

        ' 3. Touch Scroll Panel (Simple - Right side)
        pnlScroll = New Panel With {.Dock = DockStyle.Right, .Width = 50, .BackColor = Color.WhiteSmoke}
        pnlList.Controls.Add(pnlScroll)

        ' The up button docks to the top of the 50-pixel scroll panel and the down button to the
        ' bottom. The VScrollBar is docked to fill the space between them.
        btnUp = New Button With {.Text = "▲", .Dock = DockStyle.Top, .Height = 70, .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        pnlScroll.Controls.Add(btnUp)

        btnDown = New Button With {.Text = "▼", .Dock = DockStyle.Bottom, .Height = 70, .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        pnlScroll.Controls.Add(btnDown)

        ' touchScroll is declared WithEvents, so its Scroll event reaches touchScroll_Scroll
        ' through the Handles clause without an AddHandler call.
        touchScroll = New VScrollBar With {.Dock = DockStyle.Fill, .Visible = True}
        pnlScroll.Controls.Add(touchScroll)

        ' 4. Fix Z-Order for Grid and Scroll Panel
        gridProducts.BringToFront()
        ' pnlScroll is brought to the front last, which puts it at index 0 of pnlList's controls,
        ' ahead of the grid.
        pnlScroll.BringToFront()

        ' 5. Picking events
        AddHandler gridProducts.CellClick, AddressOf Grid_Click
        ' CellDoubleClick handles the non-modal case. In modal mode the first CellClick already
        ' closes the form.
        AddHandler gridProducts.CellDoubleClick, AddressOf Grid_DoubleClick
    End Sub

    ''' <summary>
    ''' A click on a header row gives a RowIndex of -1, which is ignored. For a data row the row is
    ''' selected and focused, so ShowEditEntry and DeleteProduct can read SelectedRows(0).
    ''' </summary>
    Private Sub Grid_Click(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then
            gridProducts.Rows(e.RowIndex).Selected = True
            gridProducts.Focus()
            ' Modal is True only when the form was opened with ShowDialog, which is what turns the
            ' screen into a picker.
            If Me.Modal Then
                ' Modal picking mode
                SelectedID = Convert.ToInt32(gridProducts.Rows(e.RowIndex).Cells("prod_id").Value)
                SelectedName = gridProducts.Rows(e.RowIndex).Cells("item_name").Value.ToString()
                Me.DialogResult = DialogResult.OK
                ' Setting DialogResult before Close is what makes ShowDialog return OK to the
                ' caller.
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' In picker mode this repeats the selection that Grid_Click performs. In management mode it
    ''' opens the editor for the row the preceding click selected.
    ''' </summary>
    Private Sub Grid_DoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then
            If Me.Modal Then
                SelectedID = Convert.ToInt32(gridProducts.Rows(e.RowIndex).Cells("prod_id").Value)
                SelectedName = gridProducts.Rows(e.RowIndex).Cells("item_name").Value.ToString()
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                ' ShowEditEntry ignores its arguments and works from SelectedRows(0), so passing
                ' Nothing is enough.
                ShowEditEntry(Nothing, Nothing)
            End If
        End If
    End Sub

    ' Search Handler: Enter keeps digits only and reloads the list
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        ' Enter strips every non-digit after trimming from text without letters. For example,
        ' " 12-3 " becomes "123", while "Milk 1L" is left as typed.
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress stops the Enter key from reaching the TextBox.
            e.SuppressKeyPress = True
            Dim input As String = txtSearch.Text.Trim()
            Dim digitsOnly As String = System.Text.RegularExpressions.Regex.Replace(input, "[^0-9]", "")
            If digitsOnly <> input AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(input, "\p{L}") Then
                ' Assigning Text raises TextChanged, which already calls LoadData. When the text
                ' changes, the list therefore loads twice: once here and once from the explicit
                ' call below.
                txtSearch.Text = digitsOnly
            End If
            LoadData(Nothing, Nothing)
        End If
        ' F2 refocuses the search box and selects all of its text, so the next typing replaces the
        ' previous query.
        If e.KeyCode = Keys.F2 Then
            txtSearch.Focus()
            txtSearch.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Refilters the cached product list with the current search text, rebinds the grid, relabels
    ''' the columns, and then recalculates the touch scrollbar range from the resulting row count.
    ''' </summary>
    Private lastLoadFailed As Boolean = False

    Public Sub LoadData(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            ' Only the search text varies between calls; the remaining arguments are always passed
            ' as the same fixed values.
            Dim dv As DataView = modProductCache.GetFilteredProducts(txtSearch.Text, True, "", 0)

            ' Bind to cached data - no database query!
            ' Each character typed now uses in-memory cache instead of database
            gridProducts.DataSource = dv

            ' Column visibility and formatting
            If gridProducts.Columns.Contains("prod_id") Then gridProducts.Columns("prod_id").Visible = False
            ' Every header line is guarded by Columns.Contains, so a column missing from the
            ' DataView is skipped instead of throwing.
            If gridProducts.Columns.Contains("item_code") Then gridProducts.Columns("item_code").HeaderText = "Code"
            If gridProducts.Columns.Contains("barcode") Then gridProducts.Columns("barcode").HeaderText = "Barcode"
            If gridProducts.Columns.Contains("item_name") Then gridProducts.Columns("item_name").HeaderText = "Item Name"
            If gridProducts.Columns.Contains("arabic_name") Then gridProducts.Columns("arabic_name").HeaderText = "Arabic Name"
            If gridProducts.Columns.Contains("category") Then gridProducts.Columns("category").HeaderText = "Category"
            If gridProducts.Columns.Contains("unit") Then gridProducts.Columns("unit").HeaderText = "Unit"
            If gridProducts.Columns.Contains("cost_price") Then
                gridProducts.Columns("cost_price").HeaderText = "Cost Price"
                ' N2 shows two decimal places with group separators under the current culture. For
                ' example, 1234.5 is displayed as 1,234.50 in en-US.
                gridProducts.Columns("cost_price").DefaultCellStyle.Format = "N2"
            End If
            If gridProducts.Columns.Contains("sale_price") Then
                gridProducts.Columns("sale_price").HeaderText = "Sale Price"
                gridProducts.Columns("sale_price").DefaultCellStyle.Format = "N2"
            End If
            If gridProducts.Columns.Contains("stock_qty") Then gridProducts.Columns("stock_qty").HeaderText = "Stock"
            If gridProducts.Columns.Contains("min_stock_alert") Then gridProducts.Columns("min_stock_alert").HeaderText = "Min Alert"
            ' is_packaging stays in the DataView but is never shown to the user.
            If gridProducts.Columns.Contains("is_packaging") Then gridProducts.Columns("is_packaging").Visible = False
            lastLoadFailed = False

        Catch ex As Exception
            lastLoadFailed = True
            ' A load failure only shows a message. The scrollbar block below still runs against
            ' whatever the grid currently holds.
            MsgBox("Error loading products: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        End Try

        ' Update Touch Scrollbar range
        Try
            ' The scrollbar range mirrors the grid row indices. Because a VScrollBar can only
            ' reach Maximum - LargeChange + 1, 100 rows with 10 displayed gives Maximum 99,
            ' LargeChange 10 and a furthest top row of 90, which is the last full page.
            If gridProducts.RowCount > 0 Then
                touchScroll.Minimum = 0
                touchScroll.Maximum = gridProducts.RowCount - 1
                ' DisplayedRowCount(False) counts only fully visible rows, so a partly cut-off
                ' last row does not enlarge a page.
                Dim displayedRows As Integer = gridProducts.DisplayedRowCount(False)
                touchScroll.LargeChange = If(displayedRows > 0, displayedRows, 1)
                touchScroll.SmallChange = 1
                ' The bar hides when every row already fits on screen. For example, 8 rows with 10
                ' displayable means no bar.
                touchScroll.Visible = gridProducts.RowCount > displayedRows
            Else
                ' With no rows there is nothing to scroll, so the bar is hidden.
                touchScroll.Visible = False
            End If
        Catch
        End Try
    End Sub

    ' --- Touch Scroll Logic ---
    Private Sub touchScroll_Scroll(sender As Object, e As ScrollEventArgs) Handles touchScroll.Scroll
        Try
            ' FirstDisplayedScrollingRowIndex throws for an index outside 0 to RowCount - 1, so
            ' out-of-range values are ignored.
            If e.NewValue >= 0 And e.NewValue < gridProducts.RowCount Then
                gridProducts.FirstDisplayedScrollingRowIndex = e.NewValue
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Moves the grid up one row, stopping at row 0. The Scroll event is raised only by user
    ''' interaction with the bar, so setting touchScroll.Value here does not re-enter
    ''' touchScroll_Scroll.
    ''' </summary>
    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        Try
            Dim newIndex As Integer = Math.Max(0, gridProducts.FirstDisplayedScrollingRowIndex - 1)
            gridProducts.FirstDisplayedScrollingRowIndex = newIndex
            touchScroll.Value = newIndex
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Moves the grid down one row, never past the point where the last page is full.
    ''' </summary>
    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        Try
            Dim displayedCount As Integer = gridProducts.DisplayedRowCount(False)
            ' With 100 rows and 10 displayed, the cap is 90. When there are fewer rows than
            ' display slots the cap goes negative, and the check below then skips the move.
            Dim newIndex As Integer = Math.Min(gridProducts.RowCount - displayedCount, gridProducts.FirstDisplayedScrollingRowIndex + 1)
            If newIndex >= 0 Then
                gridProducts.FirstDisplayedScrollingRowIndex = newIndex
                touchScroll.Value = newIndex
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The entry form is shown modally. The list reloads after it closes whatever the dialog
    ''' result, so a saved product appears at once.
    ''' </summary>
    Private Sub ShowNewEntry(sender As Object, e As EventArgs)
        Dim f As New frmProductEntry()
        f.ShowDialog()
        LoadData()
    End Sub

    ''' <summary>
    ''' Editing needs a selected row. LoadProductToEdit must run before ShowDialog so the entry form
    ''' opens already filled with that product.
    ''' </summary>
    Private Sub ShowEditEntry(sender As Object, e As EventArgs)
        If gridProducts.SelectedRows.Count = 0 Then Return
        Dim id As Integer = Convert.ToInt32(gridProducts.SelectedRows(0).Cells("prod_id").Value)
        Dim f As New frmProductEntry()
        f.LoadProductToEdit(id)
        f.ShowDialog()
        LoadData()
    End Sub

    ''' <summary>
    ''' Deletion is a soft delete: is_active is set to 0 and the row stays in the products table.
    ''' ExportToCSV only reads rows with is_active = 1.
    ''' </summary>
    Private Sub DeleteProduct(sender As Object, e As EventArgs)
        If gridProducts.SelectedRows.Count = 0 Then Return
        ' Permission check for deleting (Constrained by Edit/Manage right)
        If CurrentUserRole <> "ADMIN" And Not CanEditItems Then
            MsgBox("Access Denied. You do not have permission to delete items.", MsgBoxStyle.Exclamation, Nothing)
            Return
        End If

        Dim id As Integer = Convert.ToInt32(gridProducts.SelectedRows(0).Cells("prod_id").Value)
        Dim name As String = gridProducts.SelectedRows(0).Cells("item_name").Value.ToString()
        ' The name shown in the confirmation comes from the grid row, not from the database.
        If MsgBox("Are you sure you want to delete: " & name & "?", vbYesNo + vbCritical, Nothing) = vbYes Then
            Try
                If ConnectDB() Then
                    Dim cmd As New MySqlCommand("UPDATE products SET is_active=0 WHERE prod_id=" & id, dbConn)
                    cmd.ExecuteNonQuery()
                    ' The activity is logged and the cache invalidated only after the update
                    ' succeeds. An exception skips both, and the row stays active.
                    LogActivity("PRODUCT_DELETE", "Deleted product: " & name)
                    ' InvalidateCache runs before LoadData, which reads through modProductCache
                    ' rather than the database.
                    InvalidateCache()
                    MsgBox("Product deleted.", MsgBoxStyle.Information, Nothing)
                    LoadData()
                End If
            Catch ex As Exception
                MsgBox("Error deleting product: " & ex.Message, MsgBoxStyle.ApplicationModal, Nothing)
            Finally
                ' DisconnectDB runs after every confirmed delete attempt, even when ConnectDB
                ' returned False.
                DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the active products to a CSV file whose column order matches what ImportFromCSV
    ''' reads, so an exported file can be edited and imported back.
    ''' </summary>
    Private Sub ExportToCSV(sender As Object, e As EventArgs)
        Dim sfd As New SaveFileDialog()
        sfd.Filter = "Excel CSV File|*.csv"
        ' The default name embeds the current date as eight digits (year, month, day).
        sfd.FileName = "Product_List_" & Now.ToString("yyyyMMdd") & ".csv"

        If sfd.ShowDialog() = DialogResult.OK Then
            ' The export records whether the shared connection was already open and, in Finally,
            ' closes it only if the export opened it. DeleteProduct and ImportFromCSV always
            ' disconnect.
            Dim dbWasConnected As Boolean = (dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open)
            Try
                Dim csv As New System.Text.StringBuilder()
                ' Header positions 0 to 9 match the field indexes that ImportFromCSV reads.
                ' Because the first header field contains "code", import skips this line.
                csv.AppendLine("Item Code,Barcode,Item Name,Arabic Name,Category,Unit,Cost Price,Sale Price,Stock,Min Alert")

                ' If ConnectDB returns False, no file is written and the export is reported as failed.
                If ConnectDB() Then
                    ' IFNULL turns missing values into empty text or zero. The 'General' and 'PCS'
                    ' fallbacks are the same defaults ImportFromCSV applies to blank category and
                    ' unit fields.
                    Dim sql As String = "SELECT IFNULL(p.item_code, '') as item_code, IFNULL(p.barcode, '') as barcode, IFNULL(p.item_name, '') as item_name, IFNULL(p.arabic_name, '') as arabic_name, " &
                                        "IFNULL(c.cat_name, 'General') AS category, " &
                                        "IFNULL(u.unit_name, 'PCS') AS unit, " &
                                        "IFNULL(p.cost_price, 0) as cost_price, IFNULL(p.sale_price, 0) as sale_price, IFNULL(p.stock_qty, 0) as stock_qty, IFNULL(p.min_stock_alert, 0) as min_stock_alert " &
                                        "FROM products p " &
                                        "LEFT JOIN categories c ON p.cat_id = c.cat_id " &
                                        "LEFT JOIN units u ON p.unit_id = u.unit_id " &
                                        "WHERE p.is_active = 1 ORDER BY p.item_name"

                    Using rdr = New MySqlCommand(sql, dbConn).ExecuteReader()
                        While rdr.Read()
                            ' Text columns go through CleanCSV for quoting. Numeric columns are
                            ' written with ToString as returned by the reader.
                            Dim line = $"{CleanCSV(rdr("item_code"))},{CleanCSV(rdr("barcode"))},{CleanCSV(rdr("item_name"))},{CleanCSV(rdr("arabic_name"))},{CleanCSV(rdr("category"))},{CleanCSV(rdr("unit"))},{CType(rdr("cost_price"), Object).ToString()},{CType(rdr("sale_price"), Object).ToString()},{CType(rdr("stock_qty"), Object).ToString()},{CType(rdr("min_stock_alert"), Object).ToString()}"
                            csv.AppendLine(line)
                        End While
                    End Using
                Else
                    Throw New Exception("Could not connect to the database.")
                End If

                ' Encoding.UTF8 writes a byte-order mark, which lets Excel recognise the file as
                ' UTF-8 and display the Arabic names correctly.
                System.IO.File.WriteAllText(sfd.FileName, csv.ToString(), System.Text.Encoding.UTF8)
                MsgBox("Export Successful! You can open this file in Excel to edit and re-import.", MsgBoxStyle.Information, Nothing)

                Try
                    ' explorer.exe with /select opens the target folder with the file highlighted.
                    ' Any failure is ignored because the file is already written.
                    Process.Start("explorer.exe", "/select,""" & sfd.FileName & """")
                Catch
                End Try

            Catch ex As Exception
                MsgBox("Export Failed: " & ex.Message, MsgBoxStyle.Critical, Nothing)
            Finally
                If Not dbWasConnected Then DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Turns a field value into one CSV cell. Nothing or DBNull becomes an empty cell, and
    ''' surrounding whitespace is trimmed.
    ''' </summary>
    Public Function CleanCSV(input As Object) As String
        If input Is Nothing OrElse IsDBNull(input) Then Return ""
        Dim val As String = input.ToString().Trim()
        ' Values containing a comma or a quote are wrapped in quotes with inner quotes doubled.
        ' For example, Tea, "Large" becomes "Tea, ""Large""".
        If val.Contains(",") OrElse val.Contains("""") Then
            Return """" & val.Replace("""", """""") & """"
        End If
        Return val
    End Function

    ' --- Import Logic ---
    Private Sub ImportFromCSV(sender As Object, e As EventArgs)
        ' Bulk import is limited to the ADMIN role; the CanEditItems right that allows deletes is
        ' not enough here.
        If CurrentUserRole <> "ADMIN" Then
            MsgBox("Access Denied. Only Admins can bulk import.", MsgBoxStyle.Critical, Nothing)
            Return
        End If

        Dim ofd As New OpenFileDialog()
        ofd.Filter = "Excel CSV File|*.csv"
        ofd.Title = "Select Product CSV File"

        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                If ConnectDB() Then
                    Dim newCount As Integer = 0
                    Dim updatedCount As Integer = 0
                    Dim issues As New List(Of String)
                    Dim duplicates As New List(Of String)

                    Dim lineNumber As Integer = 0

                    ' HasFieldsEnclosedInQuotes lets the parser undo CleanCSV's quoting, so commas
                    ' and doubled quotes inside a cell come back as one field.
                    Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(ofd.FileName)
                        parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                        parser.SetDelimiters(",")
                        parser.HasFieldsEnclosedInQuotes = True

                        ' The whole file runs in one transaction on the shared connection. Rows
                        ' skipped with a message do not abort it, but any exception rolls back
                        ' every product, category and unit written so far.
                        Dim txn As MySqlTransaction = dbConn.BeginTransaction()
                        Try
                            While Not parser.EndOfData
                                ' lineNumber counts records returned by ReadFields, header
                                ' included, so messages refer to records in file order.
                                lineNumber += 1
                                Dim fields As String() = parser.ReadFields()

                                ' Header detection
                                If lineNumber = 1 Then
                                    ' Only the first record is tested as a header: it is skipped
                                    ' if its first field contains "code" or its second contains
                                    ' "barcode", ignoring case.
                                    If fields(0).ToLower().Contains("code") OrElse (fields.Length > 1 AndAlso fields(1).ToLower().Contains("barcode")) Then
                                        Continue While
                                    End If
                                End If

                                ' Ensure we have at least code and barcode columns
                                If fields.Length < 2 Then
                                    issues.Add(lineNumber & ": Incomplete row")
                                    Continue While
                                End If

                                Dim iCode As String = If(fields.Length > 0, fields(0).Trim(), "")
                                Dim iBarcode As String = If(fields.Length > 1, fields(1).Trim(), "")
                                Dim iName As String = If(fields.Length > 2, fields(2).Trim(), "")

                                ' Ensure we have at least one identifier
                                If iBarcode = "" AndAlso iCode <> "" Then
                                    ' Each identifier falls back to the other. For example, code
                                    ' "A1" with a blank barcode is stored with barcode "A1", and
                                    ' the reverse works the same way.
                                    iBarcode = iCode
                                ElseIf iCode = "" AndAlso iBarcode <> "" Then
                                    iCode = iBarcode
                                End If

                                ' After the fallback, an empty barcode means both code and barcode
                                ' were blank.
                                If iBarcode = "" Then
                                    issues.Add(lineNumber & ": Missing Barcode/Item Code")
                                    Continue While
                                End If
                                If iName = "" Then
                                    issues.Add(lineNumber & ": Missing Product Name")
                                    Continue While
                                End If

                                Dim iAName As String = If(fields.Length > 3, fields(3).Trim(), "")
                                ' Blank or missing category and unit fields default to General and
                                ' PCS, matching the values the export writes for missing lookups.
                                Dim iCat As String = If(fields.Length > 4 AndAlso fields(4).Trim() <> "", fields(4).Trim(), "General")
                                Dim iUnit As String = If(fields.Length > 5 AndAlso fields(5).Trim() <> "", fields(5).Trim(), "PCS")

                                ' Non-numeric or missing prices and stock become 0; a missing or
                                ' non-numeric minimum alert becomes 10. For example, "12.50" gives
                                ' 12.5 and "abc" gives 0.
                                Dim iCost As Decimal = If(fields.Length > 6 AndAlso IsNumeric(fields(6)), Val(fields(6)), 0)
                                Dim iSale As Decimal = If(fields.Length > 7 AndAlso IsNumeric(fields(7)), Val(fields(7)), 0)
                                Dim iStock As Decimal = If(fields.Length > 8 AndAlso IsNumeric(fields(8)), Val(fields(8)), 0)
                                Dim iMin As Integer = If(fields.Length > 9 AndAlso IsNumeric(fields(9)), Val(fields(9)), 10)

                                ' Helper for Category/Unit IDs - we must handle them carefully
                                Dim catId As Integer = GetOrInsertLookup("categories", "cat_id", "cat_name", iCat, txn)
                                ' Lookups use the same transaction, so a category created by an
                                ' earlier row is found, not duplicated, by later rows in the same
                                ' file.
                                Dim unitId As Integer = GetOrInsertLookup("units", "unit_id", "unit_name", iUnit, txn)

                                ' Check for existing product to AUTO-UPDATE
                                Dim pId = Nothing
                                ' An existing product is matched first by barcode, then by item
                                ' code, ignoring blank stored values. If nothing matches, pId
                                ' stays Nothing and the row is inserted. Because earlier rows are
                                ' written inside the same transaction, a repeated barcode later in
                                ' the file updates the product that the earlier row created.
                                If iBarcode <> "" Then
                                    Using chk As New MySqlCommand("SELECT prod_id FROM products WHERE barcode=@b AND barcode != ''", dbConn, txn)
                                        chk.Parameters.AddWithValue("@b", iBarcode)
                                        pId = chk.ExecuteScalar()
                                    End Using
                                End If
                                If pId Is Nothing OrElse IsDBNull(pId) Then
                                    If iCode <> "" Then
                                        Using chk As New MySqlCommand("SELECT prod_id FROM products WHERE item_code=@ic AND item_code != ''", dbConn, txn)
                                            chk.Parameters.AddWithValue("@ic", iCode)
                                            pId = chk.ExecuteScalar()
                                        End Using
                                    End If
                                End If

                                ' If Code is provided, ensure it's unique (auto-increment if taken by another product)
                                If iCode <> "" Then
                                    ' Check if code exists on the OTHER product
                                    Dim codeOwnerId = Nothing
                                    ' This query has no blank filter, so any product already
                                    ' holding this code counts as its owner.
                                    Using chkCode As New MySqlCommand("SELECT prod_id FROM products WHERE item_code=@ic", dbConn, txn)
                                        chkCode.Parameters.AddWithValue("@ic", iCode)
                                        codeOwnerId = chkCode.ExecuteScalar()
                                    End Using

                                    If codeOwnerId IsNot Nothing AndAlso Not IsDBNull(codeOwnerId) Then
                                        ' A code held by a different product, or by any product
                                        ' when inserting, gets a numeric suffix. For example, if
                                        ' "A1" and "A1-1" are taken, the row receives "A1-2".
                                        If pId Is Nothing OrElse Convert.ToInt32(codeOwnerId) <> Convert.ToInt32(pId) Then
                                            ' Code is taken by a DIFFERENT product, we MUST change it for the current row
                                            duplicates.Add(lineNumber & ": Duplicate Code '" & iCode & "' auto-corrected")
                                            ' Suffixes are always built from the original code, so
                                            ' attempts run A1-1, A1-2 and so on, never A1-1-1.
                                            Dim originalCode As String = iCode
                                            Dim suffix As Integer = 1
                                            Do
                                                iCode = originalCode & "-" & suffix
                                                Using chkCodeNext As New MySqlCommand("SELECT prod_id FROM products WHERE item_code=@ic", dbConn, txn)
                                                    chkCodeNext.Parameters.AddWithValue("@ic", iCode)
                                                    Dim exists = chkCodeNext.ExecuteScalar()
                                                    If exists Is Nothing OrElse IsDBNull(exists) Then Exit Do
                                                End Using
                                                suffix += 1
                                            Loop
                                        End If
                                    End If
                                End If

                                ' Ensure Barcode is unique
                                If iBarcode <> "" Then
                                    Dim barOwnerId = Nothing
                                    ' Barcodes follow the same rule as codes. When pId was found
                                    ' by code but the barcode belongs to another product, this
                                    ' row's barcode becomes, for example, "111-1".
                                    Using chkBar As New MySqlCommand("SELECT prod_id FROM products WHERE barcode=@b", dbConn, txn)
                                        chkBar.Parameters.AddWithValue("@b", iBarcode)
                                        barOwnerId = chkBar.ExecuteScalar()
                                    End Using
                                    If barOwnerId IsNot Nothing AndAlso Not IsDBNull(barOwnerId) Then
                                        If pId Is Nothing OrElse Convert.ToInt32(barOwnerId) <> Convert.ToInt32(pId) Then
                                            duplicates.Add(lineNumber & ": Duplicate Barcode '" & iBarcode & "' auto-corrected")
                                            Dim originalBar As String = iBarcode
                                            Dim suffix As Integer = 1
                                            Do
                                                iBarcode = originalBar & "-" & suffix
                                                Using chkBarNext As New MySqlCommand("SELECT prod_id FROM products WHERE barcode=@b", dbConn, txn)
                                                    chkBarNext.Parameters.AddWithValue("@b", iBarcode)
                                                    Dim exists = chkBarNext.ExecuteScalar()
                                                    If exists Is Nothing OrElse IsDBNull(exists) Then Exit Do
                                                End Using
                                                suffix += 1
                                            Loop
                                        End If
                                    End If
                                End If

                                ' The cost value fills both purchase_price and cost_price.
                                ' is_active is not in the SET list, so a deleted product matched
                                ' here keeps is_active = 0.
                                If pId IsNot Nothing AndAlso Not IsDBNull(pId) Then
                                    ' UPDATE
                                    Dim upSql As String = "UPDATE products SET item_name=@n, item_code=@ic, arabic_name=@ar, cat_id=@c, unit_id=@u, barcode=@b, purchase_price=@cp, cost_price=@cp, sale_price=@sp, stock_qty=@sq, min_stock_alert=@m WHERE prod_id=@pid"
                                    Using cmd As New MySqlCommand(upSql, dbConn, txn)
                                        cmd.Parameters.AddWithValue("@ic", iCode)
                                        cmd.Parameters.AddWithValue("@n", iName)
                                        cmd.Parameters.AddWithValue("@ar", iAName)
                                        cmd.Parameters.AddWithValue("@c", catId)
                                        cmd.Parameters.AddWithValue("@u", unitId)
                                        cmd.Parameters.AddWithValue("@cp", iCost)
                                        cmd.Parameters.AddWithValue("@sp", iSale)
                                        cmd.Parameters.AddWithValue("@sq", iStock)
                                        cmd.Parameters.AddWithValue("@m", iMin)
                                        cmd.Parameters.AddWithValue("@b", iBarcode)
                                        ' pId holds the value ExecuteScalar returned and is passed
                                        ' through as the WHERE key.
                                        cmd.Parameters.AddWithValue("@pid", pId)
                                        cmd.ExecuteNonQuery()
                                    End Using
                                    updatedCount += 1
                                Else
                                    ' INSERT
                                    Dim sql As String = "INSERT INTO products (item_code, barcode, item_name, arabic_name, cat_id, unit_id, purchase_price, cost_price, sale_price, stock_qty, min_stock_alert, is_active) " &
                                                        "VALUES (@ic, @b, @n, @ar, @c, @u, @cp, @cp, @sp, @sq, @m, 1)"
                                    Using cmd As New MySqlCommand(sql, dbConn, txn)
                                        cmd.Parameters.AddWithValue("@ic", iCode)
                                        cmd.Parameters.AddWithValue("@b", iBarcode)
                                        cmd.Parameters.AddWithValue("@n", iName)
                                        cmd.Parameters.AddWithValue("@ar", iAName)
                                        cmd.Parameters.AddWithValue("@c", catId)
                                        cmd.Parameters.AddWithValue("@u", unitId)
                                        cmd.Parameters.AddWithValue("@cp", iCost)
                                        cmd.Parameters.AddWithValue("@sp", iSale)
                                        cmd.Parameters.AddWithValue("@sq", iStock)
                                        cmd.Parameters.AddWithValue("@m", iMin)
                                        cmd.ExecuteNonQuery()
                                    End Using
                                    newCount += 1
                                End If
                            End While
                            ' The commit comes before InvalidateCache, so the cache is only
                            ' invalidated once the rows are stored.
                            txn.Commit()
                            InvalidateCache()

                            ' The "Replaced with Barcode" count covers both code and barcode
                            ' corrections, because both are added to the duplicates list.
                            Dim resultMsg As String = "Bulk Import Result Summary:" & vbCrLf & vbCrLf &
                                                      "✅ Added: " & newCount & vbCrLf &
                                                      "🔄 Updated: " & updatedCount & vbCrLf &
                                                      "⚠️ Skipped: " & issues.Count & vbCrLf &
                                                      "ℹ️ Replaced with Barcode: " & duplicates.Count

                            If issues.Count > 0 Then
                                ' At most ten reasons are listed. For example, 25 skipped rows
                                ' show ten lines plus "... and 15 more skips."
                                resultMsg &= vbCrLf & vbCrLf & "--- ⚠️ SKIPPED ITEMS (Line: Reason) ---" & vbCrLf & String.Join(vbCrLf, issues.Take(10))
                                If issues.Count > 10 Then resultMsg &= vbCrLf & "... and " & (issues.Count - 10) & " more skips."
                            End If

                            If duplicates.Count > 0 Then
                                resultMsg &= vbCrLf & vbCrLf & "--- ℹ️ CODE CORRECTIONS (Line: Detail) ---" & vbCrLf & String.Join(vbCrLf, duplicates.Take(10))
                                If duplicates.Count > 10 Then resultMsg &= vbCrLf & "... and " & (duplicates.Count - 10) & " more corrections."
                            End If

                            MsgBox(resultMsg, MsgBoxStyle.Information, Nothing)
                            LoadData()
                        Catch ex As Exception
                            ' After a rollback nothing from the file is stored, and the cache is
                            ' left as it was.
                            txn.Rollback()
                            MsgBox("Import Transaction Failed. Lines error: " & ex.Message, MsgBoxStyle.Critical, Nothing)
                        End Try
                    End Using
                End If
            Catch ex As Exception
                ' This outer handler catches failures before or around the transaction, such as
                ' opening the file or starting the transaction.
                MsgBox("File access error: " & ex.Message, MsgBoxStyle.Critical, Nothing)
            Finally
                ' The connection is closed after every import attempt, whether it succeeded or
                ' failed.
                DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the id of the row in tableName whose nameCol equals nameValue, inserting that row
    ''' first if it is missing. All commands run on the import's transaction, so inserts roll back
    ''' with it.
    ''' </summary>
    Private Function GetOrInsertLookup(tableName As String, idCol As String, nameCol As String, nameValue As String, txn As MySqlTransaction) As Integer
        ' An empty name returns 0 without a query. ImportFromCSV never passes one, because blank
        ' category and unit fields default to General and PCS.
        If nameValue = "" Then Return 0

        ' Check if exists
        Dim checkCmd As New MySqlCommand($"SELECT {idCol} FROM {tableName} WHERE {nameCol} = @n", dbConn, txn)
        checkCmd.Parameters.AddWithValue("@n", nameValue)
        Dim existingId = checkCmd.ExecuteScalar()

        If existingId IsNot Nothing AndAlso Not IsDBNull(existingId) Then
            ' ExecuteScalar returns the first column of the first row, so if duplicate names
            ' exist, the first one returned is used.
            Return Convert.ToInt32(existingId)
        End If

        ' Insert
        Dim insCmd As New MySqlCommand($"INSERT INTO {tableName} ({nameCol}) VALUES (@n)", dbConn, txn)
        insCmd.Parameters.AddWithValue("@n", nameValue)
        insCmd.ExecuteNonQuery()

        ' Get ID
        Dim idCmd As New MySqlCommand("SELECT LAST_INSERT_ID()", dbConn, txn)
        ' LAST_INSERT_ID is kept per connection in MySQL, so on this same connection it returns
        ' the auto-increment id of the insert just above.
        Return Convert.ToInt32(idCmd.ExecuteScalar())
    End Function

End Class
