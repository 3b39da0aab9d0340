Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Builds its buttons from a caller-supplied DataTable that must have variant_name and sale_price
''' columns. The controls are created in the Load handler, not in the constructor.
''' </summary>
Public Class frmVariantSelection
    Public SelectedVariant As String = ""
    Public SelectedPrice As Decimal = 0

    ''' <summary>
    ''' Holds the caller's table until Load runs. Its rows are read only when the layout is built
    ''' and again on each click.
    ''' </summary>
    Private _variants As DataTable
    Private flowMain As FlowLayoutPanel

    Public Sub New(dt As DataTable)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        _variants = dt
    End Sub

    Private Sub frmVariantSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Select Size / Variant"
        Me.Size = New Size(400, 300)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ControlBox = False

        SetupLayout()
        modTheme.ApplyTheme(Me)
    End Sub

    Private Sub SetupLayout()
        Dim lblTitle As New Label()
        lblTitle.Text = "Select Variant:"
        lblTitle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 40
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(lblTitle)

        flowMain = New FlowLayoutPanel()
        flowMain.Dock = DockStyle.Fill
        flowMain.Padding = New Padding(10)
        flowMain.AutoScroll = True
        Me.Controls.Add(flowMain)
        flowMain.BringToFront()

        ' An empty table produces no variant buttons, leaving only the title and Cancel. A DBNull
        ' sale_price makes Convert.ToDecimal throw here, during Load.
        For Each row As DataRow In _variants.Rows
            Dim btn As New Button()
            Dim vname As String = row("variant_name").ToString()
            Dim vprice As Decimal = Convert.ToDecimal(row("sale_price"))

            ' For a row named "Small" priced 8, the text is "Small", a line break, then "AED
            ' 8.00". The name is shown as stored.
            btn.Text = vname & vbCrLf & "AED " & vprice.ToString("N2")
            btn.Size = New Size(170, 80)
            btn.Margin = New Padding(5)
            btn.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            btn.FlatStyle = FlatStyle.Flat
            btn.BackColor = Color.White

            btn.Cursor = Cursors.Hand
            ' The DataRow itself is kept in the Tag, so the click handler reads the name and price
            ' from the row at click time.
            btn.Tag = row

            AddHandler btn.Click, Sub(s, ev)
                                      Dim b = DirectCast(s, Button)
                                      Dim r = DirectCast(b.Tag, DataRow)

                                      SelectedVariant = r("variant_name").ToString()
                                      SelectedPrice = Convert.ToDecimal(r("sale_price"))
                                      Me.DialogResult = DialogResult.OK
                                      Me.Close()
                                  End Sub

            flowMain.Controls.Add(btn)
        Next

        Dim btnCancel As New Button()
        btnCancel.Text = "CANCEL"
        btnCancel.Dock = DockStyle.Bottom
        btnCancel.Height = 40
        btnCancel.BackColor = Color.IndianRed
        btnCancel.ForeColor = Color.White
        btnCancel.FlatStyle = FlatStyle.Flat
        ' Closing a modal form without setting a result returns Cancel, so SelectedVariant and
        ' SelectedPrice keep their empty and 0 defaults.
        AddHandler btnCancel.Click, Sub() Me.Close()
        Me.Controls.Add(btnCancel)
    End Sub
End Class
