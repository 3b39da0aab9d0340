Module modLookupManager
    Private _productLookup As frmProductLookup = Nothing

    ''' <summary>
    ''' Global Handler for opening the shared Product Lookup form.
    ''' </summary>
    Public Function ShowProductLookup(owner As IWin32Window, Optional initialSearch As String = "") As (ProdID As Integer, Unit As String)
        If _productLookup Is Nothing OrElse _productLookup.IsDisposed Then
            _productLookup = New frmProductLookup()
            _productLookup.CreateControl()
        End If

        _productLookup.ResetSearch(initialSearch)

        If _productLookup.ShowDialog(owner) = DialogResult.OK Then
            Return (_productLookup.SelectedProdID, _productLookup.SelectedUnit)
        End If

        Return (0, "")
    End Function

    ''' <summary>
    ''' Forces a refresh of the prioritization cache and search logic.
    ''' Call this after Sales/Purchase invoices are saved.
    ''' </summary>
    Public Sub InvalidateLookupCache()
        ' 1. Clear the memory cache
        modProductCache.InvalidateCache()

        ' 2. Check whether the lookup form is still open
        If _productLookup IsNot Nothing AndAlso Not _productLookup.IsDisposed Then
        End If
    End Sub
End Module
