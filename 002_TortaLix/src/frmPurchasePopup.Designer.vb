Partial Class frmPurchasePopup
    Inherits Form

End Class
