' Starts the program and provides the error reporting used across it. Main sets up the error
' handler, takes a named mutex, reads the supervising process id, creates and starts the job
' store, then polls every five seconds until ShutdownIfMonitorExited ends the process. JetErrors
' recognises listed OLE DB native error codes and holds user-facing messages; the exception
' classes carry a message only. ErrorRoutines formats an error with its numbers, reversed stack
' location and last known position, then sends it to any combination of a monthly text file, the
' event log and a web report, with caps on the last two.
Imports System.io
Module modMain
    ''' <summary>
    ''' Held for the whole run; DataScheduler waits for it to be free before it starts a monitor.
    ''' </summary>
    Private MonitorMutex As Threading.Mutex

    ''' <summary>
    ''' DataScheduler starts this as "TorneRen.exe /p:pid". The program ends through
    ''' ShutdownIfMonitorExited once that process is gone; without /p:, or with a pid that is not
    ''' running, it ends at the first check.
    ''' </summary>
    Sub Main()
        ' Ends with a separator so the Err and pOvr folder names can be appended directly.
        Dim strExeFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & Path.DirectorySeparatorChar
        Dim strArg As String
        ' Created first because the routines, including the shutdown path, write
        ' intLastKnownPositionNumber on it.
        ErrorHandler = New ErrorRoutines
        ErrorHandler.txtErrorStoragePath = strExeFolder & "Err" & Path.DirectorySeparatorChar
        ErrorHandler.intLastKnownPositionNumber = 30100000
        Dim intPosition As Integer = ErrorHandler.intLastKnownPositionNumber

        ' With initiallyOwned True, this thread becomes the owner only if the named mutex did not
        ' already exist.
        MonitorMutex = New Threading.Mutex(True, MonitorComponentName)
        Try
            For Each strArg In Environment.GetCommandLineArgs()
                ' A non-numeric id makes CInt throw, and a pid with no running process makes
                ' GetProcessById throw; either leaves the loop for the Catch.
                If strArg.StartsWith("/p:") Then MonitorProcess = Process.GetProcessById(CInt(strArg.Substring(3)))
            Next
        Catch ex As Exception
            ' The starter is not running, so MonitorProcess stays Nothing.
        End Try
        MachineName = Environment.MachineName
        OverflowFolder = strExeFolder & "pOvr" & Path.DirectorySeparatorChar
        Try
            Directory.CreateDirectory(OverflowFolder)
            ' If CreateDirectory throws, this handler and the store are both skipped and
            ' IsInitialized stays False.
            AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf OnSessionEnding
            MainService = New PrintJobStore
            MainService.Start()
            IsInitialized = True
        Catch ex As Exception
            ' Reported with Standard routing (text file, event log and web) as position 30101000;
            ' the loop below still runs, so the program exits only through the monitor check.
            ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.Standard, CStr(intPosition + 1000))
        End Try
        Do
            ' At most about five seconds pass between the supervising process ending and this
            ' program ending.
            Threading.Thread.Sleep(5000)
            ShutdownIfMonitorExited()
        Loop
    End Sub
End Module

