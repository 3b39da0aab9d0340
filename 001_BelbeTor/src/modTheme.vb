Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Restyles Windows Forms forms with one shared palette and builds borderless, always-on-top modal
''' dialogs entirely in code. ApplyTheme sets form-level properties and passes each top-level
''' control to ApplyStyleToControl. ApplyStyleToControl picks a style by control type and recurses
''' only into panels, group boxes and tab controls. Every dialog uses the same dark header strip,
''' made draggable through MakeDraggable and the two user32 imports. Each dialog blocks in
''' ShowDialog until a button sets DialogResult and closes it, and only then calls RefocusScanner.
''' The public color fields are read when styling happens, so reassigning them affects only forms
''' and dialogs built afterwards.
''' </summary>
Module modTheme

    ''' <summary>
    ''' ReleaseCapture and SendMessage are used only by MakeDraggable; both are declared as Subs, so
    ''' their return values are discarded.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Sub ReleaseCapture()
    End Sub

    <DllImport("user32.dll")>
    Private Sub SendMessage(hWnd As IntPtr, Msg As Integer, wParam As Integer, lParam As Integer)
    End Sub

    ' --- Theme Colors ---
    Public DarkColor As Color = Color.FromArgb(40, 44, 52)
    ''' <summary>
    ''' Shared accent color: button backgrounds, grid selection and group box text all read it at
    ''' styling time.
    ''' </summary>
    Public BlueColor As Color = Color.FromArgb(0, 120, 215)
    Public LightColor As Color = Color.WhiteSmoke
    Public GrayText As Color = Color.FromArgb(100, 100, 100)

    ''' <summary>
    ''' Only the form's direct children are handed on. Deeper controls are reached only through the
    ''' container branch of ApplyStyleToControl, so controls inside a UserControl keep their own
    ''' look.
    ''' </summary>
    Public Sub ApplyTheme(ByVal f As Form)
        ' Main Form Style
        f.BackColor = Color.White
        ' Controls that have not set their own font inherit this one, because Font is an ambient
        ' property.
        f.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        f.FormBorderStyle = FormBorderStyle.FixedSingle
        f.StartPosition = FormStartPosition.CenterScreen

        ' --- MDI SUPPORT ---
        ' If this form is inside a parent (MDI), fill the available space
        If f.MdiParent IsNot Nothing Then
            ' This overrides the FixedSingle set above, so MdiParent must already be assigned when
            ' ApplyTheme runs; otherwise the form keeps its border and is not docked.
            f.FormBorderStyle = FormBorderStyle.None ' Remove borders when inside parent
            ' Docked, an MDI child loops in Mono's MDI layout: there it fills the area maximised.
            If Type.GetType("Mono.Runtime") Is Nothing Then f.Dock = DockStyle.Fill Else f.WindowState = FormWindowState.Maximized ' Fill the MDI area
            ' Maximising there scrolls an AutoScroll child to its end (Settings showed blank): back to the top once shown.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then AddHandler f.Shown, Sub() f.AutoScrollPosition = Point.Empty
        End If

        ' Loop through all controls
        For Each c As Control In f.Controls
            ApplyStyleToControl(c)
        Next
    End Sub

    ''' <summary>
    ''' The branches are exclusive, so a control gets at most one style. Types not listed, such as
    ''' CheckBox, are left untouched and are not searched for children.
    ''' </summary>
    Private Sub ApplyStyleToControl(ByVal c As Control)
        ' Buttons
        If TypeOf c Is Button Then
            Dim btn As Button = CType(c, Button)
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
            btn.BackColor = BlueColor
            btn.ForeColor = Color.White
            btn.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            btn.Cursor = Cursors.Hand

            ' Special Button Logic based on Text
            If btn.Text.ToUpper().Contains("DELETE") Or btn.Text.ToUpper().Contains("REMOVE") Then
                ' Matching uses upper-cased caption substrings. For example, "Remove Item" turns
                ' red and "Cancel Sale" turns gray. A caption containing both DELETE and CLEAR
                ' stays red, because this branch is tested first.
                btn.BackColor = Color.IndianRed
            ElseIf btn.Text.ToUpper().Contains("CLEAR") Or btn.Text.ToUpper().Contains("CANCEL") Then
                btn.BackColor = Color.Gray
            End If

            ' Labels
        ElseIf TypeOf c Is Label Then
            Dim lbl As Label = CType(c, Label)
            ' The cutoff is strict: a 14-point heading gets DarkColor, while text of 12 points or
            ' less gets the dimmer (64, 64, 64).
            If lbl.Font.Size > 12 Then lbl.ForeColor = DarkColor Else lbl.ForeColor = Color.FromArgb(64, 64, 64)

            ' Inputs
        ElseIf TypeOf c Is TextBox Or TypeOf c Is ComboBox Then
            ' The font is replaced outright, so any size or weight set in the designer on text and
            ' combo boxes is lost.
            c.Font = New Font("Segoe UI", 10)
            c.BackColor = Color.WhiteSmoke

            ' Grids
        ElseIf TypeOf c Is DataGridView Then
            Dim dgv As DataGridView = CType(c, DataGridView)
            dgv.BackgroundColor = Color.White
            dgv.BorderStyle = BorderStyle.None
            ' This must be False; otherwise the system header style is drawn and the header colors
            ' below have no visible effect.
            dgv.EnableHeadersVisualStyles = False
            dgv.ColumnHeadersDefaultCellStyle.BackColor = DarkColor
            dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            dgv.ColumnHeadersHeight = 35
            dgv.DefaultCellStyle.BackColor = Color.White
            dgv.DefaultCellStyle.ForeColor = Color.Black
            dgv.DefaultCellStyle.Font = New Font("Segoe UI", 10)
            dgv.DefaultCellStyle.SelectionBackColor = BlueColor
            dgv.DefaultCellStyle.SelectionForeColor = Color.White
            dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 250)
            dgv.RowHeadersVisible = False
            dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal

            ' Containers (Panel, GroupBox, TabControl)
        ElseIf TypeOf c Is Panel Or TypeOf c Is GroupBox Or TypeOf c Is TabControl Then
            If TypeOf c Is GroupBox Then
                ' Only the group box caption, plus any children this module leaves unstyled (such
                ' as check boxes), take up this ambient color. Child labels and buttons get
                ' explicit colors in the recursion below.
                c.ForeColor = BlueColor
            End If
            ' A TabControl's children are TabPages, which derive from Panel, so the recursion
            ' continues into every page. FlowLayoutPanel and TableLayoutPanel are Panels too and
            ' are covered the same way.
            For Each child As Control In c.Controls
                ApplyStyleToControl(child)
            Next
        End If
    End Sub

    ' --- CORE LOGIC (Draggable & Modals) ---

    Public Sub MakeDraggable(ByVal ctrl As Control)
        ' The owning form is looked up on each press, not when the handler is attached, so a
        ' control may be registered before it is placed on a form. Calling this twice on one
        ' control attaches two handlers.
        AddHandler ctrl.MouseDown, Sub(s As Object, e As MouseEventArgs)
                                       If e.Button = MouseButtons.Left Then
                                           ' The capture taken by the press is released first, and
                                           ' the message is then sent to the form's handle rather
                                           ' than the control's, so it acts on the whole window.
                                           ReleaseCapture()
                                           SendMessage(ctrl.FindForm().Handle, &HA1, 2, 0)
                                       End If
                                   End Sub
    End Sub

    ' --- BIG MESSAGE BOX ---
    Public Sub Alert(ByVal msg As String, Optional ByVal title As String = "")
        ' An empty title falls back to GlobalCompanyName, and to a fixed caption when that is
        ' empty or Nothing. Confirm follows the same rule with its own caption.
        If title = "" Then title = If(String.IsNullOrEmpty(GlobalCompanyName), "POS System", GlobalCompanyName)
        Dim f As New Form()
        f.Size = New Size(550, 300)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        f.TopMost = True

        Dim p As New Panel() With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(p)
        MakeDraggable(p)

        Dim lblHead As New Label() With {.Text = title, .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        p.Controls.Add(lblHead)
        MakeDraggable(lblHead)

        Dim btnX As New Button() With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnX.FlatAppearance.BorderSize = 0
        AddHandler btnX.Click, Sub() f.Close()
        p.Controls.Add(btnX)

        Dim lbl As New Label() With {.Text = msg, .ForeColor = Color.White, .Font = New Font("Segoe UI", 16), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Padding = New Padding(20)}
        f.Controls.Add(lbl)
        ' WinForms docks from the back of the z-order forward. Bringing the Fill label to the
        ' front makes it dock last, so it takes only the space left by the header and the bottom
        ' button.
        lbl.BringToFront()

        Dim btn As New Button() With {.Text = "✅ OK", .Dock = DockStyle.Bottom, .Height = 85, .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btn.FlatAppearance.BorderSize = 0
        ' Neither button sets DialogResult, so closing leaves it at Cancel, which Alert ignores.
        AddHandler btn.Click, Sub() f.Close()
        f.Controls.Add(btn)

        ' ShowDialog blocks until the form closes, so the scanner refocus runs only after the
        ' dialog is gone.
        f.ShowDialog()
        f.Dispose()

        ' Refocus Scanner
        RefocusScanner()
    End Sub

    ' --- BIG QUESTION BOX ---
    Public Function Confirm(ByVal msg As String, Optional ByVal title As String = "") As Boolean
        If title = "" Then title = If(String.IsNullOrEmpty(GlobalCompanyName), "Confirm Action", GlobalCompanyName)
        Dim f As New Form()
        f.Size = New Size(550, 300)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        f.TopMost = True

        Dim p As New Panel() With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(p)
        MakeDraggable(p)

        Dim lblHead As New Label() With {.Text = title, .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        p.Controls.Add(lblHead)
        MakeDraggable(lblHead)

        Dim btnX As New Button() With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnX.FlatAppearance.BorderSize = 0
        AddHandler btnX.Click, Sub()
                                   ' The header ✖ counts as No, so Confirm returns True only
                                   ' through the YES button.
                                   f.DialogResult = DialogResult.No
                                   f.Close()
                               End Sub
        p.Controls.Add(btnX)

        Dim lbl As New Label() With {.Text = msg, .ForeColor = Color.White, .Font = New Font("Segoe UI", 16), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Padding = New Padding(20)}
        f.Controls.Add(lbl)
        lbl.BringToFront()

        Dim panFoot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 85}
        f.Controls.Add(panFoot)

        ' Yes is added before No, which puts it in front in the z-order. No therefore docks first,
        ' 220 pixels against the right edge, and Yes fills the remaining 330 of the 550-pixel
        ' width. Reversing the adds would let Yes cover No.
        Dim btnYes As New Button() With {.Text = "✅ YES", .Dock = DockStyle.Fill, .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnYes.FlatAppearance.BorderSize = 0
        AddHandler btnYes.Click, Sub()
                                     f.DialogResult = DialogResult.Yes
                                     f.Close()
                                 End Sub
        panFoot.Controls.Add(btnYes)

        Dim btnNo As New Button() With {.Text = "❌ NO", .Dock = DockStyle.Right, .Width = 220, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnNo.FlatAppearance.BorderSize = 0
        AddHandler btnNo.Click, Sub()
                                    f.DialogResult = DialogResult.No
                                    f.Close()
                                End Sub
        panFoot.Controls.Add(btnNo)

        Dim result = f.ShowDialog()
        f.Dispose()

        ' Refocus Scanner
        RefocusScanner()

        ' Any other result, including Cancel from Alt+F4, maps to False.
        Return (result = DialogResult.Yes)
    End Function

    ' --- HELPER: Force Scanner Focus ---
    Private Sub RefocusScanner()
        Try
            ' Attempt to find the open POS form and focus the barcode box
            ' This ensures scanning works immediately after clicking OK/Cancel
            Dim posForm As frmPOS = Application.OpenForms.OfType(Of frmPOS)().FirstOrDefault
            If posForm IsNot Nothing Then
                ' The search covers nested containers and takes the first control named
                ' txtBarcode. Only the first open frmPOS is checked.
                Dim found As Control() = posForm.Controls.Find("txtBarcode", True)
                If found.Length > 0 Then
                    ' If that control is not a TextBox, the cast throws. The empty Catch swallows
                    ' that exception, as it does any other thrown here.
                    Dim txt As TextBox = CType(found(0), TextBox)
                    txt.Focus()
                    ' Selecting the existing text lets the next scan replace it instead of
                    ' appending to it.
                    txt.SelectAll()
                End If
            End If
        Catch
            ' Ignore errors if POS form isn't open
        End Try
    End Sub

    ' --- BIG INPUT BOX (Returns String) ---
    Public Function GetInput(ByVal prompt As String, Optional ByVal title As String = "Enter Information", Optional ByVal defaultVal As String = "") As String
        Dim f As New Form()
        f.Size = New Size(600, 350)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        f.TopMost = True

        Dim p As New Panel() With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(p)
        MakeDraggable(p)

        Dim lblHead As New Label() With {.Text = title, .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        p.Controls.Add(lblHead)
        MakeDraggable(lblHead)

        Dim btnX As New Button() With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnX.FlatAppearance.BorderSize = 0
        AddHandler btnX.Click, Sub()
                                   f.DialogResult = DialogResult.Cancel
                                   f.Close()
                               End Sub
        p.Controls.Add(btnX)

        Dim lbl As New Label() With {.Text = prompt, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12), .Dock = DockStyle.Top, .Height = 50, .TextAlign = ContentAlignment.BottomLeft, .Padding = New Padding(20, 0, 0, 5)}
        f.Controls.Add(lbl)
        lbl.BringToFront()

        ' The box is placed at a fixed position rather than docked. At x 30 and 540 wide, it
        ' leaves a 30-pixel margin on each side of the 600-pixel dialog.
        Dim txt As New TextBox() With {.Text = defaultVal, .Font = New Font("Segoe UI", 18), .Width = 540, .Location = New Point(30, 120)}
        txt.BackColor = Color.White
        f.Controls.Add(txt)
        ' Setting ActiveControl before ShowDialog puts the caret in the box when the dialog opens.
        ' SelectAll then makes typing replace defaultVal.
        f.ActiveControl = txt
        txt.SelectAll()

        Dim panFoot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 85}
        f.Controls.Add(panFoot)

        ' As in Confirm, the Fill button is added first and docks last, so OK takes 600 - 220 =
        ' 380 pixels beside Cancel.
        Dim btnOK As New Button() With {.Text = "✅ OK", .Dock = DockStyle.Fill, .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnOK.FlatAppearance.BorderSize = 0
        AddHandler btnOK.Click, Sub()
                                    f.DialogResult = DialogResult.OK
                                    f.Close()
                                End Sub
        panFoot.Controls.Add(btnOK)

        Dim btnCancel As New Button() With {.Text = "❌ CANCEL", .Dock = DockStyle.Right, .Width = 220, .BackColor = Color.DimGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnCancel.FlatAppearance.BorderSize = 0
        AddHandler btnCancel.Click, Sub()
                                        f.DialogResult = DialogResult.Cancel
                                        f.Close()
                                    End Sub
        panFoot.Controls.Add(btnCancel)

        AddHandler f.KeyDown, Sub(sender, e)
                                  If e.KeyCode = Keys.Enter Then
                                      f.DialogResult = DialogResult.OK
                                      f.Close()
                                  End If
                              End Sub
        ' KeyPreview lets the form see Enter before the focused control does. Enter therefore
        ' confirms with the current text even when the Cancel button has focus.
        f.KeyPreview = True

        Dim result As String = ""
        ' Cancel and ✖ both return an empty string, the same as confirming an empty box, so the
        ' return value cannot tell the two apart.
        If f.ShowDialog() = DialogResult.OK Then result = txt.Text
        f.Dispose()

        ' Refocus Scanner
        RefocusScanner()

        Return result
    End Function

    ' --- BIG DATE PICKER (Returns Date) ---
    Public Function GetDate(Optional ByVal defaultDate As Date = Nothing) As Date
        ' A Date's Nothing is Date.MinValue, so both an omitted argument and an explicit
        ' Date.MinValue are replaced by the current date and time.
        If defaultDate = Nothing Then defaultDate = Now
        Dim f As New Form()
        f.Size = New Size(400, 480)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        f.TopMost = True

        Dim p As New Panel() With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(p)
        MakeDraggable(p)

        Dim lblHead As New Label() With {.Text = "📅 Select Date", .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(15, 0, 0, 0)}
        p.Controls.Add(lblHead)
        MakeDraggable(lblHead)

        Dim btnX As New Button() With {.Text = "✖", .Dock = DockStyle.Right, .Width = 60, .BackColor = Color.IndianRed, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnX.FlatAppearance.BorderSize = 0
        AddHandler btnX.Click, Sub()
                                   f.DialogResult = DialogResult.Cancel
                                   f.Close()
                               End Sub
        p.Controls.Add(btnX)

        ' Calendar
        Dim cal As New MonthCalendar()
        cal.SetDate(defaultDate)
        cal.MaxSelectionCount = 1
        cal.Font = New Font("Segoe UI", 18, FontStyle.Bold)

        ' This is the height between the 60-pixel header and the 85-pixel button: 480 - 60 - 85 =
        ' 335.
        Dim availableHeight As Integer = f.Height - 60 - 85
        Dim calX As Integer = CInt((f.Width - cal.Width) / 2)
        ' For example, a calendar 250 pixels high gives 60 + (335 - 250) / 2 = 102.5. CInt rounds
        ' halves to even, so the result is 102.
        Dim calY As Integer = CInt(60 + (availableHeight - cal.Height) / 2)

        cal.Location = New Point(calX, calY)
        f.Controls.Add(cal)

        Dim btnOK As New Button() With {.Text = "✅ SET DATE", .Dock = DockStyle.Bottom, .Height = 85, .BackColor = Color.SeaGreen, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 16, FontStyle.Bold)}
        btnOK.FlatAppearance.BorderSize = 0
        AddHandler btnOK.Click, Sub()
                                    f.DialogResult = DialogResult.OK
                                    f.Close()
                                End Sub
        f.Controls.Add(btnOK)

        Dim result As Date = defaultDate
        ' ✖ returns Cancel, so defaultDate comes back unchanged, including the time of day when it
        ' came from Now. OK returns SelectionStart, which is the single chosen day because
        ' MaxSelectionCount is 1.
        If f.ShowDialog() = DialogResult.OK Then result = cal.SelectionStart
        f.Dispose()

        ' Refocus Scanner
        RefocusScanner()

        Return result
    End Function

End Module
