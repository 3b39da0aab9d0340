Partial Public Class frmPOS
    Inherits Form

    Private Sub frmPOS_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode

            ' --- 1. GLOBAL FUNCTIONS ---

            Case Keys.F1 ' Product Search
                ' ShowProductLookup returns a pair. A first item above zero is taken as a product
                ' ID and passed, with the second item, to ProcessProductByID; any other value adds
                ' nothing.
                Dim res = ShowProductLookup(Me, "")
                If res.Item1 > 0 Then ProcessProductByID(res.Item1, res.Item2)
                txtBarcode.Focus()

            ' No modifier is checked, so plain V and V with any modifier both open customer
            ' search. SuppressKeyPress stops the letter from being typed, and the barcode box is
            ' cleared afterwards.
            Case Keys.V ' Search Customer
                e.SuppressKeyPress = True
                btnCustSearch.PerformClick()
                txtBarcode.Clear()
                txtBarcode.Focus()

            Case Keys.F3 ' Quick Pay
                btnQuickPay.PerformClick()
                txtBarcode.Focus()

            Case Keys.F5 ' Recall
                btnRecall.PerformClick()
                txtBarcode.Focus()

            Case Keys.F6 ' Hold
                btnHold.PerformClick()
                txtBarcode.Focus()

            Case Keys.F7 ' Search Bill
                btnHistory.PerformClick()
                txtBarcode.Focus()

            Case Keys.F8 ' Credit
                btnModeCredit.PerformClick()
                txtBarcode.Focus()

            Case Keys.F9 ' Payment
                btnPayment.PerformClick()
                txtBarcode.Focus()

            Case Keys.F12 ' Card
                btnModeCard.PerformClick()
                txtBarcode.Focus()

            Case Keys.F10 ' Save & Share
                btnSaveShare.PerformClick()
                txtBarcode.Focus()

            Case Keys.F11 ' Refresh
                btnRefreshCache.PerformClick()
                txtBarcode.Focus()

            Case Keys.Space ' Save Bill
                btnSave.PerformClick()
                txtBarcode.Focus()

            Case Keys.Escape ' Clear
                btnClear.PerformClick()
                txtBarcode.Focus()

            Case Keys.P ' Shift+P: Quick Purchase (its sidebar button stays hidden)
                If e.Shift Then
                    e.SuppressKeyPress = True
                    btnQuickPurch_Click(Nothing, Nothing)
                End If

            ' --- 2. GRID LOGIC ---

            Case Keys.Delete ' REMOVE ITEM
                ' Commits any cell edit in progress before the selection is read and a row is
                ' removed.
                gridCart.EndEdit()
                ' Only the first selected row is removed, even when several are selected. With no
                ' selection, or when the prompt is declined, nothing changes and focus stays where
                ' it was.
                If gridCart.SelectedRows.Count > 0 AndAlso Confirm("Remove selected item?", "") Then
                    gridCart.Rows.RemoveAt(gridCart.SelectedRows(0).Index)
                    ' Renumbers the remaining rows before totals are recalculated.
                    UpdateSerialNumbers() ' Update # column
                    CalculateTotals()
                    txtBarcode.Focus()
                End If

            ' Matches both the numpad slash and the main-keyboard slash key.
            Case Keys.Divide, Keys.OemQuestion ' EDIT QTY
                If gridCart.SelectedRows.Count > 0 Then
                    e.SuppressKeyPress = True
                    ShowQtyPopup(gridCart.SelectedRows(0))
                    txtBarcode.Focus()
                End If

            Case Keys.Multiply ' Numpad *
                If gridCart.SelectedRows.Count > 0 Then
                    e.SuppressKeyPress = True
                    ShowPricePopup(gridCart.SelectedRows(0))
                    txtBarcode.Focus()
                End If

            ' Acts only with Shift held. A plain 8 falls through with no action, so the digit is
            ' typed as usual.
            Case Keys.D8 ' Shift+8 (*)
                If e.Shift AndAlso gridCart.SelectedRows.Count > 0 Then
                    e.SuppressKeyPress = True
                    ShowPricePopup(gridCart.SelectedRows(0))
                    txtBarcode.Focus()
                End If

            Case Keys.Subtract, Keys.OemMinus ' Qty Down (-)
                If gridCart.SelectedRows.Count > 0 Then
                    With gridCart.SelectedRows(0)
                        Dim q = GetSafeDec(.Cells("colQty").Value)
                        ' The quantity never drops below 1 through this key. For example, quantity
                        ' 3 at price 25 becomes quantity 2 with total 50, while quantity 1 is left
                        ' unchanged.
                        If q > 1 Then
                            Dim p = GetSafeDec(.Cells("colPrice").Value)
                            .Cells("colQty").Value = q - 1
                            .Cells("colTotal").Value = (q - 1) * p
                            CalculateTotals()
                        End If
                    End With
                    ' The key is suppressed whenever a row is selected, even if the quantity did
                    ' not change, so "-" is never typed into the focused control.
                    e.SuppressKeyPress = True
                    txtBarcode.Focus()
                End If

            Case Keys.Add, Keys.Oemplus ' Qty Up (+)
                If gridCart.SelectedRows.Count > 0 Then
                    With gridCart.SelectedRows(0)
                        ' There is no upper limit. For example, quantity 2 at price 12.5 becomes
                        ' quantity 3 with total 37.5.
                        Dim q = GetSafeDec(.Cells("colQty").Value)
                        Dim p = GetSafeDec(.Cells("colPrice").Value)
                        .Cells("colQty").Value = q + 1
                        .Cells("colTotal").Value = (q + 1) * p
                        CalculateTotals()
                    End With
                    e.SuppressKeyPress = True
                    txtBarcode.Focus()
                End If

        End Select
    End Sub

End Class
