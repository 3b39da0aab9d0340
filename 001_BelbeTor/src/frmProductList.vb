Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Text
Imports System.IO

Partial Public Class frmProductList
    Inherits System.Windows.Forms.Form

    ' UI References
    Private pnlList As Panel
    ''' <summary>
    ''' Declared WithEvents so the KeyDown handler below binds through its Handles clause. Activated
    ''' also checks this field for Nothing to tell whether SetupLayout has run yet.
    ''' </summary>
    Private WithEvents txtSearch As TextBox
    ''' <summary>
    ''' This field is not WithEvents, so its grid events are wired with AddHandler at the end of
    ''' SetupLayout. Each row keeps the hidden prod_id column, which every selection path reads.
    ''' </summary>
    Private gridProducts As DataGridView
    Private btnNew, btnEdit, btnDelete, btnClose As Button
    Private btnImport, btnExport As Button
    ''' <summary>
    ''' Assigning the runtime-built scrollbar to this WithEvents field attaches touchScroll_Scroll.
    ''' LoadData resets its range after every rebind.
    ''' </summary>
    Private WithEvents touchScroll As VScrollBar
    ''' <summary>
    ''' Assigning the buttons built in SetupLayout to these WithEvents fields connects btnUp_Click
    ''' and btnDown_Click through their Handles clauses, with no AddHandler needed.
    ''' </summary>
    Private WithEvents btnUp, btnDown As Button
    Private pnlScroll As Panel

    ' Selection Logic
    Public SelectedID As Integer = 0 ' Holds the selected product ID in modal mode
    ' Set when LoadData shows its error box, so the reactivation that follows does not reload.
    Private skipNextActivatedLoad As Boolean = False

    ''' <summary>
    ''' The layout is built in code at load time. SetupLayout must run before the theme is applied
    ''' and before the data loads, because both of those act on controls that SetupLayout creates.
    ''' </summary>
    Private Sub frmProductList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any controls placed by InitializeComponent are removed, so the panels built in
        ' SetupLayout are the form's only children.
        Me.Controls.Clear()

        Me.Text = "Product Management"
        ' Maximizing at load replaces the 800x450 centered size set in InitializeComponent.
        Me.WindowState = FormWindowState.Maximized
        ' Mono does not maximise a dialog (Find & Edit, a purchase's empty code): there it takes the screen's working area,
        ' and the theme's font leaves the layout unscaled, as on Windows (the form has no AutoScaleDimensions).
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Me.Modal Then Me.AutoScaleMode = AutoScaleMode.None : Me.Bounds = Screen.PrimaryScreen.WorkingArea
        Me.BackColor = Color.WhiteSmoke

        ' Every field used by LoadData and the event handlers is assigned in this call. Moving it
        ' after LoadData would leave gridProducts as Nothing.
        SetupLayout()

        ' Reuse same theme function
        modTheme.ApplyTheme(Me)
        ' Activated also fires when the form is first shown, so the list can load a second time
        ' right after this call.
        LoadData()
    End Sub

    ''' <summary>
    ''' Activated fires whenever this form regains focus, including after each frmProductEntry
    ''' dialog closes. Activated can fire before Load, when txtSearch is still Nothing and LoadData
    ''' would fail on it.
    ''' </summary>
    Private Sub frmProductList_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Fast refresh when switching back from Entry screen
        ' Skip if layout not yet initialized
        If skipNextActivatedLoad Then
            skipNextActivatedLoad = False
        ElseIf txtSearch IsNot Nothing Then
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole screen: a search toolbar at the top, the product grid filling the middle,
    ''' and a column on the right with up/down buttons around a scrollbar. All of it sits inside
    ''' pnlList.
    ''' </summary>
    Private Sub SetupLayout()
        ' --- List Panel ---
        pnlList = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.WhiteSmoke}
        ' pnlList fills the form and hosts the toolbar, the grid and the scroll column.
        Me.Controls.Add(pnlList)

        ' Toolbar (Search Left, Actions Right)
        Dim toolbar As New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.White}
        ' Added first, this docks to the top of pnlList.
        pnlList.Controls.Add(toolbar)

        ' Search
        Dim lblSearch As New Label With {.Text = "🔍 Search:", .Location = New Point(15, 23), .AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        ' Placed at x=110 so it starts just after the bold label that begins at x=15.
        txtSearch = New TextBox With {.Location = New Point(110, 23), .Width = 200, .Font = New Font("Segoe UI", 12)}
        ' LoadData's optional sender and e parameters match the EventHandler signature, so every
        ' keystroke reloads the grid through this handler.
        AddHandler txtSearch.TextChanged, AddressOf LoadData
        ' Label and textbox share the toolbar's left side, while ButtonPanel takes the right edge.
        toolbar.Controls.AddRange({lblSearch, txtSearch})

        ' Action Buttons
        ' We use a FlowLayoutPanel on the right for buttons
        Dim ButtonPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Right,
            .Width = 700,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0, 12, 10, 0)
        }
        ' The 700-pixel width holds all five buttons. Widths 140+140+160+100+100 give 640, plus
        ' 3-pixel margins on each side of five buttons gives 30, plus 10 of right padding, for 680
        ' in total.
        toolbar.Controls.Add(ButtonPanel)

        ' Builds one styled button, wires its Click handler, and appends it to ButtonPanel. With
        ' LeftToRight flow, the order of the calls below is the order of the buttons on screen.
        Dim AddButton = Function(txt As String, bg As Color, sz As Size, clickHandler As EventHandler) As Button
                            Dim btn As New Button() With {
                                .Text = txt,
                                .Size = sz,
                                .BackColor = bg,
                                .ForeColor = Color.White,
                                .FlatStyle = FlatStyle.Flat,
                                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                                .Margin = New Padding(3, 0, 3, 0)
                            }
                            ' The handler must fit EventHandler. The Sub() lambda for Close is
                            ' widened to that signature by VB's relaxed delegate conversion.
                            AddHandler btn.Click, clickHandler
                            ' Adding to the flow panel both parents and positions the button. No
                            ' Location is needed.
                            ButtonPanel.Controls.Add(btn)
                            ' The button is returned so it can be stored in its field.
                            Return btn
                        End Function

        ' Import Button
        btnImport = AddButton("📥 IMPORT (CSV)", Color.FromArgb(0, 120, 215), New Size(140, 50), AddressOf ImportFromCSV)

        ' Export Button
        btnExport = AddButton("📤 EXPORT (CSV)", Color.FromArgb(40, 44, 52), New Size(140, 50), AddressOf ExportToCSV)

        ' NEW Button
        btnNew = AddButton("➕ NEW PRODUCT", Color.SeaGreen, New Size(160, 50), AddressOf ShowNewEntry)

        ' Delete Button
        btnDelete = AddButton("🗑 DELETE", Color.IndianRed, New Size(100, 50), AddressOf DeleteProduct)

        ' Close Button
        btnClose = AddButton("❌ CLOSE", Color.DimGray, New Size(100, 50), Sub() Me.Close())

        ' Grid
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
        ' Without this, WinForms ignores the custom header back color and uses the system header
        ' style.
        gridProducts.EnableHeadersVisualStyles = False
        gridProducts.ColumnHeadersHeight = 50
        gridProducts.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridProducts.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridProducts.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        ' Tall 55-pixel rows and 14-point text make rows large enough to tap.
        gridProducts.RowTemplate.Height = 55
        gridProducts.DefaultCellStyle.Font = New Font("Segoe UI", 14)
        gridProducts.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
        gridProducts.ScrollBars = ScrollBars.Both
        ' The grid is added after the toolbar. Its final place in the docking order is set by the
        ' BringToFront calls below.
        pnlList.Controls.Add(gridProducts)

        ' Scroll Helper Panel (Right) - Put on Left of gridProducts roughly or overlap
        ' WindowsForms DockStyle.Right is the easiest
        pnlScroll = New Panel With {.Dock = DockStyle.Right, .Width = 50, .BackColor = Color.WhiteSmoke}
        ' The scroll column is docked right, beside the grid.
        pnlList.Controls.Add(pnlScroll)

        ' Add buttons inside this dock
        btnUp = New Button() With {.Text = "▲", .Dock = DockStyle.Top, .Height = 70, .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        ' The up arrow is docked to the top of the scroll column.
        pnlScroll.Controls.Add(btnUp)

        btnDown = New Button() With {.Text = "▼", .Dock = DockStyle.Bottom, .Height = 70, .BackColor = Color.FromArgb(40, 44, 52), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        ' The down arrow is docked to the bottom. Together with the up arrow, it leaves the middle
        ' free for the scrollbar.
        pnlScroll.Controls.Add(btnDown)

        ' Actual Scrollbar (Required for logic + Touch Fallback)
        touchScroll = New VScrollBar With {.Dock = DockStyle.Fill, .Visible = True}
        ' The scrollbar fills whatever height remains between the two 70-pixel arrow buttons.
        pnlScroll.Controls.Add(touchScroll)

        ' These two calls set the z-order that WinForms docking uses to split pnlList among the
        ' toolbar, the grid and the scroll column. Reordering them changes which control claims
        ' space first.
        gridProducts.BringToFront()
        pnlScroll.BringToFront()

        ' Selection Logic Wrapper
        AddHandler gridProducts.CellClick, AddressOf Grid_Click
        ' Wired here because gridProducts is not declared WithEvents. In the modal branch, a
        ' double click's first click already triggers Grid_Click.
        AddHandler gridProducts.CellDoubleClick, AddressOf Grid_DoubleClick
    End Sub

    ' ==========================================
    ' Unified Selection Logic
    ' ==========================================

    ' Single Click: Select, and in modal mode return the ID
    Private Sub Grid_Click(sender As Object, e As DataGridViewCellEventArgs)
        ' A RowIndex of -1 means the column header was clicked, and that click is ignored.
        If e.RowIndex >= 0 Then
            gridProducts.Rows(e.RowIndex).Selected = True
            ' Focus returns to the grid so its highlighted selection stays visible.
            gridProducts.Focus()

            ' Modal is true only when the form was opened with ShowDialog. In that picker mode a
            ' single tap chooses the product.
            If Me.Modal Then
                ' Selection Mode: Return ID and Close
                SelectedID = Convert.ToInt32(gridProducts.Rows(e.RowIndex).Cells("prod_id").Value)
                ' The caller reads SelectedID after ShowDialog returns OK.
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub

    ' Handle double click to edit or select
    Private Sub Grid_DoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Header double clicks (RowIndex -1) are ignored.
        If e.RowIndex >= 0 Then
            ' Same picker behavior as Grid_Click, for when a double click reaches this handler.
            If Me.Modal Then
                ' Selection Mode: Return ID and Close
                SelectedID = Convert.ToInt32(gridProducts.Rows(e.RowIndex).Cells("prod_id").Value)
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                ' Edit Mode: Open Entry Form
                ShowEditEntry(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter cleans the search text and searches. F1 focuses the search box and selects its
    ''' contents.
    ''' </summary>
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Setting SuppressKeyPress also stops the textbox from receiving the Enter key.
            e.SuppressKeyPress = True ' PREVENT DING

            ' Clean search if it's a number (Item Code/Barcode Scan)
            ' remove any non-numeric characters.
            Dim rawText As String = txtSearch.Text.Trim()
            ' Text without letters is reduced to digits. A scanned " 12-34 " becomes "1234",
            ' while a typed "Milk 1L" is left as typed.
            Dim cleanText As String = System.Text.RegularExpressions.Regex.Replace(rawText, "[^0-9]", "")

            ' Only changed text is assigned back. Assigning fires TextChanged, which already calls
            ' LoadData once before the explicit call below.
            If cleanText <> rawText AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(rawText, "\p{L}") Then
                txtSearch.Text = cleanText
            End If

            ' Trigger immediate search on Enter
            LoadData()
        End If

        ' F1 Shortcut
        If e.KeyCode = Keys.F1 Then
            ' F1 only reaches this handler while txtSearch has focus.
            txtSearch.Focus()
            txtSearch.SelectAll()
        End If
    End Sub

    ' ==========================================
    ' Logic
    ' ==========================================
    Public Sub LoadData(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        ' Use cached data for instant search (no DB call per keystroke)
        Try
            ' Rebinding replaces the grid's columns, so every header, format and visibility
            ' setting below has to be reapplied on each call.
            Dim dv As DataView = GetFilteredProducts(txtSearch.Text, True, "")
            gridProducts.DataSource = dv

            ' Hide internal columns and set headers
            If gridProducts.Columns.Contains("prod_id") Then gridProducts.Columns("prod_id").Visible = False
            ' Each column is guarded with Contains, so a view without that column is skipped
            ' instead of throwing.
            If gridProducts.Columns.Contains("item_code") Then gridProducts.Columns("item_code").HeaderText = "Code"
            If gridProducts.Columns.Contains("barcode") Then gridProducts.Columns("barcode").HeaderText = "Barcode"
            If gridProducts.Columns.Contains("item_name") Then gridProducts.Columns("item_name").HeaderText = "Item Name"
            If gridProducts.Columns.Contains("arabic_name") Then gridProducts.Columns("arabic_name").HeaderText = "Arabic Name"
            If gridProducts.Columns.Contains("category") Then gridProducts.Columns("category").HeaderText = "Category"
            If gridProducts.Columns.Contains("unit") Then gridProducts.Columns("unit").HeaderText = "Unit"
            If gridProducts.Columns.Contains("cost_price") Then
                gridProducts.Columns("cost_price").HeaderText = "Cost Price"
                ' N2 shows two decimals with group separators. For example, 1234.5 displays as
                ' 1,234.50.
                gridProducts.Columns("cost_price").DefaultCellStyle.Format = "N2"
            End If
            If gridProducts.Columns.Contains("sale_price") Then
                gridProducts.Columns("sale_price").HeaderText = "Sale Price"
                gridProducts.Columns("sale_price").DefaultCellStyle.Format = "N2"
            End If
            If gridProducts.Columns.Contains("stock_qty") Then gridProducts.Columns("stock_qty").HeaderText = "Stock"
            If gridProducts.Columns.Contains("min_stock_alert") Then gridProducts.Columns("min_stock_alert").HeaderText = "Min Alert"
            ' is_packaging stays in the view but is hidden from staff.
            If gridProducts.Columns.Contains("is_packaging") Then gridProducts.Columns("is_packaging").Visible = False

        Catch ex As Exception
            ' The scrollbar setup below still runs after a load error and works with whatever rows
            ' the grid holds.
            skipNextActivatedLoad = True
            MsgBox("Error loading products: " & ex.Message, vbCritical)
        End Try

        ' Configure TouchScroll
        Try
            ' With no rows, the scrollbar is hidden and its range is left unchanged.
            If gridProducts.RowCount > 0 Then
                touchScroll.Minimum = 0
                ' The scrollbar value stands for the first visible row index. With 120 rows and
                ' LargeChange 10, dragging reaches 110, because a WinForms scrollbar tops out at
                ' Maximum-LargeChange+1. That shows rows 110 to 119, the last page.
                touchScroll.Maximum = gridProducts.RowCount - 1

                ' Use displayed rows for a better approximation of a page size
                Dim displayedRows As Integer = gridProducts.DisplayedRowCount(False)
                ' DisplayedRowCount can be 0 before the grid is laid out, during Load. The page
                ' step falls back to 1.
                touchScroll.LargeChange = If(displayedRows > 0, displayedRows, 1)
                touchScroll.SmallChange = 1

                ' Show scrollbar only if more rows than can fit
                touchScroll.Visible = gridProducts.RowCount > displayedRows
            Else
                ' An empty list has nothing to scroll.
                touchScroll.Visible = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The scrollbar value is used directly as the grid's first displayed row.
    ''' </summary>
    Private Sub touchScroll_Scroll(sender As Object, e As ScrollEventArgs) Handles touchScroll.Scroll
        Try
            ' This keeps the value inside 0..RowCount-1, the range that
            ' FirstDisplayedScrollingRowIndex accepts.
            If e.NewValue >= 0 And e.NewValue < gridProducts.RowCount Then
                gridProducts.FirstDisplayedScrollingRowIndex = e.NewValue
            End If
        Catch
        End Try
    End Sub

    ' Up Button: Scroll Up by 1 (or step)
    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        Try
            ' Math.Max keeps the index at 0 once the top row is showing.
            Dim newIndex = Math.Max(0, gridProducts.FirstDisplayedScrollingRowIndex - 1)
            ' After moving the grid, the scrollbar value is set to match, so both controls agree.
            gridProducts.FirstDisplayedScrollingRowIndex = newIndex
            ' Sync scrollbar
            touchScroll.Value = newIndex
        Catch
        End Try
    End Sub

    ' Down Button: Scroll Down by 1
    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        Try
            ' Only fully visible rows are counted, so the last page is not overshot.
            Dim visibleRows = gridProducts.DisplayedRowCount(False)
            ' The first row is capped at RowCount-visibleRows. With 100 rows and 12 visible, the
            ' cap is 88, so a press at 88 stays at 88.
            Dim newIndex = Math.Min(gridProducts.RowCount - visibleRows, gridProducts.FirstDisplayedScrollingRowIndex + 1)
            ' If fewer rows exist than fit on screen, the cap is negative and nothing scrolls.
            If newIndex >= 0 Then
                gridProducts.FirstDisplayedScrollingRowIndex = newIndex
                ' Sync scrollbar
                touchScroll.Value = newIndex
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens a blank entry form. The list is refreshed afterwards whether the entry was saved or
    ''' not.
    ''' </summary>
    Private Sub ShowNewEntry(sender As Object, e As EventArgs)
        ' Show entry form as modal dialog
        Dim frmEntry As New frmProductEntry()
        ' ShowDialog blocks here until the entry form closes.
        frmEntry.ShowDialog()

        ' After entry closes (whether saved or cancelled), reload the list
        LoadData()
    End Sub

    ''' <summary>
    ''' Edits the first selected row. Without a selection it returns and opens nothing.
    ''' </summary>
    Private Sub ShowEditEntry(sender As Object, e As EventArgs)
        If gridProducts.SelectedRows.Count = 0 Then Exit Sub
        Dim id = Convert.ToInt32(gridProducts.SelectedRows(0).Cells("prod_id").Value)

        ' Show entry form as modal dialog with product ID
        Dim frmEntry As New frmProductEntry()
        ' The product is loaded before ShowDialog so the entry form opens already filled.
        frmEntry.LoadProductToEdit(id)
        frmEntry.ShowDialog()

        LoadData() ' Reload to reflect any changes when returning.
    End Sub

    Private Sub DeleteProduct(sender As Object, e As EventArgs)
        ' Without a selected row there is nothing to delete, so the method returns before the
        ' permission check.
        If gridProducts.SelectedRows.Count = 0 Then Exit Sub

        ' Check Permission
        If CurrentUserRole <> "ADMIN" And Not CanEditItems Then
            ' Only non-admin users without the edit flag are stopped here.
            MsgBox("Access Denied. You do not have permission to delete items.", vbExclamation)
            Return
        End If

        ' The ID and name are read before the confirmation, so the prompt can show the product
        ' name.
        Dim id = Convert.ToInt32(gridProducts.SelectedRows(0).Cells("prod_id").Value)
        Dim itemName = gridProducts.SelectedRows(0).Cells("item_name").Value.ToString()

        ' vbYesNo + vbCritical combines the button set and the icon in one style value.
        If MsgBox("Are you sure you want to delete: " & itemName & "?", vbYesNo + vbCritical) = vbYes Then
            Try
                ' If ConnectDB returns False, nothing is updated and no message is shown. The
                ' Finally block still runs.
                If ConnectDB() Then
                    ' This is a soft delete. The row stays in products, and the export query's
                    ' is_active = 1 filter leaves it out.
                    Dim cs As New MySqlCommand("UPDATE products SET is_active=0 WHERE prod_id=@id", dbConn)
                    cs.Parameters.AddWithValue("@id", id)
                    cs.ExecuteNonQuery()
                    ' The activity log and the cache reset run only after the update succeeds,
                    ' because an exception jumps straight to the Catch.
                    LogActivity("PRODUCT_DELETE", "Deleted product: " & itemName)
                    ' The cache is invalidated before LoadData, so the refresh does not reuse rows
                    ' read before the update.
                    InvalidateCache()

                    MsgBox("Product deleted.", vbInformation)
                    LoadData()
                End If
            Catch ex As Exception
                MsgBox("Error deleting product: " & ex.Message, MsgBoxStyle.ApplicationModal)
            Finally
                ' Runs on success, failure, and when ConnectDB returned False.
                DisconnectDB()
            End Try
        End If
    End Sub

    ' ==========================================
    ' Excel / CSV Support
    ' ==========================================

    ' Export current list to CSV
    Private Sub ExportToCSV(sender As Object, e As EventArgs)
        ' Only .csv files are offered.
        Dim dialog As New SaveFileDialog()
        dialog.Filter = "Excel CSV File|*.csv"
        ' The yyyyMMdd pattern gives an eight-digit date stamp, so each day's export gets its own
        ' default name.
        dialog.FileName = "Product_List_" & Now.ToString("yyyyMMdd") & ".csv"

        If dialog.ShowDialog() = DialogResult.OK Then
            ' Records whether the shared connection was already open, so Finally closes only a
            ' connection that this export opened.
            Dim wasOpen As Boolean = (dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open)
            Try
                ' Every line is built in memory and written in one call, so a query failure leaves
                ' no partial file.
                Dim sb As New StringBuilder()
                ' Add header
                sb.AppendLine("Item Code,Barcode,Item Name,Arabic Name,Category,Unit,Cost Price,Sale Price,Stock,Min Alert")

                ' Fetch ALL data from DB for export
                If ConnectDB() Then
                    ' IFNULL keeps every column non-null for CleanCSV and ToString. Products
                    ' without a category or unit export as General and PCS, the same defaults the
                    ' import applies. The ten columns follow the header's order and match the
                    ' import's field positions 0 to 9.
                    Dim q As String = "SELECT IFNULL(p.item_code, '') as item_code, " &
                                      "IFNULL(p.barcode, '') as barcode, " &
                                      "IFNULL(p.item_name, '') as item_name, " &
                                      "IFNULL(p.arabic_name, '') as arabic_name, " &
                                      "IFNULL(c.cat_name, 'General') AS category, " &
                                      "IFNULL(u.unit_name, 'PCS') AS unit, " &
                                      "IFNULL(p.cost_price, 0) as cost_price, " &
                                      "IFNULL(p.sale_price, 0) as sale_price, " &
                                      "IFNULL(p.stock_qty, 0) as stock_qty, " &
                                      "IFNULL(p.min_stock_alert, 0) as min_stock_alert " &
                                      "FROM products p " &
                                      "LEFT JOIN categories c ON p.cat_id = c.cat_id " &
                                      "LEFT JOIN units u ON p.unit_id = u.unit_id " &
                                      "WHERE p.is_active = 1 " &
                                      "ORDER BY p.item_name"

                    ' The reader runs on dbConn and is disposed before the file is written.
                    Using reader = New MySqlCommand(q, dbConn).ExecuteReader()
                        While reader.Read()
                            ' Text columns go through CleanCSV. The four numeric columns are
                            ' written unquoted with ToString.
                            Dim line As String = String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}",
                                CleanCSV(reader("item_code")),
                                CleanCSV(reader("barcode")),
                                CleanCSV(reader("item_name")),
                                CleanCSV(reader("arabic_name")),
                                CleanCSV(reader("category")),
                                CleanCSV(reader("unit")),
                                reader("cost_price").ToString(),
                                reader("sale_price").ToString(),
                                reader("stock_qty").ToString(),
                                reader("min_stock_alert").ToString()
                            )
                            ' AppendLine ends each record with the platform newline.
                            sb.AppendLine(line)
                        End While
                    End Using
                Else
                    MsgBox("Export Failed: Could not connect to the database.", vbCritical)
                    Return
                End If

                ' Use Encoding.UTF8 to be Excel/Arabic friendly
                File.WriteAllText(dialog.FileName, sb.ToString(), Encoding.UTF8)
                ' The export's column order is what lets this file be re-imported with
                ' ImportFromCSV.
                MsgBox("Export Successful! You can open this file in Excel to edit and re-import.", vbInformation)

                ' Open folder in explorer to show the file
                Try
                    ' The /select switch opens the folder with the new file highlighted. A failure
                    ' here is ignored because the file is already written.
                    Process.Start("explorer.exe", "/select,""" & dialog.FileName & """")
                Catch
                End Try

            Catch ex As Exception
                ' Covers query, reader and file-write errors alike.
                MsgBox("Export Failed: " & ex.Message, vbCritical)
            Finally
                ' A connection that was open before the export is left open.
                If Not wasOpen Then DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing or DBNull and trims the value. Only values containing a comma are
    ''' wrapped in quotes, so "Rice, 5kg" becomes "Rice, 5kg" in quotes, and TextFieldParser reads
    ''' it back as one field.
    ''' </summary>
    Function CleanCSV(input As Object) As String
        If input Is Nothing OrElse IsDBNull(input) Then Return ""
        Dim s As String = input.ToString().Trim()
        If s.Contains(",") Then
            Return """" & s.Replace("""", """""") & """" ' Quote it if it has commas
        End If
        Return s
    End Function

    ' Import from CSV (Upsert Logic)
    Private Sub ImportFromCSV(sender As Object, e As EventArgs)
        ' 1. Permission Check (Admin Only)
        If CurrentUserRole <> "ADMIN" Then
            ' Unlike delete, the CanEditItems flag does not grant access here.
            MsgBox("Access Denied. Only Admins can bulk import.", vbCritical)
            Return
        End If

        Dim dialog As New OpenFileDialog()
        ' The same filter as the export, so exported files can be picked directly.
        dialog.Filter = "Excel CSV File|*.csv"
        dialog.Title = "Select Product CSV File"

        If dialog.ShowDialog() = DialogResult.OK Then
            Try
                ' Every lookup, update and insert below runs on dbConn inside one transaction.
                If ConnectDB() Then
                    ' addedCount and updatedCount feed the summary. Rows that are skipped or
                    ' corrected go into the two log lists as "record: reason" strings.
                    Dim addedCount As Integer = 0
                    Dim updatedCount As Integer = 0
                    Dim skippedLogs As New List(Of String)
                    Dim correctionLogs As New List(Of String)
                    ' Counts records returned by ReadFields and serves as the position number in
                    ' the logs.
                    Dim lineNum As Integer = 0

                    ' Use Microsoft.VisualBasic.FileIO for robust parsing (handles commas in quotes)
                    Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(dialog.FileName)
                        ' Fields are split on commas. HasFieldsEnclosedInQuotes lets quoted values
                        ' such as those written by CleanCSV keep their commas.
                        parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                        parser.SetDelimiters(",")
                        ' Quoted fields are unwrapped, so the quotes do not reach the database.
                        parser.HasFieldsEnclosedInQuotes = True

                        ' Enable Transaction
                        Dim trans As MySqlTransaction = dbConn.BeginTransaction()
                        ' Any exception from a row, including a malformed line from ReadFields,
                        ' rolls back the whole file.
                        Try
                            While Not parser.EndOfData
                                lineNum += 1
                                Dim fields As String() = parser.ReadFields()

                                ' Skip header if detected
                                If lineNum = 1 AndAlso (fields(0).ToLower().Contains("code") OrElse (fields.Length > 1 AndAlso fields(1).ToLower().Contains("barcode"))) Then
                                    ' Only record 1 is tested. It is skipped when its first field
                                    ' contains "code" or its second contains "barcode", in any
                                    ' case, which matches the export header.
                                    Continue While
                                End If

                                ' For example, a line holding only "ABC" has one field and is
                                ' logged as incomplete.
                                If fields.Length < 2 Then
                                    skippedLogs.Add($"{lineNum}: Incomplete row")
                                    Continue While
                                End If

                                ' Fields 0, 1 and 2 are read by position as code, barcode and
                                ' name, with missing trailing fields becoming "".
                                Dim code As String = If(fields.Length > 0, fields(0).Trim(), "")
                                Dim barcode As String = If(fields.Length > 1, fields(1).Trim(), "")
                                Dim name As String = If(fields.Length > 2, fields(2).Trim(), "")

                                ' Rule: Missing Barcode -> Use Code
                                If barcode = "" AndAlso code <> "" Then
                                    ' For example, code "1001" with an empty barcode becomes
                                    ' barcode "1001", so one identifier fills both columns.
                                    barcode = code
                                ' Rule: Missing Code -> Use Barcode
                                ElseIf code = "" AndAlso barcode <> "" Then
                                    ' In the same way, an empty code takes the barcode's value.
                                    code = barcode
                                End If

                                ' Rule: Still empty identifiers or Name -> Skip
                                If barcode = "" Then
                                    ' After the fallback, an empty barcode means both identifiers
                                    ' were empty.
                                    skippedLogs.Add($"{lineNum}: Missing Barcode/Item Code")
                                    Continue While
                                End If

                                ' A name is required even when identifiers exist.
                                If name = "" Then
                                    skippedLogs.Add($"{lineNum}: Missing Product Name")
                                    Continue While
                                End If

                                ' Extended columns
                                Dim arabicName As String = If(fields.Length > 3, fields(3).Trim(), "")
                                ' Blank or missing category and unit fall back to General and PCS,
                                ' the names the export writes for missing links.
                                Dim categoryName As String = If(fields.Length > 4 AndAlso fields(4).Trim() <> "", fields(4).Trim(), "General")
                                Dim unitName As String = If(fields.Length > 5 AndAlso fields(5).Trim() <> "", fields(5).Trim(), "PCS")

                                ' IsNumeric guards Val, so non-numeric text becomes 0. For
                                ' example, "12.50" gives 12.5.
                                Dim costPrice As Decimal = If(fields.Length > 6 AndAlso IsNumeric(fields(6)), Val(fields(6)), 0)
                                Dim salePrice As Decimal = If(fields.Length > 7 AndAlso IsNumeric(fields(7)), Val(fields(7)), 0)
                                Dim stockQty As Decimal = If(fields.Length > 8 AndAlso IsNumeric(fields(8)), Val(fields(8)), 0)
                                ' Min alert defaults to 10, not 0. CInt rounds half to even, so
                                ' "2.5" gives 2 and "7.6" gives 8.
                                Dim minStock As Integer = If(fields.Length > 9 AndAlso IsNumeric(fields(9)), CInt(Val(fields(9))), 10)

                                ' --- GET/INSERT LOOKUPS ---
                                Dim catId As Integer = GetOrInsertLookup("categories", "cat_id", "cat_name", categoryName, trans)
                                ' New categories and units are inserted inside the transaction, so
                                ' a later failure removes them along with the products.
                                Dim unitId As Integer = GetOrInsertLookup("units", "unit_id", "unit_name", unitName, trans)

                                ' --- SMART DUPLICATE & UNIQUENESS HANDLING ---
                                Dim existingId As Object = Nothing

                                ' 1. Check if this line refers to an existing product by Barcode
                                If barcode <> "" Then
                                    ' The barcode != '' clause keeps products with empty barcodes
                                    ' from ever matching.
                                    Using cmdS As New MySqlCommand("SELECT prod_id FROM products WHERE barcode=@b AND barcode != ''", dbConn, trans)
                                        cmdS.Parameters.AddWithValue("@b", barcode)
                                        ' ExecuteScalar returns the first row's prod_id, or
                                        ' Nothing when no row matches.
                                        existingId = cmdS.ExecuteScalar()
                                    End Using
                                End If

                                ' 2. If no existing found by barcode, check by Item Code
                                If existingId Is Nothing OrElse IsDBNull(existingId) Then
                                    ' Item code is used only when the barcode matched nothing.
                                    If code <> "" Then
                                        ' The item_code != '' condition keeps products with an
                                        ' empty code from matching here.
                                        Using cmdS As New MySqlCommand("SELECT prod_id FROM products WHERE item_code=@ic AND item_code != ''", dbConn, trans)
                                            cmdS.Parameters.AddWithValue("@ic", code)
                                            existingId = cmdS.ExecuteScalar()
                                        End Using
                                    End If
                                End If

                                ' 3. UNIQUENESS CHECK
                                If code <> "" Then
                                    Dim otherIdByCode As Object = Nothing
                                    ' Looks up the product that owns this code, if any.
                                    Using cmdOX As New MySqlCommand("SELECT prod_id FROM products WHERE item_code=@ic", dbConn, trans)
                                        cmdOX.Parameters.AddWithValue("@ic", code)
                                        ' Runs inside the transaction, so codes written by earlier
                                        ' rows of the same file are seen.
                                        otherIdByCode = cmdOX.ExecuteScalar()
                                    End Using

                                    ' Example: barcode B9 matched product 5, but code A1 belongs
                                    ' to product 7. The code becomes A1-1, or A1-2 if A1-1 is also
                                    ' taken.
                                    If otherIdByCode IsNot Nothing AndAlso Not IsDBNull(otherIdByCode) Then
                                        ' Code exists. Is it the same product we are updating?
                                        If existingId Is Nothing OrElse Convert.ToInt32(otherIdByCode) <> Convert.ToInt32(existingId) Then
                                            ' Duplicate Conflict! Code is already taken by someone else.
                                            correctionLogs.Add($"{lineNum}: Duplicate Code '{code}' auto-corrected")
                                            ' The original code is kept as the base, and suffixes
                                            ' -1, -2, and so on are tried until a free code is
                                            ' found.
                                            Dim baseCode As String = code
                                            Dim suffix As Integer = 1
                                            While True
                                                code = $"{baseCode}-{suffix}"
                                                Using cmdCheck As New MySqlCommand("SELECT prod_id FROM products WHERE item_code=@ic", dbConn, trans)
                                                    cmdCheck.Parameters.AddWithValue("@ic", code)
                                                    Dim res = cmdCheck.ExecuteScalar()
                                                    ' A probe that returns no row means the candidate
                                                    ' code is unused, which ends the loop.
                                                    If res Is Nothing OrElse IsDBNull(res) Then Exit While
                                                End Using
                                                suffix += 1
                                            End While
                                        End If
                                    End If
                                End If

                                ' Check Barcode Uniqueness
                                If barcode <> "" Then
                                    Dim otherIdByBarcode As Object = Nothing
                                    ' Looks up any product holding this barcode, without excluding
                                    ' empty values.
                                    Using cmdOB As New MySqlCommand("SELECT prod_id FROM products WHERE barcode=@b", dbConn, trans)
                                        cmdOB.Parameters.AddWithValue("@b", barcode)
                                        otherIdByBarcode = cmdOB.ExecuteScalar()
                                    End Using

                                    ' The same rule as for item codes applies. A barcode held by
                                    ' the product being updated is not a conflict.
                                    If otherIdByBarcode IsNot Nothing AndAlso Not IsDBNull(otherIdByBarcode) Then
                                        ' Conflict if it belongs to someone else
                                        If existingId Is Nothing OrElse Convert.ToInt32(otherIdByBarcode) <> Convert.ToInt32(existingId) Then
                                            correctionLogs.Add($"{lineNum}: Duplicate Barcode '{barcode}' auto-corrected")
                                            Dim baseBar As String = barcode
                                            Dim suffix As Integer = 1
                                            While True
                                                ' For example, barcode 5012345 becomes 5012345-1,
                                                ' then 5012345-2, until a probe finds no owner.
                                                barcode = baseBar & "-" & suffix
                                                Using cmdCheck As New MySqlCommand("SELECT prod_id FROM products WHERE barcode=@b", dbConn, trans)
                                                    cmdCheck.Parameters.AddWithValue("@b", barcode)
                                                    Dim res = cmdCheck.ExecuteScalar()
                                                    If res Is Nothing OrElse IsDBNull(res) Then Exit While
                                                End Using
                                                suffix += 1
                                            End While
                                        End If
                                    End If
                                End If

                                ' A match from the barcode or code lookup is updated. Otherwise a
                                ' new product is inserted.
                                If existingId IsNot Nothing AndAlso Not IsDBNull(existingId) Then
                                    ' UPDATE
                                    Dim sqlUp As String = "UPDATE products SET item_name=@n, item_code=@ic, arabic_name=@ar, cat_id=@c, unit_id=@u, barcode=@b, purchase_price=@cp, cost_price=@cp, sale_price=@sp, stock_qty=@sq, min_stock_alert=@m WHERE prod_id=@pid"
                                    ' The one @cp value fills both purchase_price and cost_price.
                                    ' is_active is not set, so an updated row keeps its current
                                    ' flag.
                                    Using cmd As New MySqlCommand(sqlUp, dbConn, trans)
                                        cmd.Parameters.AddWithValue("@ic", code)
                                        cmd.Parameters.AddWithValue("@n", name)
                                        cmd.Parameters.AddWithValue("@ar", arabicName)
                                        cmd.Parameters.AddWithValue("@c", catId)
                                        cmd.Parameters.AddWithValue("@u", unitId)
                                        cmd.Parameters.AddWithValue("@cp", costPrice)
                                        cmd.Parameters.AddWithValue("@sp", salePrice)
                                        cmd.Parameters.AddWithValue("@sq", stockQty)
                                        cmd.Parameters.AddWithValue("@m", minStock)
                                        cmd.Parameters.AddWithValue("@b", barcode)
                                        ' existingId is passed as the object ExecuteScalar
                                        ' returned.
                                        cmd.Parameters.AddWithValue("@pid", existingId)
                                        cmd.ExecuteNonQuery()
                                    End Using
                                    ' Counted only after ExecuteNonQuery succeeds.
                                    updatedCount += 1
                                Else
                                    ' ADD NEW
                                    Dim sqlIn As String = "INSERT INTO products (item_code, barcode, item_name, arabic_name, cat_id, unit_id, purchase_price, cost_price, sale_price, stock_qty, min_stock_alert, is_active) VALUES (@ic, @b, @n, @ar, @c, @u, @cp, @cp, @sp, @sq, @m, 1)"
                                    ' New rows are always inserted active, with is_active set to
                                    ' 1.
                                    Using cmd As New MySqlCommand(sqlIn, dbConn, trans)
                                        cmd.Parameters.AddWithValue("@ic", code)
                                        cmd.Parameters.AddWithValue("@b", barcode)
                                        cmd.Parameters.AddWithValue("@n", name)
                                        cmd.Parameters.AddWithValue("@ar", arabicName)
                                        cmd.Parameters.AddWithValue("@c", catId)
                                        cmd.Parameters.AddWithValue("@u", unitId)
                                        cmd.Parameters.AddWithValue("@cp", costPrice)
                                        cmd.Parameters.AddWithValue("@sp", salePrice)
                                        cmd.Parameters.AddWithValue("@sq", stockQty)
                                        cmd.Parameters.AddWithValue("@m", minStock)
                                        cmd.ExecuteNonQuery()
                                    End Using
                                    ' Counted only after ExecuteNonQuery succeeds.
                                    addedCount += 1
                                End If
                            End While

                            ' Commit all changes if successful
                            trans.Commit()
                            ' Invalidated only after a successful commit. A rollback leaves the
                            ' cache as it was.
                            InvalidateCache()

                            ' The last count is correctionLogs, which holds both code and barcode
                            ' suffix corrections.
                            Dim summary As String = "Bulk Import Result Summary:" & vbCrLf & vbCrLf &
                                                    "✅ Added: " & addedCount & vbCrLf &
                                                    "🔄 Updated: " & updatedCount & vbCrLf &
                                                    "⚠️ Skipped: " & skippedLogs.Count & vbCrLf &
                                                    "ℹ️ Replaced with Barcode: " & correctionLogs.Count

                            If skippedLogs.Count > 0 Then
                                ' At most ten entries are listed. For example, 13 skips show ten
                                ' lines and then "... and 3 more skips."
                                summary &= vbCrLf & vbCrLf & "--- ⚠️ SKIPPED ITEMS (Line: Reason) ---" & vbCrLf & String.Join(vbCrLf, skippedLogs.Take(10))
                                If skippedLogs.Count > 10 Then summary &= vbCrLf & "... and " & (skippedLogs.Count - 10) & " more skips."
                            End If

                            If correctionLogs.Count > 0 Then
                                ' Corrections are capped at ten lines, the same way as skips.
                                summary &= vbCrLf & vbCrLf & "--- ℹ️ CODE CORRECTIONS (Line: Detail) ---" & vbCrLf & String.Join(vbCrLf, correctionLogs.Take(10))
                                If correctionLogs.Count > 10 Then summary &= vbCrLf & "... and " & (correctionLogs.Count - 10) & " more corrections."
                            End If

                            MsgBox(summary, vbInformation)
                            ' The list is reloaded after the user dismisses the summary.
                            LoadData()
                        Catch ex As Exception
                            ' Undoes every insert, update and lookup row from this file. No
                            ' summary is shown in this case.
                            trans.Rollback()
                            MsgBox("Import Transaction Failed. Lines error: " & ex.Message, vbCritical)
                        End Try
                    End Using
                End If
            Catch ex As Exception
                ' Catches failures before the transaction starts, such as an unreadable file or an
                ' exception from ConnectDB.
                MsgBox("File access error: " & ex.Message, vbCritical)
            Finally
                ' Unlike the export, the connection is always closed here, whatever its state
                ' before.
                DisconnectDB()
            End Try
        End If
    End Sub

    ' Helper to get ID, or insert the name if it does not exist
    Private Function GetOrInsertLookup(tableName As String, idCol As String, nameCol As String, nameValue As String, txn As MySqlTransaction) As Integer
        ' Returns 0 without querying for an empty name. ImportFromCSV always passes a non-empty
        ' value, because it applies the General and PCS defaults first.
        If nameValue = "" Then Return 0

        ' Check existing
        Dim cmdS As New MySqlCommand($"SELECT {idCol} FROM {tableName} WHERE {nameCol} = @n", dbConn, txn)
        cmdS.Parameters.AddWithValue("@n", nameValue)
        ' tableName, idCol and nameCol are put into the SQL text, and only the name value is bound
        ' as a parameter. The first matching row's id is used.
        Dim res = cmdS.ExecuteScalar()

        If res IsNot Nothing AndAlso Not IsDBNull(res) Then
            Return Convert.ToInt32(res)
        End If

        ' Insert new
        Dim cmdI As New MySqlCommand($"INSERT INTO {tableName} ({nameCol}) VALUES (@n)", dbConn, txn)
        cmdI.Parameters.AddWithValue("@n", nameValue)
        ' The insert runs inside txn, so a rollback removes the new lookup row.
        cmdI.ExecuteNonQuery()

        ' Get new ID (last insert id)
        Dim cmdId As New MySqlCommand("SELECT LAST_INSERT_ID()", dbConn, txn)
        ' LAST_INSERT_ID is kept per connection in MySQL. Running it on dbConn straight after the
        ' insert returns the id that this insert generated, when idCol is AUTO_INCREMENT.
        Return Convert.ToInt32(cmdId.ExecuteScalar())
    End Function
End Class
