<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmPOS
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' LastPopupTime starts at DateTime.MinValue, so any time measured from it is huge until it is
    ''' first assigned.
    ''' </summary>
    Dim LastPopupTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' The dictionary uses the default ordinal comparer, so keys that differ only in letter case
    ''' are separate entries, and Add throws on a duplicate key.
    ''' </summary>
    Private ProductCache As New Dictionary(Of String, DataRow)

    Private CurrentEditingInvoiceID As Integer = 0 ' 0 means New Invoice

    ''' <summary>
    ''' VAT is held as a Decimal to avoid binary rounding: a subtotal of 200.00 gives 10.00 VAT and
    ''' a 210.00 total. The "VAT (5%):" caption on Label7 is fixed text and does not follow this
    ''' constant.
    ''' </summary>
    Const VAT_RATE As Decimal = 0.05D
    ''' <summary>
    ''' These Shared fields belong to the class rather than to one form, so other forms can read
    ''' them without a reference. They keep their values across invoices until they are assigned
    ''' again.
    ''' </summary>
    Public Shared FinalCashTendered As Decimal = 0D
    Public Shared FinalCardTendered As Decimal = 0D

    Public Shared FinalChangeAmount As Decimal = 0D
    Public Shared PrintReceiptOnSave As Boolean = True
    Private SendWhatsAppOnSave As Boolean = False ' State variable for Share button

    ''' <summary>
    ''' InitializeComponent never creates these buttons, so they stay Nothing until assigned.
    ''' Without WithEvents, their events must be wired with AddHandler.
    ''' </summary>
    Private btnHistory As Button
    Private btnDeleteBill As Button
    Private btnOtherCharges As Button
    Private btnClose As Button ' Close button
    Private btnSalesReturn As Button
    Private btncashdrawer As Button
    Private btnPayment As Button
    Private btnSaveShare As Button
    Private btnQuickPay As Button

    Private btnModeCash As Button
    Private btnModeCard As Button
    Private btnModeCredit As Button
    Private btnProdSearch As Button

    ''' <summary>
    ''' Held in upper case, unlike the combo items Cash, Credit and Card. VB's default binary string
    ''' comparison is case-sensitive.
    ''' </summary>
    Private SelectedPayMode As String = "CASH" ' Default State
    Private lblRoundOff As Label
    Private lblOtherCharges As Label
    Private lblAdjustedTotal As Label
    Private currentOtherCharges As Decimal = 0D ' Holds the charge amount
    Private CurrentInvoiceNoToPrint As String = ""
    Private CurrentBillRemark As String = "" ' Variable to hold the remark before saving

    Private btnCustSearch As Button ' Button for Customer lookup

    Private btnQuickPurch As Button
    Private lblCustBalance As Label

    Private lblClock As Label

    Private IsA4PrintScheduled As Boolean = False

    ''' <summary>
    ''' InitializeComponent must run first, because it creates every designer control this form
    ''' uses.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' When disposing is False (the finalizer path), the component container is left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Because this sits in Finally, the base form is disposed even if components.Dispose
            ' throws.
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
        Label1 = New System.Windows.Forms.Label()
        lblInvoiceNo = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        lblDate = New System.Windows.Forms.Label()
        Label3 = New System.Windows.Forms.Label()
        cmbCustomer = New System.Windows.Forms.ComboBox()
        Label4 = New System.Windows.Forms.Label()
        cmbSalesman = New System.Windows.Forms.ComboBox()
        Label5 = New System.Windows.Forms.Label()
        txtBarcode = New System.Windows.Forms.TextBox()
        txtQty = New System.Windows.Forms.TextBox()
        gridCart = New System.Windows.Forms.DataGridView()
        Label6 = New System.Windows.Forms.Label()
        lblSubTotal = New System.Windows.Forms.Label()
        Label7 = New System.Windows.Forms.Label()
        lblVAT = New System.Windows.Forms.Label()
        Label8 = New System.Windows.Forms.Label()
        lblGrandTotal = New System.Windows.Forms.Label()
        btnSave = New System.Windows.Forms.Button()
        btnRemove = New System.Windows.Forms.Button()
        cmbPaymentType = New System.Windows.Forms.ComboBox()
        chkPrintA4 = New System.Windows.Forms.CheckBox()
        colID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colCode = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colUnit = New System.Windows.Forms.DataGridViewButtonColumn()
        colPrice = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colQty = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colTotal = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(gridCart, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(28, 34)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(67, 15)
        Label1.TabIndex = 0
        Label1.Text = "Invoice No:"
        ' 
        ' lblInvoiceNo
        ' 
        lblInvoiceNo.AutoSize = True
        lblInvoiceNo.Location = New System.Drawing.Point(101, 34)
        lblInvoiceNo.Name = "lblInvoiceNo"
        lblInvoiceNo.Size = New System.Drawing.Size(33, 15)
        lblInvoiceNo.TabIndex = 0
        lblInvoiceNo.Text = "NEW"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(185, 34)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(34, 15)
        Label2.TabIndex = 0
        Label2.Text = "Date:"
        ' 
        ' lblDate
        ' 
        lblDate.AutoSize = True
        lblDate.Location = New System.Drawing.Point(246, 34)
        lblDate.Name = "lblDate"
        lblDate.Size = New System.Drawing.Size(74, 15)
        lblDate.TabIndex = 0
        lblDate.Text = "Current Date"
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New System.Drawing.Point(364, 34)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(62, 15)
        Label3.TabIndex = 0
        Label3.Text = "Customer:"
        ' 
        ' cmbCustomer
        ' 
        cmbCustomer.FormattingEnabled = True
        cmbCustomer.Location = New System.Drawing.Point(442, 31)
        cmbCustomer.Name = "cmbCustomer"
        cmbCustomer.Size = New System.Drawing.Size(121, 23)
        cmbCustomer.TabIndex = 1
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New System.Drawing.Point(569, 34)
        Label4.Name = "Label4"
        Label4.Size = New System.Drawing.Size(60, 15)
        Label4.TabIndex = 0
        Label4.Text = "Salesman:"
        ' 
        ' cmbSalesman
        ' 
        cmbSalesman.FormattingEnabled = True
        cmbSalesman.Location = New System.Drawing.Point(644, 31)
        cmbSalesman.Name = "cmbSalesman"
        cmbSalesman.Size = New System.Drawing.Size(121, 23)
        cmbSalesman.TabIndex = 1
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New System.Drawing.Point(28, 71)
        Label5.Name = "Label5"
        Label5.Size = New System.Drawing.Size(104, 15)
        Label5.TabIndex = 0
        Label5.Text = "Scan Barcode (F2):"
        ' 
        ' txtBarcode
        ' 
        txtBarcode.Font = New System.Drawing.Font("Segoe UI", 14F)
        txtBarcode.Location = New System.Drawing.Point(153, 62)
        txtBarcode.Name = "txtBarcode"
        txtBarcode.Size = New System.Drawing.Size(322, 32)
        txtBarcode.TabIndex = 2
        ' 
        ' txtQty
        ' 
        txtQty.Location = New System.Drawing.Point(509, 71)
        txtQty.Name = "txtQty"
        txtQty.Size = New System.Drawing.Size(77, 23)
        txtQty.TabIndex = 2
        txtQty.Text = "1"
        ' 
        ' gridCart
        ' 
        gridCart.AllowUserToAddRows = False
        gridCart.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridCart.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        gridCart.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {colID, colCode, colName, colUnit, colPrice, colQty, colTotal})
        gridCart.Location = New System.Drawing.Point(12, 109)
        gridCart.Name = "gridCart"
        gridCart.Size = New System.Drawing.Size(831, 291)
        gridCart.TabIndex = 3
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New System.Drawing.Point(53, 413)
        Label6.Name = "Label6"
        Label6.Size = New System.Drawing.Size(81, 15)
        Label6.TabIndex = 0
        Label6.Text = "Total Excl VAT:"
        ' 
        ' lblSubTotal
        ' 
        lblSubTotal.AutoSize = True
        lblSubTotal.Location = New System.Drawing.Point(153, 413)
        lblSubTotal.Name = "lblSubTotal"
        lblSubTotal.Size = New System.Drawing.Size(28, 15)
        lblSubTotal.TabIndex = 0
        lblSubTotal.Text = "0.00"
        ' 
        ' Label7
        ' 
        Label7.AutoSize = True
        Label7.Location = New System.Drawing.Point(51, 444)
        Label7.Name = "Label7"
        Label7.Size = New System.Drawing.Size(56, 15)
        Label7.TabIndex = 0
        Label7.Text = "VAT (5%):"
        ' 
        ' lblVAT
        ' 
        lblVAT.AutoSize = True
        lblVAT.Location = New System.Drawing.Point(151, 444)
        lblVAT.Name = "lblVAT"
        lblVAT.Size = New System.Drawing.Size(28, 15)
        lblVAT.TabIndex = 0
        lblVAT.Text = "0.00"
        ' 
        ' Label8
        ' 
        Label8.AutoSize = True
        Label8.Location = New System.Drawing.Point(51, 472)
        Label8.Name = "Label8"
        Label8.Size = New System.Drawing.Size(85, 15)
        Label8.TabIndex = 0
        Label8.Text = "GRAND TOTAL:"
        ' 
        ' lblGrandTotal
        ' 
        lblGrandTotal.AutoSize = True
        lblGrandTotal.Font = New System.Drawing.Font("Segoe UI", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblGrandTotal.ForeColor = System.Drawing.Color.DarkRed
        lblGrandTotal.Location = New System.Drawing.Point(141, 459)
        lblGrandTotal.Name = "lblGrandTotal"
        lblGrandTotal.Size = New System.Drawing.Size(83, 45)
        lblGrandTotal.TabIndex = 0
        lblGrandTotal.Text = "0.00"
        ' 
        ' btnSave
        ' 
        btnSave.BackColor = System.Drawing.Color.FromArgb(CByte(255), CByte(224), CByte(192))
        btnSave.Font = New System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        btnSave.ForeColor = System.Drawing.Color.Maroon
        btnSave.Location = New System.Drawing.Point(669, 444)
        btnSave.Name = "btnSave"
        btnSave.Size = New System.Drawing.Size(174, 60)
        btnSave.TabIndex = 4
        btnSave.Text = "PAY & PRINT (F12)"
        btnSave.UseVisualStyleBackColor = False
        ' 
        ' btnRemove
        ' 
        btnRemove.BackColor = System.Drawing.Color.FromArgb(CByte(255), CByte(224), CByte(192))
        btnRemove.Font = New System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        btnRemove.ForeColor = System.Drawing.Color.Maroon
        btnRemove.Location = New System.Drawing.Point(442, 444)
        btnRemove.Name = "btnRemove"
        btnRemove.Size = New System.Drawing.Size(174, 60)
        btnRemove.TabIndex = 4
        btnRemove.Text = "Remove Item (Del)"
        btnRemove.UseVisualStyleBackColor = False
        ' 
        ' cmbPaymentType
        ' 
        cmbPaymentType.FormattingEnabled = True
        cmbPaymentType.Items.AddRange(New Object() {"Cash", "Credit", "Card"})
        cmbPaymentType.Location = New System.Drawing.Point(669, 416)
        cmbPaymentType.Name = "cmbPaymentType"
        cmbPaymentType.Size = New System.Drawing.Size(174, 23)
        cmbPaymentType.TabIndex = 5
        cmbPaymentType.Text = "cash"
        ' 
        ' chkPrintA4
        ' 
        chkPrintA4.AutoSize = True
        chkPrintA4.Location = New System.Drawing.Point(543, 416)
        chkPrintA4.Name = "chkPrintA4"
        chkPrintA4.Size = New System.Drawing.Size(73, 19)
        chkPrintA4.TabIndex = 6
        chkPrintA4.Text = "Print A4?"
        chkPrintA4.UseVisualStyleBackColor = True
        ' 
        ' colID
        ' 
        colID.HeaderText = "Column1"
        colID.Name = "colID"
        colID.Visible = False
        ' 
        ' colCode
        ' 
        colCode.HeaderText = "Item Code"
        colCode.Name = "colCode"
        ' 
        ' colName
        ' 
        colName.HeaderText = "Item Name"
        colName.Name = "colName"
        ' 
        ' colUnit
        ' 
        colUnit.HeaderText = "Unit"
        colUnit.Name = "colUnit"
        colUnit.Resizable = DataGridViewTriState.[True]
        colUnit.SortMode = DataGridViewColumnSortMode.Automatic
        ' 
        ' colPrice
        ' 
        colPrice.HeaderText = "Price"
        colPrice.Name = "colPrice"
        ' 
        ' colQty
        ' 
        colQty.HeaderText = "Qty"
        colQty.Name = "colQty"
        ' 
        ' colTotal
        ' 
        colTotal.HeaderText = "Total"
        colTotal.Name = "colTotal"
        ' 
        ' frmPOS
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(7F, 15F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(855, 524)
        Controls.Add(chkPrintA4)
        Controls.Add(cmbPaymentType)
        Controls.Add(btnRemove)
        Controls.Add(btnSave)
        Controls.Add(gridCart)
        Controls.Add(txtQty)
        Controls.Add(txtBarcode)
        Controls.Add(cmbSalesman)
        Controls.Add(cmbCustomer)
        Controls.Add(lblInvoiceNo)
        Controls.Add(lblDate)
        Controls.Add(Label4)
        Controls.Add(Label3)
        Controls.Add(Label2)
        Controls.Add(Label5)
        Controls.Add(lblGrandTotal)
        Controls.Add(lblVAT)
        Controls.Add(lblSubTotal)
        Controls.Add(Label8)
        Controls.Add(Label7)
        Controls.Add(Label6)
        Controls.Add(Label1)
        KeyPreview = True
        Name = "frmPOS"
        Text = "POS Terminal"
        WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(gridCart, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    ''' <summary>
    ''' WithEvents lets the designer controls bind handlers through Handles clauses.
    ''' </summary>
    Friend WithEvents Label1 As Label
    Friend WithEvents lblInvoiceNo As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents lblDate As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents cmbCustomer As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents cmbSalesman As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtBarcode As TextBox
    Friend WithEvents txtQty As TextBox
    Friend WithEvents gridCart As DataGridView
    Friend WithEvents colID As DataGridViewTextBoxColumn
    Friend WithEvents colCode As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colPrice As DataGridViewTextBoxColumn
    Friend WithEvents colQty As DataGridViewTextBoxColumn
    Friend WithEvents colTotal As DataGridViewTextBoxColumn
    Friend WithEvents Label6 As Label
    Friend WithEvents lblSubTotal As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents lblVAT As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents lblGrandTotal As Label
    Friend WithEvents btnSave As Button
    Friend WithEvents btnRemove As Button
    Friend WithEvents cmbPaymentType As ComboBox
    Friend WithEvents chkPrintA4 As CheckBox
    Friend WithEvents colUnit As DataGridViewButtonColumn
End Class
