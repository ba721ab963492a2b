<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One test a job, through the forms as the program joins them. Each test works in a
' folder of its own, where the forms keep test.ini, and on a thread of its own, with the
' default instances (My.Forms) of that thread.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random temp folder and
    ''' its own test.ini.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Ini As String = Path.Combine(Folder, "test.ini")

    ''' <summary>
    ''' The working directory is set here, before any form exists, because yz1 reads it when it is
    ''' constructed. It is shared by the whole process, which is why parallel test runs are disabled
    ''' above.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
        Directory.SetCurrentDirectory(Folder)
    End Sub

    ''' <summary>
    ''' The working directory is moved out of the folder before the folder is deleted, so it never
    ''' points at a removed folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Directory.Delete(Folder, True)
    End Sub

    ' Runs the job on a new thread, as the program's UI thread: Mono's Windows Forms keeps a
    ' message queue, and the program its default instances, for each thread.
    Private Shared Sub OnOwnThread(job As Action)
        ' Exceptions, assertion failures included, are caught on the UI thread and rethrown on the
        ' test thread with their original stack trace. Left uncaught, they would end the process
        ' instead of failing the test.
        Dim failure As Exception = Nothing
        Dim ui As New Threading.Thread(
            Sub()
                Try
                    job()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ui.Start()
        ' Join returns only after the job, including any message loop it runs, has finished.
        ui.Join()
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ' Presses the button once the messages before it are handled, as a user would; returns
    ' the text (Mono's MessageBoxForm keeps it in msgbox_text) and title of the MsgBox that it
    ' shows, after answering it with OK, or Nothing when it shows none.
    Private Shared Function Press(button As Button) As String()
        Dim shown As String() = Nothing
        ' Handles pending messages first, such as those from an earlier Show, so the click arrives
        ' in order.
        Application.DoEvents()
        ' A Windows Forms timer ticks on this thread's message loop, which the modal MsgBox keeps
        ' running, so it fires while PerformClick is still blocked.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms
                    If box.GetType().Name = "MessageBoxForm" Then
                        timer.Stop()
                        shown = {CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)), box.Text}
                        ' Setting DialogResult closes the modal box, so MsgBox returns and the
                        ' click handler goes on.
                        box.DialogResult = DialogResult.OK
                        Exit For
                    End If
                Next
            End Sub
        timer.Start()
        button.PerformClick()
        ' If no box appeared, the timer is still running, and disposing it stops it; shown then
        ' stays Nothing.
        timer.Dispose()
        Return shown
    End Function

    <Fact>
    Public Sub StartShowsTheLockWindowAndEndsWhenItCloses()
        OnOwnThread(
            Sub()
                Dim lockWindow As Form1 = Nothing
                Dim locked As Boolean
                Dim timer As New Timer With {.Interval = 50}
                ' This ticks after Run has started the message loop. It checks that exactly one
                ' Form1 is open, visible and with Timer3 running, then closes it, which ends Run.
                AddHandler timer.Tick,
                    Sub()
                        timer.Stop()
                        lockWindow = Application.OpenForms.OfType(Of Form1)().Single()
                        locked = lockWindow.Visible AndAlso lockWindow.Timer3.Enabled
                        lockWindow.Close()
                    End Sub
                timer.Start()
                MyProject.Application.Run({})
                Assert.True(locked)
                Assert.True(lockWindow.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Public Sub FirstPasswordIsWrittenToTestIni()
        OnOwnThread(
            Sub()
                ' No test.ini exists in the fresh folder, so the form asks for a first password.
                Dim form As password1 = MyProject.Forms.password1
                form.Show()
                Assert.Equal("未设置密码请设置密码", form.Text)
                form.TextBox1.Text = "abc"

                Assert.Equal({"设置完成", "完成！"}, Press(form.Button1))
                ' The API creates the file, writing the section header followed by the key line.
                Assert.Equal({"[passwd]", "pw=abc"}, File.ReadAllLines(Ini))
                Assert.True(form.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Public Sub ChangePasswordChecksTheOldOneThenYz1StoresTheNew()
        File.WriteAllText(Ini, "[passwd]" & vbLf & "pw=old" & vbLf)
        OnOwnThread(
            Sub()
                Dim form As password1 = MyProject.Forms.password1
                form.Show()
                Assert.Equal("已设置密码，请输入旧密码", form.Text)

                form.TextBox1.Text = "wrong"
                ' A wrong old password only shows a message. The form stays open and the stored
                ' value is kept.
                Assert.Equal({"密码错误", "密码验证"}, Press(form.Button1))
                Assert.False(form.IsDisposed)
                Assert.Contains("pw=old", File.ReadAllLines(Ini))

                form.TextBox1.Text = "old"
                ' The right password shows no message. It closes password1 and shows the default
                ' yz1 instance.
                Assert.Null(Press(form.Button1))
                Assert.True(form.IsDisposed)
                Dim newPassword As yz1 = MyProject.Forms.yz1
                Assert.True(newPassword.Visible)
                newPassword.TextBox1.Text = "new"
                Assert.Equal({"设置完成", "完成！"}, Press(newPassword.Button1))
                Assert.Equal({"[passwd]", "pw=new"}, File.ReadAllLines(Ini))
                Assert.True(newPassword.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Public Sub UnlockClosesTheLockWindowAndEndsXsafe()
        File.WriteAllText(Ini, "[passwd]" & vbLf & "pw=secret" & vbLf)
        ' Stray stubs are killed so that the name poll below and the exit check refer only to the
        ' stub started here.
        For Each other As Process In Process.GetProcessesByName("xsafe")
            other.Kill()
        Next
        Dim xsafe As Process = Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/xsafe"))
        ' Polls up to 100 times at 50 ms, about 5 seconds, until the stub is visible by name.
        For i As Integer = 1 To 100
            If Process.GetProcessesByName("xsafe").Length > 0 Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Try
            OnOwnThread(
                Sub()
                    Dim lockWindow As Form1 = MyProject.Forms.Form1
                    lockWindow.Show()
                    Assert.True(lockWindow.Timer3.Enabled)
                    lockWindow.Button1.PerformClick()
                    Dim form As PasswordVerifyForm = MyProject.Forms.PasswordVerifyForm
                    Assert.True(form.Visible)

                    form.TextBox1.Text = "wrong"
                    ' Here both the text and the title read 密码错误, unlike password1, whose title is
                    ' 密码验证.
                    Assert.Equal({"密码错误", "密码错误"}, Press(form.Button1))
                    Assert.False(lockWindow.IsDisposed)
                    Assert.True(lockWindow.Timer3.Enabled)
                    Assert.False(xsafe.HasExited)

                    form.TextBox1.Text = "secret"
                    Assert.Null(Press(form.Button1))
                    Assert.True(lockWindow.IsDisposed)
                    Assert.True(form.IsDisposed)
                    ' WaitForExit returns True only if the stub ends within 5000 ms after the
                    ' unlock.
                    Assert.True(xsafe.WaitForExit(5000))
                End Sub)
        Finally
            ' This keeps a failed test from leaving the stub running.
            If Not xsafe.HasExited Then xsafe.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub IniReadReturnsTheStoredValueOrTheDefault()
        File.WriteAllText(Ini, "[passwd]" & vbLf & "pw=密码abc" & vbLf)
        ' The path is built with a backslash, as yz1 builds it. The test checks that a non-ASCII
        ' value reads back unchanged and that a missing key yields the given default.
        Dim path As String = Folder + "\test.ini"

        Assert.Equal("密码abc", New IniFile().INIRead(path, "passwd", "pw"))
        Assert.Equal("none", New IniFile().INIRead(path, "passwd", "missing", "none"))
    End Sub
End Class
