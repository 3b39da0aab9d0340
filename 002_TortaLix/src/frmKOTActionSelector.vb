Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Modal menu of actions for one ticket. Each successful action records a code in SelectedAction
''' and closes with OK, which frmKOTList uses to choose between loading the ticket and reloading its
''' board.
''' </summary>
Public Class frmKOTActionSelector
    Private _kotId As Integer
    Private _kotNo As String
    ''' <summary>
    ''' The number and total appear only in captions, the void prompt and the log entry. Every
    ''' database statement uses _kotId.
    ''' </summary>
    Private _kotTotal As Decimal
    ''' <summary>
    ''' Stays empty unless an action succeeds. It is set to "LOAD", "ASSIGN_DRIVER", "REPRINT",
    ''' "PRINT_BILL" or "CANCEL" just before DialogResult becomes OK.
    ''' </summary>
    Public SelectedAction As String = ""

    ''' <summary>
    ''' Queries the ticket before building the layout, because the service mode decides whether the
    ''' driver button exists and how tall the dialog is.
    ''' </summary>
    Public Sub New(kotId As Integer, kotNo As String, kotTotal As Decimal)
        _kotId = kotId
        _kotNo = kotNo
        _kotTotal = kotTotal

        ' Look up the service mode and the assigned driver of this KOT
        Dim isDelivery As Boolean = False
        Dim driverName As String = ""
        ' If connecting fails, the query throws, or no row matches the id, isDelivery stays False.
        ' The dialog then opens at the shorter height without the driver button, and no error is
        ' shown.
        Try
            If ConnectDB() Then
                Using cmd As New MySqlCommand("SELECT service_mode, IFNULL(db.name, '-') as driver_name FROM restaurant_kot_master h LEFT JOIN delivery_boys db ON h.delivery_boy_id = db.db_id WHERE h.kot_id = @kid", dbConn)
                    cmd.Parameters.AddWithValue("@kid", _kotId)
                    Using reader As MySqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            ' Substring test in upper case, so any mode containing "DELIV" counts
                            ' as delivery. frmKOTList uses the same test for its card colour and
                            ' driver suffix.
                            isDelivery = reader("service_mode").ToString().ToUpper().Contains("DELIV")
                            driverName = reader("driver_name").ToString()
                        End If
                    End Using
                End Using
            End If
        Catch ex As Exception
        Finally
            DisconnectDB()
        End Try

        Me.Text = $"KOT Actions: {_kotNo}"
        ' Delivery tickets get 70 extra pixels of height to hold the driver button, which only
        ' they receive.
        Me.Size = New Size(400, If(isDelivery, 550, 480))
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.FromArgb(240, 242, 245)

        ' Header title panel
        Dim pnlTitle As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(41, 128, 185)}
        Me.Controls.Add(pnlTitle)
        Dim lblTitle As New Label With {.Text = $"📋 {_kotNo} ACTIONS", .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(20, 18), .AutoSize = True}
        pnlTitle.Controls.Add(lblTitle)

        ' Action buttons list container panel
        Dim flowActions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(30, 20, 30, 20), .FlowDirection = FlowDirection.TopDown}
        Me.Controls.Add(flowActions)
        ' Brought to front so it docks after the top title panel and fills only the area below it.
        flowActions.BringToFront()

        ' Utility generator to create clean button cards
        Dim CreateBtn = Function(txt As String, bg As Color, clickHandler As EventHandler) As Button
                            ' Every action button shares the same size, white bold text and flat
                            ' style; only the label, colour and handler differ. Buttons stack top
                            ' to bottom in the order they are added.
                            Dim btn As New Button()
                            btn.Text = txt
                            btn.Width = 320
                            btn.Height = 55
                            btn.Margin = New Padding(0, 10, 0, 10)
                            btn.BackColor = bg
                            btn.ForeColor = Color.White
                            btn.FlatStyle = FlatStyle.Flat
                            btn.Font = New Font("Segoe UI", 11, FontStyle.Bold)
                            btn.Cursor = Cursors.Hand
                            btn.FlatAppearance.BorderSize = 0
                            AddHandler btn.Click, clickHandler
                            Return btn
                        End Function

        ' 1. Load / edit order button
        flowActions.Controls.Add(CreateBtn("📂 LOAD / EDIT ORDER", Color.FromArgb(46, 204, 113), AddressOf LoadOrder_Click))

        ' Assign driver button for delivery orders
        If isDelivery Then
            ' The label shows the current driver, or "None" when the query's IFNULL gave "-". It
            ' is read once, when the dialog opens.
            flowActions.Controls.Add(CreateBtn($"🛵 ASSIGN DRIVER ({If(driverName = "-", "None", driverName)})", Color.FromArgb(155, 89, 182), AddressOf AssignDriver_Click))
        End If

        ' 2. Reprint KOT button
        flowActions.Controls.Add(CreateBtn("🖨️ REPRINT KOT", Color.FromArgb(52, 152, 219), AddressOf ReprintKOT_Click))

        ' 3. Print guest bill button
        flowActions.Controls.Add(CreateBtn("📄 PRINT GUEST BILL", Color.FromArgb(241, 196, 15), AddressOf PrintBill_Click))

        ' 4. Void order button
        flowActions.Controls.Add(CreateBtn("🗑️ CANCEL / VOID ORDER", Color.FromArgb(231, 76, 60), AddressOf VoidOrder_Click))

        ' 5. Close button
        Dim btnClose As Button = CreateBtn("❌ CLOSE", Color.Gray, Sub(sender, e) Me.Close())
        flowActions.Controls.Add(btnClose)

    End Sub

    ''' <summary>
    ''' Opens the driver lookup and writes frmDeliveryBoyLookup.SelectedID into the ticket's
    ''' delivery_boy_id. Cancelling the lookup leaves the ticket and this dialog unchanged.
    ''' </summary>
    Private Sub AssignDriver_Click(sender As Object, e As EventArgs)
        Using frmLookup As New frmDeliveryBoyLookup()
            If frmLookup.ShowDialog() = DialogResult.OK Then
                Try
                    ' If ConnectDB returns False, nothing is written and the dialog stays open
                    ' with no message.
                    If ConnectDB() Then
                        Dim cmd As New MySqlCommand("UPDATE restaurant_kot_master SET delivery_boy_id = @dbid WHERE kot_id = @kid", dbConn)
                        cmd.Parameters.AddWithValue("@dbid", frmLookup.SelectedID)
                        cmd.Parameters.AddWithValue("@kid", _kotId)
                        cmd.ExecuteNonQuery()
                        MsgBox("Driver " & frmLookup.SelectedName & " assigned successfully!", MsgBoxStyle.Information, Nothing)
                        SelectedAction = "ASSIGN_DRIVER"
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    End If
                Catch ex As Exception
                    MsgBox("Failed to assign driver: " & ex.Message, MsgBoxStyle.Critical, Nothing)
                Finally
                    DisconnectDB()
                End Try
            End If
        End Using
    End Sub

    Private Sub LoadOrder_Click(sender As Object, e As EventArgs)
        ' No database work happens here; frmKOTList copies the ticket id into SelectedInvoiceID
        ' once it sees this code.
        SelectedAction = "LOAD"
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ReprintKOT_Click(sender As Object, e As EventArgs)
        Try
            Me.Cursor = Cursors.WaitCursor
            ' PrintKOT receives the ticket id and True. Any exception it throws keeps the dialog
            ' open, and SelectedAction is not set.
            PrintKOT(_kotId, True)
            MsgBox("KOT re-spooled to kitchen printer(s) successfully!", MsgBoxStyle.Information, Nothing)
            SelectedAction = "REPRINT"
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox("Reprint Failed: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub PrintBill_Click(sender As Object, e As EventArgs)
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Prepare the guest bill data and print it
            PrepareGuestBillPrintData(_kotId)
            PrintReceipt()
            MsgBox("Guest bill printed successfully!", MsgBoxStyle.Information, Nothing)
            SelectedAction = "PRINT_BILL"
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox("Print Failed: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub VoidOrder_Click(sender As Object, e As EventArgs)
        ' Object access rights & PIN verifications check
        If CurrentUserRole <> "ADMIN" AndAlso Not CanDeleteTransactions Then
            Using frmPIN As New frmAdminPIN()
                frmPIN.ActionTitle = $"Void {_kotNo} Authorization"
                If frmPIN.ShowDialog() <> DialogResult.OK Then Return
            End Using
        End If

        ' An explicit Yes is still required after authorisation. The prompt shows the number and
        ' the total formatted with N2 to two decimals.
        If MsgBox($"Are you absolutely sure you want to cancel and delete {_kotNo} (Total: {_kotTotal:N2} AED)?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
            Try
                If ConnectDB() Then
                    Dim sql As String = "DELETE FROM restaurant_kot_master WHERE kot_id = @kid"
                    Using cmd As New MySqlCommand(sql, dbConn)
                        cmd.Parameters.AddWithValue("@kid", _kotId)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' The log entry is written only after the DELETE has run without throwing.
                    LogActivity("KOT_CANCEL", $"Cancelled and deleted {_kotNo} (Total: {_kotTotal:N2} AED)")
                    MsgBox("Order cancelled successfully!", MsgBoxStyle.Information, Nothing)
                    SelectedAction = "CANCEL"
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                End If
            Catch ex As Exception
                MsgBox("Void Action Failed: " & ex.Message, MsgBoxStyle.Critical, Nothing)
            Finally
                ' Disconnects whether the delete succeeded, threw an exception, or ConnectDB
                ' returned False.
                DisconnectDB()
            End Try
        End If
    End Sub

End Class
