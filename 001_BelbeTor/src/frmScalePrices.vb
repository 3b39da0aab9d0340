''' <summary>
''' Pulls scale items from the products table into a grid, lets staff tick rows and edit prices, and
''' pushes the ticked rows over a TCP connection as tab-separated text lines. The grid is the only
''' state these steps share: prices changed in the database are copied into it, and the push reads
''' barcodes, names, prices and ticks back out of its cells.
''' </summary>
Public Class frmScalePrices
    Inherits System.Windows.Forms.Form

    Private btnClose As Button
    Private btnPushToScale As Button
    Private btnSelectAll As Button
    ''' <summary>
    ''' Remembers what the last Select All press did. Ticking boxes by hand never changes it.
    ''' </summary>
    Private AllSelected As Boolean = False

    ''' <summary>
    ''' The steps run in a fixed order. The size must be set before SetupLayout, which places
    ''' buttons from Me.Width. The grid must exist before LoadScaleItems binds data to it.
    ''' </summary>
    Private Sub frmScalePrices_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Scale Items Price Manager"
        ' SetupLayout places the buttons from this width: 850 - 450 = 400 for Select All, 850 -
        ' 300 = 550 for Push and 850 - 130 = 720 for Close.
        Me.Size = New Size(850, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = FormBorderStyle.FixedDialog ' Prevents weird resizing of the modal
        Me.MaximizeBox = False

        SetupLayout()
        ' Called after SetupLayout, so every control built there already exists when ApplyTheme
        ' receives the form.
        ApplyTheme(Me)
        LoadScaleItems()
    End Sub

    ''' <summary>
    ''' Builds all controls in code. The designer only declares gridScale.
    ''' </summary>
    Private Sub SetupLayout()
        Dim pnlTop As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 65,
            .BackColor = Color.White
        }
        ' The panel is added before the grid. The grid's BringToFront below relies on this order.
        Me.Controls.Add(pnlTop)

        Dim lblTitle As New Label With {
            .Text = "⚖️ SCALE ITEMS MANAGER",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 44, 52),
            .Location = New Point(20, 18),
            .AutoSize = True
        }
        pnlTop.Controls.Add(lblTitle)

        ' ==========================================
        ' TOP RIGHT BUTTONS (Select All & Push)
        ' ==========================================
        btnSelectAll = New Button With {
            .Text = "☑ SELECT ALL", .Size = New Size(130, 35),
            .Location = New Point(Me.Width - 450, 15),
            .BackColor = Color.DarkOrange, .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        AddHandler btnSelectAll.Click, AddressOf SelectAll_Click
        pnlTop.Controls.Add(btnSelectAll)

        btnPushToScale = New Button With {
            .Text = "📡 PUSH TO SCALE", .Size = New Size(160, 35),
            .Location = New Point(Me.Width - 300, 15),
            .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        AddHandler btnPushToScale.Click, AddressOf PushToScale_Click
        pnlTop.Controls.Add(btnPushToScale)

        btnClose = New Button With {
            .Text = "CLOSE", .Size = New Size(100, 35),
            .Location = New Point(Me.Width - 130, 15),
            .BackColor = Color.DimGray, .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        ' Closing only dismisses the form. Ticks and unsaved grid state are discarded.
        AddHandler btnClose.Click, Sub() Me.Close()
        pnlTop.Controls.Add(btnClose)

        ' Assigning to the WithEvents field gridScale attaches the Handles clauses for
        ' CurrentCellDirtyStateChanged and CellClick to this new grid.
        gridScale = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' Without this the system header style is used and the colours below are ignored.
        gridScale.EnableHeadersVisualStyles = False
        gridScale.ColumnHeadersHeight = 45
        gridScale.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridScale.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridScale.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        gridScale.RowTemplate.Height = 45
        gridScale.DefaultCellStyle.Font = New Font("Segoe UI", 12)

        Me.Controls.Add(gridScale)
        ' Docked controls are laid out from the back of the z-order to the front. Bringing the
        ' Fill grid to the front docks it last, so it fills only the space under the Top panel
        ' instead of sliding beneath it.
        gridScale.BringToFront()
    End Sub

    ''' <summary>
    ''' Loads the rows once, on Load. If ConnectDB returns False, the grid stays empty and no
    ''' message is shown. DisconnectDB still runs in Finally on every path.
    ''' </summary>
    Private Sub LoadScaleItems()
        Try
            If ConnectDB() Then
                ' Only active items whose barcode is exactly 7 characters and starts with "99" are
                ' listed. The push later depends on this to cut the barcode. The aliases become
                ' the column names that every later lookup uses, so renaming an alias breaks those
                ' lookups.
                Dim query As String = "SELECT prod_id, barcode AS 'Barcode', item_name AS 'Item Name', sale_price AS 'Sale Price' FROM products " &
                                      "WHERE is_active=1 AND barcode LIKE '99%' AND CHAR_LENGTH(barcode) = 7 ORDER BY item_name"
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(query, dbConn)
                Dim adp As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                adp.Fill(dt)

                ' Binding generates one grid column per query column. The checkbox column is added
                ' separately because it has no database field.
                gridScale.DataSource = dt

                ' The name check keeps a second load from inserting a second checkbox column.
                ' Index 0 puts it first.
                If Not gridScale.Columns.Contains("colSelect") Then
                    Dim colSelect As New DataGridViewCheckBoxColumn With {
                        .Name = "colSelect", .HeaderText = "Push (☑)", .Width = 90
                    }
                    gridScale.Columns.Insert(0, colSelect)
                End If

                ' prod_id stays in the row, hidden, because the price update needs it for its
                ' WHERE clause.
                gridScale.Columns("prod_id").Visible = False
                gridScale.Columns("Barcode").Width = 120
                gridScale.Columns("Item Name").Width = 250

                gridScale.ReadOnly = False
                For Each col As DataGridViewColumn In gridScale.Columns
                    ' Every column except the tick box becomes read-only, so staff can only tick
                    ' rows. Prices change through the pop-up editor.
                    If col.Name <> "colSelect" Then col.ReadOnly = True
                Next

                ' N2 affects display only. The push rounds the price again, to one decimal.
                gridScale.Columns("Sale Price").DefaultCellStyle.Format = "N2"
                gridScale.Columns("Sale Price").DefaultCellStyle.Font = New Font("Segoe UI", 14, FontStyle.Bold)
                gridScale.Columns("Sale Price").DefaultCellStyle.ForeColor = Color.DarkGreen
                gridScale.Columns("Sale Price").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Catch ex As Exception
            MsgBox("Error loading scale items: " & ex.Message, vbCritical)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' A checkbox edit stays uncommitted until the cell loses focus. Committing on every change
    ''' means a box the user has just clicked already holds True when Select All or the push reads
    ''' Value.
    ''' </summary>
    Private Sub gridScale_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles gridScale.CurrentCellDirtyStateChanged
        If gridScale.IsCurrentCellDirty Then
            gridScale.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Sets every row to the new state of the flag, not the opposite of each row's own tick. For
    ''' example, if all rows were ticked by hand, the first press leaves them ticked and only
    ''' changes the label to Deselect.
    ''' </summary>
    Private Sub SelectAll_Click(sender As Object, e As EventArgs)
        AllSelected = Not AllSelected
        For Each row As DataGridViewRow In gridScale.Rows
            row.Cells("colSelect").Value = AllSelected
        Next
        btnSelectAll.Text = If(AllSelected, "☐ DESELECT ALL", "☑ SELECT ALL")
    End Sub

    Private Sub gridScale_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridScale.CellClick
        ' RowIndex is -1 for a header click, so sorting clicks never open the editor.
        If e.RowIndex >= 0 Then
            ' If user clicks the Price column, pop up a quick price editor!
            If gridScale.Columns(e.ColumnIndex).Name = "Sale Price" Then
                ' The row index comes from the event, so the values are read from the clicked row
                ' even after the grid is sorted.
                Dim prodId As Integer = Convert.ToInt32(gridScale.Rows(e.RowIndex).Cells("prod_id").Value)
                Dim currentPrice As String = gridScale.Rows(e.RowIndex).Cells("Sale Price").Value.ToString()
                Dim itemName As String = gridScale.Rows(e.RowIndex).Cells("Item Name").Value.ToString()

                Dim newPrice As String = InputBox("Enter new Selling Price for: " & itemName, "Update Scale Price", currentPrice)

                ' InputBox returns an empty string on Cancel, so Cancel, an empty entry and
                ' non-numeric text all leave the price untouched without a message.
                If newPrice <> "" AndAlso IsNumeric(newPrice) Then
                    Try
                        ' A value that IsNumeric accepts but Convert.ToDecimal cannot parse throws
                        ' here and is reported by the Catch below.
                        Dim priceDec = Convert.ToDecimal(newPrice)
                        If ConnectDB() Then
                            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("UPDATE products SET sale_price=@p WHERE prod_id=@id", dbConn)
                            cmd.Parameters.AddWithValue("@p", priceDec)
                            cmd.Parameters.AddWithValue("@id", prodId)
                            cmd.ExecuteNonQuery()
                            ' Runs only after ExecuteNonQuery succeeds, because an exception jumps
                            ' straight to Catch.
                            InvalidateCache()

                            ' The grid is updated by hand instead of reloading the whole table, so
                            ' sort order and the other ticks survive.
                            gridScale.Rows(e.RowIndex).Cells("Sale Price").Value = priceDec
                            gridScale.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.LightGreen
                            ' A changed price is ticked automatically, so the next push includes
                            ' it. The green row colour lasts until the form is reopened.
                            gridScale.Rows(e.RowIndex).Cells("colSelect").Value = True
                        End If
                    Catch ex As Exception
                        MsgBox("Error updating price: " & ex.Message, vbCritical)
                    Finally
                        DisconnectDB()
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs in three stages. It counts the ticked rows, asks for the target and the mode in a modal
    ''' dialog, then opens one TCP connection and either sends a single probe line or writes the
    ''' full item list. All of this runs on the UI thread.
    ''' </summary>
    Private Sub PushToScale_Click(sender As Object, e As EventArgs)
        ' 1. Check if the user ticked any boxes
        Dim itemsMarked As Integer = 0
        For Each row As DataGridViewRow In gridScale.Rows
            ' An untouched checkbox cell holds Nothing, and Convert.ToBoolean turns that into
            ' False, so such rows are not counted.
            If Convert.ToBoolean(row.Cells("colSelect").Value) = True Then itemsMarked += 1
        Next

        If itemsMarked = 0 Then
            MsgBox("Please tick the [Push (☑)] checkbox for at least one item!", vbExclamation)
            Exit Sub
        End If

        ' 1. Setup default target
        Dim scaleIP As String = "192.168.0.150"
        Dim scalePort As Integer = 33581
        ' These locals are captured by the dialog's button handlers. Whichever button closes the
        ' dialog sets the target and the mode used after it closes.
        Dim runDiagnostic As Boolean = False

        ' 2. Build the UI Popup for Network Settings AND Diagnostic Mode
        Using dlgConn As New Form() With {
            .Text = "Scale Network Settings", .Size = New Size(390, 280),
            .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False, .MinimizeBox = False,
            .BackColor = Color.WhiteSmoke
        }

            Dim lblIp As New Label With {.Text = "Scale IP Address:", .Location = New Point(20, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
            ' Prefilled from the database server setting. A blank value or "localhost" is replaced
            ' with a fixed default.
            Dim txtIp As New TextBox With {.Text = My.Settings.db_server, .Location = New Point(150, 18), .Width = 200, .Font = New Font("Segoe UI", 11)}
            If txtIp.Text = "" Or txtIp.Text = "localhost" Then txtIp.Text = "192.168.0.150"

            Dim lblPort As New Label With {.Text = "TCP Port:", .Location = New Point(20, 60), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
            Dim txtPort As New TextBox With {.Text = "33581", .Location = New Point(150, 58), .Width = 100, .Font = New Font("Segoe UI", 11)}

            ' --- CONNECTION TEST UI ---
            Dim btnTestConn As New Button With {
                .Text = "🔄 TEST CONNECTION", .Location = New Point(20, 100),
                .Size = New Size(330, 35), .BackColor = Color.DarkOrange, .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold),
                .Cursor = Cursors.Hand
            }
            Dim lblConnStatus As New Label With {
                .Text = "Status: Waiting to test...", .Location = New Point(20, 140),
                .AutoSize = False, .Size = New Size(330, 25), .Font = New Font("Segoe UI", 9, FontStyle.Italic),
                .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.DimGray
            }

            Dim btnPush As New Button With {
                .Text = "📡 PUSH " & itemsMarked & " ITEMS",
                .Location = New Point(20, 175), .Size = New Size(160, 45),
                .BackColor = Color.SeaGreen, .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .Cursor = Cursors.Hand
            }

            Dim btnDiag As New Button With {
                .Text = "🛠️ DIAGNOSTICS",
                .Location = New Point(190, 175), .Size = New Size(160, 45),
                .BackColor = Color.DimGray, .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .Cursor = Cursors.Hand
            }

            ' The controls are built per call inside the Using, so the dialog and its handlers are
            ' discarded when it closes.
            dlgConn.Controls.AddRange({lblIp, txtIp, lblPort, txtPort, btnTestConn, lblConnStatus, btnPush, btnDiag})

            ' --- TCP CONNECTION TEST LOGIC ---
            AddHandler btnTestConn.Click, Sub()
                                              lblConnStatus.Text = "Testing connection to " & txtIp.Text & ":" & txtPort.Text & "..."
                                              lblConnStatus.ForeColor = Color.DarkOrange
                                              ' The wait below blocks the UI thread for up to 2
                                              ' seconds. DoEvents lets the "Testing..." text paint
                                              ' first.
                                              Application.DoEvents() ' Refresh UI instantly
                                              Try
                                                  ' Temporary 2-second ping socket test just for UI feedback
                                                  Using pingClient As New Net.Sockets.TcpClient()
                                                      ' BeginConnect with a timed wait caps the test at 2
                                                      ' seconds. A port that is not a number throws here
                                                      ' and lands in the Catch.
                                                      Dim asyncPing = pingClient.BeginConnect(txtIp.Text.Trim(), Convert.ToInt32(txtPort.Text.Trim()), Nothing, Nothing)
                                                      If asyncPing.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(2)) Then
                                                          ' EndConnect raises any connection error, such as a
                                                          ' refused port, so success is shown only for a
                                                          ' completed connection.
                                                          pingClient.EndConnect(asyncPing)
                                                          lblConnStatus.Text = "✅ SUCCESS! Scale is Online and Ready."
                                                          lblConnStatus.ForeColor = Color.SeaGreen
                                                      Else
                                                          lblConnStatus.Text = "❌ FAILED! Scale is Offline or wrong IP."
                                                          lblConnStatus.ForeColor = Color.IndianRed
                                                      End If
                                                  End Using
                                              Catch ex As Exception
                                                  lblConnStatus.Text = "❌ ERROR: Invalid IP or Port format."
                                                  lblConnStatus.ForeColor = Color.IndianRed
                                              End Try
                                          End Sub

            ' Puts the typed port into scalePort; text that is not a number is reported and keeps the
            ' dialog open.
            Dim takePort = Function() As Boolean
                               If Integer.TryParse(txtPort.Text.Trim(), scalePort) Then Return True
                               MsgBox("Please enter a valid TCP port number.", vbExclamation)
                               Return False
                           End Function

            ' Trigger a normal push
            AddHandler btnPush.Click, Sub()
                                          ' The values are read when the button is clicked and
                                          ' copied into the captured locals, so they outlive the
                                          ' dialog.
                                          scaleIP = txtIp.Text.Trim()
                                          If Not takePort() Then Return
                                          runDiagnostic = False
                                          ' Setting DialogResult on a modal form closes it, and
                                          ' ShowDialog then returns OK.
                                          dlgConn.DialogResult = DialogResult.OK
                                      End Sub

            ' Trigger a diagnostic READ to look at the raw scale data
            AddHandler btnDiag.Click, Sub()
                                          scaleIP = txtIp.Text.Trim()
                                          If Not takePort() Then Return
                                          runDiagnostic = True
                                          dlgConn.DialogResult = DialogResult.OK
                                      End Sub

            ' Closing the dialog from its title bar returns Cancel, so nothing is sent and no
            ' connection is opened.
            If dlgConn.ShowDialog() <> DialogResult.OK Then Exit Sub
        End Using

        Try
            Me.Cursor = Cursors.WaitCursor
            ' Shows progress in the title label through lblTitleChange.
            lblTitleChange("Syncing " & itemsMarked & " item(s)...", Color.DarkOrange)

            Using tcpClient As New Net.Sockets.TcpClient()
                ' Speed up TCP socket negotiation to max 3 seconds
                tcpClient.SendTimeout = 3000
                ' Both timeouts cap each blocking write and read at 3000 ms, so a silent peer
                ' cannot hang the form indefinitely.
                tcpClient.ReceiveTimeout = 3000

                ' Uses the same timed-connect pattern as the test button. A timeout throws, and
                ' the Catch below resets the title and shows the message.
                Dim asyncResult = tcpClient.BeginConnect(scaleIP, scalePort, Nothing, Nothing)
                If Not asyncResult.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(3)) Then
                    Throw New TimeoutException("Connection Timed Out. Scale did not respond on Port " & scalePort)
                End If
                tcpClient.EndConnect(asyncResult)

                Using networkStream As System.Net.Sockets.NetworkStream = tcpClient.GetStream()
                    ' ASCII encoding sends no byte-order mark, and any non-ASCII character in an
                    ' item name is sent as "?". WriteLine ends each line with CRLF.
                    Using writer As New IO.StreamWriter(networkStream, System.Text.Encoding.ASCII)
                        Using reader As New IO.StreamReader(networkStream, System.Text.Encoding.ASCII)

                            ' ==========================================
                            ' 1. DIAGNOSTIC READ MODE
                            ' ==========================================
                            If runDiagnostic Then
                                ' In DIGI Protocol, writing a blank line (CRLF) usually triggers the scale to reply with ECS VER ###
                                writer.WriteLine("")
                                ' StreamWriter buffers its output, so without Flush the probe line
                                ' would not leave the machine before the wait.
                                writer.Flush()

                                ' Wait 0.5 seconds for scale to think and reply
                                Threading.Thread.Sleep(500)

                                Dim diagResult As String = "[No response]"
                                ' DataAvailable is checked first, so when nothing has arrived
                                ' within the 500 ms the result stays "[No response]" and no read
                                ' is attempted.
                                If networkStream.DataAvailable Then
                                    Dim reply As New IO.StreamReader(networkStream)
                                    ' Read returns the characters that have arrived without waiting
                                    ' for the stream to end. A blocking read is capped by the 3000 ms
                                    ' ReceiveTimeout set above.
                                    Dim replyChars(tcpClient.Available - 1) As Char
                                    Dim replyLength As Integer = reply.Read(replyChars, 0, replyChars.Length)
                                    diagResult = New String(replyChars, 0, replyLength)
                                End If

                                MsgBox("DIAGNOSTIC READ COMPLETE:" & vbCrLf & "Raw Output:" & vbCrLf & diagResult, vbInformation)
                                lblTitleChange("⚖️ SCALE ITEMS MANAGER", Color.FromArgb(40, 44, 52))
                                ' The Using blocks still dispose the connection and Finally still
                                ' restores the cursor.
                                Exit Sub ' Skip actually modifying the scale
                            End If

                            ' ==========================================
                            ' 2. REAL WRITE MODE
                            ' ==========================================
                            lblTitleChange("Pushing Data...", Color.SeaGreen)
                            ' Counts the records actually written. This may differ from
                            ' itemsMarked if a row fails before its line is written.
                            Dim totalUpdated As Integer = 0

                            ' These opening lines must come before any item record. The lines
                            ' written after the loop close them in reverse order.
                            writer.WriteLine("ECS" & vbTab & "VER" & vbTab & "100")
                            writer.WriteLine("DWL" & vbTab & "PLU")

                            For Each row As DataGridViewRow In gridScale.Rows
                                Dim rowSelected As Object = row.Cells("colSelect").Value
                                ' Checks for Nothing and DBNull before converting, because
                                ' Convert.ToBoolean throws on DBNull.
                                If rowSelected IsNot Nothing AndAlso Not IsDBNull(rowSelected) AndAlso Convert.ToBoolean(rowSelected) = True Then

                                    ' PLU is barcode stripped of its '99' prefix
                                    Dim firstBarcode As String = row.Cells("Barcode").Value.ToString()
                                    ' The load query guarantees 7 characters starting with "99",
                                    ' so exactly 5 remain. For example, "9901234" becomes "01234",
                                    ' and the leading zero is kept because this is a string.
                                    Dim pluStr As String = firstBarcode.Substring(2)
                                    Dim itemName As String = row.Cells("Item Name").Value.ToString()
                                    Dim salePrice As Decimal = Convert.ToDecimal(row.Cells("Sale Price").Value)

                                    ' The price is rounded to one decimal and written with a
                                    ' comma. For example, 12.34 becomes "12.3" and then "12,3". In
                                    ' a culture that already uses a comma, Replace finds nothing
                                    ' to change.
                                    Dim formattedPrice As String = salePrice.ToString("0.0").Replace(".", ",")

                                    ' Each record is one line of tab-separated fields in fixed
                                    ' positions. The PLU and price sit near the start and the item
                                    ' name follows. Every other field is a constant sent unchanged
                                    ' for every item. Adding or removing a single vbTab shifts
                                    ' every later field, and so does a tab inside an item name.
                                    Dim pluRecord As String = "PLU" & vbTab & pluStr & vbTab &
                                        "0" & vbTab &
                                        vbTab &
                                        "3" & vbTab &
                                        formattedPrice & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "9" & vbTab &
                                        itemName & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0" & vbTab &
                                        "127" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0" & vbTab &
                                        "127" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0" & vbTab &
                                        "127" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0" & vbTab &
                                        "127" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0,0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab &
                                        "0" & vbTab

                                    writer.WriteLine(pluRecord)

                                    ' Pace the speed of writing so the scale doesn't drop fast packages (fixes blank screens)
                                    writer.Flush()
                                    ' The flush and pause are repeated for every record, so they
                                    ' add up. For example, 100 ticked items add about 2 seconds,
                                    ' during which the UI thread is blocked.
                                    Threading.Thread.Sleep(20)

                                    totalUpdated += 1
                                End If
                            Next

                            ' Terminate transmission persistently
                            writer.WriteLine("END" & vbTab & "PLU")
                            ' The closing lines always follow the loop, even if no record was
                            ' written.
                            writer.WriteLine("DWL" & vbTab & "TMS")
                            writer.WriteLine("END" & vbTab & "TMS")
                            writer.WriteLine("END" & vbTab & "ECS")
                            ' This Flush must come before the Using blocks end. The reader is
                            ' disposed first and closes the shared stream, after which anything
                            ' still buffered in the writer could not be sent.
                            writer.Flush()

                            ' The title is reset only after the final flush, so the "Pushing" text
                            ' stays visible for the whole transfer.
                            lblTitleChange("⚖️ SCALE ITEMS MANAGER", Color.FromArgb(40, 44, 52))
                            MsgBox("Successfully pushed " & totalUpdated & " items to the scale at " & scaleIP & "!", vbInformation)

                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' The title is reset here too, so a failed sync never leaves the progress text behind.
            lblTitleChange("⚖️ SCALE ITEMS MANAGER", Color.FromArgb(40, 44, 52))
            MsgBox("Error during Sync: " & ex.Message, vbCritical, "Sync Failed")
        Finally
            ' Runs on every exit from the Try, including the diagnostic Exit Sub.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ' ==========================================
    ' HELPER TO CHANGE TITLE COLOR/TEXT DURING SYNC
    ' ==========================================
    Private Sub lblTitleChange(newText As String, c As Color)
        ' Finds the first Label in the first Panel, which is the title label inside the top panel.
        ' The grid is not a Panel, and the buttons are not Labels. DoEvents repaints the label
        ' straight away, before the caller blocks the UI thread with socket work.
        For Each ctrl As Control In Me.Controls
            If TypeOf ctrl Is Panel Then
                For Each child As Control In ctrl.Controls
                    If TypeOf child Is Label Then
                        child.Text = newText
                        child.ForeColor = c
                        Application.DoEvents()
                        Return
                    End If
                Next
            End If
        Next
    End Sub
End Class
