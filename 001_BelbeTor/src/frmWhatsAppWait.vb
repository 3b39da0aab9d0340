Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D

Public Class frmWhatsAppWait
    ''' <summary>
    ''' Passing this value as the command to ShowWindow restores a minimized window to its previous
    ''' size and position.
    ''' </summary>
    Private Const SW_RESTORE As Integer = 9
    Private TargetHWnd As IntPtr = IntPtr.Zero
    Public TargetUrl As String = ""
    Public TargetPhone As String = ""
    Public TargetText As String = ""

    ''' <summary>
    ''' Start angle of the spinner arc in degrees; it stays between 0 and 350 in steps of 10.
    ''' </summary>
    Private spinnerAngle As Integer = 0

    ' Window API Calls for manual selection
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function IsIconic(hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function BringWindowToTop(hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer : End Function
    <DllImport("user32.dll")> Private Shared Function AttachThreadInput(idAttach As Integer, idAttachTo As Integer, fAttach As Boolean) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function GetForegroundWindow() As IntPtr : End Function
    <DllImport("kernel32.dll")> Private Shared Function GetCurrentThreadId() As Integer : End Function

    ' Windows Enumeration API
    <DllImport("user32.dll")> Private Shared Function EnumWindows(lpEnumFunc As EnumWindowsDelegate, lParam As IntPtr) As Integer : End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> Private Shared Function GetWindowText(hWnd As IntPtr, lpString As System.Text.StringBuilder, nMaxCount As Integer) As Integer : End Function
    ''' <summary>
    ''' EnumWindows calls this for each top-level window, and enumeration continues only while the
    ''' callback returns True.
    ''' </summary>
    Private Delegate Function EnumWindowsDelegate(hWnd As IntPtr, lParam As IntPtr) As Boolean

    ''' <summary>
    ''' The Load handler is attached here at runtime rather than through a Handles clause.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf frmWhatsAppWait_Load
    End Sub

    ' Starts the spinner, then switches to the customer's chat in the open WhatsApp window, or
    ' opens TargetUrl when none is open.
    Private Sub frmWhatsAppWait_Load(sender As Object, e As EventArgs)
        tmrSpinner.Start()
        If FocusExistingWhatsApp() Then
            InstantSwitchChat()
        ElseIf TargetUrl <> "" Then
            Try
                Process.Start(TargetUrl)
            Catch
            End Try
        End If
    End Sub

    ' Finds the top-level window whose title holds "WhatsApp", restores it when minimised and brings
    ' it to the front. False when there is none, or no user32 (off Windows).
    Private Function FocusExistingWhatsApp() As Boolean
        Try
            TargetHWnd = IntPtr.Zero
            EnumWindows(Function(hWnd, lParam)
                            Dim title As New System.Text.StringBuilder(256)
                            GetWindowText(hWnd, title, title.Capacity)
                            If Not title.ToString().Contains("WhatsApp") Then Return True
                            TargetHWnd = hWnd
                            Return False
                        End Function, IntPtr.Zero)
            If TargetHWnd = IntPtr.Zero Then Return False
            If IsIconic(TargetHWnd) Then ShowWindow(TargetHWnd, SW_RESTORE)
            Dim foreThread As Integer = GetWindowThreadProcessId(GetForegroundWindow(), 0)
            AttachThreadInput(GetCurrentThreadId(), foreThread, True)
            SetForegroundWindow(TargetHWnd)
            BringWindowToTop(TargetHWnd)
            AttachThreadInput(GetCurrentThreadId(), foreThread, False)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Focuses the messaging app, clears its state with Esc, opens its search with a shortcut,
    ''' types the phone number and opens the matching chat with Enter. The sleeps give the other app
    ''' time to react and block this form's thread meanwhile. If TargetPhone is empty, only Esc and
    ''' the shortcut are sent. Any exception from sending keys is ignored.
    ''' </summary>
    Private Sub InstantSwitchChat()
        lblAction.Text = "Switching to customer's chat instantly..."
        FocusExistingWhatsApp()
        Threading.Thread.Sleep(300)

        Try
            ' 1. Reset Focus & Open Search Bar
            SendKeys.SendWait("{ESC}")
            Threading.Thread.Sleep(100)
            SendKeys.SendWait("^%( / )") ' Ctrl + Alt + /
            Threading.Thread.Sleep(200)

            ' 2. Type Number
            If Not String.IsNullOrEmpty(TargetPhone) Then
                ' SendKeys reads characters such as +, ^, % and braces as key codes, so
                ' TargetPhone is sent as SendKeys syntax rather than literal text.
                SendKeys.SendWait(TargetPhone)
                Threading.Thread.Sleep(500) ' Give it a bit more time to find the chat

                ' 3. Press Enter to Enter the Chat
                SendKeys.SendWait("{ENTER}")
            End If

        Catch
        End Try
    End Sub


    Private Sub tmrSpinner_Tick(sender As Object, e As EventArgs) Handles tmrSpinner.Tick
        ' Example: at 350 the next tick gives 360 Mod 360 = 0. With the 30 ms interval, a full
        ' turn takes 36 ticks, about 1.1 seconds.
        spinnerAngle = (spinnerAngle + 10) Mod 360
        pnlSpinner.Invalidate()
    End Sub

    Private Sub pnlSpinner_Paint(sender As Object, e As PaintEventArgs) Handles pnlSpinner.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using pen As New Pen(Color.LimeGreen, 4)
            ' The arc is drawn in a 60×60 box offset by 10 inside the panel. A sweep of 270
            ' degrees leaves a 90 degree gap that moves round as spinnerAngle changes.
            e.Graphics.DrawArc(pen, 10, 10, 60, 60, spinnerAngle, 270)
        End Using
    End Sub

    Private Sub btnPaste_Click(sender As Object, e As EventArgs) Handles btnPaste.Click
        TriggerInstantPaste()
    End Sub

    Private Sub lblCloseX_Click(sender As Object, e As EventArgs) Handles lblCloseX.Click
        ' Set before Close so that OnFormClosing does not cancel this close.
        AllowClose = True
        Me.Close()
    End Sub

    Private Sub lblCloseX_MouseEnter(sender As Object, e As EventArgs) Handles lblCloseX.MouseEnter
        lblCloseX.ForeColor = Color.Red
    End Sub

    Private Sub lblCloseX_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseX.MouseLeave
        lblCloseX.ForeColor = Color.DimGray
    End Sub

    Private Sub frmWhatsAppWait_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' KeyPreview is set on the form, so Enter reaches this handler even while a child control
        ' has focus.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TriggerInstantPaste()
        End If
    End Sub

    ''' <summary>
    ''' Runs the send sequence in a fixed order: focus, clear, type, paste, send, close. AllowClose
    ''' is set early so that the final Close succeeds even if sending throws.
    ''' </summary>
    Private Sub TriggerInstantPaste()
        tmrSpinner.Stop()
        AllowClose = True
        lblAction.Text = "Synchronizing keyboard focus..."
        FocusExistingWhatsApp()
        Threading.Thread.Sleep(500)

        Try
            ' 1. Clear any leftover text in the message box (just in case)
            SendKeys.SendWait("^a")
            Threading.Thread.Sleep(150)
            SendKeys.SendWait("{BACKSPACE}")
            Threading.Thread.Sleep(200)

            ' 2. Type the text FIRST (Now reliably listens because WhatsApp is focused directly)
            If Not String.IsNullOrEmpty(TargetText) Then
                ' Convert encoded newlines and ampersands back to plain text
                SendKeys.SendWait(TargetText.Replace("%0A", vbCrLf).Replace("%26", "&"))
                Threading.Thread.Sleep(300)
            End If

            ' 3. Paste our clipboard stuff right after text
            SendKeys.SendWait("^v")
            Threading.Thread.Sleep(500)

            ' 4. Finally Submit (Send the entire multi-line message)
            SendKeys.SendWait("{ENTER}")
        Catch
        End Try

        Threading.Thread.Sleep(100)
        ' This close always follows the sequence, even when an exception was swallowed.
        Me.Close()
    End Sub

    ''' <summary>
    ''' While False, user-initiated closes such as Alt+F4 are cancelled. Closes for other reasons,
    ''' such as application exit, still go through.
    ''' </summary>
    Private AllowClose As Boolean = False
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not AllowClose AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
