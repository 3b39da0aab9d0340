Imports MySql.Data.MySqlClient

''' <summary>
''' Lets staff pick a dining table. The caller reads the three public fields below after ShowDialog
''' returns OK.
''' </summary>
Public Class frmTableManagement
    ''' <summary>
    ''' Set only just before the form closes with DialogResult OK. If the user leaves through the
    ''' header close button, this and the next two fields keep their defaults.
    ''' </summary>
    Public SelectedTableID As Integer = 0
    Public SelectedTableName As String = ""
    ''' <summary>
    ''' 0 means a free table with no existing order; otherwise it holds the kot_id of the order to
    ''' reopen.
    ''' </summary>
    Public LoadedKOTID As Integer = 0

    Dim tabSections As TabControl
    Dim pnlHeader As Panel
    Dim lblHeaderTitle As Label
    Dim tableFonts As New List(Of Font)

    Private Sub frmTableManagement_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Dining Table Workspace"
        ' Size is set before SetupLayout because the close button's X position is taken from
        ' Me.Width: 1000 - 150 = 850.
        Me.Size = New Size(1000, 750)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False

        ' SetupLayout must run first, since LoadTables fills tabSections. ApplyTheme comes before
        ' LoadTables so the free/occupied table colours stay, and the header colors are then set
        ' again.
        SetupLayout()
        modTheme.ApplyTheme(Me)
        LoadTables()

        ' Styling header overrides
        pnlHeader.BackColor = Color.FromArgb(41, 128, 185)
        lblHeaderTitle.ForeColor = Color.White
    End Sub

    Private Sub SetupLayout()
        pnlHeader = New Panel() With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Color.FromArgb(41, 128, 185)}
        Me.Controls.Add(pnlHeader)

        lblHeaderTitle = New Label() With {
            .Text = "🍽️ DINING TABLE WORKSPACE",
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .Location = New Point(25, 20),
            .AutoSize = True
        }
        pnlHeader.Controls.Add(lblHeaderTitle)

        ' Its position is computed once from the form width; the fixed border and disabled
        ' maximize keep that width from changing.
        Dim btnClose As New Button() With {
            .Text = "❌ CLOSE",
            .Size = New Size(120, 45),
            .Location = New Point(Me.Width - 150, 12),
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        ' Closes without setting DialogResult, so the caller sees Cancel.
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlHeader.Controls.Add(btnClose)

        tabSections = New TabControl() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold)
        }
        Me.Controls.Add(tabSections)
        ' WinForms docks controls in reverse z-order. Bringing the Fill control to the front makes
        ' it dock last, so it takes only the area below the 70-pixel header and does not slide
        ' under it.
        tabSections.BringToFront()
    End Sub

    ''' <summary>
    ''' Rebuilds every tab from scratch: one tab per group in name order, and one button per row of
    ''' the table query. It also runs after a transfer or merge. It uses the shared dbConn opened by
    ''' ConnectDB, which is closed in Finally even when ConnectDB returns False.
    ''' </summary>
    Private Sub LoadTables()
        Try
            If modDatabase.ConnectDB() = True Then
                ' Clearing first makes repeated calls replace the tabs rather than append to them.
                For i As Integer = tabSections.TabPages.Count - 1 To 0 Step -1
                    tabSections.TabPages(i).Dispose()
                Next
                tabSections.TabPages.Clear()
                For Each oldFont As Font In tableFonts
                    oldFont.Dispose()
                Next
                tableFonts.Clear()

                ' Load Table Groups
                Dim dt As New DataTable
                Using cm As New MySqlCommand("SELECT group_id, group_name FROM table_groups ORDER BY group_name", dbConn)
                    Using da As New MySqlDataAdapter(cm)
                        da.Fill(dt)
                    End Using
                End Using

                For Each rowSec As DataRow In dt.Rows
                    Dim groupId As Integer = CInt(rowSec("group_id"))
                    Dim groupName As String = rowSec("group_name").ToString()

                    Dim tPage As New TabPage(groupName) With {.BackColor = Color.FromArgb(245, 247, 250)}
                    Dim flowPanel As New FlowLayoutPanel() With {
                        .Dock = DockStyle.Fill,
                        .Padding = New Padding(25),
                        .AutoScroll = True,
                        .FlowDirection = FlowDirection.LeftToRight
                    }
                    tPage.Controls.Add(flowPanel)

                    ' Load tables for this group along with active KOT status
                    Dim sqlTables As String = "SELECT t.table_id, t.table_name, " &
                                             "m.kot_id, m.kot_no, m.grand_total, m.order_date " &
                                             "FROM dining_tables t " &
                                             "LEFT JOIN restaurant_kot_master m ON t.table_id = m.table_id " &
                                             "WHERE t.group_id = @gid"

                    Dim tablesDt As New DataTable
                    Using cmTab As New MySqlCommand(sqlTables, dbConn)
                        cmTab.Parameters.AddWithValue("@gid", groupId)
                        Using daTab As New MySqlDataAdapter(cmTab)
                            daTab.Fill(tablesDt)
                        End Using
                    End Using

                    For Each rowTab As DataRow In tablesDt.Rows
                        Dim tId As Integer = CInt(rowTab("table_id"))
                        Dim tName As String = rowTab("table_name").ToString()
                        ' A NULL kot_id from the LEFT JOIN means no matching order row. That is
                        ' the only free-versus-occupied test, both here and in the click handler.
                        Dim isOccupied As Boolean = Not IsDBNull(rowTab("kot_id"))

                        ' Tag carries the whole DataRow so the click handler can read ids and
                        ' order state without another query. The row reflects the data as it was
                        ' at load time, until the next refresh.
                        Dim btnTable As New Button() With {
                            .Size = New Size(160, 130),
                            .Margin = New Padding(12),
                            .FlatStyle = FlatStyle.Flat,
                            .Cursor = Cursors.Hand,
                            .Tag = rowTab
                        }
                        btnTable.FlatAppearance.BorderSize = 2

                        If isOccupied Then
                            Dim kId As Integer = CInt(rowTab("kot_id"))
                            ' For example "KOT-0045" is shown as "#0045"; numbers without the
                            ' prefix are shown unchanged.
                            Dim kNo As String = rowTab("kot_no").ToString().Replace("KOT-", "")
                            Dim grandTot As Decimal = CDec(rowTab("grand_total"))
                            Dim orderDate As DateTime = CDate(rowTab("order_date"))
                            ' Minutes since order_date by the local clock. CInt rounds to nearest
                            ' with ties to even, so 12.5 minutes shows 12 and 13.5 shows 14.
                            Dim diffMinutes As Integer = CInt((DateTime.Now - orderDate).TotalMinutes)

                            btnTable.BackColor = Color.FromArgb(231, 76, 60) ' Red occupied
                            btnTable.ForeColor = Color.White
                            btnTable.FlatAppearance.BorderColor = Color.FromArgb(192, 57, 43)
                            btnTable.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                            ' N2 formats with group separators and two decimals in the current
                            ' culture, e.g. 1234.5 becomes "1,234.50" under an English culture.
                            btnTable.Text = $"🔴 {tName}" & vbCrLf &
                                            $"KOT #{kNo}" & vbCrLf &
                                            $"{grandTot:N2} AED" & vbCrLf &
                                            $"🕒 {diffMinutes}m ago"
                        Else
                            btnTable.BackColor = Color.FromArgb(46, 204, 113) ' Green available
                            btnTable.ForeColor = Color.White
                            btnTable.FlatAppearance.BorderColor = Color.FromArgb(39, 174, 96)
                            btnTable.Font = New Font("Segoe UI", 12, FontStyle.Bold)
                            btnTable.Text = $"🟢 {tName}" & vbCrLf & vbCrLf & "Available"
                        End If
                        tableFonts.Add(btnTable.Font)

                        ' All table buttons share one handler, and the row in Tag tells them
                        ' apart.
                        AddHandler btnTable.Click, AddressOf TableButton_Click
                        flowPanel.Controls.Add(btnTable)
                    Next

                    ' A group with no tables still gets an empty tab.
                    tabSections.TabPages.Add(tPage)
                Next

                ' This can only be true when table_groups returned no rows, since every group adds
                ' a tab.
                If tabSections.TabPages.Count = 0 Then
                    modTheme.MsgBox("No tables found. Please set up tables in Restaurant Setup.", MsgBoxStyle.Information, Nothing)
                End If
            End If
        Catch ex As Exception
            ' Any failure ends the load, including a cast on a NULL column in an occupied row.
            ' Tabs added before the error stay on screen.
            modTheme.MsgBox("Error loading tables: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' A free table returns at once. An occupied one goes through the action dialog, which either
    ''' reopens the order and closes this form, or changes orders in the database. In the second
    ''' case the layout is redrawn and this form stays open.
    ''' </summary>
    Private Sub TableButton_Click(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)

        ' Extract row payload back out of tag
        Dim tableRow As DataRow = CType(btn.Tag, DataRow)
        Dim tId As Integer = CInt(tableRow("table_id"))
        Dim tName As String = tableRow("table_name").ToString()

        Dim isOccupied As Boolean = Not IsDBNull(tableRow("kot_id"))

        If Not isOccupied Then
            ' If available, instantly select and open for a new billing order
            Me.SelectedTableID = tId
            Me.SelectedTableName = tName
            Me.LoadedKOTID = 0
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            ' If occupied, open the Action Dialog Selector to manage contextual operations
            Dim kId As Integer = CInt(tableRow("kot_id"))

            Using selector As New frmTableActionSelector(tId, tName, kId)
                ' Using disposes the selector at End Using, so SelectedAction has to be read
                ' inside the block.
                Dim res = selector.ShowDialog()

                ' Cancel, closing the window, or only printing returns something other than OK and
                ' leaves the layout untouched.
                If res = DialogResult.OK Then
                    Select Case selector.SelectedAction
                        Case "OPEN"
                            Me.SelectedTableID = tId
                            Me.SelectedTableName = tName
                            Me.LoadedKOTID = kId
                            Me.DialogResult = DialogResult.OK
                            Me.Close()
                        Case Else
                            ' TRANSFER and MERGE have already written to the database, so buttons
                            ' built from the old rows would show stale state.
                            LoadTables() ' Refresh the dining layout entirely
                    End Select
                End If
            End Using
        End If
    End Sub

