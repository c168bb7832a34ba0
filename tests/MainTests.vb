''' <summary>
''' Tests the PowerEvent form by calling its private handlers through reflection on a fresh Main,
''' the way Windows would. Run closes every open form with a timer, as a user would. Each closed
''' form's message text is appended to Notices, together with whether the "resumed" marker file
''' existed at that moment. Command files write marker files, which Ran polls for. The constructor
''' removes the PowerEvent value from the machine Run key so that each test starts without it.
''' </summary>
Public Class MainTests
    Const RunKey = "Software\Microsoft\Windows\CurrentVersion\Run"
    ReadOnly Folder As String = Path.GetDirectoryName(GetType(Main).Assembly.Location)
    ReadOnly Notices As New List(Of String)

    ''' <summary>
    ''' Passing False makes DeleteValue skip a value that is already absent instead of throwing.
    ''' </summary>
    Public Sub New()
        Using Key = Registry.LocalMachine.CreateSubKey(RunKey)
            Key.DeleteValue("PowerEvent", False)
        End Using
    End Sub

    Private Function RunValue() As Object
        Using Key = Registry.LocalMachine.OpenSubKey(RunKey)
            Return Key.GetValue("PowerEvent")
        End Using
    End Function

    ' Plays the host: calls Main's method as Windows would, and closes each message box as a
    ' user would, noting its text and whether the resume command had run by then.
    Private Sub Run(Method As String, ParamArray Args As Object())
        ' A Forms timer ticks only while a message loop runs, so it fires inside a modal message
        ' box's loop and closes the box that is blocking the handler.
        Dim Closer As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler Closer.Tick, Sub()
                                    For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        Notices.Add(Box.GetType().GetProperty("UIAMessage", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box) & " ran:" & File.Exists(Folder & "\resumed"))
                                        Box.Close()
                                    Next
                                End Sub
        ' Blocks until the handler returns, which happens after the timer has closed every box it
        ' showed.
        GetType(Main).GetMethod(Method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New Main, Args)
        Closer.Dispose()
    End Sub

    Private Sub PowerModeChanged(Mode As PowerModes)
        Run("SystemEvents_PowerModeChanged", Nothing, New PowerModeChangedEventArgs(Mode))
    End Sub

    Private Function Ran(Name As String) As Boolean
        ' Polls for up to 5000 ms and returns False if the marker never appears.
        Return Threading.SpinWait.SpinUntil(Function() File.Exists(Folder & "\" & Name), 5000)
    End Function

    <Fact>
    Public Sub StartWritesOwnPathToRunKeyAndSecondStartEnds()
        Dim Exe = GetType(Main).Assembly.Location
        Dim First = Process.Start("mono", """" & Exe & """")
        Try
            ' The Run value must equal the executable's path exactly.
            Assert.True(Threading.SpinWait.SpinUntil(Function() Exe.Equals(RunValue()), 10000))
            ' A second instance must exit by itself while the first one keeps running.
            Assert.True(Process.Start("mono", """" & Exe & """").WaitForExit(10000))
            Assert.False(First.HasExited)
        Finally
            First.Kill()
        End Try
        ' A start that can't open the Run key for writing (missing here; on Windows, without the
        ' rights to it) reports that and goes on.
        Registry.LocalMachine.DeleteSubKey(RunKey)
        Run("Main_Load", Nothing, EventArgs.Empty)
        Assert.StartsWith("Autorun error: ", Assert.Single(Notices))
    End Sub

    <Fact>
    Public Sub SuspendRunsEachLineAndReportsFailingLineByNumber()
        File.Delete(Folder & "\first") : File.Delete(Folder & "\after")
        File.WriteAllLines(Folder & "\SuspendCommands.txt", {"", "  touch " & Folder & "/first  ", "no-such-command", "touch " & Folder & "/after"})
        PowerModeChanged(PowerModes.Suspend)
        ' Uses And rather than AndAlso, so both waits always run.
        Assert.True(Ran("first") And Ran("after"))
        Assert.Single(Notices)
        Assert.StartsWith("Command error at line: 3" & vbCrLf, Notices(0))
        File.Delete(Folder & "\SuspendCommands.txt")
        PowerModeChanged(PowerModes.Suspend)
        Assert.Contains("SuspendCommands.txt", Notices(1))
    End Sub

    <Fact>
    Public Sub ResumeShowsDemoNoticeBeforeRunningCommands()
        File.Delete(Folder & "\resumed")
        File.WriteAllLines(Folder & "\ResumeCommands.txt", {"touch " & Folder & "/resumed"})
        PowerModeChanged(PowerModes.Resume)
        Assert.True(Ran("resumed"))
        Assert.Single(Notices)
        Assert.StartsWith("This is the DEMO version of PowerEvent.", Notices(0))
        ' False shows that the notice was closed before the resume command ran.
        Assert.EndsWith(" ran:False", Notices(0))
        File.Delete(Folder & "\ResumeCommands.txt")
        PowerModeChanged(PowerModes.Resume)
        ' The missing-file report is at index 2 because the demo notice comes first again.
        Assert.Contains("ResumeCommands.txt", Notices(2))
    End Sub
End Class
