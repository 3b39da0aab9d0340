<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPOS
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.leftpanel = New System.Windows.Forms.Panel()
        Me.centerpanel = New System.Windows.Forms.Panel()
        Me.rightpanel = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'leftpanel
        '
        Me.leftpanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.leftpanel.Name = "leftpanel"
        Me.leftpanel.TabIndex = 0
        '
        'centerpanel
        '
        Me.centerpanel.BackColor = System.Drawing.Color.White
        Me.centerpanel.Name = "centerpanel"
        Me.centerpanel.TabIndex = 1
        '
        'rightpanel
        '
        Me.rightpanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.rightpanel.Name = "rightpanel"
        Me.rightpanel.TabIndex = 2
        '
        'frmPOS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1024, 749)
        Me.Controls.Add(Me.centerpanel)
        Me.Controls.Add(Me.rightpanel)
        Me.Controls.Add(Me.leftpanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.Name = "frmPOS"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents leftpanel As Panel
    Friend WithEvents centerpanel As Panel
    Friend WithEvents rightpanel As Panel

    Private leftFP1 As FlowLayoutPanel

    Private leftFP2 As FlowLayoutPanel

    Private leftFP3 As FlowLayoutPanel

    Private leftFP4 As FlowLayoutPanel

    Private leftFP3A As FlowLayoutPanel

    Private leftFP3C As FlowLayoutPanel

    Private leftFP3B As Panel

    Private rightFP1 As Panel

    Private rightFP2 As FlowLayoutPanel

    Private rightFP3 As FlowLayoutPanel

    Private rightFP3A As FlowLayoutPanel

    Private rightFP3B As FlowLayoutPanel

    Private rightFP3C As FlowLayoutPanel

    Private centerFP1 As Panel

    Private centerFP2 As FlowLayoutPanel

    Private centerFP3 As FlowLayoutPanel

    Private leftFP4A As FlowLayoutPanel

    Private leftFP4B As FlowLayoutPanel

    Private btnCartRemove As Button

    Private btnCartPrice As Button

    Private btnCartNote As Button

    Private btnCartPlus As Button

    Private btnCartMinus As Button

    Private btnNewBill As Button

    Private btnSendKOT As Button

    Private btnKOTList As Button

    Private btnPayment As Button

    Private btnQuickSettle As Button

    Private btnSettlePrint As Button

    Private btnSettleMode As Button

    Private lblLastBillAmount As Label

    Private txtSearchProduct As TextBox

    Private lblCenterDate As Label
    Private lblCenterCategoryList As Label
    Private lblCenterTime As Label
    Private WithEvents tmrPOSClock As Timer
    Private WithEvents tmrQuickDetails As Timer
    Private pnlQuickDetails As Panel
    Private pnlSettleMode As Panel
    Private lblQuickDetails As Label
    Private btnPrevCat As Button
    Private btnNextCat As Button
    Private btnPrevProd As Button
    Private btnNextProd As Button
    Private btnTakeaway As Button
    Private btnDinin As Button
    Private btnDelivery As Button
    Private btnOnline As Button
    Private btnSelectCustomer As Button
    Private btnSelectTable As Button
    Private lblCustName As Label
    Private lblCustPhone As Label
    Private lblCustAddress As Label
    Private lblKOT As Label
    Private lblTableName As Label

    Private lblServiceMode As Label

    Private txtProdSearch As TextBox

    Private txtQty As TextBox

    Private btnAddProd As Button

    Private cartGrid As DataGridView

    Private cartScroll As VScrollBar

    Private lblItemsTotal As Label

    Private lblDiscount As Label

    Private lblVAT As Label

    Private lblGrandTotal As Label

    Private btnDiscount As Button
End Class
