Public Class StarterTests
    ''' <summary>
    ''' DataScheduler starts TorneRen from its own folder with its pid; TorneRen ends once the
    ''' starter is gone.
    ''' </summary>
    <Fact>
    Public Sub DataSchedulerStartsTheMonitorWhichEndsWithIt()
        Dim env As New TestEnvironment
        Dim startInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataScheduler.exe") & """")
        startInfo.UseShellExecute = False
        startInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(env.Folder, "registry")
        startInfo.EnvironmentVariables("http_proxy") = "http://127.0.0.1:9"
        Dim starter As Process = Process.Start(startInfo)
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
