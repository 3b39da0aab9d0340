' Stands in for TextBox.PlaceholderText, which .NET Framework 4.8 lacks: a grey hint that shows
' while the box is empty and unfocused. Compiled by BelbeTor and, linked, by TortaLix.
Module modPlaceholder

    Public Sub SetPlaceholder(tb As TextBox, hint As String)
        Dim lbl As New Label With {.Text = hint, .ForeColor = Color.Gray, .BackColor = tb.BackColor, .Dock = DockStyle.Fill, .Cursor = Cursors.IBeam}
        Dim sync As EventHandler = Sub() lbl.Visible = (tb.Text = "" AndAlso Not tb.Focused)
        AddHandler lbl.Click, Sub() tb.Focus()
        AddHandler tb.TextChanged, sync
        AddHandler tb.GotFocus, sync
        AddHandler tb.LostFocus, sync
        tb.Controls.Add(lbl)
        sync(tb, EventArgs.Empty)
    End Sub

End Module
