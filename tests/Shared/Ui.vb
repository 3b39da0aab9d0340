Imports System.Reflection
Imports System.Threading

' Runs form code on one long-lived STA thread with a message loop, and answers the modal dialogs
' (MsgBox, MessageBox, InputBox, ShowDialog) that the code under test opens.
Public Module Ui
    ' What each modal box said, in order: "Title | text".
    Public ReadOnly Seen As New List(Of String)
    ' Answers for the next modal boxes; when empty, DefaultAnswer.
    Public ReadOnly Answers As New Queue(Of DialogResult)
    Public DefaultAnswer As DialogResult = DialogResult.OK
    ' A modal form of this type is handed to the action (once) instead of being closed.
    Public ReadOnly Handlers As New Dictionary(Of Type, Action(Of Form))

    Private uiThread As Thread
    Private host As Form
    Private ticker As System.Windows.Forms.Timer
    Private ReadOnly handled As New HashSet(Of Form)
    ' Forms of a UI thread that timed out: left alone.
    Private ReadOnly stale As New HashSet(Of Form)

    Private Sub Start()
        If uiThread IsNot Nothing Then Return
        ' Mono plays a system sound (SystemSounds.*.Play) on a pool thread that spins for ever when ALSA
        ' finds no sound card; a null ALSA device lets each sound end at once.
        Dim alsa = IO.Path.Combine(TestDb.Folder("alsa"), "asound.conf")
        IO.File.WriteAllText(alsa, "pcm.!default { type null }" & vbLf)
        Environment.SetEnvironmentVariable("ALSA_CONFIG_PATH", alsa)
        Dim ready As New ManualResetEvent(False)
        uiThread = New Thread(Sub()
                                  host = New Form With {.ShowInTaskbar = False, .Opacity = 0}
                                  Dim h = host.Handle
                                  ticker = New System.Windows.Forms.Timer With {.Interval = 50}
                                  AddHandler ticker.Tick, AddressOf Tick
                                  ticker.Start()
                                  ready.Set()
                                  Application.Run()
                              End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        ready.WaitOne()
    End Sub

    ' Runs the action on the UI thread and waits for it; its exception is rethrown here.
    Public Sub Run(action As Action, Optional timeoutSeconds As Integer = 60)
        Start()
        Seen.Clear()
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEvent(False)
        host.BeginInvoke(New Action(Sub()
                                        Try
                                            action()
                                        Catch ex As Exception
                                            failure = ex
                                            Try : CloseAll() : Catch : End Try ' a failed test leaves no forms, answers or handlers to the next
                                        Finally
                                            done.Set()
                                        End Try
                                    End Sub))
        If Not done.WaitOne(timeoutSeconds * 1000) Then
            Dim open = String.Join(" / ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.GetType().Name & ":" & f.Text & If(f.Modal, "(modal)", "")))
            uiThread = Nothing ' left stuck; the next test gets a UI thread of its own
            handled.Clear() : Answers.Clear() : Handlers.Clear() : DefaultAnswer = DialogResult.OK
            stale.UnionWith(Application.OpenForms.Cast(Of Form)())
            Throw New TimeoutException("UI action did not finish; boxes: " & String.Join(" / ", Seen) & "; open: " & open)
        End If
        If failure IsNot Nothing Then Throw New Exception(failure.Message & " | boxes: " & String.Join(" / ", Seen), failure)
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If stale.Contains(f) OrElse Not f.Modal OrElse Not f.Visible OrElse handled.Contains(f) Then Continue For
            handled.Add(f)
            Dim act As Action(Of Form) = Nothing
            If Handlers.TryGetValue(f.GetType(), act) Then
                act(f)
                Continue For
            End If
            Seen.Add(f.Text & " | " & BoxText(f))
            f.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DefaultAnswer)
        Next
    End Sub

    ' The message a box shows: Mono's MessageBox keeps it in a private field; other forms, their labels.
    Public Function BoxText(f As Form) As String
        Dim fld = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fld IsNot Nothing Then Return CStr(fld.GetValue(f))
        Return String.Join(" ", AllControls(f).OfType(Of Label)().Select(Function(l) l.Text))
    End Function

    ' The image last put on the clipboard: Mono's Clipboard.GetImage gives Nothing, its X11 store keeps it.
    Public Function ClipboardImage() As Image
        Dim clip = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11").GetField("Clipboard", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return DirectCast(GetField(clip, "image_source"), Image)
    End Function

    Public Function AllControls(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ' A control of the form found by its text or name (first match).
    Public Function Find(Of T As Control)(root As Control, textOrName As String) As T
        Return AllControls(root).OfType(Of T)().FirstOrDefault(Function(c) c.Name = textOrName OrElse c.Text.Contains(textOrName))
    End Function

    ' Private members of the code under test, read and called as the form itself does.
    Public Function GetField(obj As Object, name As String) As Object
        Return FindField(obj.GetType(), name).GetValue(obj)
    End Function

    Public Sub SetField(obj As Object, name As String, value As Object)
        FindField(obj.GetType(), name).SetValue(obj, value)
    End Sub

    Public Function CallPrivate(obj As Object, name As String, ParamArray args() As Object) As Object
        Dim t = If(TypeOf obj Is Type, DirectCast(obj, Type), obj.GetType())
        Dim target = If(TypeOf obj Is Type, Nothing, obj)
        Do While t IsNot Nothing
            Dim m = t.GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly).
                FirstOrDefault(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
            If m IsNot Nothing Then
                Try
                    Return m.Invoke(target, args)
                Catch ex As TargetInvocationException
                    Throw ex.InnerException
                End Try
            End If
            t = t.BaseType
        Loop
        Throw New MissingMethodException(name)
    End Function

    Private Function FindField(t As Type, name As String) As FieldInfo
        Do While t IsNot Nothing
            Dim f = t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then Return f
            t = t.BaseType
        Loop
        Throw New MissingFieldException(name)
    End Function

    ' Closes every form the test left open.
    Public Sub CloseAll()
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f IsNot host AndAlso Not stale.Contains(f) Then f.Dispose()
        Next
        handled.Clear()
        Answers.Clear()
        Handlers.Clear()
        DefaultAnswer = DialogResult.OK
    End Sub

    ' Answers Mono's file dialog with a path, through the dialog's own Open/Save button.
    Public Sub PickFile(path As String)
        Dim t = GetType(CommonDialog).GetNestedType("DialogForm", Reflection.BindingFlags.NonPublic)
        Handlers(t) = Sub(f)
                          Dim owner = t.GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                          DirectCast(GetField(owner, "fileNameComboBox"), ComboBox).Text = path
                          CallPrivate(owner, "OnClickOpenSaveButton", Nothing, EventArgs.Empty)
                      End Sub
    End Sub

    ' A control of a form by its field name (a WithEvents field is stored as _name).
    Public Function Ctl(Of T As Control)(f As Object, name As String) As T
        Dim fld = f.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return DirectCast(If(fld IsNot Nothing, fld.GetValue(f), GetField(f, "_" & name)), T)
    End Function
End Module
