Imports MySql.Data.MySqlClient

Partial Public Class frmVanCreditReport
    Inherits Form

    ''' <summary>
    ''' Builds the whole layout in code at load time, then fills it, so the label and grid must
    ''' exist before LoadCreditData writes to them.
    ''' </summary>
    Private Sub frmVanCreditReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1. Theme
        ApplyTheme(Me)
        Me.Text = "Van Sales Credit Report"
        ' Overrides the designer's 800x450 client size with a larger window.
        Me.Size = New Size(950, 600)
        Me.BackColor = Color.WhiteSmoke
        Me.StartPosition = FormStartPosition.CenterScreen

        ' 2. Header Panel
        Dim pnlHeader As New Panel()
        pnlHeader.Dock = DockStyle.Top
        pnlHeader.Height = 80
        pnlHeader.BackColor = Color.FromArgb(0, 120, 215)
        Me.Controls.Add(pnlHeader)

        ' Title
        Dim lblTitle As New Label()
        lblTitle.Text = "VAN CREDIT LEDGER"
        lblTitle.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        lblTitle.ForeColor = Color.White
        lblTitle.Location = New Point(20, 25)
        lblTitle.AutoSize = True
        pnlHeader.Controls.Add(lblTitle)

        ' Total Label (Top Right)
        lblTotalPending = New Label()
        lblTotalPending.Text = "Total Credit Given: 0.00 AED"
        lblTotalPending.Font = New Font("Segoe UI", 14, FontStyle.Bold)
        lblTotalPending.ForeColor = Color.Gold
        lblTotalPending.Location = New Point(450, 27)
        lblTotalPending.AutoSize = True
        ' Top-right anchoring keeps the total pinned to the header's right edge when the form is
        ' resized.
        lblTotalPending.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlHeader.Controls.Add(lblTotalPending)

        ' 3. Grid Setup
        gridCredit = New DataGridView()
        gridCredit.Dock = DockStyle.Fill
        gridCredit.BackgroundColor = Color.White
        gridCredit.AllowUserToAddRows = False
        gridCredit.ReadOnly = True
        gridCredit.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCredit.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridCredit.EnableHeadersVisualStyles = False

        ' Header Style
        gridCredit.ColumnHeadersHeight = 40
        gridCredit.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 50, 60)
        gridCredit.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridCredit.DefaultCellStyle.Font = New Font("Segoe UI", 10)

        Me.Controls.Add(gridCredit)
        ' Bringing the Fill-docked grid to the front makes it take only the space left below the
        ' Top-docked header instead of sliding under it.
        gridCredit.BringToFront()

        ' 4. Load Data
        LoadCreditData()
    End Sub

    Private Sub LoadCreditData()
        Try
            ' When ConnectDB returns False nothing loads, so the grid stays empty and the header
            ' keeps "0.00".
            If ConnectDB() Then
                ' Query: Who owes us money?
                Dim sql As String = "SELECT i.invoice_id as 'Bill #', i.invoice_date as 'Date', v.van_name as 'Van Route', c.name as 'Customer', i.total_amount as 'Total Bill', i.cash_amt as 'Cash Paid', i.card_amt as 'Card Paid', i.credit_amt as 'Credit Given' FROM sales_invoices i JOIN vans v ON i.van_id = v.van_id JOIN customers c ON i.cust_id = c.cust_id WHERE i.credit_amt > 0 ORDER BY i.invoice_date DESC"

                Dim dt As New DataTable()
                Dim da As New MySqlDataAdapter(sql, dbConn)
                da.Fill(dt)

                ' The grid's column headers come straight from the SQL aliases.
                gridCredit.DataSource = dt

                ' Calculate Total
                Dim total As Double = 0
                For Each row As DataRow In dt.Rows
                    ' This reads the "Credit Given" alias, so renaming it in the query breaks the
                    ' sum; the credit_amt > 0 filter keeps NULLs out, so the conversion never gets
                    ' DBNull. Example: rows of 120.50 and 79.50 give 200.00.
                    total += Convert.ToDouble(row("Credit Given"))
                Next
                ' "N2" uses the current culture, so 1234.5 shows as "1,234.50" under an English
                ' culture.
                lblTotalPending.Text = "Total Credit Given: " & total.ToString("N2") & " AED"
            End If
        Catch ex As Exception
            ' On any failure the label keeps its previous text.
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub
End Class
