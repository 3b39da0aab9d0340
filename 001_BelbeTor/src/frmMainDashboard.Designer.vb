<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMainDashboard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMainDashboard))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MasterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProductEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CustomerEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SupplierEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SalesmanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MasterToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TransactionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewInvoicePOSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PurchaseEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReportsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SalesReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StockReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VATReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreditReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CompanyInfoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UserManagementToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LogoutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.pnlDashboard = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.gridTopItems = New System.Windows.Forms.DataGridView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnRefreshDash = New System.Windows.Forms.Button()
        Me.grpStock = New System.Windows.Forms.GroupBox()
        Me.lblLowStock = New System.Windows.Forms.Label()
        Me.grpTrans = New System.Windows.Forms.GroupBox()
        Me.lblTxnCount = New System.Windows.Forms.Label()
        Me.grpSales = New System.Windows.Forms.GroupBox()
        Me.lblDailySales = New System.Windows.Forms.Label()
        Me.MySqlCommand1 = New MySql.Data.MySqlClient.MySqlCommand()
        Me.MenuStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.pnlDashboard.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gridTopItems, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpStock.SuspendLayout()
        Me.grpTrans.SuspendLayout()
        Me.grpSales.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MasterToolStripMenuItem, Me.TransactionToolStripMenuItem, Me.ReportsToolStripMenuItem, Me.SettingsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(800, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'MasterToolStripMenuItem
        '
        Me.MasterToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ProductEntryToolStripMenuItem, Me.CustomerEntryToolStripMenuItem, Me.SupplierEntryToolStripMenuItem, Me.SalesmanToolStripMenuItem, Me.MasterToolStripMenuItem1})
        Me.MasterToolStripMenuItem.Name = "MasterToolStripMenuItem"
        Me.MasterToolStripMenuItem.Size = New System.Drawing.Size(55, 20)
        Me.MasterToolStripMenuItem.Text = "Master"
        '
        'ProductEntryToolStripMenuItem
        '
        Me.ProductEntryToolStripMenuItem.Name = "ProductEntryToolStripMenuItem"
        Me.ProductEntryToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.ProductEntryToolStripMenuItem.Text = "Product Entry"
        '
        'CustomerEntryToolStripMenuItem
        '
        Me.CustomerEntryToolStripMenuItem.Name = "CustomerEntryToolStripMenuItem"
        Me.CustomerEntryToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.CustomerEntryToolStripMenuItem.Text = "Customer Entry"
        '
        'SupplierEntryToolStripMenuItem
        '
        Me.SupplierEntryToolStripMenuItem.Name = "SupplierEntryToolStripMenuItem"
        Me.SupplierEntryToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.SupplierEntryToolStripMenuItem.Text = "Supplier Entry"
        '
        'SalesmanToolStripMenuItem
        '
        Me.SalesmanToolStripMenuItem.Name = "SalesmanToolStripMenuItem"
        Me.SalesmanToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.SalesmanToolStripMenuItem.Text = "Salesman"
        '
        'MasterToolStripMenuItem1
        '
        Me.MasterToolStripMenuItem1.Name = "MasterToolStripMenuItem1"
        Me.MasterToolStripMenuItem1.Size = New System.Drawing.Size(156, 22)
        Me.MasterToolStripMenuItem1.Text = "Master"
        '
        'TransactionToolStripMenuItem
        '
        Me.TransactionToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewInvoicePOSToolStripMenuItem, Me.PurchaseEntryToolStripMenuItem})
        Me.TransactionToolStripMenuItem.Name = "TransactionToolStripMenuItem"
        Me.TransactionToolStripMenuItem.Size = New System.Drawing.Size(79, 20)
        Me.TransactionToolStripMenuItem.Text = "Transaction"
        '
        'NewInvoicePOSToolStripMenuItem
        '
        Me.NewInvoicePOSToolStripMenuItem.Name = "NewInvoicePOSToolStripMenuItem"
        Me.NewInvoicePOSToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.NewInvoicePOSToolStripMenuItem.Text = "New Invoice (POS)"
        '
        'PurchaseEntryToolStripMenuItem
        '
        Me.PurchaseEntryToolStripMenuItem.Name = "PurchaseEntryToolStripMenuItem"
        Me.PurchaseEntryToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.PurchaseEntryToolStripMenuItem.Text = "Purchase Entry"
        '
        'ReportsToolStripMenuItem
        '
        Me.ReportsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SalesReportToolStripMenuItem, Me.StockReportToolStripMenuItem, Me.VATReportToolStripMenuItem, Me.CreditReportToolStripMenuItem})
        Me.ReportsToolStripMenuItem.Name = "ReportsToolStripMenuItem"
        Me.ReportsToolStripMenuItem.Size = New System.Drawing.Size(59, 20)
        Me.ReportsToolStripMenuItem.Text = "Reports"
        '
        'SalesReportToolStripMenuItem
        '
        Me.SalesReportToolStripMenuItem.Name = "SalesReportToolStripMenuItem"
        Me.SalesReportToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.SalesReportToolStripMenuItem.Text = "Sales Report"
        '
        'StockReportToolStripMenuItem
        '
        Me.StockReportToolStripMenuItem.Name = "StockReportToolStripMenuItem"
        Me.StockReportToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.StockReportToolStripMenuItem.Text = "Stock Report"
        '
        'VATReportToolStripMenuItem
        '
        Me.VATReportToolStripMenuItem.Name = "VATReportToolStripMenuItem"
        Me.VATReportToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.VATReportToolStripMenuItem.Text = "VAT Report"
        '
        'CreditReportToolStripMenuItem
        '
        Me.CreditReportToolStripMenuItem.Name = "CreditReportToolStripMenuItem"
        Me.CreditReportToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.CreditReportToolStripMenuItem.Text = "Credit Report"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CompanyInfoToolStripMenuItem, Me.UserManagementToolStripMenuItem, Me.LogoutToolStripMenuItem})
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'CompanyInfoToolStripMenuItem
        '
        Me.CompanyInfoToolStripMenuItem.Name = "CompanyInfoToolStripMenuItem"
        Me.CompanyInfoToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.CompanyInfoToolStripMenuItem.Text = "Company Info"
        '
        'UserManagementToolStripMenuItem
        '
        Me.UserManagementToolStripMenuItem.Name = "UserManagementToolStripMenuItem"
        Me.UserManagementToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.UserManagementToolStripMenuItem.Text = "User Management"
        '
        'LogoutToolStripMenuItem
        '
        Me.LogoutToolStripMenuItem.Name = "LogoutToolStripMenuItem"
        Me.LogoutToolStripMenuItem.Size = New System.Drawing.Size(171, 22)
        Me.LogoutToolStripMenuItem.Text = "Logout"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton1})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(800, 32)
        Me.ToolStrip1.TabIndex = 2
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton1.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(144, 29)
        Me.ToolStripButton1.Text = "POS / BILLING"
        '
        'pnlDashboard
        '
        Me.pnlDashboard.Controls.Add(Me.PictureBox1)
        Me.pnlDashboard.Controls.Add(Me.gridTopItems)
        Me.pnlDashboard.Controls.Add(Me.Label1)
        Me.pnlDashboard.Controls.Add(Me.btnRefreshDash)
        Me.pnlDashboard.Controls.Add(Me.grpStock)
        Me.pnlDashboard.Controls.Add(Me.grpTrans)
        Me.pnlDashboard.Controls.Add(Me.grpSales)
        Me.pnlDashboard.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlDashboard.Location = New System.Drawing.Point(0, 56)
        Me.pnlDashboard.Name = "pnlDashboard"
        Me.pnlDashboard.Size = New System.Drawing.Size(800, 394)
        Me.pnlDashboard.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.BelbeTor5
        Me.PictureBox1.Location = New System.Drawing.Point(623, 25)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(143, 152)
        Me.PictureBox1.TabIndex = 8
        Me.PictureBox1.TabStop = False
        '
        'gridTopItems
        '
        Me.gridTopItems.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridTopItems.Location = New System.Drawing.Point(319, 183)
        Me.gridTopItems.Name = "gridTopItems"
        Me.gridTopItems.ReadOnly = True
        Me.gridTopItems.RowHeadersVisible = False
        Me.gridTopItems.Size = New System.Drawing.Size(447, 200)
        Me.gridTopItems.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(319, 165)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 15)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Top 5 Selling Items"
        '
        'btnRefreshDash
        '
        Me.btnRefreshDash.Location = New System.Drawing.Point(401, 13)
        Me.btnRefreshDash.Name = "btnRefreshDash"
        Me.btnRefreshDash.Size = New System.Drawing.Size(258, 100)
        Me.btnRefreshDash.TabIndex = 7
        Me.btnRefreshDash.Text = "REFRESH"
        Me.btnRefreshDash.UseVisualStyleBackColor = True
        '
        'grpStock
        '
        Me.grpStock.Controls.Add(Me.lblLowStock)
        Me.grpStock.Location = New System.Drawing.Point(3, 263)
        Me.grpStock.Name = "grpStock"
        Me.grpStock.Size = New System.Drawing.Size(294, 120)
        Me.grpStock.TabIndex = 2
        Me.grpStock.TabStop = False
        Me.grpStock.Text = "Low Stock Alert"
        '
        'lblLowStock
        '
        Me.lblLowStock.AutoSize = True
        Me.lblLowStock.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLowStock.ForeColor = System.Drawing.Color.Gray
        Me.lblLowStock.Location = New System.Drawing.Point(50, 36)
        Me.lblLowStock.Name = "lblLowStock"
        Me.lblLowStock.Size = New System.Drawing.Size(76, 25)
        Me.lblLowStock.TabIndex = 0
        Me.lblLowStock.Text = "0 Items"
        '
        'grpTrans
        '
        Me.grpTrans.Controls.Add(Me.lblTxnCount)
        Me.grpTrans.Location = New System.Drawing.Point(3, 137)
        Me.grpTrans.Name = "grpTrans"
        Me.grpTrans.Size = New System.Drawing.Size(294, 120)
        Me.grpTrans.TabIndex = 1
        Me.grpTrans.TabStop = False
        Me.grpTrans.Text = "Todays Transaction"
        '
        'lblTxnCount
        '
        Me.lblTxnCount.AutoSize = True
        Me.lblTxnCount.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTxnCount.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblTxnCount.Location = New System.Drawing.Point(50, 36)
        Me.lblTxnCount.Name = "lblTxnCount"
        Me.lblTxnCount.Size = New System.Drawing.Size(50, 25)
        Me.lblTxnCount.TabIndex = 0
        Me.lblTxnCount.Text = "0.00"
        '
        'grpSales
        '
        Me.grpSales.Controls.Add(Me.lblDailySales)
        Me.grpSales.Location = New System.Drawing.Point(3, 3)
        Me.grpSales.Name = "grpSales"
        Me.grpSales.Size = New System.Drawing.Size(294, 120)
        Me.grpSales.TabIndex = 0
        Me.grpSales.TabStop = False
        Me.grpSales.Text = "Todays Sale"
        '
        'lblDailySales
        '
        Me.lblDailySales.AutoSize = True
        Me.lblDailySales.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDailySales.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblDailySales.Location = New System.Drawing.Point(50, 36)
        Me.lblDailySales.Name = "lblDailySales"
        Me.lblDailySales.Size = New System.Drawing.Size(50, 25)
        Me.lblDailySales.TabIndex = 0
        Me.lblDailySales.Text = "0.00"
        '
        'MySqlCommand1
        '
        Me.MySqlCommand1.CacheAge = 0
        Me.MySqlCommand1.Connection = Nothing
        Me.MySqlCommand1.EnableCaching = False
        Me.MySqlCommand1.Transaction = Nothing
        '
        'frmMainDashboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.pnlDashboard)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMainDashboard"
        Me.Text = "Main Menu - UAE Trading POS"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.pnlDashboard.ResumeLayout(False)
        Me.pnlDashboard.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gridTopItems, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpStock.ResumeLayout(False)
        Me.grpStock.PerformLayout()
        Me.grpTrans.ResumeLayout(False)
        Me.grpTrans.PerformLayout()
        Me.grpSales.ResumeLayout(False)
        Me.grpSales.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents MasterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ProductEntryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CustomerEntryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SupplierEntryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SalesmanToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TransactionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NewInvoicePOSToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PurchaseEntryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReportsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SalesReportToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StockReportToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents VATReportToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CompanyInfoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UserManagementToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LogoutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButton1 As ToolStripButton
    Friend WithEvents MasterToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents CreditReportToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents pnlDashboard As Panel
    Friend WithEvents grpTrans As GroupBox
    Friend WithEvents lblTxnCount As Label
    Friend WithEvents grpSales As GroupBox
    Friend WithEvents lblDailySales As Label
    Friend WithEvents MySqlCommand1 As MySql.Data.MySqlClient.MySqlCommand
    Friend WithEvents grpStock As GroupBox
    Friend WithEvents lblLowStock As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents gridTopItems As DataGridView
    Friend WithEvents btnRefreshDash As Button
    Friend WithEvents PictureBox1 As PictureBox
End Class
