Imports MySql.Data.MySqlClient
Imports System.IO

Partial Public Class frmPOS
    Inherits System.Windows.Forms.Form

    ' ==========================================
    ' 5. HARDWARE/BARCODE LOGIC
    ' ==========================================
    Private Sub gridCart_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles gridCart.CellValueChanged
        ' Header edits arrive with RowIndex -1 and have no cart row to reprice, so they are
        ' ignored.
        If e.RowIndex < 0 Then Return
        Dim grid As DataGridView = CType(sender, DataGridView)
        Dim row As DataGridViewRow = grid.Rows(e.RowIndex)

        If grid.Columns(e.ColumnIndex).Name = "colUnit" Then
            Dim selUnit As String = row.Cells("colUnit").Value.ToString()
            Dim prodId As Integer = Convert.ToInt32(row.Cells("colID").Value)
            Try
                If ConnectDB() Then
                    ' The first SELECT matches only when the chosen unit is the product's base
                    ' unit and yields its sale price with multiplier 1; the second matches a
                    ' packaging row with that name and yields its pack price and qty multiplier.
                    ' Only the first row read is used.
                    Dim sql As String = "SELECT p.sale_price, 1 as multiplier FROM products p WHERE p.prod_id=@pid AND (SELECT unit_name FROM units WHERE unit_id = p.unit_id)=@u " &
                                       "UNION SELECT pack_price as sale_price, qty_multiplier as multiplier FROM product_packaging WHERE prod_id=@pid AND pack_name=@u"
                    Dim cmdPkg As New MySql.Data.MySqlClient.MySqlCommand(sql, dbConn)
                    cmdPkg.Parameters.AddWithValue("@pid", prodId)
                    cmdPkg.Parameters.AddWithValue("@u", selUnit)
                    Dim rd = cmdPkg.ExecuteReader()
                    If rd.Read() Then
                        Dim price = Convert.ToDecimal(rd("sale_price"))
                        Dim mult = Convert.ToDecimal(rd("multiplier"))

                        row.Cells("colMultiplier").Value = mult
                        ' Assigning colPrice raises CellValueChanged again for that column, so the
                        ' quantity-times-price branch below also runs, recalculating totals and
                        ' refocusing the barcode box.
                        row.Cells("colPrice").Value = price
                        Dim q As Decimal = GetSafeDec(row.Cells("colQty").Value)
                        ' A pack priced 24.00 with quantity 2 gives a line total of 48.00.
                        row.Cells("colTotal").Value = q * price
                    End If
                    ' When neither query matches, the line keeps its previous price and
                    ' multiplier.
                    rd.Close()
                End If
            Catch ex As Exception
                Alert("Error updating unit price: " & ex.Message, "")
            End Try
            ' This runs even when the lookup fails or finds nothing, so the totals always match
            ' the grid as it stands.
            CalculateTotals()
        End If

        ' A quantity or price edit recomputes only this line, for example 3 x 2.50 = 7.50, and
        ' then the grand total.
        If grid.Columns(e.ColumnIndex).Name = "colQty" OrElse grid.Columns(e.ColumnIndex).Name = "colPrice" Then
            Dim q As Decimal = GetSafeDec(row.Cells("colQty").Value)
            Dim p As Decimal = GetSafeDec(row.Cells("colPrice").Value)
            row.Cells("colTotal").Value = q * p
            CalculateTotals()
            ' The barcode text is selected so the next scan replaces it.
            txtBarcode.Focus()
            txtBarcode.SelectAll()
        End If
    End Sub

    Private Sub gridCart_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles gridCart.DataError
        ' Leave ThrowException as false to suppress the default error message
        e.ThrowException = False
    End Sub

    Private Sub btnSaveShare_Click(sender As Object, e As EventArgs)
        ' An empty cart stops the share before the customer check.
        If gridCart.Rows.Count = 0 Then Alert("Cart is empty!", "") : Return

        ' Require a registered customer if sharing to WhatsApp
        If Convert.ToInt32(cmbCustomer.SelectedValue) <= 1 Then
            ' A selected customer ID of 1 or less counts as unregistered, and sharing needs a
            ' customer record with a phone.
            Alert("Please select a registered Customer for WhatsApp Sharing.", "")
            txtBarcode.Focus()
            Return
        End If

        ' This must be set before the call, because btnSave_Click runs synchronously and reads the
        ' flag during the same save.
        SendWhatsAppOnSave = True

        ' Trigger the main save flow
        btnSave_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Takes the saved invoice number, fetches the customer's phone and balances, and can save the
    ''' receipt PNG. It then opens the share dialog or shows an alert.
    ''' </summary>
    Private Sub GenerateWhatsAppAndSaveLocal(invNo As String)
        Try
            ' 1. Get Customer Phone
            Dim custPhone As String = ""
            ' The phone stays empty when the connection fails, no customer row exists or the
            ' column is NULL, and that selects one of the alert branches below.
            If ConnectDB() Then
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT phone FROM customers WHERE cust_id=@cid", dbConn)
                    cmd.Parameters.AddWithValue("@cid", Convert.ToInt32(cmbCustomer.SelectedValue))
                    Dim res As Object = cmd.ExecuteScalar()
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then custPhone = res.ToString().Trim()
                End Using
                DisconnectDB()
            End If

            ' 2. Format Unpaid Balance Message
            Dim currentTotal As Decimal = GetSafeDec(lblGrandTotal.Text)
            ' Both start at zero and change only if GetTrueCustomerBalances writes back through
            ' them.
            Dim oldBalance As Decimal = 0, newBalance As Decimal = 0
            ' Make sure to set the customer name context so the printing module can check balances
            PrintCustomer = cmbCustomer.Text
            GetTrueCustomerBalances(invNo, currentTotal, oldBalance, newBalance)

            Dim coName As String = If(GlobalCompanyName = "", "Our Store", GlobalCompanyName).Replace("&", "%26")

            Dim balanceMsg As String = ""
            ' The text is sent only when a balance is nonzero. With old 0 and new 150 it reads
            ' "new balance: aed 150.00*"; otherwise it stays empty.
            If oldBalance <> 0 OrElse newBalance <> 0 Then
                balanceMsg = "new balance: aed " & newBalance.ToString("0.00") & "*"
            End If

            ' Save PNG if requested
            Dim targetImagePath As String = ""
            Dim billsDir As String = ""

            ' Bills go under a per-customer subfolder of the configured folder, or C:\POS_Bills
            ' when none is set. Characters that are invalid in paths are removed, so "Home/Garden"
            ' becomes "HomeGarden", and invoice "INV:12" becomes "INV-12.png".
            If My.Settings.SaveBillsLocally Then
                ' Clean invalid characters from customer name
                Dim safeCustName As String = System.Text.RegularExpressions.Regex.Replace(cmbCustomer.Text, "[\\/:*?""<>|]", "").Trim()
                billsDir = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder).TrimEnd("\"c) & IO.Path.DirectorySeparatorChar & safeCustName

                If Not IO.Directory.Exists(billsDir) Then IO.Directory.CreateDirectory(billsDir)
                targetImagePath = billsDir & IO.Path.DirectorySeparatorChar & invNo.Replace(":", "-") & ".png"
            End If

            ' This is called even when local saving is off and the path is empty.
            SaveReceiptAsPNG(targetImagePath)

            ' Direct popup instead of wa.me link
            If custPhone <> "" Then
                ' Non-digits are stripped, and a 9-digit number not already starting with 971 gets
                ' 971 prepended, so "12 345 6789" becomes "971123456789". Any other length is used
                ' unchanged.
                Dim c As String = System.Text.RegularExpressions.Regex.Replace(custPhone, "[^0-9]", "")
                If Not c.StartsWith("971") AndAlso c.Length = 9 Then c = "971" & c

                Dim targetUrl As String = "https://web.whatsapp.com/send?phone=" & c & "&text=" & balanceMsg
                Dim frmWait As New frmWhatsAppWait()
                frmWait.TargetUrl = targetUrl
                frmWait.TargetPhone = c
                frmWait.TargetText = balanceMsg
                ' The dialog is modal and receives the URL plus the phone and text separately.
                frmWait.ShowDialog()
            ElseIf My.Settings.SaveBillsLocally Then
                Alert("Customer does not have a valid phone number recorded. Bill saved to folder: " & billsDir, "")
            Else
                Alert("Customer does not have a valid phone number recorded.", "")
            End If

        Catch ex As Exception
            Alert("Error generating WhatsApp Share: " & ex.Message, "")
        End Try
    End Sub

    ' --- ROBUST LOOKUP PROCESSOR ---
    Private Sub ProcessProductByID(id As Integer, selectedUnit As String)
        Try
            ' If the connection cannot be opened, nothing is added and no alert is shown.
            If ConnectDB() Then
                Dim q As String = "SELECT p.*, (SELECT unit_name FROM units WHERE unit_id = p.unit_id) AS default_unit " &
                                  "FROM products p WHERE p.prod_id = @id"
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(q, dbConn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim dr = cmd.ExecuteReader()
                If dr.Read() Then
                    Dim pid = Convert.ToInt32(dr("prod_id"))
                    Dim bc = dr("barcode").ToString()
                    Dim iName = dr("item_name").ToString()
                    Dim aName = If(Not IsDBNull(dr("arabic_name")), dr("arabic_name").ToString(), "")
                    ' A missing unit falls back to "PCS", and a unit passed by the caller
                    ' overrides it.
                    Dim defUnit = If(Not IsDBNull(dr("default_unit")), dr("default_unit").ToString(), "PCS")
                    Dim unitLabel = If(String.IsNullOrEmpty(selectedUnit), defUnit, selectedUnit)
                    ' A NULL sale or cost price becomes 0, and CheckZeroPriceWarning later flags a
                    ' zero price at save time.
                    Dim pr = If(IsDBNull(dr("sale_price")), 0D, Convert.ToDecimal(dr("sale_price")))
                    Dim cp = If(IsDBNull(dr("cost_price")), 0D, Convert.ToDecimal(dr("cost_price")))
                    ' The reader is closed before the batch price lookup, which opens its own
                    ' connection.
                    dr.Close()

                    ' FIFO Logic
                    pr = GetBatchSpecificPrice(pid, 1D, pr)

                    ' Every line starts at quantity 1 and multiplier 1, so the price is the
                    ' base-unit price even when a different unit label is shown. Picking another
                    ' unit in the grid reprices the line.
                    Dim qty As Decimal = 1D
                    Dim lineT As Decimal = pr * qty
                    AddToGrid(pid, bc, iName, aName, unitLabel, pr, qty, lineT, 1D, cp)

                    ' --- Cleanup and Focus ---
                    txtBarcode.Clear()
                    txtBarcode.Focus()      ' Force immediate focus back to the input field
                Else
                    dr.Close()
                    Alert("Item not found in Database!", "")
                End If
            End If
        Catch ex As Exception
            Alert("Error adding product from lookup: " & ex.Message, "")
        Finally
            ' This runs on every path, including when ConnectDB failed.
            DisconnectDB()
        End Try
    End Sub

    ' --- HELPER: Check for Zero Prices ---
    Private Function CheckZeroPriceWarning() As Boolean
        ' The loop stops at the first line whose price reads as zero.
        Dim hasZero As Boolean = False

        ' Loop through the cart to find price = 0
        For Each r As DataGridViewRow In gridCart.Rows
            Dim p As Decimal = GetSafeDec(r.Cells("colPrice").Value)
            If p = 0 Then
                hasZero = True
                Exit For
            End If
        Next

        ' If we found a zero price, warn the user
        If hasZero Then
            ' The function returns False only when a zero price exists and the user declines;
            ' otherwise saving proceeds.
            If Not Confirm("WARNING: You have items with a ZERO price!" & vbCrLf & vbCrLf &
                         "Do you want to continue saving?", "") Then
                Return False ' User clicked No
            End If
        End If

        Return True ' Safe to proceed
    End Function

    ' ==========================================
    ' FAILSAFE: Ensure main window returns if POS is closed
    ' ==========================================
    Private Sub frmPOS_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' When no dashboard form is open, a new one is shown, and any error creating it is ignored
        ' so the POS still closes.
        Dim dashOpen As Boolean = False
        For Each f As Form In Application.OpenForms
            If TypeOf f Is frmMainDashboard Then
                dashOpen = True
                Exit For
            End If
        Next
        If Not dashOpen Then
            Try
                Dim dash As New frmMainDashboard()
                dash.Show()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ' ==========================================
    ' FIFO PRICING HELPER
    ' ==========================================
    Private Function GetBatchSpecificPrice(prodId As Integer, multiplier As Decimal, defaultPrice As Decimal) As Decimal
        ' With FIFO pricing off, the caller's price is returned without touching the database.
        If Not UseFifoPricing Then Return defaultPrice

        Try
            ' The connection string is built from the settings, separate from the shared dbConn,
            ' and this connection is disposed on exit.
            Dim connString As String = $"Server={My.Settings.db_server};Port={My.Settings.db_port};Database={My.Settings.db_name};Uid={My.Settings.db_user};Pwd={My.Settings.db_pass};Charset=utf8;"
            ' An empty port setting leaves "Port=;" in the string, which is replaced by 3309.
            If String.IsNullOrEmpty(My.Settings.db_port) Then connString = connString.Replace("Port=;", "Port=3309;")

            Using conn As New MySql.Data.MySqlClient.MySqlConnection(connString)
                conn.Open()
                ' Find the earliest expiry batch with stock
                Dim sql As String = "SELECT sale_price FROM purchase_details WHERE prod_id = @pid AND rem_qty > 0 ORDER BY expiry_date ASC, detail_id ASC LIMIT 1"
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@pid", prodId)
                    Dim res = cmd.ExecuteScalar()
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                        ' The batch price is scaled by the multiplier, so 4.00 x 6 gives 24.00.
                        Return Convert.ToDecimal(res) * multiplier
                    End If
                End Using
            End Using
        Catch
        End Try
        ' No batch with stock, a NULL batch price or any error all fall back to the caller's
        ' price.
        Return defaultPrice
    End Function
End Class
