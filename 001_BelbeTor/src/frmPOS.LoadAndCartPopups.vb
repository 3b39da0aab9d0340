Imports MySql.Data.MySqlClient

Partial Public Class frmPOS
    Inherits System.Windows.Forms.Form

    Private WithEvents btnMarkItem As Button
    Private WithEvents btnAddRemark As Button
    Private WithEvents btnClear As Button
    Private WithEvents btnRefreshCache As Button
    Private WithEvents btnNewBill As Button
    Private WithEvents btnHold As Button
    Private WithEvents btnRecall As Button
    Private WithEvents tmrAutoSync As System.Windows.Forms.Timer
    Private WithEvents tmrClock As System.Windows.Forms.Timer

    ''' <summary>
    ''' The cache is reloaded every time the form is activated, so it is refreshed whenever the form
    ''' gets focus back.
    ''' </summary>
    Private Sub frmPOS_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        CacheProducts()
    End Sub

    Public Sub CacheProducts()
        Try
            ' The cache is cleared before connecting. If the connection or query fails, the cache
            ' stays empty instead of holding old rows, and the exception is swallowed silently.
            ProductCache.Clear()
            modProductCache.InvalidateCache() ' the F1 lookup reads modProductCache
            Dim dt As New DataTable
            Dim da As New MySqlDataAdapter("SELECT * FROM products WHERE is_active=1", dbConn)

            ' Fill only runs when ConnectDB returns True; otherwise the cache is left empty.
            If ConnectDB() Then
                da.Fill(dt)
                For Each r As DataRow In dt.Rows
                    Dim code As String = r("barcode").ToString()
                    ' If duplicates exist, we only keep the first one
                    If Not ProductCache.ContainsKey(code) Then ProductCache.Add(code, r)
                Next
            End If
        Catch ex As Exception
        Finally
            ' Runs after success and after failure alike, so every CacheProducts call ends with
            ' DisconnectDB.
            DisconnectDB()
        End Try
    End Sub

    Private Sub frmPOS_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Lets the form see key presses before the focused control does.
        Me.KeyPreview = True
        Me.WindowState = FormWindowState.Maximized
        Me.TopMost = False
        Me.BringToFront()

        ' Init Clock Timer
        tmrClock = New Timer()
        ' The clock timer ticks every 1000 ms.
        tmrClock.Interval = 1000
        tmrClock.Start()

        SetupResponsiveLayout()
        lblDate.Text = Now.ToString("dd-MMM-yyyy")

        LoadCustomers()
        LoadSalesmen()

        ' --- MAKE THE GRID READ-ONLY ---
        Try
            gridCart.RowHeadersVisible = False
            ' The grid as a whole stays editable so that the per-column ReadOnly flags set below
            ' decide which cells can be clicked.
            gridCart.ReadOnly = False

            ' Lock everything by default
            For Each col As DataGridViewColumn In gridCart.Columns
                ' Every column is locked first; only the unit, quantity and price columns are
                ' unlocked after this loop.
                col.ReadOnly = True
            Next

            ' Unlock the specific columns so we can CLICK them and change values
            If gridCart.Columns.Contains("colUnit") Then gridCart.Columns("colUnit").ReadOnly = False
            If gridCart.Columns.Contains("colQty") Then gridCart.Columns("colQty").ReadOnly = False
            If gridCart.Columns.Contains("colPrice") Then gridCart.Columns("colPrice").ReadOnly = False

        Catch ex As Exception
        End Try
        ' Focus starts in the barcode box so scanning can begin at once.
        txtBarcode.Focus()

    End Sub

    Private Sub gridCart_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridCart.CellClick
        ' Header clicks give RowIndex -1 and are ignored.
        If e.RowIndex >= 0 Then
            ' Debounce example: a popup closed at 10.000 s and a click at 10.300 s gives 300 ms,
            ' which is under 500, so the click is ignored.
            If (DateTime.Now - LastPopupTime).TotalMilliseconds < 500 Then Return
            Dim colName As String = gridCart.Columns(e.ColumnIndex).Name
            Dim row As DataGridViewRow = gridCart.Rows(e.RowIndex)

            If colName = "colQty" Or colName = "colPrice" Or colName = "colUnit" Then
                ' A click on the current row's cell starts its edit; it ends here, before the popup,
                ' so the cell's old text is not written back over the popup's values.
                gridCart.EndEdit()
                Try
                    If colName = "colQty" Then
                        ShowQtyPopup(row)
                    ElseIf colName = "colUnit" Then
                        ShowUnitPopup(row)
                    ElseIf colName = "colPrice" Then
                        ShowPricePopup(row)
                    End If
                Finally
                    ' This ensures we ALWAYS reset the flag and focus,
                    ' even if you press Cancel or Escape (which abort the function early)
                    LastPopupTime = DateTime.Now
                    ' Runs even when a popup is cancelled or denied, so the timestamp, cleared
                    ' selection and barcode focus are always restored.
                    gridCart.ClearSelection()
                    txtBarcode.Focus()
                End Try
            End If
        End If
    End Sub

    Private Sub ShowQtyPopup(row As DataGridViewRow)
        ' The row's current quantity is the numpad's starting value.
        Dim currentQty = GetSafeDec(row.Cells("colQty").Value)
        Dim frm As New frmNumPad("Enter Quantity", currentQty)
        If frm.ShowDialog() = DialogResult.OK Then
            row.Cells("colQty").Value = frm.EnteredValue
            Dim price = GetSafeDec(row.Cells("colPrice").Value)
            ' Line total is price times quantity, for example 2.5 × 4 = 10, then the footer totals
            ' are recomputed.
            row.Cells("colTotal").Value = price * frm.EnteredValue
            CalculateTotals()
        End If
    End Sub

    Private Sub ShowUnitPopup(row As DataGridViewRow)
        ' colID holds the product id, which is passed to the unit picker.
        Dim prodId As Integer = Convert.ToInt32(row.Cells("colID").Value)
        Dim frm As New frmUnitSelection(prodId)
        If frm.ShowDialog() = DialogResult.OK Then
            row.Cells("colUnit").Value = frm.SelectedUnit
            row.Cells("colPrice").Value = frm.SelectedPrice
            ' The chosen unit's price and multiplier replace the row's values; quantity is kept.
            row.Cells("colMultiplier").Value = frm.SelectedMultiplier

            Dim qty = GetSafeDec(row.Cells("colQty").Value)
            row.Cells("colTotal").Value = frm.SelectedPrice * qty
            CalculateTotals()
        End If
    End Sub

    Private Sub ShowPricePopup(row As DataGridViewRow)
        ' If permission and PIN are both refused, it returns before any numpad is shown and the
        ' row is unchanged.
        If Not HasPermissionOrPIN("Edit Item Price", CanEditPrice) Then Return
        ' Captured before editing so the log can record the old price.
        Dim currentPrice = GetSafeDec(row.Cells("colPrice").Value)
        Dim frm As New frmNumPad("Edit Price", currentPrice)
        If frm.ShowDialog() = DialogResult.OK Then
            row.Cells("colPrice").Value = frm.EnteredValue
            Dim qty = GetSafeDec(row.Cells("colQty").Value)
            row.Cells("colTotal").Value = frm.EnteredValue * qty
            CalculateTotals()
            ' Every accepted override is logged, whether or not it is saved to the catalogue.
            LogActivity("PRICE_OVERRIDE", "Item: " & row.Cells("colName").Value & " | Old Price: " & currentPrice & " | New Price: " & frm.EnteredValue)

            ' The grid row already has the new price; this step only also writes it to the
            ' products table when the numpad's save option was chosen.
            If frm.SavePermanently Then
                Dim prodId As Integer = Convert.ToInt32(row.Cells("colID").Value)
                Try
                    If ConnectDB() Then
                        ' Parameters carry the price and id rather than concatenated text.
                        Dim cmd As New MySqlCommand("UPDATE products SET sale_price=@p WHERE prod_id=@id", dbConn)
                        cmd.Parameters.AddWithValue("@p", frm.EnteredValue)
                        cmd.Parameters.AddWithValue("@id", prodId)
                        cmd.ExecuteNonQuery()
                        ' CacheProducts disconnects in its own Finally, so the connection is
                        ' closed before this method's Finally also calls DisconnectDB.
                        CacheProducts()
                        modProductCache.InvalidateCache()
                        ' A green row marks an item whose price was saved to the catalogue; this
                        ' is reached only if the update did not throw.
                        row.DefaultCellStyle.BackColor = Color.LightGreen
                    End If
                Catch ex As Exception
                    ' On failure the sale keeps the new price, but the catalogue is unchanged.
                    MsgBox("Failed to save price to database: " & ex.Message, MsgBoxStyle.Exclamation)
                Finally : DisconnectDB()
                End Try
            End If
        End If
    End Sub

End Class
