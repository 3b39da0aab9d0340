Partial Class frmKOTActionSelector
    Inherits System.Windows.Forms.Form

End Class