End Class

''' <summary>
''' Modal action menu for one occupied table. Open only records a choice. Transfer and merge write
''' to the database themselves before returning OK with SelectedAction, and printing keeps the
''' dialog open.
''' </summary>
Public Class frmTableActionSelector
    Inherits Form

    ''' <summary>
    ''' These are captured at construction. _kotId is the order that merge and print work on, while
    ''' transfer moves rows by _tableId.
    ''' </summary>
    Private _tableId As Integer
    Private _tableName As String
    Private _kotId As Integer

    Public SelectedAction As String = "" ' "OPEN", "TRANSFER", "MERGE"

    Public Sub New(ByVal tableId As Integer, ByVal tableName As String, ByVal kotId As Integer)
        _tableId = tableId
        _tableName = tableName
        _kotId = kotId

        Me.Text = $"Actions for {_tableName}"
        Me.Size = New Size(400, 480)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.FromArgb(240, 242, 245)

        ' Header panel overlay
        Dim pnlHead As New Panel() With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(41, 128, 185)}
        Me.Controls.Add(pnlHead)

        Dim lblHead As New Label() With {
            .Text = $"🛠️ {_tableName.ToUpper()} ACTIONS",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Location = New Point(20, 18),
            .AutoSize = True
        }
        pnlHead.Controls.Add(lblHead)

        ' Layout panel containing buttons
        Dim panelActions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(30, 20, 30, 20),
            .FlowDirection = FlowDirection.TopDown
        }
        Me.Controls.Add(panelActions)
        ' The same reverse z-order docking as the main form, so the buttons lay out below the
        ' 60-pixel header.
        panelActions.BringToFront()

        ' Helper to build action button cleanly
        Dim createActionBtn =
            Function(txt As String, bg As Color, clickHandler As EventHandler) As Button
                ' One place for the shared size, margin and colors; the given handler is attached
                ' through AddHandler.
                Dim btn As New Button() With {
                    .Text = txt,
                    .Width = 320,
                    .Height = 55,
                    .Margin = New Padding(0, 10, 0, 10),
                    .BackColor = bg,
                    .ForeColor = Color.White,
                    .FlatStyle = FlatStyle.Flat,
                    .Font = New Font("Segoe UI", 11, FontStyle.Bold),
                    .Cursor = Cursors.Hand
                }
                btn.FlatAppearance.BorderSize = 0
                AddHandler btn.Click, clickHandler
                Return btn
            End Function

        panelActions.Controls.Add(createActionBtn("📂 OPEN / EDIT ORDER", Color.FromArgb(46, 204, 113), AddressOf OpenOrder_Click))
        panelActions.Controls.Add(createActionBtn("➡️ TRANSFER TABLE", Color.FromArgb(52, 152, 219), AddressOf TransferTable_Click))
        panelActions.Controls.Add(createActionBtn("🔀 MERGE TABLES", Color.FromArgb(155, 89, 182), AddressOf MergeTables_Click))
        panelActions.Controls.Add(createActionBtn("🖨️ PRINT BILL / KOT COPY", Color.FromArgb(241, 196, 15), AddressOf PrintBill_Click))

        ' The lambda is relaxed into an EventHandler. Closing without a DialogResult returns
        ' Cancel to the caller.
        Dim btnCancel As Button = createActionBtn("❌ CANCEL", Color.Gray, Sub() Me.Close())
        panelActions.Controls.Add(btnCancel)
    End Sub

    ''' <summary>
    ''' Touches no database; the caller reopens the order from the kot_id it already holds.
    ''' </summary>
    Private Sub OpenOrder_Click(sender As Object, e As EventArgs)
        Me.SelectedAction = "OPEN"
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub TransferTable_Click(sender As Object, e As EventArgs)
        ' Open lookup interface to select target table
        Using lookup As New frmTableLookup(True, False, 0)
            If lookup.ShowDialog() = DialogResult.OK Then
                Dim newTableId As Integer = lookup.SelectedTableID

                Try
                    ' If ConnectDB returns False, nothing is updated and the dialog stays open.
                    If modDatabase.ConnectDB() = True Then
                        ' Re-link master row to new table and change occupancy state
                        Dim sqlTrans As String = "UPDATE restaurant_kot_master SET table_id = @new_tid WHERE table_id = @old_tid"
                        Using cmTrans As New MySqlCommand(sqlTrans, dbConn)
                            cmTrans.Parameters.AddWithValue("@new_tid", newTableId)
                            cmTrans.Parameters.AddWithValue("@old_tid", _tableId)
                            cmTrans.ExecuteNonQuery()
                        End Using

                        ' Reached only when the UPDATE does not throw; the affected row count is
                        ' not inspected.
                        modTheme.MsgBox($"Successfully transferred order to {lookup.SelectedTableName}!", MsgBoxStyle.Information, Nothing)
                        Me.SelectedAction = "TRANSFER"
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    End If
                Catch ex As Exception
                    modTheme.MsgBox("Transfer Failed: " & ex.Message, MsgBoxStyle.Critical, Nothing)
                Finally
                    ' Runs after Close as well, so the shared connection is released whether the
                    ' update succeeded or threw.
                    DisconnectDB()
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Folds this table's order into the target table's order. It finds the target KOT, folds each
    ''' source detail line in by product and variant, deletes the source master, then recomputes the
    ''' target's totals. The statements run one by one on the shared connection inside one
    ''' transaction, so an exception midway rolls back the earlier ones.
    ''' </summary>
    Private Sub MergeTables_Click(sender As Object, e As EventArgs)
        Using lookup As New frmTableLookup(False, True, _tableId)
            If lookup.ShowDialog() = DialogResult.OK Then
                Dim targetTableId As Integer = lookup.SelectedTableID
                Dim targetTableName As String = lookup.SelectedTableName

                ' Answering No leaves everything unchanged.
                If modTheme.MsgBox($"Are you sure you want to MERGE {_tableName} into {targetTableName}?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Merge Confirmation") = MsgBoxResult.Yes Then
                    Dim mergeTran As MySqlTransaction = Nothing
                    Try
                        If modDatabase.ConnectDB() = True Then
                            ' Find active target KOT header ID
                            Dim targetKotId As Integer = 0
                            ' LIMIT 1 picks one order if the target has several. A free target
                            ' returns no row, ExecuteScalar gives Nothing, and targetKotId stays
                            ' 0.
                            Using cmFindTarget As New MySqlCommand("SELECT kot_id FROM restaurant_kot_master WHERE table_id = @tid LIMIT 1", dbConn)
                                cmFindTarget.Parameters.AddWithValue("@tid", targetTableId)
                                Dim targetKotObj As Object = cmFindTarget.ExecuteScalar()
                                If targetKotObj IsNot Nothing Then targetKotId = CInt(targetKotObj)
                            End Using

                            ' Both ids must be positive; otherwise a message is shown and the
                            ' dialog stays open.
                            If targetKotId > 0 AndAlso _kotId > 0 Then
                                mergeTran = dbConn.BeginTransaction()
                                ' Retrieve details of the Source order
                                Dim dtSrcDetails As New DataTable
                                Using cmSrc As New MySqlCommand("SELECT * FROM restaurant_kot_details WHERE kot_id = @src", dbConn)
                                    cmSrc.Parameters.AddWithValue("@src", _kotId)
                                    Using daSrc As New MySqlDataAdapter(cmSrc)
                                        daSrc.Fill(dtSrcDetails)
                                    End Using
                                End Using

                                ' Consolidate items
                                For Each dR As DataRow In dtSrcDetails.Rows
                                    Dim pId As Integer = CInt(dR("prod_id"))
                                    Dim varId As Integer = CInt(dR("variant_id"))
                                    Dim sQty As Decimal = CDec(dR("qty"))
                                    Dim sRate As Decimal = CDec(dR("rate"))
                                    Dim sAmt As Decimal = CDec(dR("amount"))
                                    Dim sNote As String = dR("note").ToString()

                                    Dim existingDetId As Integer = 0
                                    ' The match key is product plus variant only. Rate and note
                                    ' play no part, so the same dish with a different note
                                    ' combines into the existing target line.
                                    Using cmFindItem As New MySqlCommand("SELECT id FROM restaurant_kot_details WHERE kot_id = @kid AND prod_id = @pid AND variant_id = @vid LIMIT 1", dbConn)
                                        cmFindItem.Parameters.AddWithValue("@kid", targetKotId)
                                        cmFindItem.Parameters.AddWithValue("@pid", pId)
                                        cmFindItem.Parameters.AddWithValue("@vid", varId)
                                        Dim objDetId As Object = cmFindItem.ExecuteScalar()
                                        If objDetId IsNot Nothing Then existingDetId = CInt(objDetId)
                                    End Using

                                    ' Example: a source line of qty 2, amount 30 into a target
                                    ' line of qty 1, amount 15 gives qty 3, amount 45. Amounts are
                                    ' added as stored, not recomputed from rate.
                                    If existingDetId > 0 Then
                                        ' Increment Qty
                                        Using cmInc As New MySqlCommand("UPDATE restaurant_kot_details SET qty = qty + @q, amount = amount + @a WHERE id = @id", dbConn)
                                            cmInc.Parameters.AddWithValue("@q", sQty)
                                            cmInc.Parameters.AddWithValue("@a", sAmt)
                                            cmInc.Parameters.AddWithValue("@id", existingDetId)
                                            cmInc.ExecuteNonQuery()
                                        End Using
                                    Else
                                        ' Transfer detail row directly by assigning it to the target KOT
                                        Using cmTranItem As New MySqlCommand("UPDATE restaurant_kot_details SET kot_id = @kid WHERE id = @id", dbConn)
                                            cmTranItem.Parameters.AddWithValue("@kid", targetKotId)
                                            cmTranItem.Parameters.AddWithValue("@id", CInt(dR("id")))
                                            cmTranItem.ExecuteNonQuery()
                                        End Using
                                    End If
                                Next

                                ' Delete source master
                                Using cmDelMaster As New MySqlCommand("DELETE FROM restaurant_kot_master WHERE kot_id = @src", dbConn)
                                    cmDelMaster.Parameters.AddWithValue("@src", _kotId)
                                    cmDelMaster.ExecuteNonQuery()
                                End Using

                                ' Re-sum target KOT master grand totals
                                RecalculateKOTGrandTotal(targetKotId)
                                mergeTran.Commit()

                                modTheme.MsgBox($"Merged {_tableName} into {targetTableName} successfully!", MsgBoxStyle.Information, Nothing)
                                Me.SelectedAction = "MERGE"
                                Me.DialogResult = DialogResult.OK
                                Me.Close()
                            Else
                                modTheme.MsgBox("Failed to find Target KOT.", MsgBoxStyle.Critical, Nothing)
                            End If
                        End If
                    Catch ex As Exception
                        If mergeTran IsNot Nothing Then
                            Try
                                mergeTran.Rollback()
                            Catch
                            End Try
                        End If
                        modTheme.MsgBox("Merge Failed: " & ex.Message, MsgBoxStyle.Critical, Nothing)
                    Finally
                        DisconnectDB()
                    End Try
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Derives the totals purely from the detail amounts and overwrites whatever the master held.
    ''' The caller must have dbConn open.
    ''' </summary>
    Private Sub RecalculateKOTGrandTotal(ByVal kotId As Integer)
        Dim subtot As Decimal = 0
        Using cmSum As New MySqlCommand("SELECT SUM(amount) FROM restaurant_kot_details WHERE kot_id = @kid", dbConn)
            cmSum.Parameters.AddWithValue("@kid", kotId)

            Dim resObj As Object = cmSum.ExecuteScalar()
            ' SUM over no rows returns DBNull, so an order with no detail lines gets zero totals
            ' instead of a cast error.
            If resObj IsNot Nothing AndAlso Not IsDBNull(resObj) Then subtot = CDec(resObj)
        End Using

        ' Amounts are VAT-inclusive at GlobalVATRate, as in the POS: at 5% a sum of 210.00 is
        ' a grand total of 210.00 with VAT 10.00 and 200.00 before VAT.
        Dim gTotal As Decimal = subtot
        Dim vatAmt As Decimal = Math.Round(gTotal - gTotal / (1D + GlobalVATRate / 100D), 2)
        subtot = gTotal - vatAmt

        Using cmUpdate As New MySqlCommand("UPDATE restaurant_kot_master SET total_excl_vat = @sub, vat_amt = @vat, grand_total = @gt WHERE kot_id = @kid", dbConn)
            cmUpdate.Parameters.AddWithValue("@sub", subtot)
            cmUpdate.Parameters.AddWithValue("@vat", vatAmt)
            cmUpdate.Parameters.AddWithValue("@gt", gTotal)
            cmUpdate.Parameters.AddWithValue("@kid", kotId)
            cmUpdate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Sets no DialogResult and does not close, so the user can still choose another action. The
    ''' table layout is not refreshed.
    ''' </summary>
    Private Sub PrintBill_Click(sender As Object, e As EventArgs)
        Try
            modPrinting.PrintKOT(_kotId, False)
            ' Shown whenever PrintKOT returns without throwing.
            modTheme.MsgBox("Provisional Bill / KOT printed successfully!", MsgBoxStyle.Information, Nothing)
        Catch ex As Exception
            modTheme.MsgBox("Printing Failed: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        End Try
    End Sub
End Class
