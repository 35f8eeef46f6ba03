' Stand-in for the PrinterQueueWatch printer-queue library, which no package registry serves; only
' the members that TorneRen calls. The spool folder is named by the environment variable
' PRINTER_SPOOL and each printer is a subfolder named like it. Every file that appears in a watched
' printer's folder is one job that has left the queue: its Key=Value lines fill a PrintJob,
' JobDeleted is raised with it, and the file is deleted.
Imports System.ComponentModel
Imports System.IO

Public Class PrinterMonitorComponent
   Implements IDisposable

   Private ReadOnly _folders As New Dictionary(Of String, String)
   Private _timer As Threading.Timer
   Private _lastJobId As Integer

   Public Event JobDeleted As EventHandler(Of PrintJobEventArgs)

   ''' <summary>
   ''' Throws Win32Exception 1801 (invalid printer name) when the printer has no spool folder.
   ''' </summary>
   Public Sub AddPrinter(ByVal DeviceName As String)
      Dim strFolder As String = Path.Combine(Environment.GetEnvironmentVariable("PRINTER_SPOOL") & "", DeviceName)
      If Not Directory.Exists(strFolder) Then Throw New Win32Exception(1801)
      SyncLock _folders
         _folders(DeviceName) = strFolder
         If _timer Is Nothing Then _timer = New Threading.Timer(AddressOf CheckFolders, Nothing, 500, 500)
      End SyncLock
   End Sub

   Public Sub RemovePrinter(ByVal DeviceName As String)
      SyncLock _folders
         _folders.Remove(DeviceName)
      End SyncLock
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      SyncLock _folders
         _folders.Clear()
         If _timer IsNot Nothing Then _timer.Dispose()
         _timer = Nothing
      End SyncLock
   End Sub

   Private Sub CheckFolders(ByVal state As Object)
      If Not Threading.Monitor.TryEnter(_folders) Then Exit Sub
      Try
         For Each kvPrinter As KeyValuePair(Of String, String) In New List(Of KeyValuePair(Of String, String))(_folders)
            Dim aFiles() As String = Directory.GetFiles(kvPrinter.Value)
            Array.Sort(aFiles)
            For Each strFile As String In aFiles
               Try
                  Dim job As PrintJob = ReadJob(kvPrinter.Key, strFile)
                  RaiseEvent JobDeleted(Me, New PrintJobEventArgs(job))
                  File.Delete(strFile)
               Catch ex As Exception
                  ' A file that cannot be read now is tried again on the next pass.
               End Try
            Next
         Next
      Catch ex As Exception
         ' A folder that cannot be read now is tried again on the next pass.
      Finally
         Threading.Monitor.Exit(_folders)
      End Try
   End Sub

   Private Function ReadJob(ByVal strPrinter As String, ByVal strFile As String) As PrintJob
      Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each strLine As String In File.ReadAllLines(strFile)
         Dim iEquals As Integer = strLine.IndexOf("="c)
         If iEquals > 0 Then values(strLine.Substring(0, iEquals).Trim()) = strLine.Substring(iEquals + 1).Trim()
      Next
      Dim job As New PrintJob
      job.PrinterName = strPrinter
      job.MachineName = Environment.MachineName
      job.Submitted = File.GetLastWriteTime(strFile)
      job.JobId = Threading.Interlocked.Increment(_lastJobId)
      job.Printed = Not values.ContainsKey("Printed") OrElse CBool(values("Printed"))
      If values.ContainsKey("Document") Then job.Document = values("Document")
      If values.ContainsKey("UserName") Then job.UserName = values("UserName")
      If values.ContainsKey("Color") Then job.Color = CBool(values("Color"))
      If values.ContainsKey("PagesPrinted") Then job.PagesPrinted = CInt(values("PagesPrinted"))
      If values.ContainsKey("PaperKind") Then job.PaperKind = CInt(values("PaperKind"))
      If values.ContainsKey("PaperSource") Then job.PaperSource = CInt(values("PaperSource"))
      If values.ContainsKey("PrinterResolutionX") Then job.PrinterResolutionX = CInt(values("PrinterResolutionX"))
      If values.ContainsKey("PrinterResolutionY") Then job.PrinterResolutionY = CInt(values("PrinterResolutionY"))
      Return job
   End Function
End Class

Public Class PrintJobEventArgs
   Inherits EventArgs

   Public ReadOnly Property PrintJob As PrintJob

   Public Sub New(ByVal job As PrintJob)
      PrintJob = job
   End Sub
End Class

Public Class PrintJob
   Public Property JobId As Integer
   Public Property PrinterName As String
   Public Property MachineName As String
   Public Property UserName As String
   Public Property Document As String
   Public Property Submitted As DateTime
   Public Property PagesPrinted As Integer
   Public Property Color As Boolean
   Public Property PaperKind As Integer
   Public Property PaperSource As Integer
   Public Property PrinterResolutionX As Integer
   Public Property PrinterResolutionY As Integer
   Public Property Printed As Boolean
End Class
