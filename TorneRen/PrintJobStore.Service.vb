Imports System.IO
Imports System.Threading

Partial Friend Class PrintJobStore
	' Offline, queued jobs go to an overflow file once this many are waiting.
	Private Const OverflowBatchSize As Integer = 50
	Private Const InsertPrintJob As String = "Insert into PrintJobs (JobId, PrinterName, MachineName, Submitted, PagesPrinted, Document, Color, UserName, PaperSource, PaperKind, PrinterResolutionX, PrinterResolutionY) Values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
	
	''' <summary>
	''' Sets up lists, commands, timers, retry factors and schema arrays; nothing is opened or
	''' started until Start.
	''' </summary>
	Friend Sub New()
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43200000
		_printers = New ArrayList
		_monitoredPrinters = New ArrayList
		_jobQueue = New PrintJobCollection
		_plogCommand = New OleDb.OleDbCommand
		_statCommand = New OleDb.OleDbCommand
		_overflowTimer = New System.Timers.Timer
		_pollState = New PollState
		_pollState.IntervalMs = 2000
		_fastRetryFactor = 5
		_slowRetryFactor = 30
		_retryLimit = 26
		' Under Mono a spooler call given vbNullString fails on return; this mode passes a string.
		_printerFilter = PrinterFlags.PRINTER_ENUM_NAME
		_switchLoader = New SwitchLoader
		_switchLoader.SwitchTable = New Hashtable
		_printerColumns = New String(,) {
			{"JobId", "Int32", Nothing, "0", "", ""},
			{"PrinterName", "String", Nothing, "50", "", ""},
			{"MachineName", "String", Nothing, "50", "", ""},
			{"Submitted", "DateTime", Nothing, "0", "", ""},
			{"PagesPrinted", "Int32", Nothing, "0", "", ""},
			{"Document", "String", Nothing, "255", "", ""},
			{"Color", "Boolean", Nothing, "0", "", ""},
			{"UserName", "String", Nothing, "50", "", ""},
			{"PaperSource", "Int32", Nothing, "0", "", ""},
			{"PaperKind", "Int32", Nothing, "0", "", ""},
			{"PrinterResolutionX", "Int32", Nothing, "0", "", ""},
			{"PrinterResolutionY", "Int32", Nothing, "0", "", ""}}
		_printJobsSchema = _printerColumns
		' Index rows: name, prefix, two unused fields, then the indexed columns.
		_printJobsSeed = New String(,) {{"PrintJobsPrinterSubmitted", "", "", "", "PrinterName", "Submitted", "", "", "", "", ""}}
		_printCostSchema = New String(,) {
			{"PrinterName", "String", Nothing, "50", "", ""},
			{"PricePerPage", "Currency", ".05", "0", "", ""},
			{"Monitored", "Boolean", "True", "0", "", ""},
			{"PColor", "Int32", "-9", "0", "", ""},
			{"PSize", "Int32", "-9", "0", "", ""},
			{"PTray", "Int32", "-9", "0", "", ""},
			{"PResolution", "Int32", "0", "0", "", ""},
			{"POrder", "Int32", "1", "0", "", ""},
			{"ClrsAvail", "Int32", "0", "0", "", ""}}
		_bppaSchema = New String(,) {
			{"PrinterName", "String", Nothing, "50", "", ""},
			{"BytesPerPage", "Int32", "65748", "0", "", ""}}
		_servicesSchema = New String(,) {
			{"MName", "String", Nothing, "50", "", ""},
			{"Shutdown", "Boolean", "False", "0", "", ""}}
		_paperSourcesSchema = New String(,) {
			{"SDescription", "String", Nothing, "50", "", ""},
			{"CorrValue", "Int32", Nothing, "0", "", ""}}
		_paperKindsSchema = New String(,) {
			{"KDescription", "String", Nothing, "50", "", ""},
			{"CorrValue", "Int32", Nothing, "0", "", ""}}
		_colorKindsSchema = New String(,) {
			{"CDescription", "String", Nothing, "50", "", ""},
			{"CorrValue", "Int32", Nothing, "0", "", ""}}
		_updSchema = New String(,) {{"Complete", "Int32", Nothing, "0", "", ""}}
		_regInfoSchema = New String(,) {
			{"RegName", "String", Nothing, "50", "", ""},
			{"RegSeed", "String", Nothing, "50", "", ""},
			{"RegKey", "String", Nothing, "50", "", ""}}
	End Sub
	
	''' <summary>
	''' Called once ProgramState.MainService holds this instance, since SyncPrinters reads it.
	''' Compacts plog on a maintenance day, loads and watches the printers, repairs the schema, marks
	''' this machine running in Services and starts the overflow timer and the reconnect poll.
	''' </summary>
	Friend Sub Start()
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43300000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		
		ConnectDatabases()
		If _plogOnline AndAlso IsMaintenanceDay() Then
			CloseDatabases()
			CompactDB(ProgramState.PlogDatabasePath, 1)
			ConnectDatabases()
		End If
		LoadMonitoredPrinters()
		If _plogOnline Or _statOnline Then EnsureSchema()
		If _statOnline Then
			Try
				_statCommand.CommandText = "UPDATE Services SET Shutdown = False WHERE MName=?"
				_statCommand.Parameters.Clear()
				_statCommand.Parameters.AddWithValue("MName", ProgramState.MachineName)
				If _statCommand.ExecuteNonQuery() = 0 Then
					_statCommand.CommandText = "INSERT INTO Services (MName, Shutdown) VALUES (?, False)"
					_statCommand.ExecuteNonQuery()
				End If
			Catch ex As Exception
				ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000))
			End Try
		End If
		StartOverflowTimer()
		_pollState.CallbackTimer = New System.Threading.Timer(AddressOf prPollDatabases, Nothing, _pollState.IntervalMs, _pollState.IntervalMs)
	End Sub
	
	''' <summary>
	''' Runs every IntervalMs. While a database is offline each tick is counted, and ConnectDatabases
	''' runs every _fastRetryFactor ticks, or every _slowRetryFactor ticks once _connectAttempts has
	''' reached _retryLimit. A tick that finds the previous one still running is skipped.
	''' </summary>
	Private Sub prPollDatabases(ByVal state As Object)
		If (_plogOnline And _statOnline) OrElse Not Monitor.TryEnter(_pollState) Then Exit Sub
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43400000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		Dim iFactor As Integer = _fastRetryFactor
		
		Try
			If _connectAttempts >= _retryLimit Then iFactor = _slowRetryFactor
			_pollState.Attempts = _pollState.Attempts + 1
			If _pollState.Attempts Mod iFactor = 0 Then
				ConnectDatabases()
				If _plogOnline Or _statOnline Then
					LoadMonitoredPrinters()
					EnsureSchema()
				End If
			End If
		Catch ex As Exception
			ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.Standard, CStr(iStartPosition + 1000))
		Finally
			Monitor.Exit(_pollState)
		End Try
	End Sub
	
	''' <summary>
	''' Online: pending overflow files are replayed first, then queued jobs are written into
	''' PrintJobs; a job whose insert fails stays queued and the databases are marked offline.
	''' Offline: jobs stay in memory until a batch is waiting, or bFlushAll, and then go to overflow
	''' files.
	''' </summary>
	Friend Sub ProcessOverflowQueue(ByVal bFlushAll As Boolean)
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43500000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		Dim job As PrinterQueueWatch.PrintJob
		Dim iWaiting As Integer
		
		Try
			If _plogOnline And _overflowPending Then
				Try
					prReCheckFolder()
				Catch exdb As DBFileNotFoundException
					MarkDatabasesOffline()
				End Try
			End If
			Do While _plogOnline And _jobQueue.Count > 0
				job = _jobQueue(0)
				Try
					prInsertJob(New PrintJobRow With {.JobId = job.JobId, .PrinterName = job.PrinterName, .MachineName = job.MachineName, .Submitted = job.Submitted, .PagesPrinted = job.PagesPrinted, .Document = job.Document, .Color = job.Color, .UserName = job.UserName, .PaperSource = job.PaperSource, .PaperKind = job.PaperKind, .PrinterResolutionX = job.PrinterResolutionX, .PrinterResolutionY = job.PrinterResolutionY})
					_jobQueue.RemoveJob(job)
				Catch ex As Exception
					ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000) & "-Writing a print job; it stays queued.")
					MarkDatabasesOffline()
				End Try
			Loop
			Do While Not _plogOnline And (_jobQueue.Count >= OverflowBatchSize Or (bFlushAll And _jobQueue.Count > 0))
				iWaiting = _jobQueue.Count
				prCreateXMLOverflowFile(_jobQueue, OverflowBatchSize)
				' File names are unique only to 1/100 second, so the next one waits that long.
				Thread.Sleep(10)
				If _jobQueue.Count = iWaiting Then Exit Do
			Loop
		Catch ex As Exception
			ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 2000))
		End Try
	End Sub
	
	''' <summary>
	''' Writes the rows of one overflow file into PrintJobs, then deletes the file. The file was
	''' written without a schema, so its values come back as text.
	''' </summary>
	Private Sub prProcessOverflowXML(ByVal strFile As String)
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43600000
		Dim dsData As New DataSet
		Dim drRow As DataRow
		
		If Not _plogOnline Then Throw New DBFileNotFoundException
		Try
			dsData.ReadXml(strFile)
			If dsData.Tables.Contains("PrintJobs") Then
				For Each drRow In dsData.Tables("PrintJobs").Rows
					prInsertJob(New PrintJobRow With {.JobId = CInt(prXmlField(drRow, "JobId")), .PrinterName = CStr(prXmlField(drRow, "PrinterName")), .MachineName = CStr(prXmlField(drRow, "MachineName")), .Submitted = CDate(prXmlField(drRow, "Submitted")), .PagesPrinted = CInt(prXmlField(drRow, "PagesPrinted")), .Document = CStr(prXmlField(drRow, "Document")), .Color = CBool(prXmlField(drRow, "Color")), .UserName = CStr(prXmlField(drRow, "UserName")), .PaperSource = CInt(prXmlField(drRow, "PaperSource")), .PaperKind = CInt(prXmlField(drRow, "PaperKind")), .PrinterResolutionX = CInt(prXmlField(drRow, "PrinterResolutionX")), .PrinterResolutionY = CInt(prXmlField(drRow, "PrinterResolutionY"))})
				Next
			End If
		Finally
			dsData.Dispose()
		End Try
		File.Delete(strFile)
	End Sub
	
	' A value that was Nothing when the file was written has no element, and so no column when no
	' row of the file had it.
	Private Function prXmlField(ByVal drRow As DataRow, ByVal strColumn As String) As Object
		If drRow.Table.Columns.Contains(strColumn) AndAlso Not drRow.IsNull(strColumn) Then Return drRow(strColumn)
		Return Nothing
	End Function
	
	''' <summary>
	''' The one insert into PrintJobs, for queued jobs and replayed overflow rows alike. Strings are
	''' cut to their column size.
	''' </summary>
	Private Sub prInsertJob(ByVal row As PrintJobRow)
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43700000
		Dim cmdInsert As New OleDb.OleDbCommand(InsertPrintJob, _plogConnection)
		Try
			With cmdInsert.Parameters
				.AddWithValue("JobId", row.JobId)
				.AddWithValue("PrinterName", Left(row.PrinterName, 50))
				.AddWithValue("MachineName", Left(row.MachineName, 50))
				.AddWithValue("Submitted", row.Submitted)
				.AddWithValue("PagesPrinted", row.PagesPrinted)
				.AddWithValue("Document", Left(row.Document, 255))
				.AddWithValue("Color", row.Color)
				.AddWithValue("UserName", Left(row.UserName, 50))
				.AddWithValue("PaperSource", row.PaperSource)
				.AddWithValue("PaperKind", row.PaperKind)
				.AddWithValue("PrinterResolutionX", row.PrinterResolutionX)
				.AddWithValue("PrinterResolutionY", row.PrinterResolutionY)
			End With
			cmdInsert.ExecuteNonQuery()
		Finally
			cmdInsert.Dispose()
		End Try
	End Sub
	
	''' <summary>
	''' Stops both timers, writes or spills the jobs still queued, marks this machine shut down in
	''' Services and closes both connections.
	''' </summary>
	Friend Sub Dispose(ByVal disposing As Boolean)
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43800000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		
		Try
			_overflowTimer.Dispose()
			If Not _pollState.CallbackTimer Is Nothing Then _pollState.CallbackTimer.Dispose()
			ProcessOverflowQueue(True)
			ConnectDatabases(True)
			If Not _plogConnection Is Nothing Then _plogConnection.Close()
			If Not _statConnection Is Nothing Then _statConnection.Close()
		Catch ex As Exception
			ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000))
		End Try
	End Sub
	
End Class
