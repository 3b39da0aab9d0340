Partial Class frmShiftClose
    Inherits System.Windows.Forms.Form

    Private txtDisplay As TextBox

    Private lblOpening As Label
    Private lblCashSales As Label
    Private lblCardSales As Label
    Private lblCreditSales As Label
    Private lblOnlineSales As Label
    Private lblExpenses As Label
    Private lblExpected As Label
    Private lblVariance As Label
End Class
