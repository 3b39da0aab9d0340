Partial Class frmKOTList
    Inherits System.Windows.Forms.Form

    ' Declares the UI components locally inside the class boundaries
    Private pnlHeader As System.Windows.Forms.Panel
    Private flowFilters As System.Windows.Forms.FlowLayoutPanel
    Private flowOrders As System.Windows.Forms.FlowLayoutPanel
    Private btnClose As System.Windows.Forms.Button

    Private btnFilterAll As System.Windows.Forms.Button
    Private btnFilterDineIn As System.Windows.Forms.Button
    Private btnFilterTakeaway As System.Windows.Forms.Button
    Private btnFilterDelivery As System.Windows.Forms.Button
    Private btnFilterOnline As System.Windows.Forms.Button

End Class
