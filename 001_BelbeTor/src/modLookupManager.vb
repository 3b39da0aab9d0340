''' <summary>
''' Keeps one product lookup dialog alive across calls, reusing it until it is disposed, and returns
''' the chosen product ID and unit.
''' </summary>
Module modLookupManager

    Private _productLookup As frmProductLookup = Nothing

    Public Function ShowProductLookup(owner As IWin32Window, Optional initialSearch As String = "") As (ProdID As Integer, Unit As String)
        If _productLookup Is Nothing OrElse _productLookup.IsDisposed Then
            _productLookup = New frmProductLookup()
            ' Forces the handle to be created before ResetSearch is first called.
            _productLookup.CreateControl()
        End If

        _productLookup.ResetSearch(initialSearch)
        If _productLookup.ShowDialog(owner) = DialogResult.OK Then
            Return (_productLookup.SelectedProdID, _productLookup.SelectedUnit)
        End If
        ' Cancelling or closing the dialog yields (0, "").
        Return (0, "")
    End Function

    Public Sub InvalidateLookupCache()
        InvalidateCache()
    End Sub

End Module
