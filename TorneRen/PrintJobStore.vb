' Stores tracked print jobs in two Jet databases, plog.mdb and stat.mdb, whose folder is read from
' the registry, and keeps jobs in memory and in XML overflow files while those databases are
' unreachable. ConnectDatabases opens both connections and proves each can be written with a
' throwaway Ping table. EnsureSchema then builds or repairs every table from the two-dimensional
' schema arrays through prDBCheckTable, prDBCreateTable and prDBAddColumn. LoadMonitoredPrinters
' picks the printers to watch from PrintCost, or from the installed printers when the database is
' unavailable. The shared connection fields and the _plogOnline, _statOnline, _needsReset and
' _overflowPending flags carry state between these calls, so ConnectDatabases must run before the
' others use the connections.
Imports System.IO
Imports System.Threading

Partial Friend Class PrintJobStore
	Private _isEnabled As Boolean
	Private _switchLoader As SwitchLoader
	Friend _licenseKey As String
	Private _keyText As String
	Friend _tempPath As String
	Private _keyCheck1 As String
	Private _keyCheck2 As String
	Private _keyCheck3 As String
	Friend _sqlWhere As String
	Friend _lastError As String
	Friend _versionTag As String
	''' <summary>
	''' Counts ConnectDatabases calls since the last CloseDatabases. The restart warning is raised
	''' only on the call where this count equals _retryLimit exactly.
	''' </summary>
	Private _connectAttempts As Integer
	Private _lastAttempt As DateTime
	Friend _printers As ArrayList
	Friend _monitoredPrinters As ArrayList
	Private _initialized As Boolean
	Friend _statConnection As OleDb.OleDbConnection
	Friend _statCommand As OleDb.OleDbCommand
	Friend _plogConnection As OleDb.OleDbConnection
	Friend _plogCommand As OleDb.OleDbCommand
	Friend _jobQueue As PrintJobCollection
	''' <summary>
	''' Set True by CloseDatabases and MarkDatabasesOffline. Cleared only when the plog connection
	''' passes its Ping test in ConnectDatabases.
	''' </summary>
	Friend _needsReset As Boolean
	''' <summary>
	''' Raised each time the plog database comes online and cleared by prReCheckFolder after a pass
	''' over the overflow folder, so saved XML files are replayed once per reconnect.
	''' </summary>
	Friend _overflowPending As Boolean
	Private _retryState As PollState
	Friend _pollState As PollState
	Private _statOnline As Boolean
	Private _plogOnline As Boolean
	''' <summary>
	''' True only when the registry folder exists and holds both database files. ConnectDatabases
	''' and LoadMonitoredPrinters skip all database work without it.
	''' </summary>
	Private _dbPathsFound As Boolean
	Private _slowRetryFactor As Integer
	Private _fastRetryFactor As Integer
	Private _retryLimit As Integer
	''' <summary>
	''' Schema arrays hold one row per column. (i,0) is the name, (i,1) a type keyword such as Int32
	''' or String, (i,2) the default value and (i,3) the string size. (i,4) is a single-column index
	''' name, optionally prefixed with "UNIQUE ", and (i,5) is extra text appended to the column in
	''' CREATE TABLE.
	''' </summary>
	Friend _printerColumns(,) As String
	Friend _servicesSchema(,) As String
	Friend _printCostSchema(,) As String
	Friend _printJobsSchema(,) As String
	Friend _paperSourcesSchema(,) As String
	Friend _paperKindsSchema(,) As String
	Friend _regInfoSchema(,) As String
	Friend _colorKindsSchema(,) As String
	Friend _updSchema(,) As String
	Friend _bppaSchema(,) As String
	''' <summary>
	''' Passed to prDBCheckTable as the index array for PrintJobs. In each row, (i,0) is the index
	''' name, (i,1) is text placed before the word Index, and (i,4) to (i,10) are the column names.
	''' </summary>
	Friend _printJobsSeed(,) As String
	''' <summary>
	''' Bit mask of PrinterFlags handed to the printer enumeration. With the Hidden bit set,
	''' GetInstalledPrinters returns an empty list.
	''' </summary>
	Private _printerFilter As PrinterFlags
	''' <summary>
	''' Drives OverflowTimer_Elapsed every two seconds once StartOverflowTimer has run.
	''' </summary>
	Private _overflowTimer As System.Timers.Timer
	
	'------------------------------------------------
	'Reads the database folder from the registry and opens the plog and stat databases.
	'Each connection is tested by creating and dropping a Ping table.
	'------------------------------------------------
	Private Sub ConnectDatabases(Optional ByVal markShutdown As Boolean = False)
		Const cPollNote As String = "   The PT5 Service will poll for this setting periodically.  The PT5 service will continue to monitor for print jobs, but it will store the jobs into memory and finally into XML files pending a valid database connection.  This setting is set the first time you run Print Tracker and can also be manually set from Preferences.  Since no DB connection is available all printers found will be monitored and pushed to the database when the connection is reestablished."
		Dim iStartPosition As Integer
		Dim strPlogCon As String = "Provider = Microsoft.Jet.OLEDB.4.0;"
		Dim strStatCon As String = "Provider = Microsoft.Jet.OLEDB.4.0;"
		' Each method stores its own base position marker, and every error report adds a multiple
		' of 1000 so the log shows which catch fired. For example, a missing registry setting here
		' is reported as 40701000.
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 40700000
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		' The attempt is counted before anything can fail, so failed attempts also reach
		' _retryLimit. The three flags are cleared first, so a call that fails leaves both
		' databases marked offline.
		_connectAttempts = _connectAttempts + 1
		_dbPathsFound = False
		_plogOnline = False
		_statOnline = False
		Dim regSettings As Microsoft.Win32.RegistryKey
		Dim strDBPath As String
		Dim iWait As Integer
		
		Try
			' The folder is read from HKLM. Every missing or invalid case becomes a
			' PTRegistrySettingsMissingException so that one catch handles them all.
			regSettings = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\PrintTracker\Settings")
			If Not regSettings Is Nothing Then
				strDBPath = CStr(regSettings.GetValue("DBPath"))
				If strDBPath <> "" Then
					If Directory.Exists(strDBPath) Then
						' DBPath is joined without a separator, so the registry value must end
						' with one.
						ProgramState.PlogDatabasePath = strDBPath & "plog.mdb"
						ProgramState.StatDatabasePath = strDBPath & "stat.mdb"
						If File.Exists(ProgramState.PlogDatabasePath) And File.Exists(ProgramState.StatDatabasePath) Then
							_dbPathsFound = True
						Else
							Throw New PTRegistrySettingsMissingException(ProgramState.PlogDatabasePath & " and/or " & ProgramState.StatDatabasePath & " were not found in the registered Database Folder:" & strDBPath & cPollNote)
						End If
					Else
						Throw New PTRegistrySettingsMissingException("DBPath setting in Registry is not a valid path." & cPollNote)
					End If
				Else
					Throw New PTRegistrySettingsMissingException("Registry missing DBPath setting or setting is empty." & cPollNote)
				End If
			Else
				Throw New PTRegistrySettingsMissingException("Registry missing DBPath settings." & cPollNote)
			End If
		Catch eKey As PTRegistrySettingsMissingException
			' During a shutdown call a missing setting is not reported. Any other exception is
			' always reported.
			If Not markShutdown Then
				ErrorReporter.ReportError(eKey, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 1000))
			End If
		Catch ex As Exception
			ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 2000))
		End Try
		
		If _dbPathsFound Then
			If _plogConnection Is Nothing Then _plogConnection = New OleDb.OleDbConnection
			If _statConnection Is Nothing Then _statConnection = New OleDb.OleDbConnection
			iWait = 0
			' Waits up to 30 × 333 ms, about ten seconds, while the old plog connection is still
			' running a command, so it is not closed in the middle of a query.
			Do While (_plogConnection.State = ConnectionState.Executing Or _plogConnection.State = ConnectionState.Fetching) And iWait < 30
				iWait = iWait + 1
				Thread.Sleep(333)
			Loop
			
			'Main DB
			strPlogCon = strPlogCon & "Data Source=" & ProgramState.PlogDatabasePath
			' ConnectionString can be changed only while a connection is closed, so an open
			' connection is closed before it is re-pointed.
			If _plogConnection.State <> ConnectionState.Closed Then
				If Not _plogConnection Is Nothing Then _plogConnection.Close()
			End If
			_plogConnection.ConnectionString = strPlogCon
			Try
				_plogConnection.Open()
				' _plogCommand must already exist, because this routine only rebinds it to the
				' reopened connection.
				_plogCommand.Connection = _plogConnection
				' The Ping round trip proves the file can be written, not just opened. A leftover
				' Ping table is dropped first, and the CREATE must succeed or the catch below runs
				' and the database stays offline. The final drop is allowed to fail.
				Try
					_plogCommand.CommandText = "Drop table Ping"
					_plogCommand.ExecuteNonQuery()
				Catch exPing1 As Exception
				End Try
				_plogCommand.CommandText = "Create table Ping (Pong long)"
				_plogCommand.ExecuteNonQuery()
				Try
					_plogCommand.CommandText = "Drop table Ping"
					_plogCommand.ExecuteNonQuery()
				Catch exPing2 As Exception
				End Try
				' _overflowPending is raised so the saved overflow XML files are replayed now that
				' the main database accepts writes.
				_needsReset = False
				_overflowPending = True
				_plogOnline = True
			Catch exsql As OleDb.OleDbException
				If JetErrors.HasKnownError(exsql.Errors) Then
					ErrorReporter.ReportError(exsql, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 3000) & "-Unable to Fully Connect to Main DB " & JetErrors.PermissionErrorMessage & " Print Tracker will store all print jobs in memory then XML until valid connection is established.")
				Else
					ErrorReporter.ReportError(exsql, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 4000) & "-Connecting to Main DB - will store all print jobs in memory then XML until valid connection is established.")
				End If
			Catch ex As Exception
				ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 5000) & "-Connecting to Main DB - will store all print jobs in memory then XML until valid connection is established.")
			End Try
			
			'Service controller DB
			strStatCon = strStatCon & "Data Source=" & ProgramState.StatDatabasePath
			If _statConnection.State <> ConnectionState.Closed Then
				If Not _statConnection Is Nothing Then _statConnection.Close()
			End If
			_statConnection.ConnectionString = strStatCon
			Try
				_statConnection.Open()
				_statCommand.Connection = _statConnection
				Try
					_statCommand.CommandText = "Drop table Ping"
					_statCommand.ExecuteNonQuery()
				Catch exPing3 As Exception
				End Try
				_statCommand.CommandText = "Create table Ping (Pong long)"
				_statCommand.ExecuteNonQuery()
				Try
					_statCommand.CommandText = "Drop table Ping"
					_statCommand.ExecuteNonQuery()
					' With markShutdown, the Services row for this machine gets Shutdown = -1. A
					' failure here is swallowed by the same catch as the Ping drop, so it never
					' marks the stat database offline.
					If markShutdown Then
						Dim cmdShutdown As New OleDb.OleDbCommand("UPDATE Services SET Shutdown = -1 WHERE MName=?", _statConnection)
						cmdShutdown.Parameters.Add(New OleDb.OleDbParameter("@MName", ProgramState.MachineName & ""))
						cmdShutdown.ExecuteNonQuery()
						cmdShutdown.Dispose()
					End If
				Catch exPing4 As Exception
				End Try
				' Reached only after the CREATE of Ping succeeded on the stat database.
				_statOnline = True
			Catch exsql As OleDb.OleDbException
				If JetErrors.HasKnownError(exsql.Errors) Then
					ErrorReporter.ReportError(exsql, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 6000) & "-Unable to Fully Connect to Service Controller. " & JetErrors.PermissionErrorMessage & " Print Tracker may not get new printers when added manually.  Printers will still be added when service is stopped and restarted.")
				Else
					ErrorReporter.ReportError(exsql, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 7000) & "-Connecting to Service Controller DB - Print Tracker may not get new printers when added manually.  Printers will still be added when service is stopped and restarted.")
				End If
			Catch ex As Exception
				ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 8000) & "-Connecting to Service Controller DB - Print Tracker may not get new printers when added manually.  Printers will still be added when service is stopped and restarted.")
			End Try
		End If
		
		Try
			' Warns once, on the attempt equal to _retryLimit, if either database is still
			' offline. The restart count is attempts integer-divided by the fast factor, and each
			' period is IntervalMs / 1000 × factor. For example, 20 attempts with a fast factor of
			' 4 and a 15000 ms interval report 5 restarts, once every 60 seconds.
			If _connectAttempts = _retryLimit And (Not _statOnline Or Not _plogOnline) Then
				Throw New DBFileNotFoundException("Print Tracker has attempted to restart the database " & CStr(_connectAttempts \ _fastRetryFactor) & " times.  Once every " & CStr(_pollState.IntervalMs / 1000 * _fastRetryFactor) & " seconds and will soon begin only attempting to reconnect every " & CStr(_pollState.IntervalMs / 1000 * _slowRetryFactor) & " seconds.  Print Tracker will still be collecting print jobs in memory and finally XML files, but will not be placing them into the database until a connection is re-established.")
			End If
		Catch exdb As DBFileNotFoundException
			ErrorReporter.ReportError(exdb, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 9000))
		Catch ex As Exception
		End Try
	End Sub
	
	''' <summary>
	''' Closes only the plog connection. It restarts the attempt count at zero so the _retryLimit
	''' warning can fire again, and raises _needsReset.
	''' </summary>
	Private Sub CloseDatabases()
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 40800000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		If Not _plogConnection Is Nothing Then _plogConnection.Close()
		_connectAttempts = 0
		_needsReset = True
	End Sub
	
	''' <summary>
	''' Rebuilds _monitoredPrinters from PrintCost rows with Monitored=True. It falls back to every
	''' installed printer when the database is unreachable or the first query could not run, and
	''' then calls PrinterWatchModule.SyncPrinters so watching follows the new list.
	''' </summary>
	Friend Sub LoadMonitoredPrinters()
		' Names with a control character, a backtick or one of the characters EncodePrinterName
		' produces are refused, since such a name could not be told apart from an encoded one.
		Dim noNoChars() As Char = {"æ"c, "º"c, "`"c, "ª"c, "Æ"c, "¬"c, Chr(1), Chr(2), Chr(3), Chr(4), Chr(5), Chr(6), Chr(7), Chr(8), Chr(9), Chr(10), Chr(11), Chr(12), Chr(13), Chr(14), Chr(15), Chr(16), Chr(17), Chr(18), Chr(19), Chr(20), Chr(21), Chr(22), Chr(23), Chr(24), Chr(25), Chr(26), Chr(27), Chr(28), Chr(29), Chr(30), Chr(31)}
		Dim bConnectionTrouble As Boolean
		Dim comMonitored As New OleDb.OleDbCommand
		Dim comCount As New OleDb.OleDbCommand
		Dim drCon As OleDb.OleDbDataReader
		Dim iOrdPrinterName As Integer
		Dim iwait As Integer
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 41100000
		
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		
		Try
			_monitoredPrinters.Clear()
			comMonitored.Connection = _plogConnection
			
			' Without both the folder and a live plog connection, no query is tried and the
			' installed-printer fallback is used.
			If Not _dbPathsFound Or Not _plogOnline Then
				bConnectionTrouble = True
			Else
				' _versionTag is set from five key characters starting at position 26, multiplied
				' by 7, only when the key is at least 30 characters long.
				If Not _licenseKey Is Nothing Then
					If _licenseKey.Length >= 30 Then _versionTag = CStr(Val(CDbl(Mid(_licenseKey, 26, 5)) * 7))
				End If
				
				If (_plogConnection.State <> ConnectionState.Closed) And (_plogConnection.State <> ConnectionState.Broken) Then
					
					'Take the printers in the table list if that table has those fields
					comMonitored.CommandText = "Select distinct PrinterName from PrintCost where Monitored=True"
					
					iwait = 0
					' Waits at most about two seconds for a command still running on the shared
					' connection.
					While _plogConnection.State = ConnectionState.Executing
						Thread.Sleep(100)
						iwait = iwait + 1
						If iwait > 20 Then Exit While
					End While
					Try
						drCon = comMonitored.ExecuteReader(CommandBehavior.SingleResult)
					Catch exa As OleDb.OleDbException
						' This error code is treated as a missing PrintCost table. The table is
						' recreated, the installed printers are inserted, and the query is run
						' again, so drCon can still be set on this path.
						If exa.ErrorCode = -2147217865 Then
							
							'Object Not Found Recreate it.
							prDBCheckTable(_plogConnection.ConnectionString, "PrintCost", _printCostSchema, True, False)
							If prReAddCurrentPrinters() Then
								ErrorReporter.ReportError(exa, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 1000) & "-" & "PrintCost table was not found.  An attempt was made to " & "recreate the table with all valid printers being monitored.")
								'Since dr is closed and the contents of a datareader are unavailable once its closed
								'we re-populate it before continuing.
								Try
									drCon = comMonitored.ExecuteReader()
								Catch exRead As Exception
								End Try
							Else
								ErrorReporter.ReportError(exa, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 2000) & "-" & "PrintCost table was not found.  An attempt " & "was made to recreate the table with all valid printers being monitored,  " & "but failed when adding printers.")
							End If
						ElseIf exa.ErrorCode = -2147217904 Then
							ErrorReporter.ReportError(exa, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 3000) & "-" & "PrintCost table is missing essential fields.  The DB may not have been completely " & "updated to the lastest version.  If after running the Print Tracker's main executable " & "doesn't fix this issue the table will regenerate if it is deleted.")
						Else
							ErrorReporter.ReportError(exa, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 4000))
						End If
					Catch exd As Exception
						ErrorReporter.ReportError(exd, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 5000))
					End Try
					' drCon is still Nothing after any failed first query, which sends the code to
					' the installed-printer fallback. Otherwise the reader is closed and the query
					' rerun, so rows come from a fresh reader.
					If Not drCon Is Nothing Then
						If Not drCon Is Nothing Then drCon.Close()
						comMonitored.CommandText = "Select distinct PrinterName from PrintCost where Monitored=True"
						drCon = comMonitored.ExecuteReader()
						
						If drCon.HasRows Then
							
							iOrdPrinterName = drCon.GetOrdinal("PrinterName")
							While drCon.Read()
								Try
									' Null or non-text names are skipped without a report.
									If drCon.GetValue(iOrdPrinterName).GetType Is GetType(System.String) Then
										
										' A refused name is reported and skipped, and reading
										' continues with the next row.
										If drCon.GetString(iOrdPrinterName).IndexOfAny(noNoChars) >= 0 Then
											Throw New InvalidPrinterNameException("The Printer '" & drCon.GetString(iOrdPrinterName) & "' can't be tracked by Print Tracker as it has" & " an invalid Print Tracker Name.  Print Tracker will not track any printers with names " & "that are in the Alt+1 to Alt+31 character range (system items such as {ENTER},{BackSpace}," & "{TAB}...) and also will not track printers with the following characters because they are used " & "to map more common characters (Mapping Chars:æ,º,`,ª,Æ,¬)" & vbCrLf & vbTab & vbTab & "***  If you would like PrintTracker to track this printer it will need to be renamed")
										End If
										
										_monitoredPrinters.Add(drCon.GetString(iOrdPrinterName))
									End If
									
								Catch exInv As InvalidPrinterNameException
									ErrorReporter.ReportError(exInv, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 6000))
								Catch exRow As Exception
									ErrorReporter.ReportError(exRow, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 7000))
								End Try
							End While
							
						Else
							' When no printer is monitored and PrintCost is completely empty, the
							' table is filled with the installed printers. The list built in this
							' call still stays empty.
							If Not drCon Is Nothing Then drCon.Close()
							comCount.Connection = _plogConnection
							comCount.CommandText = "Select count(*) from PrintCost"
							If comCount.ExecuteScalar() = 0 Then
								prReAddCurrentPrinters()
							End If
						End If
					Else
						bConnectionTrouble = True
					End If
					
					If Not drCon Is Nothing Then drCon.Close()
					
				Else
					bConnectionTrouble = True
				End If
			End If
			
			'Without the database all installed printers are monitored
			If bConnectionTrouble Then GetInstalledPrinters(_monitoredPrinters)
			ProgramState.ErrorHandler.intLastKnownPositionNumber = 41106000
			' Runs after both the database path and the fallback path, and is skipped only if an
			' exception escaped the body above.
			PrinterWatchModule.SyncPrinters()
		Catch e As Exception
			ErrorReporter.ReportError(e, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 8000))
		Finally
			' _keyCheck1 is set in Finally so it is computed even when the body failed.
			If Not _licenseKey Is Nothing Then
				If _licenseKey.Length >= 30 Then _keyCheck1 = CStr(Val(CDbl(Mid(_licenseKey, 6, 5)) * 3))
			End If
			comMonitored.Dispose()
			comCount.Dispose()
		End Try
		
	End Sub
	
	''' <summary>
	''' Only appends the job to the in-memory queue. Writing to the database or to overflow XML
	''' happens elsewhere.
	''' </summary>
	Friend Sub QueueJob(ByVal job As PrinterQueueWatch.PrintJob)
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 41200000
		_jobQueue.Add(job)
	End Sub
	
	Private Sub StartOverflowTimer()
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 41300000
		' Each call attaches one more Elapsed handler, so after two calls every tick processes the
		' queue twice.
		AddHandler _overflowTimer.Elapsed, AddressOf OverflowTimer_Elapsed
		_overflowTimer.Interval = 2000
		_overflowTimer.Enabled = True
	End Sub
	
	Private Sub OverflowTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 41400000
		' System.Timers.Timer raises Elapsed on pool threads. Disabling it for the duration keeps
		' a second tick from starting while ProcessOverflowQueue is still running.
		_overflowTimer.Enabled = False
		ProcessOverflowQueue(False)
		_overflowTimer.Enabled = True
	End Sub
	
	''' <summary>
	''' Replays every overflow XML file in ProgramState.OverflowFolder, then clears _overflowPending.
	''' </summary>
	Private Sub prReCheckFolder()
		Dim iFiles As Integer
		' Each ? stands for exactly one character, so only names in the MMddyy-HHmmss.ff form
		' written by prCreateXMLOverflowFile are picked up.
		Const cOVR As String = "Ovr-??????-??????.??.xml"
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 416000000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		Dim aFiles() As String
		
		Try
			' Files are processed in the order GetFileSystemEntries returns them. An empty folder
			' only clears the pending flag.
			aFiles = Directory.GetFileSystemEntries(ProgramState.OverflowFolder, cOVR)
			If aFiles.GetUpperBound(0) >= 0 Then
				For iFiles = 0 To aFiles.GetUpperBound(0)
					prProcessOverflowXML(aFiles(iFiles))
				Next iFiles
				_overflowPending = False
			Else
				_overflowPending = False
			End If
			
		Catch exdb1b As DBFileNotFoundException
			' A lost database ends the pass. The flag is cleared so the remaining files wait for
			' the next reconnect, and a new DBFileNotFoundException without the original message
			' goes to the caller. Other errors are only reported and leave _overflowPending set.
			_overflowPending = False
			Throw New DBFileNotFoundException
		Catch exd As Security.SecurityException
			ErrorReporter.ReportError(exd, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000) & "-" & "Permissions Error for XML Overflow File Processing")
		Catch exa As ArgumentException
			ErrorReporter.ReportError(exa, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 2000) & "-" & "Error processing XML Overflow: Potential Path error.")
		Catch exdir As DirectoryNotFoundException
			ErrorReporter.ReportError(exdir, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 3000) & "-" & "Error processing XML Overflow: pOvr folder not found")
		Catch ex As Exception
			ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 4000) & "-" & "Error processing XML Overflow")
		End Try
		
	End Sub
	
	''' <summary>
	''' Consumes the collection: takes up to iBatchSize jobs from the front and removes them once the
	''' file is written; when writing fails they stay. With fewer jobs the file holds fewer rows; an
	''' empty collection still writes a file with no rows.
	''' </summary>
	Private Sub prCreateXMLOverflowFile(ByVal lOverflowColl As PrintJobCollection, ByVal iBatchSize As Integer)
		Dim iRow As Integer
		Dim dtNow As DateTime
		'This Sub is passed the overflow collection and the batch size to place in each
		'separate XML overflow file
		Dim tblData As New DataTable("PrintJobs")
		Dim dsData As New DataSet("PT5-Overflow-DBConnectionUnavailable")
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 41800000
		
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		
		Dim aCols(,) As String
		Dim dclCPrintFields As DataColumn
		Dim icnt As Integer
		Dim drRow As DataRow
		
		Try
			dsData.Tables.Add(tblData)
			'Set up the columns
			ReDim aCols(11, 1)
			aCols(0, 0) = "PrinterName" : aCols(0, 1) = "System.String"
			aCols(1, 0) = "Submitted" : aCols(1, 1) = "System.DateTime"
			aCols(2, 0) = "PaperSource" : aCols(2, 1) = "System.Int32"
			aCols(3, 0) = "PrinterResolutionX" : aCols(3, 1) = "System.Int32"
			aCols(4, 0) = "PrinterResolutionY" : aCols(4, 1) = "System.Int32"
			aCols(5, 0) = "PaperKind" : aCols(5, 1) = "System.Int32"
			aCols(6, 0) = "PagesPrinted" : aCols(6, 1) = "System.Int32"
			aCols(7, 0) = "MachineName" : aCols(7, 1) = "System.String"
			aCols(8, 0) = "JobId" : aCols(8, 1) = "System.Int32"
			aCols(9, 0) = "Document" : aCols(9, 1) = "System.String"
			aCols(10, 0) = "Color" : aCols(10, 1) = "System.Boolean"
			aCols(11, 0) = "UserName" : aCols(11, 1) = "System.String"
			'Add the columns
			For icnt = 0 To aCols.GetUpperBound(0)
				dclCPrintFields = New DataColumn(aCols(icnt, 0))
				dclCPrintFields.DataType = System.Type.GetType(aCols(icnt, 1))
				tblData.Columns.Add(dclCPrintFields)
			Next icnt
			
			'Add the data
			For iRow = 1 To iBatchSize
				If lOverflowColl.Count >= iRow Then
					drRow = tblData.NewRow()
					tblData.Rows.Add(drRow)
					drRow.Item("PrinterName") = lOverflowColl(iRow - 1).PrinterName
					drRow.Item("Submitted") = lOverflowColl(iRow - 1).Submitted
					drRow.Item("PaperSource") = lOverflowColl(iRow - 1).PaperSource
					drRow.Item("PrinterResolutionY") = lOverflowColl(iRow - 1).PrinterResolutionY
					drRow.Item("PrinterResolutionX") = lOverflowColl(iRow - 1).PrinterResolutionX
					drRow.Item("PaperKind") = lOverflowColl(iRow - 1).PaperKind
					drRow.Item("PagesPrinted") = lOverflowColl(iRow - 1).PagesPrinted
					drRow.Item("MachineName") = lOverflowColl(iRow - 1).MachineName
					drRow.Item("JobId") = lOverflowColl(iRow - 1).JobId
					drRow.Item("Document") = lOverflowColl(iRow - 1).Document
					drRow.Item("Color") = lOverflowColl(iRow - 1).Color
					drRow.Item("UserName") = lOverflowColl(iRow - 1).UserName
				End If
			Next iRow
			dtNow = DateTime.Now
			' OverflowFolder is joined without a separator, so it must end with one. Names are unique
			' only to 1/100 second, e.g. Ovr-031524-142530.07.xml; a name already taken is not
			' overwritten, and its jobs stay for the next file.
			Using fsOverflow As New FileStream(ProgramState.OverflowFolder & "Ovr-" & dtNow.ToString("MMddyy-HHmmss.ff") & ".xml", FileMode.CreateNew)
				dsData.WriteXml(fsOverflow)
			End Using
			' Removing by row count rather than by batch size keeps any job that was never
			' written.
			For iRow = 1 To tblData.Rows.Count
				lOverflowColl.RemoveAt(0)
			Next iRow
			
		Catch e As Exception
			ErrorReporter.ReportError(e, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000) & "-" & "Creating XML Overflow File")
		Finally
			If Not tblData Is Nothing Then Call tblData.Dispose()
			If Not dsData Is Nothing Then Call dsData.Dispose()
		End Try
		
	End Sub
	
	''' <summary>
	''' Cuts the text to sLen characters first and then doubles single quotes for a SQL literal, so
	''' the result can be longer than sLen. For example, Ab'cd with length 3 becomes Ab'' and then
	''' four characters.
	''' </summary>
	Private Function fsTruncString(ByVal sString As String, ByVal sLen As Short) As String
		Return Left(sString, sLen).Replace("'", "''")
	End Function
	
	'Maps the characters that Jet does not allow in table names
	Friend Function EncodePrinterName(ByVal strName As String) As String
		Dim strResult As String
		Dim iPos, iLen As Integer
		' Maps ! . ` [ ] one-to-one to æ º ª Æ ¬, so Lab.Printer[2] becomes LabºPrinterÆ2¬. None
		' of the output characters is mapped again, so encoding twice gives the same result. An
		' empty or Nothing name returns Nothing, and On Error Resume Next skips any character that
		' fails.
		On Error GoTo L0
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 42200000
		iLen = Len(strName)
		For iPos = 1 To iLen
			Select Case Mid(strName, iPos, 1)
				Case "!"
					strResult &= "æ"
				Case "."
					strResult &= "º"
				Case "`"
					strResult &= "ª"
				Case "["
					strResult &= "Æ"
				Case "]"
					strResult &= "¬"
				Case Else
					strResult &= Mid(strName, iPos, 1)
			End Select
		Next
		EncodePrinterName = strResult
		Exit Function
L0:
		Resume Next
	End Function
	
	'Delivers the number of seconds since 1/1/1970
	'For all dates between 1/1/1970 and 12/31/2099 with respect to leap years
	Friend Function ToUnixTime(ByVal RightNow As DateTime) As Integer
		' Sums whole years from 1970, starting at 978307200 for 2001 to shorten the loop. A year
		' counts 366 days when (year − 1972) is a multiple of 4. It then adds the elapsed days,
		' hours, minutes and seconds, with no time-zone conversion.
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 42300000
		Dim iCnt As Integer
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		Dim iReturn As Integer
		
		Try
			iReturn = 0
			
			If DatePart(DateInterval.Year, RightNow) > 2000 Then
				iReturn = 978307200
				' Example: for day 61 of 2004 at midnight, 978307200 + 3 × 31536000 (2001 to 2003,
				' none leap) + 60 × 86400 = 1078099200. If any step throws, the error is reported
				' and 0 is returned.
				For iCnt = 2001 To DatePart(DateInterval.Year, RightNow) - 1
					If (iCnt - 1972) Mod 4 = 0 Then iReturn = iReturn + 31622400 Else iReturn = iReturn + 31536000
				Next
			Else
				For iCnt = 1970 To DatePart(DateInterval.Year, RightNow) - 1
					If (iCnt - 1972) Mod 4 = 0 Then iReturn = iReturn + 31622400 Else iReturn = iReturn + 31536000
				Next
			End If
			iReturn = iReturn + (DatePart(DateInterval.DayOfYear, RightNow) - 1) * 24 * 60 * 60
			iReturn = iReturn + DatePart(DateInterval.Hour, RightNow) * 60 * 60
			iReturn = iReturn + DatePart(DateInterval.Minute, RightNow) * 60
			iReturn = iReturn + DatePart(DateInterval.Second, RightNow)
			ToUnixTime = iReturn
		Catch e2 As Exception
			ErrorReporter.ReportError(e2, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000))
		End Try
		
	End Function
	
	''' <summary>
	''' Inserts into PrintCost every installed printer it does not list yet, gives each one a BPPA
	''' row, and reloads the switch table. It returns True when the pass finishes, and False only
	''' through the exception path, since False is the function's default value.
	''' </summary>
	Private Function prReAddCurrentPrinters() As Boolean
		Dim dr As OleDb.OleDbDataReader
		Dim com As New OleDb.OleDbCommand
		Dim icn As New OleDb.OleDbConnection
		Dim listInstalled As New ArrayList
		Dim listPrintCost As New ArrayList
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 42400000
		
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		Try
			
			' A separate connection with the same connection string holds the data reader, so
			' _plogConnection stays free for the BPPA insert below.
			icn.ConnectionString = _plogConnection.ConnectionString
			icn.Open()
			com.Connection = icn
			'1) Grab list of printers.
			
			com.CommandText = "Select distinct PrinterName from PrintCost"
			dr = com.ExecuteReader()
			GetInstalledPrinters(listInstalled)
			While dr.Read()
				If dr.GetValue(0).GetType Is GetType(System.String) Then
					listPrintCost.Add(dr.GetString(0).Trim())
				End If
			End While
			' Sorted so BinarySearch can be used, and both use the default comparer. PrintCost
			' names are trimmed here but installed names are not, so a name that differs only by
			' surrounding spaces is treated as new.
			listPrintCost.Sort()
			If Not dr Is Nothing Then dr.Close()
			
			'2) Add every installed printer that PrintCost doesn't know yet.
			For Each M As Object In listInstalled
				If listPrintCost.BinarySearch(M) < 0 Then
					' New printers get price .05, Monitored True, and -9 for color, size and tray,
					' the value EnsureSchema stores as the 'Any' row in the lookup tables. The
					' name is cut to 50 characters with its quotes doubled.
					com.CommandText = "Insert into PrintCost (PrinterName, PricePerPage, Monitored, PColor, PSize, PTray, PResolution, POrder, ClrsAvail) Values (" & "'" & fsTruncString(CStr(M), 50) & "', " & ".05, True, -9, -9, -9, 0, 1, 0)"
					com.ExecuteNonQuery()
					Try
						' Runs on the main connection after each insert and gives every PrintCost
						' printer without a BPPA row one, so it also covers printers added
						' earlier.
						_plogCommand.CommandText = "INSERT INTO BPPA ( PrinterName, BytesPerPage ) SELECT DISTINCT " & "PrintCost.PrinterName, 65748 AS Expr1 FROM PrintCost LEFT JOIN BPPA " & "ON PrintCost.PrinterName= BPPA.PrinterName WHERE ((Not ((PrintCost.PrinterName) Is Null)) AND ((BPPA.PrinterName) Is Null))"
						_plogCommand.ExecuteNonQuery()
					Catch ex As Exception
						ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000))
					End Try
					If Not _switchLoader Is Nothing Then
						_switchLoader.LoadSwitchTable(icn)
					End If
					' Pauses three seconds for each added printer, so re-adding many printers
					' takes a while.
					System.Threading.Thread.Sleep(3000)
				End If
			Next M
			Return True
		Catch e As Exception
			ErrorReporter.ReportError(e, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000))
		Finally
			If Not dr Is Nothing Then dr.Close()
			If Not icn Is Nothing Then icn.Close()
			icn.Dispose()
			com.Dispose()
		End Try
		
	End Function
	
	''' <summary>
	''' Clears the list and refills it with the enumerated printers whose names pass the checks.
	''' Each refused name is reported and skipped without stopping the loop.
	''' </summary>
	Private Sub GetInstalledPrinters(ByVal listPrinters As ArrayList)
		' Rejects more characters than LoadMonitoredPrinters: it also refuses the superscript
		' digits one to three and the non-breaking space.
		Dim noNoChars() As Char = {"¹"c, "²"c, "³"c, "æ"c, "º"c, "`"c, "ª"c, "Æ"c, "¬"c, Chr(1), Chr(2), Chr(3), Chr(4), Chr(5), Chr(6), Chr(7), Chr(8), Chr(9), Chr(10), Chr(11), Chr(12), Chr(13), Chr(14), Chr(15), Chr(16), Chr(17), Chr(18), Chr(19), Chr(20), Chr(21), Chr(22), Chr(23), Chr(24), Chr(25), Chr(26), Chr(27), Chr(28), Chr(29), Chr(30), Chr(31), Chr(160)}
		Dim iPrinter As Integer
		Dim colInstalled As System.Collections.Specialized.StringCollection
		Dim aPrinters() As String
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 42500000
		
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		
		colInstalled = New System.Collections.Specialized.StringCollection
		listPrinters.Clear()
		' With the Hidden bit set in the filter, the routine returns with the list already
		' cleared.
		If (_printerFilter And PrinterFlags.Hidden) = 0 Then
			PrinterEnumerator.GetPrinters(aPrinters, _printerFilter, True)
		Else
			Exit Sub
		End If
		colInstalled.AddRange(aPrinters)
		If Not _licenseKey Is Nothing Then
			If _licenseKey.Length >= 30 Then _versionTag = CStr(Val(CDbl(Mid(_licenseKey, 26, 5)) * 7))
		End If
		' The loop starts at index 1, so the entry at index 0 of the enumerated array is not
		' copied.
		For iPrinter = 1 To colInstalled.Count - 1
			Try
				If colInstalled(iPrinter).IndexOfAny(noNoChars) >= 0 Then
					Throw New InvalidPrinterNameException("The Printer '" & colInstalled(iPrinter) & "' can't be tracked by Print Tracker as it has" & " an invalid Print Tracker Name.  Print Tracker will not track any printers with names " & "that are in the Alt+1 to Alt+31 character range (system items such as {ENTER},{BackSpace}," & "{TAB}...) and also will not track printers with the following characters because they are used " & "to map more common characters (Mapping Chars:æ,º,`,ª,Æ,¬)" & vbCrLf & vbTab & vbTab & "***  If you would like PrintTracker to track this printer it will need to be renamed")
				End If
				' A name made only of single quotes is empty once the quotes are removed, so it is
				' refused too.
				If colInstalled(iPrinter).Replace("'", "").Length = 0 Then
					Throw New InvalidPrinterNameException("The Printer :" & colInstalled(iPrinter) & "' can't be tracked by Print Tracker as it has an invalid Print Tracker Name." & vbCrLf & vbTab & vbTab & "***  If you would like PrintTracker to track this printer it will need to be renamed")
				End If
				listPrinters.Add(colInstalled(iPrinter))
			Catch exInv As InvalidPrinterNameException
				ErrorReporter.ReportError(exInv, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 1000))
			Catch ex As Exception
				ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 2000))
			End Try
		Next
	End Sub
	
	''' <summary>
	''' Opens its own connection, adds one column with the Jet type that matches the keyword, adds
	''' its index if one is named, and fills existing rows with the default value. Each step reports
	''' its own failure and the next step still runs. The function never sets a result, so it
	''' returns Nothing.
	''' </summary>
	Private Function prDBAddColumn(ByVal strDBCon As String, ByVal strTable As String, ByVal strColumn As String, ByVal strType As String, ByVal vDefValue As Object, ByVal iColSize As Integer, ByVal strIndex As String) As Object
		Dim sDT As String
		Dim dbTemp As New OleDb.OleDbConnection
		Dim comTemp As New OleDb.OleDbCommand
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 42600000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		
		Try
			dbTemp.ConnectionString = strDBCon
			dbTemp.Open()
			comTemp.Connection = dbTemp
			' An unknown type keyword leaves sDT empty, so the ALTER fails and is reported.
			Select Case strType
				Case "Int32" : sDT = "long"
				Case "DateTime" : sDT = "date"
				Case "String" : sDT = "char(" & iColSize & ")"
				Case "Byte" : sDT = "byte"
				Case "Double" : sDT = "double"
				Case "Boolean" : sDT = "yesno"
				Case "AutoIncrement" : sDT = "autoincrement"
				Case "Currency" : sDT = "currency"
			End Select
			Try
				comTemp.CommandText = "Alter Table [" & strTable & "] Add Column " & strColumn & " " & sDT
				comTemp.ExecuteNonQuery()
			Catch ex As Exception
				ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 1000) & "-" & "Adding column:" & strColumn & " to " & strTable & ". Your database may not have " & "been properly migrated to 5.7+.")
			End Try
			'Add an index if needed
			If Not strIndex = "" Then
				Try
					' "UNIQUE idxName" becomes Create Unique Index idxName. Substring(7) skips the
					' seven-character prefix.
					If strIndex.StartsWith("UNIQUE ") Then
						comTemp.CommandText = "Create Unique Index " & strIndex.Substring(7) & " on [" & strTable & "] (" & strColumn & ")"
					Else
						comTemp.CommandText = "Create Index " & strIndex & " on [" & strTable & "] (" & strColumn & ")"
					End If
					comTemp.ExecuteNonQuery()
				Catch ex As Exception
					ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 2000) & "-" & "Adding Index for:" & strColumn & " to " & strTable & ".")
				End Try
			End If
			Try
				'Fill the new column with its default value
				If Not strIndex.StartsWith("UNIQUE ") Then
					If Not vDefValue Is Nothing Then
						Select Case strType
							Case "Int32", "Byte", "Double", "Boolean", "Currency"
								comTemp.CommandText = "Update [" & strTable & "] set " & strColumn & " = " & CStr(vDefValue)
							Case "String"
								comTemp.CommandText = "Update [" & strTable & "] set " & strColumn & " = '" & CStr(vDefValue) & "'"
							Case "DateTime"
								comTemp.CommandText = "Update [" & strTable & "] set " & strColumn & " = #" & CStr(vDefValue) & "#"
						End Select
						comTemp.ExecuteNonQuery()
					End If
				End If
			Catch ex As Exception
				ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 3000) & "-" & "Updating column:" & strColumn & " in " & strTable & ". Your database may not have " & "been properly migrated to 5.7+.")
			End Try
		Catch ex As Exception
			ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 4000) & "-" & "Repairing column:" & strColumn & " in " & strTable & ". Your database may not have " & "been properly migrated to 5.7+.")
		Finally
			comTemp.Dispose()
			dbTemp.Dispose()
		End Try
	End Function
	
	''' <summary>
	''' Checks or builds each table on whichever connection is open: Services on stat, and
	''' PrintCost, BPPA, RegInfo, PrintJobs, Upd and the three lookup tables on plog. The lookup
	''' tables are filled only when they are newly created, and the tables of the printers in
	''' _monitoredPrinters are repaired. Only Services is given bCreateIndexes True.
	''' </summary>
	Friend Function EnsureSchema() As Boolean
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 42700000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		Dim strPrinter As String
		Dim bTableCreated As Boolean
		Dim oPrinter As Object
		Dim iLookUpKey As Integer
		
		Try
			If _statConnection.State = ConnectionState.Open Then
				prDBCheckTable(_statConnection.ConnectionString, "Services", _servicesSchema, True, True)
			End If
			If _plogConnection.State = ConnectionState.Open Then
				prDBCheckTable(_plogConnection.ConnectionString, "PrintCost", _printCostSchema, True, False)
				prDBCheckTable(_plogConnection.ConnectionString, "BPPA", _bppaSchema, True, False)
				Try
					' Gives every PrintCost printer without a BPPA row one, including printers
					' added by an earlier run.
					_plogCommand.CommandText = "INSERT INTO BPPA ( PrinterName, BytesPerPage) SELECT DISTINCT PrintCost.PrinterName, 65748 FROM PrintCost LEFT JOIN BPPA ON PrintCost.PrinterName = BPPA.PrinterName WHERE (((BPPA.PrinterName) Is Null))"
					_plogCommand.ExecuteNonQuery()
				Catch ex As Exception
					ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000))
				End Try
				prDBCheckTable(_plogConnection.ConnectionString, "RegInfo", _regInfoSchema, True, False)
				' PrintJobs also gets the composite indexes from _printJobsSeed when the table has
				' to be created.
				prDBCheckTable(_plogConnection.ConnectionString, "PrintJobs", _printJobsSchema, True, False, _printJobsSeed)
				
				bTableCreated = False
				' bCreated reports whether prDBCheckTable created the table in this call, so seed
				' rows go only into a new table. It is reset before each check because a ByRef
				' flag keeps its last value.
				prDBCheckTable(_plogConnection.ConnectionString, "Upd", _updSchema, True, False, Nothing, bTableCreated)
				Try
					If bTableCreated Then
						_plogCommand.CommandText = "Insert into Upd (Complete) Values (1)"
						_plogCommand.ExecuteNonQuery()
					End If
				Catch ex As Exception
					ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 2000))
				End Try
				
				'Populate values into PaperSource table
				bTableCreated = False
				prDBCheckTable(_plogConnection.ConnectionString, "PaperSources", _paperSourcesSchema, True, False, Nothing, bTableCreated)
				If Not _licenseKey Is Nothing Then
					If _licenseKey.Length >= 30 Then _keyCheck2 = CStr(Val(CDbl(Mid(_licenseKey, 11, 5)) * 4))
				End If
				If bTableCreated Then
					Try
						_plogCommand.CommandText = "Insert into PaperSources (SDescription, CorrValue) Values ('Any',-9)"
						_plogCommand.ExecuteNonQuery()
						' Each PaperSourceKind value is stored with its enum name, after an 'Any'
						' row of -9. A failing insert stops the rest of this table's seeding.
						For Each iLookUpKey In CType(System.Enum.GetValues(GetType(Drawing.Printing.PaperSourceKind)), Integer())
							_plogCommand.CommandText = "Insert into PaperSources (SDescription, CorrValue) Values ('" & System.Enum.GetName(GetType(Drawing.Printing.PaperSourceKind), iLookUpKey) & "', " & iLookUpKey & ")"
							_plogCommand.ExecuteNonQuery()
						Next iLookUpKey
					Catch ex As Exception
						ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 3000))
					End Try
				End If
				
				'Populate values into PaperKinds table
				bTableCreated = False
				prDBCheckTable(_plogConnection.ConnectionString, "PaperKinds", _paperKindsSchema, True, False, Nothing, bTableCreated)
				If bTableCreated Then
					Try
						_plogCommand.CommandText = "Insert into PaperKinds (KDescription, CorrValue) Values ('Any',-9)"
						_plogCommand.ExecuteNonQuery()
						For Each iLookUpKey In CType(System.Enum.GetValues(GetType(Drawing.Printing.PaperKind)), Integer())
							_plogCommand.CommandText = "Insert into PaperKinds (KDescription, CorrValue) Values ('" & System.Enum.GetName(GetType(Drawing.Printing.PaperKind), iLookUpKey) & "', " & iLookUpKey & ")"
							_plogCommand.ExecuteNonQuery()
						Next iLookUpKey
					Catch ex As Exception
						ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 4000))
					End Try
				End If
				
				'Populate values into ColorKinds table
				bTableCreated = False
				prDBCheckTable(_plogConnection.ConnectionString, "ColorKinds", _colorKindsSchema, True, False, Nothing, bTableCreated)
				If bTableCreated Then
					Try
						_plogCommand.CommandText = "Insert into ColorKinds (CDescription, CorrValue) Values ('Any',-9)"
						_plogCommand.ExecuteNonQuery()
						_plogCommand.CommandText = "Insert into ColorKinds (CDescription, CorrValue) Values ('Color',255)"
						_plogCommand.ExecuteNonQuery()
						_plogCommand.CommandText = "Insert into ColorKinds (CDescription, CorrValue) Values ('B&W',0)"
						_plogCommand.ExecuteNonQuery()
					Catch ex As Exception
						ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 5000))
					End Try
				End If
				
				'check to see if the 'Any' entries are there
				Try
					_plogCommand.CommandText = "Select CorrValue from  ColorKinds where CorrValue=-9"
					' ExecuteScalar returns Nothing when no row matches, and CInt turns that into
					' 0. A missing 'Any' row is therefore re-inserted in existing tables too.
					iLookUpKey = CInt(_plogCommand.ExecuteScalar())
					If Not iLookUpKey = -9 Then
						Try
							_plogCommand.CommandText = "Insert into ColorKinds (CDescription, CorrValue) Values ('Any',-9)"
							_plogCommand.ExecuteNonQuery()
						Catch exAny1 As Exception
						End Try
					End If
					_plogCommand.CommandText = "Select CorrValue from PaperKinds where CorrValue=-9"
					iLookUpKey = CInt(_plogCommand.ExecuteScalar())
					If Not iLookUpKey = -9 Then
						Try
							_plogCommand.CommandText = "Insert into PaperKinds (KDescription, CorrValue) Values ('Any',-9)"
							_plogCommand.ExecuteNonQuery()
						Catch exAny2 As Exception
						End Try
					End If
					_plogCommand.CommandText = "Select CorrValue from PaperSources where CorrValue=-9"
					iLookUpKey = CInt(_plogCommand.ExecuteScalar())
					If Not iLookUpKey = -9 Then
						Try
							_plogCommand.CommandText = "Insert into PaperSources (SDescription, CorrValue) Values ('Any',-9)"
							_plogCommand.ExecuteNonQuery()
						Catch exAny3 As Exception
						End Try
					End If
				Catch ex As Exception
					ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 5500))
				End Try
				
				'Every monitored printer has its own table
				For Each oPrinter In _monitoredPrinters
					strPrinter = CStr(oPrinter).Trim()
					' Printer tables are looked up by encoded name and only repaired here. With
					' bCreateIfMissing False, a missing printer table is left alone, and only
					' printers already in _monitoredPrinters are checked.
					prDBCheckTable(_plogConnection.ConnectionString, EncodePrinterName(strPrinter), _printerColumns, False, False)
				Next
			End If
			' The function returns True only when both connections are open at the end, and False
			' otherwise.
			If _statConnection.State = ConnectionState.Open And _plogConnection.State = ConnectionState.Open Then EnsureSchema = True
		Catch ex As Exception
			ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 6000))
		End Try
	End Function
	
	''' <summary>
	''' Opens its own connection and reads the table's columns from a Select * schema. It resizes
	''' string columns to the schema size, adds the missing columns, and drops any column the schema
	''' does not name. A table that does not exist is created only when bCreateIfMissing is set.
	''' </summary>
	Private Sub prDBCheckTable(ByVal strCon As String, ByVal strTbl As String, ByVal aCols As System.Array, ByVal bCreateIfMissing As Boolean, ByVal bCreateIndexes As Boolean, Optional ByVal aIdx As System.Array = Nothing, Optional ByRef bCreated As Boolean = False)
		'Added checking for new column formatting regardless of table existence
		Dim drCheck As OleDb.OleDbDataReader
		Dim aCSQ() As String
		Dim aCN() As String
		Dim olecon As New OleDb.OleDbConnection
		Dim comCheck As New OleDb.OleDbCommand
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 42800000
		Dim dSchema As DataTable
		Dim iFoundCol As Integer
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		Dim iCnt, iFoundAt As Integer
		Dim bFound As Boolean
		
		Try
			ReDim aCN(aCols.GetUpperBound(0))
			For iCnt = 0 To aCols.GetUpperBound(0)
				aCN(iCnt) = CStr(aCols(iCnt, 0))
			Next iCnt
			olecon.ConnectionString = strCon
			olecon.Open()
			comCheck.Connection = olecon
			Try
				comCheck.CommandText = "Select * from [" & strTbl & "]"
				drCheck = comCheck.ExecuteReader(CommandBehavior.SingleResult)
				dSchema = drCheck.GetSchemaTable
				If Not drCheck Is Nothing Then drCheck.Close()
				
				ReDim aCSQ(dSchema.Rows.Count - 1)
				For iCnt = 0 To dSchema.Rows.Count - 1
					aCSQ(iCnt) = CStr(dSchema.Rows(iCnt).Item("ColumnName"))
					If dSchema.Rows(iCnt).Item("DataType") Is GetType(System.String) Then
						iFoundCol = -200
						For iFoundAt = 0 To aCN.GetUpperBound(0)
							If aCN(iFoundAt) = aCSQ(iCnt) Then
								iFoundCol = iFoundAt
								Exit For
							End If
						Next
						If iFoundCol <> -200 Then
							' String columns whose size differs from (i,3) are altered to char of
							' that size. Failures carrying the native error tested below are not
							' reported.
							If dSchema.Rows(iCnt).Item("ColumnSize") <> aCols(iFoundCol, 3) Then
								comCheck.CommandText = "Alter Table [" & strTbl & "] Alter Column " & aCols(iFoundCol, 0) & " char(" & aCols(iFoundCol, 3) & ")"
								Try
									comCheck.ExecuteNonQuery()
								Catch exAlter As OleDb.OleDbException
									If Not JetErrors.HasNativeError(exAlter.Errors, -68551703) Then
										ErrorReporter.ReportError(exAlter, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 1000) & "-Print Tracker attempted to modify the column size for " & aCols(iFoundCol, 0) & " in the [" & strTbl & "] table, but was unable to.")
									End If
								Catch exAlter2 As Exception
									ErrorReporter.ReportError(exAlter2, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 2000) & "-Print Tracker attempted to modify the column size for " & aCols(iFoundCol, 0) & " in the [" & strTbl & "] table, but was unable to.")
								End Try
							End If
						End If
					End If
				Next
				'Add the columns that are missing
				Array.Sort(aCSQ)
				' aCSQ is sorted so each schema name can be found with BinarySearch. Any name not
				' found is added with the type, default, size and index from its schema row.
				For iCnt = 0 To aCN.GetUpperBound(0)
					If Array.BinarySearch(aCSQ, aCN(iCnt)) < 0 Then
						prDBAddColumn(strCon, strTbl, aCols(iCnt, 0), aCols(iCnt, 1), aCols(iCnt, 2), aCols(iCnt, 3), aCols(iCnt, 4))
					End If
				Next
				ProgramState.ErrorHandler.intLastKnownPositionNumber = 42803000
				
				'Here we checked all existing columns, if that column doesn't match what we
				'expect it to be then we delete it.  This is necessary when updating the program
				'because a new release might not use a previous field that should no longer be there.
				
				For iCnt = 0 To aCSQ.GetUpperBound(0)
					bFound = False
					For iFoundAt = 0 To aCN.GetUpperBound(0)
						If aCSQ(iCnt) = aCN(iFoundAt) Then
							bFound = True
							Exit For
						End If
					Next
					If Not bFound Then
						' Every table column absent from the schema array is dropped with its
						' data. Removing a name from a schema array therefore deletes that column
						' on the next run, and a failing drop ends the repair through the catch
						' below.
						comCheck.CommandText = "Alter Table [" & strTbl & "] Drop Column " & aCSQ(iCnt)
						comCheck.ExecuteNonQuery()
					End If
				Next
			Catch excpt As OleDb.OleDbException
				
				' This code is treated as a missing table, which is created under its encoded name
				' with bCreated set to the result. Other OleDb errors are only reported.
				If excpt.ErrorCode = -2147217865 Then
					'The table doesn't exist: create it
					If bCreateIfMissing Then
						ProgramState.ErrorHandler.intLastKnownPositionNumber = 42810000
						Try
							bCreated = prDBCreateTable(strCon, EncodePrinterName(strTbl), aCols, aIdx)
						Catch exCreate As Exception
							ErrorReporter.ReportError(exCreate, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 3000))
						End Try
					End If
				ElseIf JetErrors.HasKnownError(excpt.Errors) Then
					ErrorReporter.ReportError(excpt, ErrorRoutines.enuRouting.MsgBox_Plus_DB_Bypass_Debug_Log, CStr(iStartPosition + 4000) & "-" & strTbl & " " & JetErrors.PermissionErrorMessage)
				Else
					ErrorReporter.ReportError(excpt, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 5000) & "-" & "Checking Table:" & strTbl)
				End If
			Catch excpt As Exception
				ErrorReporter.ReportError(excpt, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 6000) & "-" & "Checking Table:" & strTbl)
			Finally
				If Not drCheck Is Nothing Then
					drCheck.Close()
				End If
			End Try
			
		Catch e3 As Exception
			ErrorReporter.ReportError(e3, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 7000) & "-" & "Checking Table:" & strTbl)
		Finally
			comCheck.Dispose()
			olecon.Dispose()
		End Try
	End Sub
	
	''' <summary>
	''' Builds one CREATE TABLE from the schema rows, waits until the table can be queried, and then
	''' adds the single-column and composite indexes. For example, the row JobId, Int32 with "NOT
	''' NULL" in (i,5) produces "JobId long NOT NULL".
	''' </summary>
	Private Function prDBCreateTable(ByVal strCon As String, ByVal strTbl As String, ByVal aCols As System.Array, Optional ByVal aIdx As System.Array = Nothing) As Boolean
		Dim icnt, icnt2 As Integer
		Dim bFound As Boolean
		Dim olecon As New OleDb.OleDbConnection
		Dim comCreate As New OleDb.OleDbCommand
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 42900000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		Dim strLine As String
		Dim iCol As Integer
		Dim strIdxCols As String
		
		Try
			olecon.ConnectionString = strCon
			olecon.Open()
			comCreate.Connection = olecon
			strLine = "Create Table [" & strTbl & "] ("
			For icnt = 0 To aCols.GetUpperBound(0)
				If icnt > 0 Then strLine &= ", "
				Select Case aCols(icnt, 1)
					Case "String" : strLine &= aCols(icnt, 0) & " char(" & aCols(icnt, 3) & ")"
					Case "Int32" : strLine &= aCols(icnt, 0) & " long"
					Case "DateTime" : strLine &= aCols(icnt, 0) & " date"
					Case "Byte" : strLine &= aCols(icnt, 0) & " byte"
					Case "Double" : strLine &= aCols(icnt, 0) & " double"
					Case "Boolean" : strLine &= aCols(icnt, 0) & " yesno"
					Case "AutoIncrement" : strLine &= aCols(icnt, 0) & " autoincrement"
					Case "Currency" : strLine &= aCols(icnt, 0) & " currency"
				End Select
				If aCols(icnt, 5) <> "" Then strLine &= " " & aCols(icnt, 5)
			Next
			strLine &= ")"
			comCreate.CommandText = strLine
			comCreate.ExecuteNonQuery()
			' Waits 2.5 s, then probes the new table up to 31 times. A failed probe retries at
			' once, and a successful one waits another 0.5 s.
			System.Threading.Thread.Sleep(2500)
			Do
				Try
					'Now test to see if it worked.
					comCreate.CommandText = "Select * from [" & strTbl & "]"
					comCreate.ExecuteScalar()
					bFound = True
					System.Threading.Thread.Sleep(500)
				Catch exTest As Exception
				End Try
				icnt2 = icnt2 + 1
			Loop Until (icnt2 > 30) Or (bFound = True)
			'Create the single column indexes
			For icnt = 0 To aCols.GetUpperBound(0)
				If aCols(icnt, 4) <> "" Then
					If aCols(icnt, 4).StartsWith("UNIQUE ") = True Then
						comCreate.CommandText = "Create Unique Index " & aCols(icnt, 4).Substring(7) & " on [" & strTbl & "] (" & aCols(icnt, 0) & ")"
					Else
						comCreate.CommandText = "Create Index " & aCols(icnt, 4) & " on [" & strTbl & "] (" & aCols(icnt, 0) & ")"
					End If
					comCreate.ExecuteNonQuery()
				End If
			Next
			'Create the indexes sent in the index array
			If Not aIdx Is Nothing Then
				For icnt = 0 To aIdx.GetUpperBound(0)
					strIdxCols = ""
					' Joins columns 4 to 10 and stops at the first blank after a filled one. For
					' example, idxA with "Unique " in (i,1) and PrinterName and JobId gives Create
					' Unique Index idxA on [T] (PrinterName, JobId). (i,1) must therefore be empty
					' or end in a space.
					For iCol = 4 To 10
						If aIdx(icnt, iCol) <> "" Then
							strIdxCols = strIdxCols & aIdx(icnt, iCol)
							If iCol < 10 Then
								If aIdx(icnt, iCol + 1) <> "" Then strIdxCols &= ", " Else Exit For
							End If
						End If
					Next
					comCreate.CommandText = "Create " & aIdx(icnt, 1) & "Index " & aIdx(icnt, 0) & " on [" & strTbl & "] (" & strIdxCols & ")"
					comCreate.ExecuteNonQuery()
				Next
			End If
			' The result is True only if every statement ran. Finally sleeps 3 s in every case, so
			' each call costs at least that long.
			prDBCreateTable = True
			
		Catch ex As Exception
			ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.MsgBox_Plus_DB, CStr(iStartPosition + 1000))
		Finally
			comCreate.Dispose()
			olecon.Dispose()
			System.Threading.Thread.Sleep(3000)
		End Try
	End Function
	
	''' <summary>
	''' Marks both databases offline and asks for a reset without closing either connection.
	''' </summary>
	Private Sub MarkDatabasesOffline()
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43000000
		_plogOnline = False
		_statOnline = False
		_needsReset = True
	End Sub
	
	''' <summary>
	''' Uses the local date and returns True on Sunday, Monday, Wednesday and Friday.
	''' </summary>
	Private Function IsMaintenanceDay() As Boolean
		ProgramState.ErrorHandler.intLastKnownPositionNumber = 43100000
		Dim iStartPosition As Integer
		iStartPosition = ProgramState.ErrorHandler.intLastKnownPositionNumber
		If Today.DayOfWeek = DayOfWeek.Sunday Or Today.DayOfWeek = DayOfWeek.Monday Or Today.DayOfWeek = DayOfWeek.Wednesday Or Today.DayOfWeek = DayOfWeek.Friday Then
			Return True
		Else
			Return False
		End If
	End Function
	
	''' <summary>
	''' Derives two numeric strings from at most the first 30 characters of the name and returns
	''' True only when the trimmed, numeric key equals them joined. strSeed is not used by the
	''' computation.
	''' </summary>
	Public Function VerifyKey(ByVal strName As String, ByVal strSeed As String, ByVal strKey As String) As Boolean
		Dim strPartA, strPartB, strCombined As String
		Dim iSum As Integer
		Dim lPos As Long
		Dim iLenA, iLenB As Integer
		Dim bValid As Boolean = False
		strName = Left(strName, 30)
		For lPos = 1 To Len(strName)
			' Characters below code 32 are shifted up by 100 before mixing, so control characters
			' still contribute.
			If Asc(Mid(strName, CInt(lPos), 1)) < 32 Then strName = Mid(strName, 1, CInt(lPos - 1)) & Chr(Asc(Mid(strName, CInt(lPos), 1)) + 100) & Mid(strName, CInt(lPos + 1), CInt(Len(strName) - lPos))
		Next
		For lPos = 0 To Len(strName) - 1
			' Characters at positions 0, 2 and 3 of every group of five feed part A, and positions
			' 1 and 4 feed part B, each transformed modulo 256.
			Select Case lPos Mod 5
				Case 0
					strPartA &= Chr((Asc(strName.Substring(CInt(lPos), 1)) + 1) Mod 256)
				Case 1
					strPartB &= Chr((Asc(strName.Substring(CInt(lPos), 1)) * 120) Mod 256)
				Case 2
					strPartA &= Chr((Asc(strName.Substring(CInt(lPos), 1)) * 28) Mod 256)
				Case 3
					strPartA &= Chr((Asc(strName.Substring(CInt(lPos), 1)) + 56) Mod 256)
				Case 4
					strPartB &= Chr((Asc(strName.Substring(CInt(lPos), 1)) * 8) Mod 256)
			End Select
		Next
		For lPos = 0 To strPartA.Length - 1
			' Part A becomes the decimal text of the sum of its character codes, each multiplied
			' by 10.
			iSum = iSum + Asc(strPartA.Substring(CInt(lPos), 1)) * 10
		Next
		strPartA = CStr(iSum)
		' A sum shorter than 15 digits is extended by repeating its own digits up to 17, and the
		' first digit is then dropped. For example, 4520 becomes 45204520452045204 and then
		' 520452045204520.
		If strPartA.Length < 15 Then
			iLenA = strPartA.Length
			For lPos = 0 To 16 - strPartA.Length
				strPartA &= strPartA.Substring(CInt(lPos Mod iLenA), 1)
			Next
		End If
		strPartA = strPartA.Substring(1, 15)
		For lPos = 0 To strPartB.Length - 1
			' iSum is not reset, so part B's total starts from part A's.
			iSum = iSum + Asc(strPartB.Substring(CInt(lPos), 1)) * 10
		Next
		strPartB = CStr(iSum)
		If strPartB.Length < 15 Then
			iLenB = strPartB.Length
			For lPos = 0 To 16 - strPartB.Length
				strPartB &= strPartB.Substring(CInt(lPos Mod iLenB), 1)
			Next
		End If
		strPartB = strPartB.Substring(1, 15)
		' The expected key is 30 digits: part B followed by part A.
		strCombined = strPartB & strPartA
		If IsNumeric(strKey) AndAlso strCombined = strKey.Trim() Then bValid = True
		Return bValid
	End Function
	
	''' <summary>
	''' Compacts the Jet file into a -New copy, swaps it in, and keeps the old file as -BU only when
	''' iKeepBackup is 1. Jet compaction needs the file free of open connections. Any failure
	''' returns False through On Error.
	''' </summary>
	Private Function CompactDB(ByVal strPath As String, ByVal iKeepBackup As Integer) As Boolean
		On Error GoTo L0
		Dim jetEngine As JRO.JetEngine = New JRO.JetEngine
		jetEngine.CompactDatabase("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath, "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath & "-New;Jet OLEDB:Engine Type=5")
		If File.Exists(strPath & "-BU") Then
			File.Delete(strPath & "-BU")
		End If
		' If a step fails after this move, the original data stays under the -BU name.
		File.Move(strPath, strPath & "-BU")
		File.Move(strPath & "-New", strPath)
		If iKeepBackup <> 1 Then
			File.Delete(strPath & "-BU")
		End If
		jetEngine = Nothing
		Return True