Module JetErrors
    ''' <summary>
    ''' Native codes that HasKnownError treats as recognised; the same statement also declares the
    ''' three message strings after the colons.
    ''' </summary>
    Friend ErrorCodes() As Integer = New Integer() {-532088691, _
                                                            -531826547, _
                                                            -538642193, _
                                                            -532023155, _
                                                            -534709256, _
                                                            -535365491} : Friend PermissionErrorMessage As String = _
                                                                        "Database Permission Error - you may not have adequate file and/or database object permissions.  Please ensure the Print Tracker Service has the appropriate permissions to the database folder and files" : Friend MissingColumnMessage As String = _
                                                                        "Missing Critical Column.  The Print Tracker Service attempts to repair missing columns on startup, so it is recommended to restart the Print Tracker service." : Friend NetworkLossMessage As String = _
                                                                        "Print Tracker has detected a loss in network connectivity.  It will continue to function in offline mode which should store jobs in XML data files until a connection can be re-established."
    ''' <summary>
    ''' Returns True as soon as any error in the collection has a native code in ErrorCodes; an
    ''' empty collection gives False.
    ''' </summary>
    Friend Function HasKnownError(ByVal Errors As OleDb.OleDbErrorCollection) As Boolean
        Dim JetError As OleDb.OleDbError
        For Each JetError In Errors
            If Array.IndexOf(ErrorCodes, JetError.NativeError) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same scan, but against one given native code instead of the list.
    ''' </summary>
    Friend Function HasNativeError(ByVal Errors As OleDb.OleDbErrorCollection, ByVal ErrorToCheck As Integer) As Boolean
        Dim JetError As OleDb.OleDbError
        For Each JetError In Errors
            If JetError.NativeError = ErrorToCheck Then
                Return True
            End If
        Next
        Return False
    End Function
End Module

''' <summary>
''' Like the other exception types below, it adds no members; only its type lets callers tell the
''' case apart.
''' </summary>
Public Class GeneralPurposeException
    Inherits Exception
#Region " Public Sub New(ByVal Message As String) "
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
#End Region
End Class

Public Class NotAllUpdatesAppliedException
    Inherits Exception
#Region " Public Sub New(ByVal Message As String) "
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
#End Region
End Class

Public Class OverCompressingException
    Inherits Exception
#Region " Public Sub New(ByVal Message As String) "
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
#End Region
End Class

Public Class InvalidPrinterNameException
    Inherits Exception
#Region " Public Sub New(ByVal Message As String) "
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
#End Region
End Class

Public Class InvalidSystemDateException
    Inherits Exception
#Region " Public Sub New(ByVal Message As String) "
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
#End Region
End Class

Public Class PTRegistrySettingsMissingException
    Inherits Exception

#Region " Public Sub New(ByVal Message As String) "
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
#End Region

End Class

Public Class DBFileNotFoundException
    Inherits Exception
#Region " Public Sub New() "
    ''' <summary>
    ''' The parameterless form uses the network loss message, so a missing database file is reported
    ''' as lost connectivity.
    ''' </summary>
    Public Sub New()
        MyBase.New(NetworkLossMessage)
    End Sub
#End Region
#Region " Public Sub New(ByVal Message As String) "
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
#End Region
End Class


Public Class ErrorRoutines
#Region "Declarations"
    ''' <summary>
    ''' Flags combined with Or: Standard is &amp;H4 Or &amp;H8 Or &amp;H10 = &amp;H1C (28), and
    ''' MsgBox_Plus_DB adds erToScreen for &amp;H1E (30).
    ''' </summary>
    Public Enum enuRouting
        erToScreen = &H2
        erToTextFile = &H4
        erEvtLog = &H8
        erWeb = &H10
        erEMail = &H20
        erNetSend = &H40
        Standard = erToTextFile Or erEvtLog Or erWeb
        MsgBox_Plus_DB = erToScreen Or erToTextFile Or erEvtLog Or erWeb
        MsgBox_Plus_DB_Bypass_Debug_Log = erToScreen Or erToTextFile Or erEvtLog
    End Enum


    ''' <summary>
    ''' Read from the executable's file version when the instance is created; only txtVer appears in
    ''' reports.
    ''' </summary>
    Private intMajTextVer As Integer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
    Private intMinTextVer As Integer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
    Private txtVer As String = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductVersion

    ''' <summary>
    ''' Must end with a directory separator, since file names are appended to it directly; Main sets
    ''' it to the Err folder.
    ''' </summary>
    Public txtErrorStoragePath As String
    Public strFirstPartOfESPName As String = "e-"
    Public booNeverShowToScreen As Boolean = False
    ''' <summary>
    ''' Routines set this to a position code before their work; MainErrorHandler appends it as LK=
    ''' to the location of every report.
    ''' </summary>
    Public intLastKnownPositionNumber As Integer

    ''' <summary>
    ''' These counts only grow in this class, so each cap applies from the start of the process.
    ''' </summary>
    Friend _reservedCounter, _webReportCount, _eventLogCount As Integer
    Private Const MAX_NUMBER_OF_WEB_ERRORS As Integer = 3
    Private Const MAX_NUMBER_OF_EVENTLOG_ERRORS As Integer = 5

