Imports TorneRen

''' <summary>
''' A store started on empty plog.mdb and stat.mdb, then disposed. Building the schema takes about a
''' minute, as PrintJobStore pauses after each table it creates; the other tests start from copies.
''' </summary>
Public Class FreshDatabase
    Friend ReadOnly Env As New TestEnvironment("Alpha", "Beta")

    Public Sub New()
        Env.UseDatabases()
        Env.StartStore().Dispose(True)
    End Sub
End Class

Public Class PrintJobStoreTests
    Implements IClassFixture(Of FreshDatabase)

    Private ReadOnly _fresh As TestEnvironment

    Public Sub New(ByVal fresh As FreshDatabase)
        _fresh = fresh.Env
    End Sub

    <Fact>
    Public Sub FreshDatabaseGetsItsTablesSeedsAndPrinters()
        Assert.Equal({"BPPA", "ColorKinds", "PaperKinds", "PaperSources", "PrintCost", "PrintJobs", "RegInfo", "Upd"}, Names(_fresh.Query("plog.mdb", "Select name from sqlite_master where type='table' order by name")))
        Assert.Equal({"Services"}, Names(_fresh.Query("stat.mdb", "Select name from sqlite_master where type='table'")))
        Assert.Equal({"Alpha|0.05|True|-9|-9|-9|0|1|0", "Beta|0.05|True|-9|-9|-9|0|1|0"}, Names(_fresh.Query("plog.mdb", "Select * from PrintCost order by PrinterName")))
        Assert.Equal({"Alpha|65748", "Beta|65748"}, Names(_fresh.Query("plog.mdb", "Select * from BPPA order by PrinterName")))
        Assert.Equal({"Any|-9", "Color|255", "B&W|0"}, Names(_fresh.Query("plog.mdb", "Select * from ColorKinds")))
        Assert.Equal({"Any|-9", "Upper|1"}, Names(_fresh.Query("plog.mdb", "Select * from PaperSources")).Take(2))
        Assert.Equal({"Any|-9", "Custom|0"}, Names(_fresh.Query("plog.mdb", "Select * from PaperKinds")).Take(2))
        Assert.Equal({"1"}, Names(_fresh.Query("plog.mdb", "Select * from Upd")))
        ' Dispose marked this machine shut down.
        Assert.Equal({Environment.MachineName & "|True"}, Names(_fresh.Query("stat.mdb", "Select * from Services")))
    End Sub

    <Fact>
    Public Sub PrintedJobsBecomePrintJobsRows()
        Dim env As New TestEnvironment("Alpha", "Beta")
        env.UseDatabases(_fresh.Databases)
        Dim store As PrintJobStore = env.StartStore()
        Assert.Equal({Environment.MachineName & "|False"}, Names(env.Query("stat.mdb", "Select * from Services")))
        env.Print("Alpha", "Document=a.pdf", "UserName=alice", "PagesPrinted=2", "Color=True", "PaperKind=9", "PaperSource=7", "PrinterResolutionX=600", "PrinterResolutionY=300")
        env.Print("Beta", "Document=b.txt", "UserName=bob", "PagesPrinted=1")
        TestEnvironment.WaitUntil(Function() env.Query("plog.mdb", "Select * from PrintJobs").Count = 2, 20)
        store.Dispose(True)

        Dim rows = env.Query("plog.mdb", "Select PrinterName, MachineName, PagesPrinted, Document, Color, UserName, PaperSource, PaperKind, PrinterResolutionX, PrinterResolutionY from PrintJobs order by PrinterName")
        Assert.Equal({"Alpha|" & Environment.MachineName & "|2|a.pdf|True|alice|7|9|600|300", "Beta|" & Environment.MachineName & "|1|b.txt|False|bob|0|0|0|0"}, Names(rows))
        Assert.Equal({Environment.MachineName & "|True"}, Names(env.Query("stat.mdb", "Select * from Services")))
    End Sub

    ''' <summary>
    ''' A missing column is added with its default, a column outside the schema is dropped, a char
    ''' column of another size is resized with its rows kept, and a missing table is created with
    ''' its index.
    ''' </summary>
    <Fact>
    Public Sub StartRepairsTheSchema()
        Dim env As New TestEnvironment("Alpha", "Beta")
        env.UseDatabases(_fresh.Databases)
        env.Query("plog.mdb", "Alter Table PrintCost Drop Column PTray")
        env.Query("plog.mdb", "Drop Table BPPA")
        env.Query("plog.mdb", "Create Table BPPA (PrinterName char(20), BytesPerPage long, Obsolete long)")
        env.Query("plog.mdb", "Insert into BPPA Values ('Alpha', 4000, 1)")
        env.Query("plog.mdb", "Drop Table PrintJobs")
        env.StartStore().Dispose(True)

        Assert.Equal({"Alpha|-9", "Beta|-9"}, Names(env.Query("plog.mdb", "Select PrinterName, PTray from PrintCost order by PrinterName")))
        Assert.Equal({"PrinterName|char(50)", "BytesPerPage|long"}, Names(env.Query("plog.mdb", "Select name, type from pragma_table_info('BPPA')")))
        Assert.Equal({"Alpha|4000", "Beta|65748"}, Names(env.Query("plog.mdb", "Select * from BPPA order by PrinterName")))
        Assert.Equal(12, env.Query("plog.mdb", "Select * from pragma_table_info('PrintJobs')").Count)
        Assert.Equal({"PrintJobsPrinterSubmitted"}, Names(env.Query("plog.mdb", "Select name from sqlite_master where type='index' and tbl_name='PrintJobs'")))
    End Sub

    ''' <summary>
    ''' Without the DBPath setting the missing setting is reported and the spool's printers are
    ''' watched anyway; jobs go to overflow files at Dispose, or once a batch of 50 waits, and stay
    ''' queued while no file can be written; when the database can be reached again the reconnect
    ''' poll brings the files' jobs into PrintJobs.
    ''' </summary>
    <Fact>
    Public Sub OfflineJobsGoToOverflowFilesAndReachTheDatabaseLater()
        Dim env As New TestEnvironment("Alpha")
        env.StartStore()
        Assert.Contains("Registry missing DBPath setting", env.ErrorText)
        env.Print("Alpha", "Document=first.txt")
        TestEnvironment.WaitUntil(Function() ProgramState.MainService._jobQueue.Count = 1, 10)
        Directory.Delete(env.Overflow)
        ProgramState.MainService.ProcessOverflowQueue(True)
        Assert.Equal(1, ProgramState.MainService._jobQueue.Count)
        Directory.CreateDirectory(env.Overflow)
        ProgramState.MainService.Dispose(True)
        Assert.Single(Directory.GetFiles(env.Overflow, "Ovr-*.xml"))

        Dim store As PrintJobStore = env.StartStore()
        For iJob As Integer = 1 To 50
            env.Print("Alpha", "Document=batch.txt", "PagesPrinted=" & iJob)
        Next
        TestEnvironment.WaitUntil(Function() Directory.GetFiles(env.Overflow, "Ovr-*.xml").Length = 2, 20)
        env.UseDatabases(_fresh.Databases)
        TestEnvironment.WaitUntil(Function() Directory.GetFiles(env.Overflow).Length = 0, 30)
        store.Dispose(True)

        Assert.Equal(1275, CInt(env.Query("plog.mdb", "Select sum(PagesPrinted) from PrintJobs where Document='batch.txt'")(0)(0)))
        Assert.Equal({"Alpha|first.txt"}, Names(env.Query("plog.mdb", "Select PrinterName, Document from PrintJobs where Document<>'batch.txt'")))
    End Sub

    Private Shared Function Names(ByVal rows As List(Of Object())) As String()
        Return rows.Select(Function(row) String.Join("|", row)).ToArray()
    End Function
End Class
