Public Class StarterTests
    ''' <summary>
    ''' DataScheduler starts TorneRen from its own folder with its pid; TorneRen ends once the
    ''' starter is gone.
    ''' </summary>
    <Fact>
    Public Sub DataSchedulerStartsTheMonitorWhichEndsWithIt()
        Dim env As New TestEnvironment
        Dim starter As Process = StartStarter(env, AppDomain.CurrentDomain.BaseDirectory)
        Dim monitorPid As Integer
        Try
            TestEnvironment.WaitUntil(Function()
                                          monitorPid = FindMonitor(starter.Id)
                                          Return monitorPid <> 0
                                      End Function, 20)
        Finally
            starter.Kill()
        End Try
        TestEnvironment.WaitUntil(Function() Not Directory.Exists("/proc/" & monitorPid), 30)
    End Sub

    ''' <summary>
    ''' Without TorneRen.exe beside it, DataScheduler reports the failed start in its monthly error
    ''' file and ends. Its path is "Err\" joined to the working folder, a backslash being no
    ''' separator here.
    ''' </summary>
    <Fact>
    Public Sub DataSchedulerReportsAMonitorThatCannotStartInItsErrorFile()
        Dim env As New TestEnvironment
        Dim strApp As String = Path.Combine(env.Folder, "app")
        Directory.CreateDirectory(strApp)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataScheduler.exe"), Path.Combine(strApp, "DataScheduler.exe"))
        Assert.True(StartStarter(env, strApp).WaitForExit(30000))
        Assert.Contains("LK=22203000", File.ReadAllText(Path.Combine(env.Folder, "Err\e-" & Today.ToString("MMM-yyyy") & ".txt")))
    End Sub

    ' Runs DataScheduler.exe from strFolder in the test's folder, with a registry of its own and web
    ' error reports sent to a closed port on this machine.
    Private Shared Function StartStarter(ByVal env As TestEnvironment, ByVal strFolder As String) As Process
        Dim startInfo As New ProcessStartInfo("mono", """" & Path.Combine(strFolder, "DataScheduler.exe") & """")
        startInfo.UseShellExecute = False
        startInfo.WorkingDirectory = env.Folder
        startInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(env.Folder, "registry")
        startInfo.EnvironmentVariables("http_proxy") = "http://127.0.0.1:9"
        Return Process.Start(startInfo)
    End Function

    ' The process whose command line runs TorneRen.exe with /p:starterPid, or 0.
    Private Shared Function FindMonitor(ByVal starterPid As Integer) As Integer
        For Each strProc As String In Directory.GetDirectories("/proc")
            Try
                Dim args() As String = File.ReadAllText(Path.Combine(strProc, "cmdline")).Split(ControlChars.NullChar)
                If args.Any(Function(arg) arg.EndsWith("TorneRen.exe")) AndAlso args.Contains("/p:" & starterPid) Then Return CInt(Path.GetFileName(strProc))
            Catch ex As Exception
                ' Not a process folder, or the process has ended.
            End Try
        Next
        Return 0
    End Function
End Class
