''' <summary>
''' Touch-oriented product picker that is hidden rather than closed, so one instance keeps its
''' controls and state between uses. Callers read SelectedProdID and SelectedUnit after it hides
''' with DialogResult OK.
''' </summary>
Public Class frmProductLookup
    Private txtSearchBarcode As TextBox
    Private txtSearchName As TextBox
    Private gridData As DataGridView

    Private WithEvents touchScroll As VScrollBar
    Private WithEvents btnUp As Button
    Private WithEvents btnDown As Button
    Private pnlScroll As Panel

    ''' <summary>
    ''' Results read by the caller once the dialog hides; 0 and an empty string mean nothing was
    ''' chosen, and ResetSearch puts them back to these values.
    ''' </summary>
    Public SelectedProdID As Integer = 0
    Public SelectedUnit As String = ""

    Private lblSelectedItem As Label
    Private _isInitialized As Boolean = False
    ''' <summary>
    ''' Lets ApplyGridFormatting run once for the columns the bound grid has; a rebind that makes new
    ''' columns (Mono does so for each new DataView) clears it, so those are formatted again.
    ''' </summary>
    Private _gridFormatted As Boolean = False

    ''' <summary>
    ''' SetupUIControls builds every control at run time, so the fields are only usable after it
    ''' returns; the grid gets double buffering as well as the form.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.DoubleBuffered = True
        SetupUIControls()
        SetDoubleBuffered(gridData)
        _isInitialized = True
    End Sub

    ''' <summary>
    ''' DoubleBuffered is a protected property of Control, so it is set through reflection with the
    ''' NonPublic flag; if that fails the control simply stays unbuffered.
    ''' </summary>
    Private Sub SetDoubleBuffered(ctrl As Control)
        Try
            Dim prop = GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            prop.SetValue(ctrl, True, Nothing)
        Catch
        End Try
    End Sub

    Private Sub SetupUIControls()

        ' --- 1. MAIN FORM SETUP ---
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(980, 650)
        ' This overrides the border style and size set in InitializeComponent; with no border
        ' there is no title bar, which is why the header panel and its labels are passed to
        ' MakeDraggable below.
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True

        ' --- 2. TOP PANEL & BUTTONS ---
        Dim pnlTop As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 120
        }
        ' pnlTop and pnlHeader both dock to the top, and their order in Me.Controls decides which
        ' one sits above the other, so adding them in a different order moves the search area.
        Me.Controls.Add(pnlTop)

        ' Action bar
        Dim pnlActions As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 60,
            .Padding = New Padding(2)
        }
        pnlTop.Controls.Add(pnlActions)

        ' SELECT BUTTON
        Dim btnSelect As New Button With {
            .Text = "✔ SELECT (Enter)",
            .Width = 310,
            .Height = 50,
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold)
        }
        ' Each button is wired to the same routines as the keyboard: Select uses SelectItem just
        ' as Enter does.
        AddHandler btnSelect.Click, Sub(s, ev) SelectItem()
        pnlActions.Controls.Add(btnSelect)

        ' EDIT BUTTON
        Dim btnEdit As New Button With {
            .Text = "✎ EDIT SELECTED",
            .Width = 310,
            .Height = 50,
            .BackColor = Color.Orange,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold)
        }
        AddHandler btnEdit.Click, AddressOf btnEdit_Click
        pnlActions.Controls.Add(btnEdit)

        ' ADD NEW BUTTON
        Dim btnAddNew As New Button With {
            .Text = "+ NEW PRODUCT",
            .Width = 310,
            .Height = 50,
            .BackColor = Color.FromArgb(0, 120, 215),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold)
        }
        AddHandler btnAddNew.Click, AddressOf btnAddNew_Click
        pnlActions.Controls.Add(btnAddNew)

        ' --- SEARCH LAYOUT ---
        Dim layoutSearch As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 65,
            .ColumnCount = 2,
            .RowCount = 2,
            .Padding = New Padding(5, 0, 5, 5)
        }
        pnlTop.Controls.Add(layoutSearch)

        ' The two columns split the search row 35/65, so the name box is the wider one.
        layoutSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
        layoutSearch.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65))

        layoutSearch.Controls.Add(New Label With {
            .Text = "Search Barcode:", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .TextAlign = ContentAlignment.BottomLeft, .Dock = DockStyle.Fill
        }, 0, 0)
        layoutSearch.Controls.Add(New Label With {
            .Text = "Search Item Name / Code:", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .TextAlign = ContentAlignment.BottomLeft, .Dock = DockStyle.Fill
        }, 1, 0)

        txtSearchBarcode = New TextBox With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 14)}
        txtSearchName = New TextBox With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 14)}

        layoutSearch.Controls.Add(txtSearchBarcode, 0, 1)
        layoutSearch.Controls.Add(txtSearchName, 1, 1)

        ' Typing in either box reruns the whole search at once, with no delay between keystrokes.
        AddHandler txtSearchBarcode.TextChanged, AddressOf PerformSearch
        AddHandler txtSearchName.TextChanged, AddressOf PerformSearch
        AddHandler txtSearchBarcode.KeyDown, AddressOf txtSearch_KeyDown
        AddHandler txtSearchName.KeyDown, AddressOf txtSearch_KeyDown

        ' --- DRAG AREA & HEADER ---
        Dim pnlHeader As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 60,
            .BackColor = Color.FromArgb(25, 28, 33)
        }
        Me.Controls.Add(pnlHeader)

        modTheme.MakeDraggable(pnlHeader)

        lblSelectedItem = New Label With {
            .Dock = DockStyle.Top,
            .Height = 25,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(15, 5, 0, 0),
            .Text = ""
        }
        pnlHeader.Controls.Add(lblSelectedItem)
        modTheme.MakeDraggable(lblSelectedItem)

        Dim lblTitle As New Label With {
            .Text = "Search Product",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Dock = DockStyle.Bottom,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(15, 0, 0, 5)
        }
        pnlHeader.Controls.Add(lblTitle)
        modTheme.MakeDraggable(lblTitle)

        Dim btnExit As New Button With {
            .Text = "✖",
            .Dock = DockStyle.Right,
            .Width = 60,
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnExit.FlatAppearance.BorderSize = 0
        ' The form is hidden rather than closed, so the same instance can be shown again with its
        ' grid and fields intact.
        AddHandler btnExit.Click, Sub()
                                      Me.DialogResult = DialogResult.Cancel
                                      Me.Hide()
                                  End Sub
        pnlHeader.Controls.Add(btnExit)

        ' --- GRID & SCROLLBAR ---
        gridData = New DataGridView()
        AddHandler gridData.ColumnAdded, Sub(s, ev) _gridFormatted = False
        gridData.Dock = DockStyle.Fill
        gridData.ReadOnly = True
        gridData.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridData.RowHeadersVisible = False
        gridData.AllowUserToAddRows = False
        ' In Fill mode column widths follow FillWeight, so the widths set later in SetColStyle act
        ' mostly as starting sizes.
        gridData.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridData.RowTemplate.Height = 42
        gridData.DefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        gridData.AlternatingRowsDefaultCellStyle.BackColor = Color.WhiteSmoke
        gridData.ScrollBars = ScrollBars.Both
        ' Clicking the header row gives a RowIndex of -1 and is ignored; any data row is chosen
        ' with a single tap, with no extra confirmation.
        AddHandler gridData.CellClick, Sub(s, ev) If ev.RowIndex >= 0 Then SelectItem()
        AddHandler gridData.KeyDown, AddressOf gridData_KeyDown
        AddHandler gridData.SelectionChanged, AddressOf UpdateHeaderSelection

        pnlScroll = New Panel With {
            .Dock = DockStyle.Right,
            .Width = 50,
            .BackColor = Color.WhiteSmoke
        }
        Me.Controls.Add(pnlScroll)

        btnUp = New Button With {
            .Text = "▲",
            .Dock = DockStyle.Top,
            .Height = 70,
            .BackColor = Color.FromArgb(40, 44, 52),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        pnlScroll.Controls.Add(btnUp)
        AddHandler btnUp.Click, AddressOf btnUp_Click

        btnDown = New Button With {
            .Text = "▼",
            .Dock = DockStyle.Bottom,
            .Height = 70,
            .BackColor = Color.FromArgb(40, 44, 52),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        pnlScroll.Controls.Add(btnDown)
        AddHandler btnDown.Click, AddressOf btnDown_Click

        ' The scrollbar is not bound to the grid; LoadData and the arrow buttons keep its range
        ' and value in step with the grid's first displayed row.
        touchScroll = New VScrollBar With {
            .Dock = DockStyle.Fill,
            .Visible = True
        }
        pnlScroll.Controls.Add(touchScroll)
        AddHandler touchScroll.Scroll, AddressOf touchScroll_Scroll

        Me.Controls.Add(gridData)
        ' Docking is laid out by z-order, so these two calls decide how the grid and the scroll
        ' panel share the space left below the top panels.
        gridData.BringToFront()
        pnlScroll.BringToFront()
    End Sub

    ''' <summary>
    ''' Prepares the reused dialog before each showing. Setting a box's Text raises TextChanged only
    ''' when the value changes, so the explicit LoadData makes sure the grid is reloaded even when
    ''' both boxes already hold these values.
    ''' </summary>
    Public Sub ResetSearch(Optional initialKeyword As String = "")
        txtSearchBarcode.Text = ""
        txtSearchName.Text = initialKeyword
        SelectedProdID = 0
        SelectedUnit = ""
        lblSelectedItem.Text = ""
        LoadData(txtSearchName.Text)
        txtSearchName.Focus()
        ' Selecting the prefilled keyword lets the next keystroke replace it.
        If Not String.IsNullOrEmpty(initialKeyword) Then txtSearchName.SelectAll()
    End Sub

    ''' <summary>
    ''' Activated fires each time the hidden form is shown again, so focus goes back to the name box
    ''' on every use, not just the first.
    ''' </summary>
    Private Sub frmProductLookup_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Give the search name box focus whenever the form is activated
        txtSearchName.Focus()
        txtSearchName.SelectAll()
    End Sub

    ''' <summary>
    ''' Covers the case where LoadData bound data before the window existed and its deferred
    ''' formatting could not be queued.
    ''' </summary>
    Private Sub frmProductLookup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not _gridFormatted AndAlso gridData.Columns.Count > 0 Then
            ApplyGridFormatting()
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only a close started by the user is turned into a hide; other close reasons, such as
        ' application shutdown, still go ahead. The end of ShowDialog is not cancelled: Mono raises
        ' it as UserClosing and re-enables the owner only once it goes through.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not Me.Modal Then
            e.Cancel = True
            Me.Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub btnAddNew_Click(sender As Object, e As EventArgs)
        Dim addForm As New frmProductEntry()
        ' On success the new product is returned at once without a grid pick, so SelectedUnit
        ' stays empty and the caller has only the id.
        If addForm.ShowDialog() = DialogResult.OK Then
            ' New product created -> invalidate cache
            Call modLookupManager.InvalidateLookupCache()
            SelectedProdID = addForm.LastSavedID
            SelectedUnit = ""
            Me.DialogResult = DialogResult.OK
            Me.Hide()
        End If
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs)
        Try
            If gridData.SelectedRows.Count > 0 Then
                ' A missing or empty prod_id cell makes this conversion throw, which the Catch
                ' below reports in a message box.
                Dim pid As Integer = Convert.ToInt32(gridData.SelectedRows(0).Cells("prod_id").Value)

                Dim editForm As New frmProductEntry()
                editForm.LoadProductToEdit(pid)

                If editForm.ShowDialog() = DialogResult.OK Then
                    ' Edited product -> invalidate cache
                    Call modLookupManager.InvalidateLookupCache()
                    SelectedProdID = editForm.LastSavedID
                    SelectedUnit = ""
                    Me.DialogResult = DialogResult.OK
                    Me.Hide()
                End If
            Else
                MsgBox("Please select a product to edit.", vbInformation)
            End If
        Catch ex As Exception
            MsgBox("Error opening edit form: " & ex.Message, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Binds a fresh DataView on every search. Formatting is queued with BeginInvoke so it runs
    ''' after the binding has created its columns; BeginInvoke needs the window handle, and when it
    ''' throws before the form exists the Catch swallows it and the Load handler formats instead.
    ''' </summary>
    Public Sub LoadData(ByVal nameQuery As String, Optional ByVal barcodeQuery As String = "")
        Dim dv As DataView = Nothing
        Try
            dv = modProductCache.GetFilteredProducts(nameQuery, False, barcodeQuery)
            gridData.DataSource = dv
            If Not _gridFormatted AndAlso gridData.Columns.Count > 0 Then
                BeginInvoke(New MethodInvoker(AddressOf ApplyGridFormatting))
            End If
        Catch ex As Exception
            If dv Is Nothing Then
                gridData.DataSource = Nothing
                MsgBox("Error loading products: " & ex.Message, vbCritical)
            End If
        End Try

        Try
            If gridData.RowCount > 0 Then
                touchScroll.Minimum = 0
                ' Example: 30 rows with 10 visible gives Maximum 29 and LargeChange 10, so the
                ' highest value the thumb can reach is 29 - 10 + 1 = 20, the first row of the last
                ' full page.
                touchScroll.Maximum = gridData.RowCount - 1
                Dim displayedRows As Integer = gridData.DisplayedRowCount(False)
                touchScroll.LargeChange = If(displayedRows > 0, displayedRows, 1)
                touchScroll.SmallChange = 1
                ' The bar shows only when the rows do not all fit; with 8 rows and 10 visible it
                ' is hidden.
                touchScroll.Visible = (gridData.RowCount > displayedRows)
            Else
                touchScroll.Visible = False
            End If
            ' Rebinding changes or clears the current row, so the header label is refreshed here.
            UpdateHeaderSelection()
        Catch
        End Try
    End Sub

    Private Sub ApplyGridFormatting()
        If gridData.Columns.Count = 0 Then Return

        gridData.SuspendLayout()
        Try
            ' These columns stay in the bound data, where SelectItem and btnEdit_Click read
            ' prod_id, but are kept out of view; names not present in the result are skipped.
            For Each colName As String In {"prod_id", "arabic_name", "category", "cost_price", "min_stock_alert", "is_packaging", "stock_qty", "cat_id", "prompt_notes", "kitchen_id"}
                If gridData.Columns.Contains(colName) Then
                    Dim c = gridData.Columns(colName)
                    If c IsNot Nothing Then c.Visible = False
                End If
            Next

            SetColStyle("item_code", "Code", 80)
            SetColStyle("barcode", "Barcode", 110)
            SetColStyle("item_name", "Item Name", 450)
            SetColStyle("unit", "Unit", 70)
            SetColStyle("sale_price", "Price", 90)

            ' Format sale price with 2 decimal places
            If gridData.Columns.Contains("sale_price") Then
                gridData.Columns("sale_price").DefaultCellStyle.Format = "N2"
            End If

            ' The other columns keep the default weight of 100, so among the five visible columns
            ' item_name gets 250 / 650, about 38 percent of the width.
            If gridData.Columns.Contains("item_name") Then gridData.Columns("item_name").FillWeight = 250

            _gridFormatted = True
        Finally
            gridData.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Silently does nothing when the column is absent, so the formatting survives queries that
    ''' return fewer columns.
    ''' </summary>
    Private Sub SetColStyle(name As String, header As String, width As Integer)
        If gridData.Columns.Contains(name) Then
            Dim c = gridData.Columns(name)
            If c IsNot Nothing Then
                c.HeaderText = header
                c.Width = width
                c.Visible = True
            End If
        End If
    End Sub

    Private Sub touchScroll_Scroll(sender As Object, e As ScrollEventArgs)
        Try
            ' With Minimum 0 and one step per row, the thumb value is used directly as the index
            ' of the first displayed row.
            If e.NewValue >= 0 And e.NewValue < gridData.RowCount Then
                gridData.FirstDisplayedScrollingRowIndex = e.NewValue
            End If
        Catch
        End Try
    End Sub

    Private Sub btnUp_Click(sender As Object, e As EventArgs)
        Try
            ' Moves the view up by one row, stopping at row 0, and moves the thumb to match.
            Dim targetRow As Integer = Math.Max(0, gridData.FirstDisplayedScrollingRowIndex - 1)
            gridData.FirstDisplayedScrollingRowIndex = targetRow
            touchScroll.Value = targetRow
        Catch
        End Try
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs)
        Try
            Dim displayedCount As Integer = gridData.DisplayedRowCount(False)
            ' Example: 30 rows, 10 displayed, first row 20 gives Min(20, 21) = 20, so the view
            ' stops with the last page full. With fewer rows than fit, the result is negative and
            ' the view is left unchanged.
            Dim targetRow As Integer = Math.Min(gridData.RowCount - displayedCount, gridData.FirstDisplayedScrollingRowIndex + 1)
            If targetRow >= 0 Then
                gridData.FirstDisplayedScrollingRowIndex = targetRow
                touchScroll.Value = targetRow
            End If
        Catch
        End Try
    End Sub

    Private Sub PerformSearch(sender As Object, e As EventArgs)
        ' Both boxes are passed on every change, so the barcode and name filters apply together.
        LoadData(txtSearchName.Text, txtSearchBarcode.Text)
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        ' Down arrow hands focus to the grid so the keyboard can move through the results. Enter
        ' picks the grid's current row even while the text box has focus.
        If e.KeyCode = Keys.Down And gridData.Rows.Count > 0 Then
            gridData.Focus()
        End If
        If e.KeyCode = Keys.Enter Then
            SelectItem()
        End If
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Hide()
        End If
    End Sub

    Private Sub gridData_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            SelectItem()
            ' Marking Enter as handled stops the grid from acting on the key itself once the item
            ' has been chosen.
            e.Handled = True
        End If
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Uses the first selected row; with full-row selection that is the highlighted product. A
    ''' missing or null unit becomes an empty string, and returning OK lets the caller tell a pick
    ''' from a cancel.
    ''' </summary>
    Public Sub SelectItem()
        Try
            If gridData.SelectedRows.Count > 0 Then
                Dim row As DataGridViewRow = gridData.SelectedRows(0)
                SelectedProdID = Convert.ToInt32(row.Cells("prod_id").Value)
                SelectedUnit = If(Not IsDBNull(row.Cells("unit").Value) AndAlso row.Cells("unit").Value IsNot Nothing, row.Cells("unit").Value.ToString(), "")
                Me.DialogResult = DialogResult.OK
                Me.Hide()
            End If
        Catch ex As Exception
            MsgBox("Error selecting item: " & ex.Message, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the highlighted product's name in the header as feedback before the user confirms. The
    ''' null checks and the Catch make sure that any failure while reading the row leaves the label
    ''' empty.
    ''' </summary>
    Private Sub UpdateHeaderSelection()
        Try
            If gridData IsNot Nothing AndAlso lblSelectedItem IsNot Nothing Then
                If gridData.SelectedRows.Count > 0 Then
                    Dim row As DataGridViewRow = gridData.SelectedRows(0)
                    If gridData.Columns.Contains("item_name") AndAlso row.Cells("item_name").Value IsNot Nothing Then
                        lblSelectedItem.Text = row.Cells("item_name").Value.ToString()
                    Else
                        lblSelectedItem.Text = ""
                    End If
                Else
                    lblSelectedItem.Text = ""
                End If
            End If
        Catch
            If lblSelectedItem IsNot Nothing Then lblSelectedItem.Text = ""
        End Try
    End Sub

End Class
