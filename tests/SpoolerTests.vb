Imports TorneRen

Public Class SpoolerTests
    <Fact>
    Public Sub NameModeListsTheSpoolPrintersFromIndexOneWithoutAutoEntries()
        ' The "AUTO x" folder must be left out, and the names come back sorted, not in the order
        ' created.
        Dim env As New TestEnvironment("Beta", "AUTO x", "Alpha")
        Dim printers() As String = Nothing
        PrinterEnumerator.GetPrinters(printers, PrintJobStore.PrinterFlags.PRINTER_ENUM_NAME)
        ' Element 0 stays Nothing because the names are filled from index 1.
        Assert.Equal(New String() {Nothing, "Alpha", "Beta"}, printers)
    End Sub

    <Fact>
    Public Sub SyncKeepsTheWatchedListSortedForItsSearches()
        Dim env As New TestEnvironment("Gamma", "Alpha")
        ' Never started, so only the names added to _monitoredPrinters drive each sync.
        ProgramState.MainService = New PrintJobStore
        ProgramState.MainService._monitoredPrinters.Add("Gamma")
        PrinterWatchModule.SyncPrinters()
        ProgramState.MainService._monitoredPrinters.Add("Alpha")
        PrinterWatchModule.SyncPrinters()
        ' Alpha was added after Gamma yet must sort first, and the repeated sync must neither
        ' duplicate nor reorder entries.
        PrinterWatchModule.SyncPrinters()
        Assert.Equal({"Alpha", "Gamma"}, ProgramState.MainService._printers.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub PrintedJobsReachTheQueueAndUnprintedOnesDoNot()
        Dim env As New TestEnvironment("Alpha")
        ProgramState.MainService = New PrintJobStore
        ProgramState.MainService._monitoredPrinters.Add("Alpha")
        PrinterWatchModule.SyncPrinters()
        env.Print("Alpha", "Document=dropped.txt", "Printed=False")
        env.Print("Alpha", "Document=report.pdf", "UserName=alice", "PagesPrinted=3", "Color=True", "PaperKind=9", "PaperSource=7", "PrinterResolutionX=600", "PrinterResolutionY=300")
        ' An empty spool folder shows both job files were consumed, the unprinted one included,
        ' before the queue is checked.
        TestEnvironment.WaitUntil(Function() Directory.GetFiles(Path.Combine(env.Spool, "Alpha")).Length = 0, 10)

        ' Assert.Single shows the Printed=False job never reached the queue.
        Dim job As PrinterQueueWatch.PrintJob = Assert.Single(ProgramState.MainService._jobQueue.Cast(Of PrinterQueueWatch.PrintJob)())
        Assert.Equal({"Alpha", "report.pdf", "alice"}, {job.PrinterName, job.Document, job.UserName})
        Assert.Equal({3, 9, 7, 600, 300}, {job.PagesPrinted, job.PaperKind, job.PaperSource, job.PrinterResolutionX, job.PrinterResolutionY})
        Assert.True(job.Color)
    End Sub
End Class
