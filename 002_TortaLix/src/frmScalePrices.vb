Imports System.ComponentModel
#Disable Warning BC42105, BC42106, BC42107, BC42016
Public Class frmScalePrices

    ''' <summary>
    ''' Remembers which way the Select All button last went. Starting False makes the first click
    ''' tick every row and the next click untick them.
    ''' </summary>
    Private AllSelected As Boolean = False

    ''' <summary>
    ''' Sets the form size before building the layout, because SetupLayout places the header buttons
    ''' from Me.Width. Loads the items last, because the query result is bound to the grid that
    ''' SetupLayout creates.
    ''' </summary>
    Private Sub frmScalePrices_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Scale Items Price Manager"
        Me.Size = New Size(850, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.WhiteSmoke
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        SetupLayout()
        ApplyTheme(Me)
        LoadScaleItems()
    End Sub

    ''' <summary>
    ''' Builds the header panel, its title label, the three buttons and the item grid in code. With
    ''' the 850-pixel width set in Load, the buttons land at x 400, 550 and 720.
    ''' </summary>
    Private Sub SetupLayout()
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 65, .BackColor = Color.White}
        Me.Controls.Add(top)

        Dim lblTitle As New Label With {
            .Text = "⚖️ SCALE ITEMS MANAGER",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 44, 52),
            .Location = New Point(20, 18),
            .AutoSize = True
        }
        ' The title label must stay the first label in the form's first panel, because
        ' lblTitleChange finds it by that position alone.
        top.Controls.Add(lblTitle)

        ' Select All Button
        btnSelectAll = New Button With {
            .Text = "☑ SELECT ALL",
            .Size = New Size(130, 35),
            .Location = New Point(Me.Width - 450, 15),
            .BackColor = Color.DarkOrange,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        AddHandler btnSelectAll.Click, AddressOf SelectAll_Click
        top.Controls.Add(btnSelectAll)

        btnPushToScale = New Button With {
            .Text = "📡 PUSH TO SCALE",
            .Size = New Size(160, 35),
            .Location = New Point(Me.Width - 300, 15),
            .BackColor = Color.FromArgb(0, 120, 215),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        AddHandler btnPushToScale.Click, AddressOf PushToScale_Click
        top.Controls.Add(btnPushToScale)

        btnClose = New Button With {
            .Text = "CLOSE",
            .Size = New Size(100, 35),
            .Location = New Point(Me.Width - 130, 15),
            .BackColor = Color.DimGray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        AddHandler btnClose.Click, Sub() Me.Close()
        top.Controls.Add(btnClose)

        gridScale = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' Header colours set below show only when visual styles are turned off for the headers.
        gridScale.EnableHeadersVisualStyles = False
        gridScale.ColumnHeadersHeight = 45
        gridScale.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(40, 44, 52)
        gridScale.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridScale.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        gridScale.RowTemplate.Height = 45
        gridScale.DefaultCellStyle.Font = New Font("Segoe UI", 12)

        ' A Fill-docked control is laid out after the Top-docked panel only if it is in front in
        ' the z-order. BringToFront makes the grid take just the space below the header instead of
        ' running under it.
        Me.Controls.Add(gridScale)
        gridScale.BringToFront()
    End Sub

    ''' <summary>
    ''' Reads the active weighed items into a DataTable bound to the grid, adds the tick column,
    ''' then locks every column except the tick. DisconnectDB sits in Finally, so it
    ''' runs on success, on error and when ConnectDB returns False.
    ''' </summary>
    Private Sub LoadScaleItems()
        Try
            If ConnectDB() Then
                ' Query scale items (7-digit barcodes starting with 99, e.g. 9900001)
                Dim sql As String = "SELECT prod_id, barcode AS 'Barcode', item_name AS 'Item Name', sale_price AS 'Sale Price' " &
                                    "FROM products " &
                                    "WHERE is_active=1 AND barcode LIKE '99%' AND CHAR_LENGTH(barcode) = 7 ORDER BY item_name"

                ' The LIKE and CHAR_LENGTH filters guarantee that every barcode in the grid is
                ' seven characters starting with 99. PushToScale_Click relies on this when it
                ' strips the first two characters.
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                gridScale.DataSource = dt

                ' Add the Checkbox column for bulk push selection
                If Not gridScale.Columns.Contains("colSelect") Then
                    ' The Contains check above keeps a second tick column from being added if the
                    ' items are loaded again. Index 0 makes it the leftmost column.
                    Dim chkColumn As New DataGridViewCheckBoxColumn()
                    chkColumn.Name = "colSelect"
                    chkColumn.HeaderText = "Push (☑)"
                    chkColumn.Width = 90
                    gridScale.Columns.Insert(0, chkColumn)
                End If

                ' The product id stays in the bound data though hidden, because
                ' gridScale_CellClick reads it to find the row to update in the database.
                gridScale.Columns("prod_id").Visible = False
                gridScale.Columns("Barcode").Width = 120
                gridScale.Columns("Item Name").Width = 250

                ' Force ReadOnly to False so checkboxes and price clicks respond instantly
                gridScale.ReadOnly = False

                ' Make columns read-only EXCEPT the Select checkbox to prevent manual typing errors
                For Each col As DataGridViewColumn In gridScale.Columns
                    If col.Name <> "colSelect" Then
                        col.ReadOnly = True
                    End If
                Next

                ' N2 changes only the display, so 12.5 shows as 12.50 while the cell still holds
                ' the decimal that is later sent to the scale.
                gridScale.Columns("Sale Price").DefaultCellStyle.Format = "N2"
                gridScale.Columns("Sale Price").DefaultCellStyle.Font = New Font("Segoe UI", 14, FontStyle.Bold)
                gridScale.Columns("Sale Price").DefaultCellStyle.ForeColor = Color.DarkGreen
                gridScale.Columns("Sale Price").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Catch ex As Exception
            MsgBox("Error loading scale items: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' A checkbox cell normally keeps its new value uncommitted until the cell loses focus.
    ''' Committing as soon as it is dirty means a tick counts straight away, for example when Push
    ''' is clicked right after ticking.
    ''' </summary>
    Private Sub gridScale_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles gridScale.CurrentCellDirtyStateChanged
        If gridScale.IsCurrentCellDirty Then
            gridScale.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Sets every row's tick to the new flag value and swaps the caption, so the button always
    ''' offers the opposite of what it just did.
    ''' </summary>
    Private Sub SelectAll_Click(sender As Object, e As EventArgs)
        ' Toggle between SELECT ALL and DESELECT ALL
        AllSelected = Not AllSelected
        For Each row As DataGridViewRow In gridScale.Rows
            row.Cells("colSelect").Value = AllSelected
        Next
        btnSelectAll.Text = If(AllSelected, "☐ DESELECT ALL", "☑ SELECT ALL")
    End Sub

    ''' <summary>
    ''' Prices change only through this prompt. The new value is written to products first and
    ''' copied into the grid only after ExecuteNonQuery succeeds, so a database error leaves the
    ''' grid showing the old price.
    ''' </summary>
    Private Sub gridScale_CellClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles gridScale.CellClick
        ' Clicking the price cell prompts for a new price
        If e.RowIndex >= 0 AndAlso gridScale.Columns(e.ColumnIndex).Name = "Sale Price" Then
            ' A RowIndex of -1 is the header row, which the check above skips, so these reads
            ' always hit a data row.
            Dim currentId As Integer = Convert.ToInt32(gridScale.Rows(e.RowIndex).Cells("prod_id").Value)
            Dim currentPrice As String = gridScale.Rows(e.RowIndex).Cells("Sale Price").Value.ToString()
            Dim currentName As String = gridScale.Rows(e.RowIndex).Cells("Item Name").Value.ToString()

            Dim newPrice As String = InputBox("Enter new Selling Price for: " & currentName, "Update Scale Price", currentPrice, -1, -1)
            ' InputBox gives back an empty string on Cancel. Cancelling, like typing non-numeric
            ' text, therefore leaves both the grid and the database untouched.
            If newPrice <> "" AndAlso IsNumeric(newPrice) Then
                Try
                    Dim p As Decimal = Convert.ToDecimal(newPrice)
                    If ConnectDB() Then
                        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("UPDATE products SET sale_price=@p WHERE prod_id=@id", dbConn)
                        cmd.Parameters.AddWithValue("@p", p)
                        cmd.Parameters.AddWithValue("@id", currentId)
                        cmd.ExecuteNonQuery()

                        InvalidateCache()
                        ' Writing the decimal into the cell keeps the grid in step with the
                        ' database without rerunning the query. The green tint marks the rows
                        ' whose price was changed here.
                        gridScale.Rows(e.RowIndex).Cells("Sale Price").Value = p
                        gridScale.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.LightGreen

                        ' Auto-check the Select box for this row after updating its price
                        gridScale.Rows(e.RowIndex).Cells("colSelect").Value = True
                    End If
                Catch ex As Exception
                    MsgBox("Error updating price: " & ex.Message, MsgBoxStyle.Critical, Nothing)
                Finally
                    DisconnectDB()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the ticked rows and asks for the scale's address, port and mode in a modal dialog. It
    ''' then opens one TCP connection and either reads the scale's raw reply or streams a PLU
    ''' download: a header, one tab-separated line per ticked item, and closing lines.
    ''' </summary>
    Private Sub PushToScale_Click(sender As Object, e As EventArgs)
        ' Count how many items are selected for Bulk Push
        Dim selectedCount As Integer = 0
        For Each row As DataGridViewRow In gridScale.Rows
            ' Convert.ToBoolean turns a never-ticked cell, whose value is Nothing, into False, so
            ' such rows are not counted.
            If Convert.ToBoolean(row.Cells("colSelect").Value) = True Then
                selectedCount += 1
            End If
        Next

        If selectedCount = 0 Then
            MsgBox("Please tick the [Push (☑)] checkbox for at least one item!", MsgBoxStyle.Exclamation, Nothing)
            Return
        End If

        ' Default scale connection settings
        Dim IpAddress As String = "192.168.0.150"
        ' These values survive only if the dialog closes with OK. In that case the button handlers
        ' have already overwritten them with the text box contents.
        Dim TcpPort As Integer = 33581
        Dim DiagnosticsOnly As Boolean = False

        Using SettingsForm As New Form With {
                .Text = "Scale Network Settings",
                .Size = New Size(390, 280),
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .BackColor = Color.WhiteSmoke
            }

            Dim lblIP As New Label With {.Text = "Scale IP Address:", .Location = New Point(20, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
            ' The address box is prefilled from the db_server setting. An empty value or localhost
            ' falls back to the fixed default instead.
            Dim IpTextBox As New TextBox With {.Text = My.Settings.db_server, .Location = New Point(150, 18), .Width = 200, .Font = New Font("Segoe UI", 11)}
            If IpTextBox.Text = "" Or IpTextBox.Text = "localhost" Then IpTextBox.Text = "192.168.0.150"

            Dim lblPort As New Label With {.Text = "TCP Port:", .Location = New Point(20, 60), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
            Dim PortTextBox As New TextBox With {.Text = "33581", .Location = New Point(150, 58), .Width = 100, .Font = New Font("Segoe UI", 11)}

            Dim btnTest As New Button With {
                .Text = "🔄 TEST CONNECTION",
                .Location = New Point(20, 100),
                .Size = New Size(330, 35),
                .BackColor = Color.DarkOrange,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 10, FontStyle.Bold),
                .Cursor = Cursors.Hand
            }

            Dim StatusLabel As New Label With {.Text = "Status: Waiting to test...", .Location = New Point(20, 140), .AutoSize = False, .Size = New Size(330, 25), .Font = New Font("Segoe UI", 9, FontStyle.Italic), .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.DimGray}

            Dim btnConnect As New Button With {
                .Text = "📡 PUSH " & selectedCount & " ITEMS",
                .Location = New Point(20, 175),
                .Size = New Size(160, 45),
                .BackColor = Color.SeaGreen,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .Cursor = Cursors.Hand
            }

            Dim btnDiag As New Button With {
            .Text = "🛠️ DIAGNOSTICS",
            .Location = New Point(190, 175),
            .Size = New Size(160, 45),
            .BackColor = Color.DimGray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }

            SettingsForm.Controls.AddRange({lblIP, IpTextBox, lblPort, PortTextBox, btnTest, StatusLabel, btnConnect, btnDiag})

            ' Runs on the UI thread, so DoEvents repaints the status text before the wait of up to
            ' two seconds blocks the dialog. A connect that completes in time shows success and a
            ' timeout shows offline. Any exception, whether from parsing the port or raised by
            ' EndConnect, shows the error text.
            AddHandler btnTest.Click,
                Sub()
                    StatusLabel.Text = "Testing connection to " & IpTextBox.Text & ":" & PortTextBox.Text & "..."
                    StatusLabel.ForeColor = Color.DarkOrange
                    Application.DoEvents()

                    Try
                        Using testClient As New System.Net.Sockets.TcpClient()
                            Dim tResult As IAsyncResult = testClient.BeginConnect(IpTextBox.Text.Trim(), Convert.ToInt32(PortTextBox.Text.Trim()), Nothing, Nothing)
                            If tResult.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(2)) Then
                                testClient.EndConnect(tResult)
                                StatusLabel.Text = "✅ SUCCESS! Scale is Online and Ready."
                                StatusLabel.ForeColor = Color.SeaGreen
                            Else
                                StatusLabel.Text = "❌ FAILED! Scale is Offline or wrong IP."
                                StatusLabel.ForeColor = Color.IndianRed
                            End If
                        End Using
                    Catch ex As Exception
                        StatusLabel.Text = "❌ ERROR: Invalid IP or Port format."
                        StatusLabel.ForeColor = Color.IndianRed
                    End Try
                End Sub

            ' Puts the typed port into TcpPort; text that is not a number is reported and keeps the
            ' dialog open.
            Dim takePort = Function() As Boolean
                               If Integer.TryParse(PortTextBox.Text.Trim(), TcpPort) Then Return True
                               StatusLabel.Text = "❌ ERROR: Invalid IP or Port format."
                               StatusLabel.ForeColor = Color.IndianRed
                               Return False
                           End Function

            ' The lambdas write into the locals declared before the dialog, which is how the
            ' chosen address, port and mode reach the code after ShowDialog. Setting DialogResult
            ' closes the modal dialog.
            AddHandler btnConnect.Click, Sub()
                                             IpAddress = IpTextBox.Text.Trim()
                                             If Not takePort() Then Return
                                             DiagnosticsOnly = False
                                             SettingsForm.DialogResult = DialogResult.OK
                                         End Sub

            AddHandler btnDiag.Click, Sub()
                                          IpAddress = IpTextBox.Text.Trim()
                                          If Not takePort() Then Return
                                          DiagnosticsOnly = True
                                          SettingsForm.DialogResult = DialogResult.OK
                                      End Sub

            ' Closing the dialog any other way, such as with its title-bar button, returns Cancel
            ' and leaves without connecting.
            If SettingsForm.ShowDialog() <> DialogResult.OK Then
                Return
            End If
        End Using

        ' --- Now attempt connection and push ---
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Shows the sync status in the title label. Both the success path and the Catch set
            ' the normal title back.
            lblTitleChange("Syncing " & selectedCount & " item(s)...", Color.DarkOrange)

            Using client As New System.Net.Sockets.TcpClient()
                client.SendTimeout = 3000
                client.ReceiveTimeout = 3000

                ' The connect wait is three seconds, after which TimeoutException is thrown so the
                ' Catch below reports it like any other failure. The 3000 ms send and receive
                ' timeouts bound each later write and read the same way.
                Dim result As IAsyncResult = client.BeginConnect(IpAddress, TcpPort, Nothing, Nothing)
                Dim success As Boolean = result.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(3))

                If Not success Then
                    Throw New TimeoutException("Connection Timed Out. Scale did not respond on Port " & TcpPort)
                End If

                client.EndConnect(result)

                ' The writer and reader share the one network stream. The Using blocks dispose
                ' them and the client even when the diagnostic path returns early, and Finally
                ' still restores the cursor.
                Using stream As System.Net.Sockets.NetworkStream = client.GetStream()
                    Using writer As New IO.StreamWriter(stream, System.Text.Encoding.ASCII)
                        Using reader As New IO.StreamReader(stream, System.Text.Encoding.ASCII)

                            ' --- DIAGNOSTIC TRAFFIC INSPECTOR LOGIC ---
                            If DiagnosticsOnly = True Then
                                ' Sends a bare line ending and waits half a second, then reads
                                ' only if bytes have already arrived. Only the bytes already
                                ' received are read, so a connection that the scale keeps open
                                ' does not hold up the read.
                                Dim listResponse As String
                                writer.WriteLine("") ' Send an empty line to prompt a reply from the scale
                                writer.Flush()
                                Threading.Thread.Sleep(500)

                                If stream.DataAvailable Then
                                    Dim sb As New System.Text.StringBuilder()
                                    Dim buf(4095) As Byte
                                    While stream.DataAvailable
                                        Dim n As Integer = stream.Read(buf, 0, buf.Length)
                                        sb.Append(System.Text.Encoding.UTF8.GetString(buf, 0, n))
                                    End While
                                    listResponse = sb.ToString()
                                Else
                                    listResponse = "[No response]"
                                End If

                                MsgBox("DIAGNOSTIC READ COMPLETE:" & vbCrLf &
                                       "Raw Output:" & vbCrLf &
                                       listResponse, MsgBoxStyle.Information, Nothing)

                                lblTitleChange("⚖️ SCALE ITEMS MANAGER", Color.FromArgb(40, 44, 52))
                                Return ' Stop operation after reading response output
                            End If

                            lblTitleChange("Pushing Data...", Color.SeaGreen)

                            Dim pushedCount As Integer = 0

                            ' 1. Send Header block to initiate PLU directory set configuration
                            writer.WriteLine("ECS" & vbTab & "VER" & vbTab & "100")
                            ' The two header lines are only buffered at this point. They go out
                            ' with the first flushed PLU line, or with the final flush if no row
                            ' is sent in the loop.
                            writer.WriteLine("DWL" & vbTab & "PLU")

                            ' 2. Iterate through MySQL items and push those selected via checkboxes
                            For Each row As DataGridViewRow In gridScale.Rows
                                ' A row is pushed only when its tick value is present and converts
                                ' to True. Nothing and DBNull both count as unticked here.
                                Dim isSelectedVal = row.Cells("colSelect").Value

                                ' Critical Safeguard: Stops "Boolean cast failed to cast a DBNull value" error forever
                                If isSelectedVal IsNot Nothing AndAlso Not IsDBNull(isSelectedVal) AndAlso Convert.ToBoolean(isSelectedVal) = True Then
                                    ' For example, barcode 9900001 becomes code 00001. The
                                    ' seven-character filter in LoadScaleItems ensures that
                                    ' exactly five characters remain.
                                    Dim pCode As String = row.Cells("Barcode").Value.ToString().Substring(2) ' Remove '99' prefix for scale PLU
                                    Dim pName As String = row.Cells("Item Name").Value.ToString()
                                    Dim pVal As Decimal = Convert.ToDecimal(row.Cells("Sale Price").Value)
                                    ' The price is rounded to one decimal and given a comma
                                    ' separator, so 3.14 is sent as 3,1. Where the culture already
                                    ' writes a comma, Replace finds nothing to change.
                                    Dim pPrice As String = pVal.ToString("0.0").Replace(".", ",")

                                    ' Each item becomes one tab-separated line with fixed field
                                    ' positions. Only the code, price and name come from the row,
                                    ' so adding or dropping a tab shifts every later field.
                                    Dim pluLine As String = "PLU" & vbTab & pCode & vbTab & "0" & vbTab & vbTab & "3" & vbTab & pPrice & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "9" & vbTab & pName & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0" & vbTab & "127" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0" & vbTab & "127" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0" & vbTab & "127" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0" & vbTab & "127" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0,0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab

                                    writer.WriteLine(pluLine)
                                    writer.Flush()
                                    ' Each line is flushed and followed by a 20 ms pause, so
                                    ' pushing 50 items takes at least one second.
                                    Threading.Thread.Sleep(20)
                                    pushedCount += 1
                                End If
                            Next

                            ' 3. Send closing verification structures
                            writer.WriteLine("END" & vbTab & "PLU")
                            ' The closing lines are written after the loop and flushed together.
                            ' They are always sent, even when no row passed the tick test.
                            writer.WriteLine("DWL" & vbTab & "TMS")
                            writer.WriteLine("END" & vbTab & "TMS")
                            writer.WriteLine("END" & vbTab & "ECS")
                            writer.Flush()

                            lblTitleChange("⚖️ SCALE ITEMS MANAGER", Color.FromArgb(40, 44, 52))
                            MsgBox("Successfully pushed " & pushedCount & " items to the scale at " & IpAddress & "!", MsgBoxStyle.Information, Nothing)

                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            lblTitleChange("⚖️ SCALE ITEMS MANAGER", Color.FromArgb(40, 44, 52))
            MsgBox("Error during Sync: " & ex.Message, MsgBoxStyle.Critical, "Sync Failed")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first Panel among the form's controls and the first Label inside it, which is the
    ''' title from SetupLayout. It sets that label's text and colour, then stops. DoEvents lets the
    ''' change paint before the blocking network calls that follow.
    ''' </summary>
    Private Sub lblTitleChange(newText As String, c As Color)
        For Each pnl As Control In Me.Controls
            If TypeOf pnl Is Panel Then
                For Each ctrl As Control In pnl.Controls
                    If TypeOf ctrl Is Label Then
                        ctrl.Text = newText
                        ctrl.ForeColor = c
                        Application.DoEvents()
                        Exit Sub
                    End If
                Next
            End If
        Next
    End Sub

End Class
