Partial Public Class frmSuccessModal

    Public SuccessMessage As String = "Operation Completed Successfully"

    Public Sub New(ByVal msg As String)
        InitializeComponent()
        SuccessMessage = msg
        ' InitializeComponent built lblMsg from the default SuccessMessage, so the label is set
        ' again from msg.
        lblMsg.Text = SuccessMessage
    End Sub

    ' Override OnLoad to focus button so Enter triggers it
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        btnOk.Focus()
    End Sub

End Class
