Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions

Public Class frmCustomerLedger

    ''' <summary>
    ''' Runs once when the form opens. Controls.Clear discards every control InitializeComponent
    ''' placed, so the screen users see is entirely the one SetupLayout builds. The order matters:
    ''' the theme can only style controls that already exist, and LoadCustomers needs the new combo
    ''' box.
    ''' </summary>
    Private Sub frmCustomerLedger_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Controls.Clear()
        Me.Text = "Customer Ledger / Statement"
        Me.Size = New Size(1000, 700)
        Me.StartPosition = FormStartPosition.CenterScreen
        
        ' SetupLayout reassigns cmbCustomer, btnShow and gridLedger, so from here on those
        ' WithEvents fields point at the runtime controls, not the ones InitializeComponent made.
        SetupLayout()
        modTheme.ApplyTheme(Me)
        
        LoadCustomers()
    End Sub

    ''' <summary>
    ''' Created in SetupLayout, which wires their Click handlers with AddHandler.
    ''' </summary>
    Private btnPrint As Button
    Private btnSearch As Button
    Private btnShare As Button
    ''' <summary>
    ''' Both pickers bound the statement period, inclusive at both ends, and also supply the period
    ''' text printed in the HTML report and the shared image.
    ''' </summary>
    Private dtpFrom, dtpTo As DateTimePicker
    ''' <summary>
    ''' Shows the customer's stored current balance, not a total of the grid rows; SaveReport copies
    ''' its text into the report summary.
    ''' </summary>
    Private lblBalanceDisplay As Label

    ''' <summary>
    ''' Builds a 120-pixel top panel holding customer selection, dates and action buttons, then a
    ''' grid that fills the rest of the form.
    ''' </summary>
    Private Sub SetupLayout()
        ' Top Panel
        Dim pnlTop As New Panel()
        pnlTop.Dock = DockStyle.Top
        pnlTop.Height = 120
        pnlTop.BackColor = Color.White
        Controls.Add(pnlTop)

        ' Customer Selection
        Dim lblCust As New Label() With {.Text = "Select Customer:", .Location = New Point(20, 20), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lblCust)

        cmbCustomer = New ComboBox() With {.Location = New Point(150, 18), .Width = 300, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 11)}
        pnlTop.Controls.Add(cmbCustomer)

        btnSearch = New Button() With {.Text = "🔍", .Location = New Point(460, 18), .Size = New Size(40, 28), .BackColor = Color.LightGray, .FlatStyle = FlatStyle.Flat}
        pnlTop.Controls.Add(btnSearch)
        AddHandler btnSearch.Click, AddressOf OpenSearch

        ' Balance Display
        lblBalanceDisplay = New Label() With {.Text = "Current Balance: AED 0.00", .Location = New Point(520, 20), .AutoSize = True, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .ForeColor = Color.DarkRed}
        pnlTop.Controls.Add(lblBalanceDisplay)

        ' Date Pickers
        Dim lblFrom As New Label() With {.Text = "From Date:", .Location = New Point(20, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lblFrom)
        dtpFrom = New DateTimePicker() With {.Location = New Point(100, 63), .Format = DateTimePickerFormat.Short, .Width = 130, .Font = New Font("Segoe UI", 11)}
        pnlTop.Controls.Add(dtpFrom)
        ' The start date defaults to the first day of the current month, and dtpTo keeps the
        ' picker's default of today, so the first view covers month to date.
        dtpFrom.Value = New DateTime(Now.Year, Now.Month, 1)

        Dim lblTo As New Label() With {.Text = "To Date:", .Location = New Point(250, 65), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(lblTo)
        dtpTo = New DateTimePicker() With {.Location = New Point(320, 63), .Format = DateTimePickerFormat.Short, .Width = 130, .Font = New Font("Segoe UI", 11)}
        pnlTop.Controls.Add(dtpTo)

        ' Buttons
        btnShow = New Button() With {.Text = "👁 Show Statement", .Location = New Point(470, 60), .Size = New Size(150, 35), .BackColor = modTheme.BlueColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(btnShow)
        AddHandler btnShow.Click, AddressOf LoadLedger

        btnPrint = New Button() With {.Text = "📄 Generate Report", .Location = New Point(630, 60), .Size = New Size(150, 35), .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(btnPrint)
        AddHandler btnPrint.Click, AddressOf SaveReport

        btnShare = New Button() With {.Text = "📱 Share", .Location = New Point(790, 60), .Size = New Size(130, 35), .BackColor = Color.FromArgb(37, 211, 102), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        pnlTop.Controls.Add(btnShare)
        AddHandler btnShare.Click, AddressOf ShareLedger

        ' DataGrid formatting
        gridLedger = New DataGridView()
        gridLedger.Dock = DockStyle.Fill
        gridLedger.ReadOnly = True
        gridLedger.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridLedger.RowHeadersVisible = False
        gridLedger.BackgroundColor = Color.WhiteSmoke
        gridLedger.EnableHeadersVisualStyles = False
        gridLedger.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridLedger.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridLedger.ColumnHeadersHeight = 40
        gridLedger.DefaultCellStyle.Font = New Font("Segoe UI", 10)
        Controls.Add(gridLedger)
        ' Docking is laid out from the back of the z-order forward, so bringing the Fill grid to
        ' the front makes it take only the space left below the docked top panel.
        gridLedger.BringToFront()
        ' With no blank entry row, Rows.Count is zero exactly when no statement rows are loaded,
        ' which the export and share checks rely on.
        gridLedger.AllowUserToAddRows = False
    End Sub

    ''' <summary>
    ''' Fills the combo with active customers sorted by name; the text shows the name while
    ''' SelectedValue carries cust_id, which LoadLedger and ShareLedger use as their query key.
    ''' </summary>
    Public Sub LoadCustomers()
        Dim dt As New DataTable
        ' Any exception while loading is swallowed without a message, and if ConnectDB returns
        ' False the combo is left as it was.
        Try
            If ConnectDB() Then
                Dim da As New MySqlDataAdapter("SELECT cust_id, name FROM customers WHERE is_active=1 ORDER BY name", dbConn)
                da.Fill(dt)
                cmbCustomer.DataSource = dt
                cmbCustomer.DisplayMember = "name"
                cmbCustomer.ValueMember = "cust_id"
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens the lookup dialog modally; on OK the list is reloaded first so it reflects current
    ''' data, then the ID the lookup returned is selected.
    ''' </summary>
    Private Sub OpenSearch(ByVal sender As Object, ByVal e As EventArgs)
        Dim f As New frmCustomerLookup()
        If f.ShowDialog() = DialogResult.OK Then
            LoadCustomers()
            cmbCustomer.SelectedValue = f.SelectedCustID
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for the selected customer and period, then refreshes the balance label;
    ''' the Finally block always calls DisconnectDB.
    ''' </summary>
    Public Sub LoadLedger(ByVal sender As Object, ByVal e As EventArgs)
        ' SelectedIndex is -1 when the list is empty, for example after LoadCustomers failed.
        If cmbCustomer.SelectedIndex = -1 Then Return

        Try
            If ConnectDB() Then
                ' IDs 0 and 1 are treated as one shared bucket: either selects ledger rows with
                ' cust_id 0, 1 or NULL together. In that branch @custId is still added below, but
                ' the SQL does not reference it.
                Dim custFilter As String = If(cmbCustomer.SelectedValue.ToString() = "0" Or cmbCustomer.SelectedValue.ToString() = "1", " AND (cust_id = 0 OR cust_id = 1 OR cust_id IS NULL) ", " AND cust_id = @custId ")
                ' Group by actual DATE(txn_date) (Splitting daily sales). Group Sales with Payments using SUBSTRING_INDEX tricks.
                Dim sql = "SELECT DATE_FORMAT(MAX(txn_date), '%d-%m-%Y') AS 'Date', " &
                          "REPLACE(REPLACE(reference_no, '-CASH', ''), '-CARD', '') AS 'Ref / Bill No', " &
                          "GROUP_CONCAT(DISTINCT description SEPARATOR ' & ') AS 'Description', " &
                          "SUM(debit) AS 'Bill Amount', " &
                          "SUM(credit) AS 'Paid / Receipt', " &
                          "CAST(SUBSTRING_INDEX(GROUP_CONCAT(balance ORDER BY ledger_id DESC), ',', 1) AS DECIMAL(10,2)) AS 'Running Balance' " &
                          "FROM customer_ledger WHERE 1=1" & custFilter &
                          "AND DATE(txn_date) >= @fromDate " &
                          "AND DATE(txn_date) <= @toDate " &
                          "GROUP BY DATE(txn_date), REPLACE(REPLACE(reference_no, '-CASH', ''), '-CARD', '') " &
                          "ORDER BY MAX(txn_date)"

                ' Rows are grouped per calendar day and per reference with any -CASH or -CARD
                ' suffix removed, so a bill and its payment on the same day merge into one row
                ' with debits and credits summed: INV7 debit 200 plus INV7-CASH credit 150 gives
                ' Bill Amount 200, Paid 150. Running Balance takes the first of the group's
                ' balances listed by ledger_id descending, so ledger_ids 41 (150.00) and 42
                ' (90.00) yield 90.00. Date is the group's latest timestamp as dd-mm-yyyy text,
                ' and groups are ordered by that timestamp.
                Dim cmd As New MySqlCommand(sql, dbConn)
                cmd.Parameters.AddWithValue("@custId", cmbCustomer.SelectedValue)
                ' Dates are passed as yyyy-MM-dd strings and compared against DATE(txn_date), so
                ' the pickers' time parts are ignored and both end days are included.
                cmd.Parameters.AddWithValue("@fromDate", dtpFrom.Value.ToString("yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@toDate", dtpTo.Value.ToString("yyyy-MM-dd"))
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                
                ' The grid's columns are generated from the query's aliases, so the names used
                ' below must match those aliases exactly or the formatting hits a missing column
                ' and the catch shows the error.
                gridLedger.DataSource = dt
                
                ' Fill creates the result's columns even when no rows match, so an empty period
                ' still gets formatted headers.
                If gridLedger.Columns.Count > 0 Then
                    ' Formatting
                    gridLedger.Columns("Bill Amount").DefaultCellStyle.ForeColor = Color.Red
                    gridLedger.Columns("Paid / Receipt").DefaultCellStyle.ForeColor = Color.Green
                    gridLedger.Columns("Running Balance").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                    
                    ' Optional Auto-width setup for visibility
                    gridLedger.Columns("Date").Width = 100
                    gridLedger.Columns("Ref / Bill No").Width = 130
                End If

                ' ID 1 always shows a zero balance without a query. Any other ID, including 0,
                ' reads current_balance from customers, and a NULL or missing row shows 0.00.
                If cmbCustomer.SelectedValue.ToString() = "1" Then
                    lblBalanceDisplay.Text = "Current Balance: AED 0.00"
                Else
                    Dim cmdBal As New MySqlCommand("SELECT current_balance FROM customers WHERE cust_id=@custId", dbConn)
                    cmdBal.Parameters.AddWithValue("@custId", cmbCustomer.SelectedValue)
                    Dim dbBal = cmdBal.ExecuteScalar()
                    Dim trueBalance As Decimal = If(IsDBNull(dbBal) OrElse dbBal Is Nothing, 0.0D, Convert.ToDecimal(dbBal))
                    lblBalanceDisplay.Text = "Current Balance: AED " & trueBalance.ToString("N2")
                End If
            End If
        Catch ex As Exception
            ' Errors from either query are shown in a message box; if the failure happens before
            ' the DataSource assignment, the grid keeps its previous contents.
            MsgBox(ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the grid as a standalone HTML page into the customer's folder and opens it with the
    ''' default handler for HTML files.
    ''' </summary>
    Public Sub SaveReport(ByVal sender As Object, ByVal e As EventArgs)
        ' Rows.Count is zero until a statement has been shown, or when the period has no entries.
        If gridLedger.Rows.Count = 0 Then
            MsgBox("No data to export.", MsgBoxStyle.Exclamation)
            Return
        End If

        Try
            ' Characters not allowed in Windows file names are removed so the customer name can
            ' serve as a folder name. ShareLedger uses the same folder rule, so reports and images
            ' for one customer end up together.
            Dim safeCustName = Regex.Replace(cmbCustomer.Text, "[\\/:*?""<>|]", "").Trim()
            ' An empty BillSaveFolder setting falls back to a fixed folder; TrimEnd keeps a
            ' trailing backslash in the setting from doubling the separator.
            Dim folder = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder)
            Dim dir = $"{folder.TrimEnd("\"c)}\{safeCustName}"
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)

            ' The name is stamped to the second, so two exports within the same second target the
            ' same file and the second overwrites the first.
            Dim filePath = $"{dir}\Statement_{Now:yyyyMMdd_HHmmss}.html"

            Dim htmlContent As String = "<html><head><title>Customer Statement: " & cmbCustomer.Text & "</title>"
            htmlContent &= "<style>"
            htmlContent &= "body { font-family: 'Segoe UI', Tahoma, Geneva, Verdana, sans-serif; padding: 20px; color: #333; }"
            htmlContent &= "h1 { color: #0078D7; border-bottom: 2px solid #eee; padding-bottom: 10px; }"
            htmlContent &= "table { width: 100%; border-collapse: collapse; margin-top: 20px; }"
            htmlContent &= "th, td { border: 1px solid #ddd; padding: 10px; text-align: left; }"
            htmlContent &= "th { background-color: #f4f4f4; color: #333; }"
            htmlContent &= ".red { color: #D32F2F; } .green { color: #388E3C; font-weight: bold; } .bal { font-weight: bold; background: #fdfdfd; }"
            htmlContent &= ".summary { font-size: 1.2em; font-weight: bold; margin-top: 20px; padding: 15px; background: #f8f9fa; border-radius: 5px; }"
            ' The print button sits inside no-print, so it is hidden when the page is printed or
            ' saved as PDF.
            htmlContent &= "@media print { .no-print { display: none !important; } }"
            htmlContent &= "</style></head><body>"
            
            htmlContent &= "<div class='no-print' style='margin-bottom: 20px;'><button onclick='window.print()' style='padding: 10px 20px; font-size: 16px; background: #28a745; color: white; border: none; border-radius: 5px; cursor: pointer; box-shadow: 0 4px 6px rgba(0,0,0,0.1);'>🖨️ Print / Save as PDF</button></div>"

            htmlContent &= "<h1>Statement of Account: " & cmbCustomer.Text & "</h1>"
            htmlContent &= "<p><strong>Period:</strong> " & dtpFrom.Value.ToString("dd-MMM-yyyy") & " to " & dtpTo.Value.ToString("dd-MMM-yyyy") & "</p>"
            htmlContent &= "<p><strong>Generated On:</strong> " & Now.ToString("dd-MMM-yyyy HH:mm") & "</p>"

            htmlContent &= "<table>"
            ' HEADER
            htmlContent &= "<tr>"
            ' Header cells follow grid column order, which is the SQL select order.
            For Each col As DataGridViewColumn In gridLedger.Columns
                htmlContent &= "<th>" & col.HeaderText & "</th>"
            Next
            htmlContent &= "</tr>"

            ' ROWS
            For Each row As DataGridViewRow In gridLedger.Rows
                If row.IsNewRow Then Continue For
                htmlContent &= "<tr>"
                For Each cell As DataGridViewCell In row.Cells
                    Dim cellValue = If(cell.Value IsNot Nothing, cell.Value.ToString(), "")
                    
                    ' Bill and paid cells are coloured only when positive, so zero amounts stay
                    ' plain. A non-numeric value, such as the empty text a NULL sum gives, counts
                    ' as 0. For example, a Bill Amount of 200.00 gets class red, while 0.00 stays
                    ' unstyled.
                    If gridLedger.Columns(cell.ColumnIndex).Name = "Bill Amount" AndAlso CDbl(If(IsNumeric(cellValue), cellValue, 0)) > 0 Then
                        htmlContent &= "<td class='red'>" & cellValue & "</td>"
                    ElseIf gridLedger.Columns(cell.ColumnIndex).Name = "Paid / Receipt" AndAlso CDbl(If(IsNumeric(cellValue), cellValue, 0)) > 0 Then
                        htmlContent &= "<td class='green'>" & cellValue & "</td>"
                    ElseIf gridLedger.Columns(cell.ColumnIndex).Name = "Running Balance" Then
                        ' Running Balance is always bold, whatever its sign.
                        htmlContent &= "<td class='bal'>" & cellValue & "</td>"
                    Else
                        htmlContent &= "<td>" & cellValue & "</td>"
                    End If
                Next
                htmlContent &= "</tr>"
            Next
            htmlContent &= "</table>"

            ' The summary repeats the label's current-balance text, which comes from the customers
            ' table rather than from the last row of the period.
            htmlContent &= "<div class='summary'>" & lblBalanceDisplay.Text & "</div>"
            htmlContent &= "</body></html>"

            ' If writing fails here, or folder creation failed above, the catch reports it and no
            ' file is opened.
            File.WriteAllText(filePath, htmlContent)
            MsgBox("Report generated successfully as HTML!" & vbCrLf & "Path: " & filePath, MsgBoxStyle.Information)

            ' UseShellExecute makes the shell open the file path with its associated application
            ' instead of trying to run it as a program.
            Process.Start(New ProcessStartInfo() With {
                .FileName = filePath,
                .UseShellExecute = True
            })
        Catch ex As Exception
            MsgBox("Error Exporting: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the grid into a PNG with a title band, saves it in the same customer folder as the
    ''' HTML reports and copies it to the clipboard. It then opens a chat link for the customer's
    ''' phone that carries only a caption, so the image has to be pasted or attached by hand.
    ''' </summary>
    Private Sub ShareLedger(ByVal sender As Object, ByVal e As EventArgs)
        If gridLedger.Rows.Count = 0 Then
            MsgBox("No data to share. Please load the statement first.", MsgBoxStyle.Exclamation)
            Return
        End If

        Try
            ' Stays empty if the connection fails or the stored phone is NULL, in which case the
            ' link opens without a recipient number.
            Dim custPhone As String = ""
            If ConnectDB() Then
                Using cmd As New MySqlCommand("SELECT phone FROM customers WHERE cust_id=@custId", dbConn)
                    ' ToInt32 throws for a non-numeric SelectedValue, which aborts the share
                    ' through the outer catch.
                    cmd.Parameters.AddWithValue("@custId", Convert.ToInt32(cmbCustomer.SelectedValue))
                    Dim phoneValue = cmd.ExecuteScalar()
                    If phoneValue IsNot Nothing AndAlso Not IsDBNull(phoneValue) Then custPhone = phoneValue.ToString().Trim()
                End Using
                DisconnectDB()
            End If

            ' The capture is sized to the full content: visible column widths plus
            ' RowHeadersWidth, and visible row heights plus the header height, each with 20 pixels
            ' of margin.
            Dim gridWidth = gridLedger.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Sum(Function(c) c.Width) + gridLedger.RowHeadersWidth + 20
            Dim gridHeight = gridLedger.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + gridLedger.ColumnHeadersHeight + 20
            Dim bmp As New Bitmap(gridWidth, gridHeight)
            gridLedger.DrawToBitmap(bmp, New Rectangle(0, 0, gridWidth, gridHeight))

            ' The final image is the grid capture shifted down below a 100-pixel band holding the
            ' title at y 20, the customer at y 50 and the period at y 75. For example, a 700 by
            ' 400 capture becomes a 700 by 500 image.
            Dim headerHeight = 100
            Dim finalBmp As New Bitmap(gridWidth, gridHeight + headerHeight)
            Using g As Graphics = Graphics.FromImage(finalBmp)
                g.Clear(Color.WhiteSmoke)
                Dim titleFont As New Font("Segoe UI", 16, FontStyle.Bold)
                g.DrawString("CUSTOMER STATEMENT", titleFont, Brushes.Black, 20, 20)
                Dim infoFont As New Font("Segoe UI", 12, FontStyle.Regular)
                g.DrawString("Customer: " & cmbCustomer.Text, infoFont, Brushes.Black, 20, 50)
                Dim periodFont As New Font("Segoe UI", 10, FontStyle.Regular)
                g.DrawString("Period: " & dtpFrom.Value.ToString("dd MMM yyyy") & " to " & dtpTo.Value.ToString("dd MMM yyyy"), periodFont, Brushes.Gray, 20, 75)

                g.DrawImage(bmp, 0, headerHeight)
            End Using

            Dim safeCustName = Regex.Replace(cmbCustomer.Text, "[\\/:*?""<>|]", "").Trim()
            Dim folder = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder)
            ' Path.Combine: the image is written by GDI+, which takes no backslash path under Mono.
            Dim dir = Path.Combine(folder, safeCustName)
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            
            Dim fileName = $"Statement_{DateTime.Now:yyyyMMdd_HHmmss}.png"
            Dim savePath = Path.Combine(dir, fileName)
            finalBmp.Save(savePath, ImageFormat.Png)

            Try
                ' Clipboard errors are ignored so they cannot stop the link from opening; the PNG
                ' is already saved on disk.
                Clipboard.SetImage(finalBmp)
            Catch ex As Exception
            End Try

            ' The caption is already URL-encoded: each %0A becomes a line break in the prefilled
            ' message.
            Dim caption As String = "*STATEMENT OF ACCOUNT*%0A%0A"

            ' A leading 0 is replaced with 971, so 0501234567 becomes 971501234567; numbers
            ' without a leading 0 are used as stored.
            If custPhone.StartsWith("0") Then custPhone = "971" & custPhone.Substring(1)

            Dim waLink As String = "https://wa.me/" & custPhone & "?text=" & caption
            ' Shell execution hands the https link to the default browser.
            Process.Start(New ProcessStartInfo With {
                .FileName = waLink,
                .UseShellExecute = True
            })

        Catch ex As Exception
            MsgBox("Error sharing Ledger: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