#End Region

#Region "Routines to acutally handle storing and form errors"
    ''' <summary>
    ''' Appends one line per error to a file for each month, named from strFirstPartOfESPName plus
    ''' the month as MMM-yyyy; any failure, including creating the folder, is swallowed.
    ''' </summary>
    Private Sub ToTXTErrorHandler(ByVal lngBaseError As Long, _
                                     ByVal lngOleError As Long, _
                                     ByVal lngDllError As Long, _
                                     ByVal strDescription As String, _
                                     ByVal strLocation As String, _
                                     ByVal strAdditionalInfo As String)
        Dim swFileStream As StreamWriter
        Try
            'Check to see if the error storage path exists
            If Not Directory.Exists(txtErrorStoragePath) Then
                Directory.CreateDirectory(txtErrorStoragePath)
            End If
            Dim strFullPath As String = txtErrorStoragePath & strFirstPartOfESPName & _
                        Today.ToString("MMM-yyyy") & ".txt"

            'either opens the error log for the month or creates a new one
            If File.Exists(strFullPath) Then
                swFileStream = File.AppendText(strFullPath)
            Else
                swFileStream = File.CreateText(strFullPath)
            End If

            Dim strErrorNum As String = "BaseE:" & lngBaseError
            ' Nonzero OLE numbers (Jet's native codes are negative) and positive DLL numbers are
            ' written here; other values leave no OleE or DllE field.
            If lngOleError <> 0 Then strErrorNum &= " OleE:" & lngOleError
            If lngDllError > 0 Then strErrorNum &= " DllE:" & lngDllError
            swFileStream.WriteLine(Now & "  - " & strErrorNum & _
                                "  Description: " & strDescription & _
                                "  Loc: " & strLocation & _
                                "  Additional: " & strAdditionalInfo)

        Catch ex As Exception

        Finally
            ' The writer is still Nothing if the failure happened before it was opened.
            If (Not swFileStream Is Nothing) Then
                swFileStream.Close()
            End If
        End Try
    End Sub

    Public Sub MainErrorHandler(ByVal ErrPassed As ErrObject, ByVal ExPassed As Exception, ByVal strAdditionalInfo As String, ByVal RoutingIns As enuRouting)
        Try
            ' Number and LastDllError come from the VB Err object, which callers pass alongside
            ' the exception.
            Dim lngBaseError As Long = ErrPassed.Number
            Dim lngOleError As Long

            ' An exact type match is required, so a subclass of OleDbException leaves the OLE
            ' number at 0; only the first error's native code is kept.
            If ExPassed.GetType Is GetType(OleDb.OleDbException) Then
                lngOleError = CType(ExPassed, OleDb.OleDbException).Errors(0).NativeError
            End If
            Dim lngDllError As Long = ErrPassed.LastDllError

            Dim strErrorNum As String = "BE:" & ErrPassed.Number
            If lngOleError <> 0 Then strErrorNum &= "-OE:" & lngOleError
            If lngDllError <> 0 Then strErrorNum &= "-DE:" & lngDllError
            Dim strDescription As String = ExPassed.Message
            Dim strLocation As String
            Dim strCurrentStackTrace() As String = ExPassed.StackTrace.Split(vbCrLf)
            Dim iter As Integer
            'reverse the trace stuff so that the first method called is the first one listed
            For iter = strCurrentStackTrace.GetUpperBound(0) To 0 Step -1
                strLocation &= strCurrentStackTrace(iter).Substring(InStrRev(strCurrentStackTrace(iter), "\")) & "-"
            Next
            'Clean up the error report
            strLocation = strLocation.Replace(" ", "")
            ' The trace part is cut to 50 characters before LK= and the position are added, giving
            ' for example ...-LK=30101000.
            strLocation = Left(strLocation, 50) & "LK=" & intLastKnownPositionNumber
            Dim strTotalError As String = "An Error occured - Error Number: " & lngBaseError & _
                vbCrLf & "Occured at: " & strLocation & vbCrLf & _
                "Additional Info: " & strAdditionalInfo & vbCrLf & _
                "Full Description: " & strDescription

            ' Each route is tested with And against its flag, so any combination is handled in one
            ' call; zero or negative routing sends nothing.
            If RoutingIns > 0 Then

                If RoutingIns And enuRouting.erToTextFile Then
                    Try
                        ToTXTErrorHandler(lngBaseError, lngOleError, lngDllError, strDescription, strLocation, strAdditionalInfo)
                    Catch ex As Exception

                    End Try

                End If

                If RoutingIns And enuRouting.erToScreen Then

                    If Not booNeverShowToScreen Then
                    End If

                End If


                If RoutingIns And enuRouting.erEvtLog Then
                    Dim objEvtLog As New EventLog
                    Try
                        'Don't want to bombard eventlogs with 10000's of errors.  Lets put a limit on it
                        If _eventLogCount < MAX_NUMBER_OF_EVENTLOG_ERRORS Then
                            _eventLogCount += 1
                            ' The source is registered under the Application log whenever it is
                            ' found missing.
                            If EventLog.SourceExists("PT5 Service") = False Then _
                                        EventLog.CreateEventSource("PT5 Service", "Application")
                            objEvtLog.Source = "PT5 Service"
                            EventLog.WriteEntry("PT5 Service", strTotalError, _
                                        EventLogEntryType.Error)
                        ElseIf _eventLogCount = MAX_NUMBER_OF_EVENTLOG_ERRORS Then
                            _eventLogCount += 1
                            If EventLog.SourceExists("PT5 Service") = False Then _
                                    EventLog.CreateEventSource("PT5 Service", "Application")
                            objEvtLog.Source = "PT5 Service"
                            EventLog.WriteEntry("PT5 Service", "Print Tracker has " & _
                                    "had a number of errors today and will not be reporting " & _
                                    "further errors to the eventlog for the remainder of the " & _
                                    "day or is restarted - whichever is sooner.  Errors will " & _
                                    "still be tracked in the err folder.  " & strTotalError, _
                                    EventLogEntryType.Error)
                        End If


                    Catch ex As Exception

                    Finally
                        If (Not objEvtLog Is Nothing) Then
                            objEvtLog.Close()
                        End If

                    End Try

                End If

                If RoutingIns And enuRouting.erWeb Then
                    ' The check comes before the increment, so up to three requests go out
                    ' (counts 0, 1, 2). A failed request still uses up its slot.
                    If _webReportCount < MAX_NUMBER_OF_WEB_ERRORS Then
                        _webReportCount += 1
                        Try
                            ' The query carries the location, the BE/OE/DE number string and the
                            ' product version; only the additional info and the description are
                            ' escaped.
                            Dim wrRequest As Net.WebRequest = Net.WebRequest.Create("http://www.errorreports.example/cgi-bin/pt5error.cgi?" & _
                                        strLocation & ":" & strErrorNum & ":ver:" & txtVer & "-" & _
                                        Uri.EscapeDataString(strAdditionalInfo.TrimEnd() & "-" & strDescription))
                            ' Timeout is in milliseconds, so a request can block the caller for up
                            ' to 50 seconds.
                            wrRequest.Timeout = 50000
                            Dim wrResponse As Net.WebResponse = wrRequest.GetResponse()
                            wrResponse.Close()
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If


        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
