''' <summary>
''' Drives the programs' windows as a person would: clicks buttons, answers the programs' own file,
''' folder and message dialogs from a timer that ticks inside their modal loops, and pumps the
''' message loop until a window shows a result. The folders it makes lie under the home folder,
''' where Mono's folder dialog can reach them, and are deleted with it.
''' </summary>
Friend Class Ui
    Implements IDisposable

    ''' <summary>The text of every message box shown, in order.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The paths given to the next file or folder dialogs, in order.</summary>
    Public ReadOnly Answers As New Queue(Of String)
    Private ReadOnly answerer As New Timer() With {.Interval = 50}
    Private ReadOnly forms As New List(Of Form)
    ''' <summary>
    ''' A message box under another one stays open until the top one closes, and is pressed again
    ''' at each tick until then; its text is kept once.
    ''' </summary>
    Private ReadOnly answered As New HashSet(Of Form)
    Private ReadOnly root As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "FlashMemoryTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        AddHandler answerer.Tick, AddressOf Answer
        answerer.Start()
    End Sub

    Public Function Open(Of T As {Form, New})() As T
        Dim form As New T()
        forms.Add(form)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    Public Shared Function Shown(form As Form, control As String) As String
        Return Find(Of Control)(form, control).Text
    End Function

    Public Sub Click(form As Form, button As String)
        Find(Of Button)(form, button).PerformClick()
    End Sub

    ''' <summary>Pumps the message loop until condition holds, or fails the test after the time limit.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim limit As DateTime = DateTime.UtcNow.AddSeconds(seconds)
        Do Until condition()
            If DateTime.UtcNow > limit Then
                Throw New TimeoutException("The window did not show the result. Messages: " & String.Join(" | ", Messages))
            End If
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    Public Function NewFolder(ParamArray parts As String()) As String
        Dim folder As String = Path.Combine({root}.Concat(parts).ToArray())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Calls a form's private method and rethrows what it throws as it is.</summary>
    Public Shared Function CallPrivate(form As Form, method As String, ParamArray arguments As Object()) As Object
        Try
            Return form.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, arguments)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    Public Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Select Case dialog.GetType().Name
                Case "MessageBoxForm"
                    If answered.Add(dialog) Then Messages.Add(CStr(dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)))
                    Press(dialog, "OK")
                Case "DialogForm"
                    If Answers.Count = 0 Then Continue For
                    If dialog.Text = "Browse For Folder" Then
                        Dim tree As Object = Controls(dialog).OfType(Of TreeView)().Single()
                        tree.SelectedPath = Answers.Dequeue()
                        Press(dialog, "OK")
                    Else
                        Controls(dialog).OfType(Of ComboBox)().First(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown).Text = Answers.Dequeue()
                        ' Pressed after this tick, which then answers a box the press opens (overwrite?).
                        dialog.BeginInvoke(Sub() Press(dialog, "Open", "Save"))
                    End If
            End Select
        Next
    End Sub

    Private Shared Sub Press(dialog As Form, ParamArray captions As String())
        Controls(dialog).OfType(Of Button)().First(Function(button) captions.Contains(button.Text.Replace("&", ""))).PerformClick()
    End Sub

    Private Shared Function Controls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(Controls(child)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In forms
            Dim start As Control() = form.Controls.Find("btnStartListening", False)
            If start.Length = 1 AndAlso Not start(0).Enabled Then
                Click(form, "btnStopListening")
                WaitFor(Function() start(0).Enabled, 10)
            End If
            form.Close()
        Next
        answerer.Dispose()
        If Directory.Exists(root) Then Directory.Delete(root, True)
    End Sub
End Class