L0:
		jetEngine = Nothing
		Return False
	End Function
	
	''' <summary>
	''' Holds a timer with its interval and attempt count. ConnectDatabases reads IntervalMs to
	''' state the retry periods in seconds.
	''' </summary>
	Friend Class PollState
		Public CallbackTimer As System.Threading.Timer
		Public IntervalMs As Integer
		Public Attempts As Integer = 0
	End Class
	
	''' <summary>
	''' Holds one job's fields as plain public members.
	''' </summary>
	Public Class PrintJobRow
		Public JobId As Integer
		Public PrinterName As String
		Public MachineName As String
		Public Submitted As DateTime
		Public PagesPrinted As Integer
		Public Document As String
		Public Color As Boolean
		Public UserName As String
		Public PaperSource As Integer
		Public PaperKind As Integer
		Public PrinterResolutionX As Integer
		Public PrinterResolutionY As Integer
		Public ColorMode As Integer
		Public Copies As Integer
		Public Duplex As Integer
	End Class
	
	''' <summary>
	''' Typed list of PrinterQueueWatch.PrintJob used for the in-memory job queue and for overflow
	''' batches.
	''' </summary>
	Public Class PrintJobCollection
		Inherits System.Collections.CollectionBase
		
		Public Sub Add(ByVal obj As PrinterQueueWatch.PrintJob)
			List.Add(obj)
		End Sub
		
		Public Sub RemoveJob(ByVal obj As PrinterQueueWatch.PrintJob)
			If List.Count > 0 Then
				List.Remove(obj)
			End If
		End Sub
		''' <summary>
		''' Out-of-range indexes are ignored without an error. The inherited RemoveAt, which
		''' prCreateXMLOverflowFile uses, does not have this check.
		''' </summary>
		Public Sub Remove(ByVal iIndex As Integer)
			If (iIndex > Count - 1) Or (iIndex < 0) Then
				Exit Sub
			End If
			List.RemoveAt(iIndex)
		End Sub
		
		Default Public Property Item(ByVal iIndex As Integer) As PrinterQueueWatch.PrintJob
			Get
				Item = CType(List.Item(iIndex), PrinterQueueWatch.PrintJob)
			End Get
			Set(ByVal Value As PrinterQueueWatch.PrintJob)
				List.Item(iIndex) = Value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' Bit flags that combine with Or. Each value is a distinct power of two, so
	''' GetInstalledPrinters can test Hidden with And.
	''' </summary>
	Friend Enum PrinterFlags As Integer
		Local = 1
		Network = 2
		[Shared] = 4
		Virtual = 8
		Fax = 16
		Pdf = 32
		Hidden = 64
		PRINTER_ENUM_NAME = 128
	End Enum
	
End Class
