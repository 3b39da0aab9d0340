Imports System.Drawing
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

''' <summary>
''' Lists the dining tables as buttons so the user can pick one; the picked table's ID and name are
''' left in the public fields for the caller to read after the dialog closes.
''' </summary>
Public Class frmTableLookup
    Inherits Form

    ''' <summary>
    ''' Stays 0 and SelectedTableName stays empty unless a table button is clicked.
    ''' </summary>
    Public SelectedTableID As Integer = 0
    Public SelectedTableName As String = ""
    Private _excludeBusy As Boolean
    Private _selectBusyOnly As Boolean
    Private _currentTableId As Integer
    Private flowMain As FlowLayoutPanel

    ''' <summary>
    ''' The two flags filter on busy state: excludeBusy alone lists only free tables, selectBusyOnly
    ''' alone lists only busy ones, neither lists all, and both together list nothing, so the
    ''' empty-list label shows.
    ''' </summary>
    Public Sub New(excludeBusy As Boolean, Optional selectBusyOnly As Boolean = False, Optional currentTableId As Integer = 0)
        MyBase.New()
        _excludeBusy = excludeBusy
        _selectBusyOnly = selectBusyOnly
        _currentTableId = currentTableId

        ' The title depends only on excludeBusy, so with selectBusyOnly alone it still reads as a
        ' merge selection.
        Me.Text = If(_excludeBusy, "Select Target Free Table", "Select Target Merge Table")
        Me.Size = New Size(600, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.FromArgb(240, 242, 245)

        ' Header
        Dim headerPanel As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(41, 128, 185)}
        Me.Controls.Add(headerPanel)

        Dim lblHeader As New Label With {.Text = If(_excludeBusy, "👉 SELECT TARGET FREE TABLE", "🔀 SELECT TARGET MERGE TABLE"), .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Location = New Point(20, 18), .AutoSize = True}
        headerPanel.Controls.Add(lblHeader)

        flowMain = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .Padding = New Padding(20)
        }
        Me.Controls.Add(flowMain)
        ' Puts the Fill panel in front of the header so the header's 60 pixels are reserved first
        ' and the panel fills only the rest instead of sliding under it.
        flowMain.BringToFront()

        LoadTables()
    End Sub

    Private Sub LoadTables()
        ' Clearing first means a repeat call replaces the buttons rather than adding to them.
        flowMain.Controls.Clear()
        Try
            ' If ConnectDB returns False, nothing is listed and no message is shown, but the
            ' Finally block still calls DisconnectDB.
            If ConnectDB() Then
                ' Query all tables, joining with active KOT to check if they are currently merge/busy tables
                Dim query As String = "SELECT t.table_id, t.table_name, m.kot_id FROM dining_tables t LEFT JOIN restaurant_kot_master m ON t.table_id = m.table_id WHERE t.table_id <> @current"
                Dim dt As New DataTable()
                Using cmd As New MySqlCommand(query, dbConn)
                    ' Leaves out the table passed as currentTableId.
                    cmd.Parameters.AddWithValue("@current", _currentTableId)
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using

                For Each r As DataRow In dt.Rows
                    Dim tableId As Integer = r("table_id")
                    Dim tableName As String = r("table_name").ToString()
                    ' A table counts as busy whenever the left join finds any
                    ' restaurant_kot_master row for it; the query applies no status filter.
                    Dim isBusy As Boolean = Not IsDBNull(r("kot_id"))

                    ' Busy and free rows are skipped here rather than in SQL, so the query is the
                    ' same for every mode.
                    If _excludeBusy AndAlso isBusy Then Continue For
                    If _selectBusyOnly AndAlso Not isBusy Then Continue For

                    Dim btn As New Button()
                    btn.Text = tableName & If(isBusy, vbCrLf & "(Merge KOT)", "")
                    btn.Size = New Size(110, 80)
                    btn.Margin = New Padding(8)
                    btn.BackColor = If(isBusy, Color.FromArgb(155, 89, 182), Color.FromArgb(46, 204, 113))
                    btn.ForeColor = Color.White
                    btn.FlatStyle = FlatStyle.Flat
                    btn.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                    btn.Cursor = Cursors.Hand
                    ' The click handler reads the table ID and name back from this row, so no
                    ' lookup is needed at selection time.
                    btn.Tag = r ' Store row for processing on click

                    With btn
                        .FlatAppearance.BorderSize = 0
                        AddHandler .Click, AddressOf SelectButton_Click
                    End With
                    flowMain.Controls.Add(btn)
                Next

                ' Zero buttons can mean no other tables, all of them filtered out, or both flags
                ' set.
                If flowMain.Controls.Count = 0 Then
                    Dim lblEmpty As New Label With {.Text = "No suitable tables found.", .Size = New Size(500, 50), .ForeColor = Color.Gray, .Font = New Font("Segoe UI", 11, FontStyle.Italic), .TextAlign = ContentAlignment.MiddleCenter}
                    flowMain.Controls.Add(lblEmpty)
                End If
            End If
        Catch ex As Exception
            MsgBox("Error listing tables: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        Finally
            DisconnectDB()
        End Try
    End Sub

    Private Sub SelectButton_Click(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)
        Dim r As DataRow = CType(btn.Tag, DataRow)

        ' Relies on implicit conversion of the database value to Integer.
        Me.SelectedTableID = r("table_id")
        Me.SelectedTableName = r("table_name").ToString()

        ' Setting OK before Close lets a ShowDialog caller tell a real pick from closing the
        ' window, which leaves the result as Cancel.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
