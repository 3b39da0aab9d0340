Imports System.Windows.Forms
Imports System.Drawing
Imports MySql.Data.MySqlClient

''' <summary>
''' Borderless dialog that builds its whole UI and loads the variants inside the constructor, so the
''' database is queried when the form is created, before it is shown. The caller reads the Selected
''' fields only after ShowDialog returns OK.
''' </summary>
Public Class frmVariantPopup
    Inherits Form

    ''' <summary>
    ''' These three values keep their defaults of 0, empty and 0 unless a variant button is clicked.
    ''' After a cancel they still hold those defaults.
    ''' </summary>
    Public SelectedVariantID As Integer = 0
    Public SelectedVariantName As String = ""
    Public SelectedPrice As Decimal = 0

    Private _prodID As Integer
    Private _prodName As String

    Public Sub New(prodID As Integer, prodName As String)
        _prodID = prodID
        _prodName = prodName

        ' --- UI SETUP ---
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.ControlBox = False
        Me.Text = ""
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.FromArgb(40, 44, 52)
        Me.Size = New Size(500, 600)

        ' Apply Theme
        modTheme.ApplyTheme(Me)

        ' Header
        Dim pnlHeader As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(30, 33, 40)}
        Me.Controls.Add(pnlHeader)

        Dim lblTitle As New Label With {
            .Text = "Select Size for " & _prodName,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        pnlHeader.Controls.Add(lblTitle)
        modTheme.MakeDraggable(lblTitle) ' Enable dragging

        ' Close Button
        Dim btnClose As New Button With {
            .Text = "✖",
            .Dock = DockStyle.Right,
            .Width = 60,
            .FlatStyle = FlatStyle.Flat,
            .ForeColor = Color.White,
            .BackColor = Color.IndianRed,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        ' Cancel is set explicitly, so the caller can tell a dismissal apart from a choice.
        AddHandler btnClose.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        pnlHeader.Controls.Add(btnClose)

        ' Grid Area for Variants
        Dim flowVars As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20),
            .AutoScroll = True,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False
        }
        Me.Controls.Add(flowVars)
        ' Bringing the Fill panel to the front makes it dock last, so it takes only the space left
        ' below the 60-pixel header instead of sliding underneath it.
        flowVars.BringToFront()

        LoadVariants(flowVars)
    End Sub

    ''' <summary>
    ''' Adds one button per row in product_variants for _prodID. If ConnectDB fails, the Exit Sub
    ''' inside the Try still runs the Finally block, so DisconnectDB is called even though nothing
    ''' was opened, and no label is shown.
    ''' </summary>
    Private Sub LoadVariants(container As FlowLayoutPanel)
        Try
            If ConnectDB() = False Then Exit Sub

            ' Ordering by variant_id keeps the buttons in a stable top-to-bottom order each time
            ' the dialog opens.
            Dim sql As String = "SELECT variant_id, variant_name, sale_price FROM product_variants WHERE prod_id = @pid ORDER BY variant_id"
            Dim cmd As New MySqlCommand(sql, dbConn)
            cmd.Parameters.AddWithValue("@pid", _prodID)
            Dim rdr As MySqlDataReader = cmd.ExecuteReader()

            Dim found As Boolean = False
            While rdr.Read()
                found = True
                ' A NULL in any of these columns makes the typed getter throw, and the Catch
                ' reports it. Buttons added for earlier rows stay on screen.
                Dim vid As Integer = rdr.GetInt32("variant_id")
                Dim vName As String = rdr.GetString("variant_name")
                Dim vPrice As Decimal = rdr.GetDecimal("sale_price")

                ' For a row named "large" priced 12.5, the text reads "LARGE", a line break, then
                ' "AED 12.50". The width of 440 fits inside the 500-pixel form minus 20 padding on
                ' each side. The Tag carries the id, name and price, so a click needs no second
                ' query.
                Dim btn As New Button With {
                    .Text = vName.ToUpper() & vbCrLf & "AED " & vPrice.ToString("N2"),
                    .Size = New Size(440, 90),
                    .Margin = New Padding(0, 0, 0, 15),
                    .FlatStyle = FlatStyle.Flat,
                    .BackColor = Color.FromArgb(60, 100, 200),
                    .ForeColor = Color.White,
                    .Font = New Font("Segoe UI", 16, FontStyle.Bold),
                    .Cursor = Cursors.Hand,
                    .Tag = New With {.id = vid, .name = vName, .price = vPrice}
                }
                btn.FlatAppearance.BorderSize = 0
                AddHandler btn.Click, AddressOf Variant_Click
                container.Controls.Add(btn)
            End While
            rdr.Close()

            ' Only when the reader returned no rows at all does the grey message replace the
            ' buttons.
            If Not found Then
                container.Controls.Add(New Label() With {.Text = "No variants found for this item.", .ForeColor = Color.Gray, .AutoSize = True, .Font = New Font("Segoe UI", 12)})
            End If
        Catch ex As Exception
            MsgBox("Error loading variants: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' The Tag is typed as Object, so data.id, data.name and data.price are resolved by late
    ''' binding at run time against the anonymous type built in LoadVariants. Those member names
    ''' must stay in step with it.
    ''' </summary>
    Private Sub Variant_Click(sender As Object, e As EventArgs)
        Dim btn = DirectCast(sender, Button)
        Dim data = btn.Tag
        SelectedVariantID = data.id
        SelectedVariantName = data.name
        SelectedPrice = data.price
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
