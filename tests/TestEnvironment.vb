Imports Mono.Data.Sqlite
Imports TorneRen

' The tests share TorneRen's process-wide state (ProgramState, the printer monitor, the registry),
' so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test's folders (spool, databases, error and overflow folders) and the settings TorneRen
''' reads: PRINTER_SPOOL, the registry's DBPath, and ProgramState as Sub Main sets it.
''' </summary>
Friend Class TestEnvironment
    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "tests-" & Path.GetRandomFileName())
    Private Const SettingsKey As String = "Software\PrintTracker\Settings"

    Shared Sub New()
        ' A registry of the tests' own, and web error reports sent to a closed port on this machine.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "tests-registry"))
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", 9)
    End Sub

    Friend Sub New(ByVal ParamArray printers() As String)
        For Each strPrinter As String In printers
            Directory.CreateDirectory(Path.Combine(Spool, strPrinter))
        Next
        Directory.CreateDirectory(Databases)
        Directory.CreateDirectory(Overflow)
        Environment.SetEnvironmentVariable("PRINTER_SPOOL", Spool)
        ProgramState.ErrorHandler = New ErrorRoutines With {.txtErrorStoragePath = Path.Combine(Folder, "Err") & "/"}
        ProgramState.MachineName = Environment.MachineName
        ProgramState.OverflowFolder = Overflow
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SettingsKey).DeleteValue("DBPath", False)
    End Sub

    Friend ReadOnly Property Spool As String
        Get
            Return Path.Combine(Folder, "spool")
        End Get
    End Property

    Friend ReadOnly Property Databases As String
        Get
            Return Path.Combine(Folder, "db") & "/"
        End Get
    End Property

    Friend ReadOnly Property Overflow As String
        Get
            Return Path.Combine(Folder, "pOvr") & "/"
        End Get
    End Property

    Friend ReadOnly Property ErrorText As String
        Get
            Dim strFile As String = Path.Combine(Folder, "Err", "e-" & Today.ToString("MMM-yyyy") & ".txt")
            Return If(File.Exists(strFile), File.ReadAllText(strFile), "")
        End Get
    End Property

    ''' <summary>
    ''' Puts plog.mdb and stat.mdb in the database folder, copied from another test's folder or
    ''' empty, and points the registry's DBPath at it.
    ''' </summary>
    Friend Sub UseDatabases(Optional ByVal strFromFolder As String = Nothing)
        For Each strName As String In {"plog.mdb", "stat.mdb"}
            If strFromFolder Is Nothing Then
                File.WriteAllBytes(Databases & strName, New Byte() {})
            Else
                File.Copy(strFromFolder & strName, Databases & strName)
            End If
        Next
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SettingsKey).SetValue("DBPath", Databases)
    End Sub

    ''' <summary>
    ''' As Sub Main does: MainService is assigned first, then started.
    ''' </summary>
    Friend Function StartStore() As PrintJobStore
        ProgramState.MainService = New PrintJobStore
        ProgramState.MainService.Start()
        Return ProgramState.MainService
    End Function

    ''' <summary>
    ''' Hands a job file to the spooler stand-in: written beside the spool, then moved in whole.
    ''' </summary>
    Friend Sub Print(ByVal strPrinter As String, ByVal ParamArray lines() As String)
        Dim strFile As String = Path.Combine(Folder, Path.GetRandomFileName())
        File.WriteAllLines(strFile, lines)
        File.Move(strFile, Path.Combine(Spool, strPrinter, Path.GetFileName(strFile)))
    End Sub

    Friend Function Query(ByVal strDatabase As String, ByVal strSql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using con As New SqliteConnection("Data Source=" & Databases & strDatabase)
            con.Open()
            Using cmd As SqliteCommand = con.CreateCommand()
                cmd.CommandText = strSql
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        rows.Add(values)
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    Friend Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), ByVal iSeconds As Integer)
        Dim dtEnd As DateTime = Now.AddSeconds(iSeconds)
        Do Until condition()
            If Now > dtEnd Then Throw New TimeoutException("The condition did not hold within " & iSeconds & " seconds.")
            Threading.Thread.Sleep(200)
        Loop
    End Sub
End Class
