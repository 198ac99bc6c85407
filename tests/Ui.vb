Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the program's forms on one UI thread with a message loop, as the program does, and
''' answers its message boxes and file dialogs with the replies a test queued.
''' </summary>
Public Module Ui
    Private host As Control
    Private ReadOnly replies As New Queue(Of String)
    Private ReadOnly answered As New HashSet(Of Form)

    ''' <summary>Caption and text of every dialog answered, in order.</summary>
    Public ReadOnly Dialogs As New List(Of String)
    ''' <summary>Exceptions that escaped the program's event handlers.</summary>
    Public ReadOnly Errors As New List(Of Exception)

    Private Sub EnsureStarted()
        If host IsNot Nothing Then Return
        Dim ready As New ManualResetEvent(False)
        Dim uiThread As New Thread(
            Sub()
                Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
                AddHandler Application.ThreadException, Sub(s, e) Errors.Add(e.Exception)
                host = New Control()
                host.CreateControl()
                Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler timer.Tick, Sub() AnswerDialogs()
                timer.Start()
                ready.Set()
                Application.Run()
            End Sub)
        uiThread.IsBackground = True
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        ready.WaitOne()
    End Sub

    Public Sub Run(action As Action)
        EnsureStarted()
        host.Invoke(action)
    End Sub

    Public Function Run(Of T)(func As Func(Of T)) As T
        EnsureStarted()
        Return CType(host.Invoke(func), T)
    End Function

    ''' <summary>Starts an action that may open a modal window, without waiting for it.</summary>
    Public Sub Post(action As Action)
        EnsureStarted()
        host.BeginInvoke(action)
    End Sub

    ''' <summary>
    ''' Replies for the next dialogs, in order: a button ("OK", "Yes", "No", "Cancel"), or the path to
    ''' choose in a folder or file dialog. A dialog without a queued reply gets OK, else Cancel, else No.
    ''' </summary>
    Public Sub Answer(ParamArray texts As String())
        SyncLock replies
            For Each reply In texts
                replies.Enqueue(reply)
            Next
        End SyncLock
    End Sub

    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not Run(condition)
            If DateTime.Now > until Then Throw New TimeoutException("Waited in vain; dialogs: " & String.Join(" | ", Dialogs))
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>
    ''' Waits for a dialog whose caption or text holds the given words, and for it to close, so that
    ''' the handler that showed it has run on to its next Await; returns the dialog.
    ''' </summary>
    Public Function WaitForDialog(words As String, Optional seconds As Integer = 60) As String
        WaitFor(Function() Dialogs.Any(Function(d) d.Contains(words)) AndAlso answered.All(Function(f) f.IsDisposed OrElse Not f.Visible), seconds)
        Return Run(Function() Dialogs.Last(Function(d) d.Contains(words)))
    End Function

    Public Function OpenForm(Of T As Form)() As T
        Return Run(Function() Application.OpenForms.OfType(Of T)().FirstOrDefault())
    End Function

    Public Function Find(Of T As Control)(root As Control, name As String) As T
        Return Run(Function() CType(root.Controls.Find(name, True).First(), T))
    End Function

    Public Sub CloseAll()
        EnsureStarted()
        Run(Sub()
                For Each form In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
                    form.Dispose()
                Next
                answered.Clear()
            End Sub)
        SyncLock replies
            replies.Clear()
        End SyncLock
        Errors.Clear()
    End Sub

    Private Function Descendants(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    Private Sub AnswerDialogs()
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim kind = form.GetType().FullName
            If answered.Contains(form) OrElse Not form.Visible OrElse
               (kind <> "System.Windows.Forms.MessageBox+MessageBoxForm" AndAlso kind <> "System.Windows.Forms.CommonDialog+DialogForm") Then Continue For
            answered.Add(form)
            Dim reply As String = Nothing
            SyncLock replies
                If replies.Count > 0 Then reply = replies.Dequeue()
            End SyncLock
            Dim buttons = Descendants(form).OfType(Of Button)().ToList()
            If kind.EndsWith("MessageBoxForm") Then
                Dim texts = form.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).
                    Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(form))).Where(Function(s) Not String.IsNullOrEmpty(s))
                Dialogs.Add(form.Text & ": " & String.Join(" ", texts))
                Dim target = If(buttons.FirstOrDefault(Function(b) b.Text = reply),
                             If(buttons.FirstOrDefault(Function(b) b.Text = "OK"), If(buttons.FirstOrDefault(Function(b) b.Text = "Cancel"), buttons.First(Function(b) b.Text = "No"))))
                target.PerformClick()
            Else
                Dialogs.Add(form.Text)
                Dim owner = GetType(Form).Assembly.GetType("System.Windows.Forms.CommonDialog+DialogForm").
                    GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).GetValue(form)
                If reply Is Nothing OrElse reply = "Cancel" Then
                    buttons.First(Function(b) b.Text = "Cancel").PerformClick()
                ElseIf TypeOf owner Is FolderBrowserDialog Then
                    CType(owner, FolderBrowserDialog).SelectedPath = reply
                    form.DialogResult = DialogResult.OK
                Else
                    Descendants(form).OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = reply
                    buttons.First(Function(b) b.Text = "Open").PerformClick()
                End If
            End If
        Next
    End Sub
End Module
