Imports System.Runtime.InteropServices

''' <summary>
''' Styles Windows Forms forms and their controls with one shared palette, and builds borderless,
''' top-most modal dialogs for messages, yes/no questions, text entry, dates and printer choice.
''' ApplyTheme sets the form-level properties and passes each top-level control to
''' ApplyStyleToControl, which styles by control type and recurses into containers. Every dialog
''' uses the same recipe: a dark form, a draggable header wired through MakeDraggable, a red close
''' button, a body, and large bottom buttons that set DialogResult before closing. After ShowDialog
''' returns, each dialog calls RefocusScanner before it reads or returns its result. MsgBox and
''' InputBox route old-style calls into Alert, Confirm and GetInput.
''' </summary>
Module modTheme


''' <summary>
''' Dark slate used for dialog backgrounds, grid headers and large label text; as a Public module
''' field, changing it restyles everything themed after the change.
''' </summary>
Public DarkColor As Color = Color.FromArgb(40, 44, 52)
''' <summary>
''' Accent blue shared by buttons, grid row selection and group box captions.
''' </summary>
Public BlueColor As Color = Color.FromArgb(0, 120, 215)
Public LightColor As Color = Color.WhiteSmoke
Public GrayText As Color = Color.FromArgb(100, 100, 100)

    ''' <summary>
    ''' Only the form's direct Controls are walked here, so nested controls are reached solely
    ''' through the container recursion in ApplyStyleToControl; controls added after this call stay
    ''' unstyled unless passed in again.
    ''' </summary>
    Public Sub ApplyTheme(f As Form)
        f.BackColor = Color.White
        f.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        f.FormBorderStyle = FormBorderStyle.FixedSingle
        f.StartPosition = FormStartPosition.CenterScreen
        ' An MDI child loses the FixedSingle border set above and fills the parent's client area
        ' instead of floating centred.
        If f.MdiParent IsNot Nothing Then
            f.FormBorderStyle = FormBorderStyle.None
            ' Docked, an MDI child loops in Mono's MDI layout: there it fills the area maximised.
            If Type.GetType("Mono.Runtime") Is Nothing Then f.Dock = DockStyle.Fill Else f.WindowState = FormWindowState.Maximized
            ' Maximising there scrolls an AutoScroll child to its end (Restaurant Setup showed blank): back to the top once shown.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then AddHandler f.Shown, Sub() f.AutoScrollPosition = Point.Empty
        End If

        For Each c As Control In f.Controls
            ApplyStyleToControl(c)
        Next
    End Sub

    ''' <summary>
    ''' Puts focus back in the barcode box of the first open frmPOS so the next scan lands there;
    ''' does nothing when no such form is open.
    ''' </summary>
    Private Sub RefocusScanner()
        Try
            ' Find the POS form instance
            Dim posForm = Application.OpenForms.OfType(Of frmPOS)().FirstOrDefault()
            If posForm IsNot Nothing Then
                ' Find the barcode textbox recursively
                Dim txt = posForm.Controls.Find("txtBarcode", True)
                If txt.Length > 0 Then
                    ' The cast throws if that control is not a TextBox; the empty Catch swallows
                    ' this and any other failure, so returning from a dialog never raises here.
                    CType(txt(0), TextBox).Focus()
                    CType(txt(0), TextBox).SelectAll()
                End If
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Picks the first branch matching the control's type; types not listed, and containers other
    ''' than Panel, GroupBox or TabControl, keep their own look and their children are not visited.
    ''' </summary>
    Public Sub ApplyStyleToControl(c As Control)

        ' --- 1. BUTTONS ---
        If TypeOf c Is Button Then
            Dim btn As Button = CType(c, Button)
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
            btn.BackColor = BlueColor
            btn.ForeColor = Color.White
            btn.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            btn.Cursor = Cursors.Hand

            ' Matches are made on upper-cased text, so "Remove item" turns red and "Cancel sale"
            ' grey; "Delete/Cancel" turns red because the first test wins, and any other button
            ' stays blue.
            If btn.Text.ToUpper().Contains("DELETE") Or btn.Text.ToUpper().Contains("REMOVE") Then
                btn.BackColor = Color.IndianRed
            ElseIf btn.Text.ToUpper().Contains("CLEAR") Or btn.Text.ToUpper().Contains("CANCEL") Then
                btn.BackColor = Color.Gray
            End If

            ' --- 2. LABELS ---
        ElseIf TypeOf c Is Label Then
            Dim lbl As Label = CType(c, Label)
            ' Font.Size is in points: a 14pt heading gets DarkColor, while 12pt or smaller gets
            ' dark grey; setting ForeColor explicitly also overrides the blue a parent GroupBox
            ' would pass down.
            If lbl.Font.Size > 12 Then
                lbl.ForeColor = DarkColor
            Else
                lbl.ForeColor = Color.FromArgb(64, 64, 64)
            End If

            ' --- 3. TEXTBOXES & COMBOBOXES ---
        ElseIf TypeOf c Is TextBox Or TypeOf c Is ComboBox Then
            ' A new Font replaces any size set in the designer, so enlarged boxes go back to 10pt.
            c.Font = New Font("Segoe UI", 10)
            c.BackColor = Color.WhiteSmoke

            ' --- 4. DATA GRID VIEW ---
        ElseIf TypeOf c Is DataGridView Then
            Dim dgv As DataGridView = CType(c, DataGridView)
            dgv.BackgroundColor = Color.White
            dgv.BorderStyle = BorderStyle.None
            ' Header visual styles must be off or Windows draws its own header and the custom
            ' header colours below are ignored.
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

            ' --- 5. GROUP BOXES / PANELS (Recursive) ---
        ElseIf TypeOf c Is Panel Or TypeOf c Is GroupBox Or TypeOf c Is TabControl Then
            ' The GroupBox caption turns blue, and children without their own ForeColor inherit
            ' it. TabPage derives from Panel, so the recursion below also reaches the contents of
            ' each tab.
            If TypeOf c Is GroupBox Then c.ForeColor = BlueColor

            For Each child As Control In c.Controls
                ApplyStyleToControl(child)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each call adds another MouseDown handler, so calling it twice on one control sends the
    ''' message twice. The dialogs call it on both the header panel and its title label, because the
    ''' label covers the panel and receives the clicks itself.
    ''' </summary>
    Public Sub MakeDraggable(ctrl As Control)
        AddHandler ctrl.MouseDown, Sub(s, e)
                                       If e.Button = MouseButtons.Left Then
                                           ' Only the left button starts the hand-off; capture is
                                           ' released first, and the message goes to the handle of
                                           ' the owning form, not the control, so the whole
                                           ' borderless dialog responds.
                                           ReleaseCapture()
                                           SendMessage(ctrl.FindForm().Handle, &HA1, 2, 0)
                                       End If
                                   End Sub
    End Sub

    ''' <summary>
    ''' Win32 imports used only by MakeDraggable; any return values are discarded.
    ''' </summary>
    <DllImport("user32.dll")> Private Sub ReleaseCapture()
    End Sub
    <DllImport("user32.dll")> Private Sub SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer)
    End Sub

    Public Sub Alert(ByVal msg As String, Optional ByVal title As String = "")
        ' An empty title falls back to GlobalCompanyName, and to "POS System" when that is empty
        ' too.
        If title = "" Then title = If(String.IsNullOrEmpty(GlobalCompanyName), "POS System", GlobalCompanyName)
        Dim f As New Form()
        f.Size = New Size(550, 300)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        ' TopMost keeps the dialog above other top-most windows such as a full-screen till.
        f.TopMost = True

        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(top)
        MakeDraggable(top)
        Dim lblTitle As New Label With {
          .Text = title,
          .ForeColor = Color.White,
          .Font = New Font("Segoe UI", 14, FontStyle.Bold),
          .Dock = DockStyle.Fill,
          .TextAlign = ContentAlignment.MiddleLeft,
          .Padding = New Padding(15, 0, 0, 0)
        }
        top.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {
          .Text = "✖",
          .Dock = DockStyle.Right,
          .Width = 60,
          .BackColor = Color.IndianRed,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        ' Both the close button and OK simply close the form; Alert never reads a DialogResult.
        AddHandler btnClose.Click, Sub(s, e)
                                       f.Close()
                                   End Sub
        top.Controls.Add(btnClose)

        Dim lbl As New Label With {
          .Text = msg,
          .UseMnemonic = False,
          .ForeColor = Color.White,
          .Font = New Font("Segoe UI", 16),
          .Dock = DockStyle.Fill,
          .TextAlign = ContentAlignment.MiddleCenter,
          .Padding = New Padding(20)
        }
        f.Controls.Add(lbl)
        ' BringToFront puts the Fill label at the front of the z-order, so it is docked last and
        ' takes only the space left between the header and the OK button instead of sitting under
        ' them.
        lbl.BringToFront()

        Dim btnOk As New Button With {
          .Text = "✅ OK",
          .Dock = DockStyle.Bottom,
          .Height = 85,
          .BackColor = Color.SeaGreen,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnOk.FlatAppearance.BorderSize = 0
        AddHandler btnOk.Click, Sub(s, e)
                                    f.Close()
                                End Sub
        f.Controls.Add(btnOk)

        ' ShowDialog blocks until the form closes; RefocusScanner runs only afterwards.
        f.ShowDialog()
        f.Dispose()
        RefocusScanner()
    End Sub


    ' Returns True if User Clicks YES, False if NO
    Public Function Confirm(ByVal msg As String, Optional ByVal title As String = "") As Boolean
        ' An empty title falls back to GlobalCompanyName, and to "Confirm Action" when that is
        ' empty too.
        If title = "" Then title = If(String.IsNullOrEmpty(GlobalCompanyName), "Confirm Action", GlobalCompanyName)
        Dim f As New Form()
        f.Size = New Size(550, 300)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        f.TopMost = True

        Dim topHeader As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(topHeader)
        MakeDraggable(topHeader)

        Dim lblTitle As New Label With {
          .Text = title,
          .ForeColor = Color.White,
          .Font = New Font("Segoe UI", 14, FontStyle.Bold),
          .Dock = DockStyle.Fill,
          .TextAlign = ContentAlignment.MiddleLeft,
          .Padding = New Padding(15, 0, 0, 0)
        }
        topHeader.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {
          .Text = "✖",
          .Dock = DockStyle.Right,
          .Width = 60,
          .BackColor = Color.IndianRed,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub(s, e)
                                       ' Closing with the header button counts as No.
                                       f.DialogResult = DialogResult.No
                                       f.Close()
                                   End Sub
        topHeader.Controls.Add(btnClose)

        Dim lbl As New Label With {
          .Text = msg,
          .UseMnemonic = False,
          .ForeColor = Color.White,
          .Font = New Font("Segoe UI", 16),
          .Dock = DockStyle.Fill,
          .TextAlign = ContentAlignment.MiddleCenter,
          .Padding = New Padding(20)
        }
        f.Controls.Add(lbl)
        lbl.BringToFront()

        Dim pnlBtn As New Panel With {.Dock = DockStyle.Bottom, .Height = 85}
        f.Controls.Add(pnlBtn)

        Dim btnYes As New Button With {
          .Text = "✅ YES",
          .Dock = DockStyle.Fill,
          .BackColor = Color.SeaGreen,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnYes.FlatAppearance.BorderSize = 0
        AddHandler btnYes.Click, Sub(s, e)
                                     f.DialogResult = DialogResult.Yes
                                     f.Close()
                                 End Sub

        Dim btnNo As New Button With {
          .Text = "❌ NO",
          .Dock = DockStyle.Right,
          .Width = 220,
          .BackColor = Color.IndianRed,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnNo.FlatAppearance.BorderSize = 0
        AddHandler btnNo.Click, Sub(s, e)
                                    f.DialogResult = DialogResult.No
                                    f.Close()
                                End Sub

        ' btnNo is added after btnYes, so it is docked first against the right edge at 220px and
        ' Yes fills the rest; on the 550px form that gives Yes 330px.
        pnlBtn.Controls.Add(btnYes)
        pnlBtn.Controls.Add(btnNo)

        ' A close that sets no result, such as Alt+F4, returns Cancel, which also reads as False.
        Dim res = f.ShowDialog()
        f.Dispose()
        RefocusScanner()
        Return (res = DialogResult.Yes)
    End Function


    ' Returns Input String (or "" if cancelled)
    Public Function GetInput(ByVal prompt As String, Optional ByVal title As String = "Enter Information", Optional ByVal defaultVal As String = "") As String
        ' Returns the typed text only when the dialog ends with OK, from the OK button or the
        ' Enter key; cancelling, closing, or confirming an empty box all return "", so callers
        ' cannot tell these apart.
        Dim f As New Form()
        f.Size = New Size(600, 350)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        f.TopMost = True

        ' Header
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(top)
        MakeDraggable(top)

        Dim lblTitle As New Label With {
          .Text = title,
          .ForeColor = Color.White,
          .Font = New Font("Segoe UI", 14, FontStyle.Bold),
          .Dock = DockStyle.Fill,
          .TextAlign = ContentAlignment.MiddleLeft,
          .Padding = New Padding(15, 0, 0, 0)
        }
        top.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {
          .Text = "✖",
          .Dock = DockStyle.Right,
          .Width = 60,
          .BackColor = Color.IndianRed,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub(s, e)
                                       f.DialogResult = DialogResult.Cancel
                                       f.Close()
                                   End Sub
        top.Controls.Add(btnClose)

        ' Prompt Label
        Dim lblPrompt As New Label With {
          .Text = prompt,
          .ForeColor = Color.White,
          .Font = New Font("Segoe UI", 12),
          .Dock = DockStyle.Top,
          .Height = 50,          ' Explicit height for the prompt area
          .TextAlign = ContentAlignment.BottomLeft,
          .Padding = New Padding(20, 0, 0, 5) ' Small padding at bottom before box
        }
        f.Controls.Add(lblPrompt)
        lblPrompt.BringToFront()

        ' Input Box
        Dim txtInput As New TextBox With {
          .Text = defaultVal,
          .Font = New Font("Segoe UI", 18),
          .Width = 540,
          .Location = New Point(30, 120),
          .BackColor = Color.White
        }
        f.Controls.Add(txtInput)
        ' Making the box the ActiveControl sends typing straight to it; SelectAll lets the first
        ' keystroke replace defaultVal.
        f.ActiveControl = txtInput
        txtInput.SelectAll()

        ' Button Panel
        Dim pnlBtn As New Panel With {.Dock = DockStyle.Bottom, .Height = 85}
        f.Controls.Add(pnlBtn)

        Dim btnOk As New Button With {
          .Text = "✅ OK",
          .Dock = DockStyle.Fill,
          .BackColor = Color.SeaGreen,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnOk.FlatAppearance.BorderSize = 0
        AddHandler btnOk.Click, Sub(s, e)
                                    f.DialogResult = DialogResult.OK
                                    f.Close()
                                End Sub

        Dim btnCxl As New Button With {
          .Text = "❌ CANCEL",
          .Dock = DockStyle.Right,
          .Width = 220,
          .BackColor = Color.DimGray,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnCxl.FlatAppearance.BorderSize = 0
        AddHandler btnCxl.Click, Sub(s, e)
                                     f.DialogResult = DialogResult.Cancel
                                     f.Close()
                                 End Sub

        pnlBtn.Controls.Add(btnOk)
        pnlBtn.Controls.Add(btnCxl)

        ' Enter Key support
        AddHandler f.KeyDown, Sub(sender, e)
                                  If e.KeyCode = Keys.Enter Then
                                      f.DialogResult = DialogResult.OK
                                      f.Close()
                                  End If
                              End Sub
        f.KeyPreview = True

        Dim res As String = ""
        ' Text is read after the form has closed, while the TextBox object still holds its value.
        If f.ShowDialog() = DialogResult.OK Then
            res = txtInput.Text
        End If
        f.Dispose()
        RefocusScanner()
        Return res
    End Function

    Public Function GetDate(Optional ByVal defaultDate As Date = #12:00:00 AM#) As Date
        ' #12:00:00 AM# is the default Date value (midnight on 1 January of year 1), so omitting
        ' the argument, or passing that value, starts the calendar at the current date and time.
        If defaultDate = #12:00:00 AM# Then defaultDate = Now

        Dim f As New Form()
        f.Size = New Size(400, 480)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        f.TopMost = True

        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(top)
        MakeDraggable(top)

        Dim lblTitle As New Label With {
          .Text = "📅 Select Date",
          .ForeColor = Color.White,
          .Font = New Font("Segoe UI", 14, FontStyle.Bold),
          .Dock = DockStyle.Fill,
          .TextAlign = ContentAlignment.MiddleLeft,
          .Padding = New Padding(15, 0, 0, 0)
        }
        top.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {
          .Text = "✖",
          .Dock = DockStyle.Right,
          .Width = 60,
          .BackColor = Color.IndianRed,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub(s, e)
                                       f.DialogResult = DialogResult.Cancel
                                       f.Close()
                                   End Sub
        top.Controls.Add(btnClose)

        Dim cal As New MonthCalendar()
        cal.SetDate(defaultDate)
        ' Limits the selection to one day, so SelectionStart alone is the chosen date.
        cal.MaxSelectionCount = 1
        cal.Font = New Font("Segoe UI", 18, FontStyle.Bold)

        ' AUTO-CENTER: Calculate center of remaining area (Total Height - Top(60) - Bottom(85))
        Dim remH As Integer = f.Height - 60 - 85
        Dim cX As Integer = CInt((f.Width - cal.Width) / 2)
        Dim cY As Integer = CInt(60 + (remH - cal.Height) / 2)
        cal.Location = New Point(cX, cY)

        f.Controls.Add(cal)

        Dim btnSet As New Button With {
          .Text = "✅ SET DATE",
          .Dock = DockStyle.Bottom,
          .Height = 85,
          .BackColor = Color.SeaGreen,
          .ForeColor = Color.White,
          .FlatStyle = FlatStyle.Flat,
          .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnSet.FlatAppearance.BorderSize = 0
        AddHandler btnSet.Click, Sub(s, e)
                                     f.DialogResult = DialogResult.OK
                                     f.Close()
                                 End Sub
        f.Controls.Add(btnSet)

        ' Cancelling or closing returns defaultDate, which is the current date and time when it
        ' was omitted.
        Dim res As Date = defaultDate
        If f.ShowDialog() = DialogResult.OK Then
            res = cal.SelectionStart
        End If
        f.Dispose()
        RefocusScanner()
        Return res
    End Function

    ' --- LEGACY COMPATIBILITY ---
    Public Function MsgBox(Prompt As Object, Optional Buttons As MsgBoxStyle = MsgBoxStyle.ApplicationModal, Optional Title As Object = Nothing) As MsgBoxResult
        ' A Nothing prompt or title becomes ""; an empty title then lets Alert or Confirm apply
        ' its own default title.
        Dim sPrompt As String = If(Prompt IsNot Nothing, Prompt.ToString(), "")
        Dim sTitle As String = If(Title IsNot Nothing, Title.ToString(), "")

        ' The low three bits of the style choose the buttons. Question Or YesNo (36) gives YesNo
        ' and opens Confirm; Exclamation (48) gives OkOnly, so it shows Alert and returns Ok.
        ' OkCancel, YesNoCancel and the other button sets go to the standard box, which has them.
        If (Buttons And 7) = MsgBoxStyle.YesNo Then
            If Confirm(sPrompt, sTitle) Then Return MsgBoxResult.Yes Else Return MsgBoxResult.No
        ElseIf (Buttons And 7) <> MsgBoxStyle.OkOnly Then
            Return Interaction.MsgBox(Prompt, Buttons, Title)
        Else
            Alert(sPrompt, sTitle)
            Return MsgBoxResult.Ok
        End If
    End Function

    Public Function InputBox(Prompt As String, Optional Title As String = "Input", Optional DefaultResponse As String = "", Optional XPos As Integer = -1, Optional YPos As Integer = -1) As String
        ' Delegates to GetInput, so a cancel and an empty OK both return ""; the title here
        ' defaults to "Input" rather than GetInput's own default.
        Return GetInput(Prompt, Title, DefaultResponse)
    End Function


    ' Custom Themed Printer Selection (ComboBox-based)
    Public Function GetPrinterSelection(Optional defaultPrinter As String = "") As String
        ' Offers the placeholder plus every installed printer name and returns the chosen name; it
        ' returns "" when cancelled, and OK is refused until a real printer is picked.
        Dim f As New Form()
        f.Size = New Size(550, 300)
        f.FormBorderStyle = FormBorderStyle.None
        f.StartPosition = FormStartPosition.CenterScreen
        f.BackColor = DarkColor
        f.TopMost = True

        ' Header
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(25, 28, 33)}
        f.Controls.Add(top)
        MakeDraggable(top)

        Dim lblTitle As New Label With {
            .Text = "🔌 Select Printer Name",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(15, 0, 0, 0)
        }
        top.Controls.Add(lblTitle)
        MakeDraggable(lblTitle)

        Dim btnClose As New Button With {
            .Text = "✖",
            .Dock = DockStyle.Right,
            .Width = 60,
            .BackColor = Color.IndianRed,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub(s, e)
                                       f.DialogResult = DialogResult.Cancel
                                       f.Close()
                                   End Sub
        top.Controls.Add(btnClose)

        ' Info Label
        Dim lblInfo As New Label With {
            .Text = "Choose printer name from installed devices:",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 12),
            .Dock = DockStyle.Top,
            .Height = 50,
            .TextAlign = ContentAlignment.BottomLeft,
            .Padding = New Padding(30, 0, 0, 5)
        }
        f.Controls.Add(lblInfo)
        lblInfo.BringToFront()

        ' ComboBox for printer selection
        Dim cboPrinter As New ComboBox With {
            .Font = New Font("Segoe UI", 16),
            .Width = 490,
            .Location = New Point(30, 120),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' Add placeholder option as default
        cboPrinter.Items.Add("--- Select Printer ---")

        ' Populate installed printers
        For Each Printer As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            ' InstalledPrinters yields the name of each printer installed on this machine, in the
            ' order Windows reports them.
            cboPrinter.Items.Add(Printer)
        Next

        ' Select default printer if provided
        If cboPrinter.Items.Contains(defaultPrinter) Then
            cboPrinter.SelectedItem = defaultPrinter
        ElseIf cboPrinter.Items.Count > 0 Then
            cboPrinter.SelectedIndex = 0
        End If

        f.Controls.Add(cboPrinter)

        ' Button panel
        Dim pnlBtn As New Panel With {.Dock = DockStyle.Bottom, .Height = 85}
        f.Controls.Add(pnlBtn)

        Dim btnOk As New Button With {
            .Text = "✅ OK",
            .Dock = DockStyle.Fill,
            .BackColor = Color.SeaGreen,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnOk.FlatAppearance.BorderSize = 0
        AddHandler btnOk.Click, Sub(s, e)
                                    ' Index 0 is the placeholder. The MsgBox here is this module's
                                    ' own: Exclamation (48) And YesNo (4) is 0, so it shows an
                                    ' Alert while this dialog stays open for another choice.
                                    If cboPrinter.SelectedIndex <= 0 Then
                                        MsgBox("Please select a valid printer.", MsgBoxStyle.Exclamation)
                                        Exit Sub
                                    End If
                                    f.DialogResult = DialogResult.OK
                                    f.Close()
                                End Sub

        Dim btnCxl As New Button With {
            .Text = "❌ CANCEL",
            .Dock = DockStyle.Right,
            .Width = 220,
            .BackColor = Color.DimGray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold)
        }
        btnCxl.FlatAppearance.BorderSize = 0
        AddHandler btnCxl.Click, Sub(s, e)
                                     f.DialogResult = DialogResult.Cancel
                                     f.Close()
                                 End Sub

        pnlBtn.Controls.Add(btnOk)
        pnlBtn.Controls.Add(btnCxl)

        ' Show dialog and return selected printer
        Dim res As String = ""
        If f.ShowDialog() = DialogResult.OK Then
            ' The OK guard ensures the index is at least 1 here, so SelectedItem is always a
            ' printer name and never the placeholder.
            res = cboPrinter.SelectedItem.ToString()
        End If
        f.Dispose()
        RefocusScanner()
        Return res
    End Function

End Module
