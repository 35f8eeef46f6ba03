Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Class ErrorRoutinesTests
    ''' <summary>
    ''' The values are bit flags combined with Or as the routing argument of MainErrorHandler; 0
    ''' routes nowhere, and 4 Or 8 Or 16 = 28 routes to all three.
    ''' </summary>
    Private Const TextFile As Integer = 4, EventLog As Integer = 8, Web As Integer = 16

    ''' <summary>
    ''' Both parts' handlers: routing zero reports nothing; each routed error is one text-file line
    ''' whose location is cut to 50 characters before the LK= marker; the event log takes five
    ''' entries, then the sixth error with the notice, then none; at most three web reports go out.
    ''' </summary>
    <Theory>
    <InlineData(GetType(DataScheduler.ErrorRoutines))>
    <InlineData(GetType(TorneRen.ErrorRoutines))>
    Public Sub ReportsAreRoutedAndCapped(ByVal handlerType As Type)
        Dim env As New TestEnvironment
        Dim strEventFolder As String = Path.Combine(env.Folder, "evt", "Application")
        ' Mono writes each event log entry as a file under this folder, so the test counts files
        ' in evt/Application, and the folder's absence shows nothing was logged.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(env.Folder, "evt"))
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        listener.BeginAcceptTcpClient(AddressOf AnswerProxyRequest, listener)
        ' Port 0 lets the system pick a free port, which is read back so every web report goes
        ' through this proxy and is counted by AnswerProxyRequest.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        ' Typed Object so the same late-bound member calls work on either part's ErrorRoutines
        ' type.
        Dim handler As Object = Activator.CreateInstance(handlerType)
        handler.txtErrorStoragePath = Path.Combine(env.Folder, "Err") & "/"
        handler.intLastKnownPositionNumber = 12345678
        Try
            handler.MainErrorHandler(Err, ThrownException(), "none", 0)
            Assert.Equal("", env.ErrorText)
            Assert.False(Directory.Exists(strEventFolder))

            For iError As Integer = 1 To 7
                handler.MainErrorHandler(Err, ThrownException(), "info", TextFile Or EventLog Or Web)
            Next
            ' TrimEnd drops the final line break, so splitting on line feeds gives exactly one
            ' element per written line.
            Dim lines() As String = env.ErrorText.TrimEnd().Split(ControlChars.Lf)
            Assert.Equal(7, lines.Length)
            Assert.All(lines, Sub(strLine) Assert.Equal(50, Regex.Match(strLine, "Loc: (.*)LK=12345678  Additional: info").Groups(1).Length))
            ' Sorted by the number in each file name, so entries(5) is the sixth entry written and
            ' not an order set by string comparison.
            Dim entries() As String = Directory.GetFiles(strEventFolder).OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).ToArray()
            Assert.Equal(6, entries.Length)
            Assert.Contains("will not be reporting further errors", File.ReadAllText(entries(5)))
            Assert.DoesNotContain("will not be reporting further errors", File.ReadAllText(entries(4)))
            Assert.Equal(3, ProxyRequests)
        Finally
            listener.Stop()
            ' Puts back the closed-port proxy that TestEnvironment's shared constructor sets,
            ' since this listener is now stopped.
            WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", 9)
            ' Reset so the next InlineData run counts from zero.
            ProxyRequests = 0
        End Try
    End Sub

    ''' <summary>
    ''' Shared because the Shared accept callback updates it, and changed only through Interlocked
    ''' because callbacks run on pool threads.
    ''' </summary>
    Private Shared ProxyRequests As Integer

    ' Counts each request that reaches the proxy and answers it with an empty page.
    Private Shared Sub AnswerProxyRequest(ByVal result As IAsyncResult)
        Dim listener As TcpListener = CType(result.AsyncState, TcpListener)
        Try
            Using client As TcpClient = listener.EndAcceptTcpClient(result)
                Threading.Interlocked.Increment(ProxyRequests)
                Dim reader As New StreamReader(client.GetStream())
                ' Reads header lines up to the blank line ending the request; at end of stream
                ' ReadLine gives Nothing, which VB's <> treats as equal to "".
                Do While reader.ReadLine() <> ""
                Loop
                Dim answer() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                client.GetStream().Write(answer, 0, answer.Length)
            End Using
            ' Waits for the next request; once listener.Stop has run, EndAcceptTcpClient throws
            ' ObjectDisposedException, which ends this chain quietly.
            listener.BeginAcceptTcpClient(AddressOf AnswerProxyRequest, listener)
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Shared Function ThrownException() As Exception
        Try
            ' Thrown and caught so the handler receives an exception with a stack trace.
            Throw New InvalidOperationException("boom")
        Catch ex As Exception
            Return ex
        End Try
    End Function
End Class
