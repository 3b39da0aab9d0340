Imports System.ComponentModel

Public Class frmBarcodeLabelOptions
    Inherits Form
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ProductionDate As String = ""
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ExpiryDate As String = ""
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IncludeProduction As Boolean = False
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IncludeExpiry As Boolean = False
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IncludePrice As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The dialog returns its choices through these properties, so the caller reads them only after
    ''' an OK result. A date string is written only when its box is ticked. Otherwise it keeps its
    ''' earlier value, which is an empty string on a new form. Dates use the dd/MM/yyyy pattern, so
    ''' a picker on 5 March gives "05/03/" followed by the four-digit year.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        Me.IncludeProduction = chkProduction.Checked
        Me.IncludeExpiry = chkExpiry.Checked
        Me.IncludePrice = chkPrice.Checked

        If Me.IncludeProduction Then Me.ProductionDate = dtpProduction.Value.ToString("dd/MM/yyyy")
        If Me.IncludeExpiry Then Me.ExpiryDate = dtpExpiry.Value.ToString("dd/MM/yyyy")
        ' On a form shown with ShowDialog, setting DialogResult closes it and returns OK to the
        ' caller.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
