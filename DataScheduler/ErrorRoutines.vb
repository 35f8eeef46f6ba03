' Reports an error by building a short location string from the exception's stack trace and
' sending one message to the destinations chosen by the caller's flag set: a monthly text file,
' the Windows Application event log and a web request. Callers set the public path, prefix and
' last-known-position fields first, and MainErrorHandler reads them on each call. The event-log
' and web counters live on the instance, so their limits apply per ErrorRoutines object. Failures
' inside reporting are caught and discarded rather than thrown back to the caller.
Imports System.Runtime.InteropServices
Imports System.IO
Public Class ErrorRoutines
    Private MajorVersion As Integer = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
    Private MinorVersion As Integer = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
    ''' <summary>
    ''' Read once at construction; the web report is its only user.
    ''' </summary>
    Private strAppVersion As String = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductVersion
    ''' <summary>
    ''' Joined to the file name by plain concatenation, so it must end with a path separator, as the
    ''' Err folder path set in Main does.
    ''' </summary>
    Public txtErrorStoragePath As String
    Public strFirstPartOfESPName As String = "e-"
    Public booNeverShowToScreen As Boolean = False
    ''' <summary>
    ''' Appended to every location string as LK=value, so callers update it before each step and a
    ''' report shows how far they got.
    ''' </summary>
    Public intLastKnownPositionNumber As Integer
    Friend intErrorsToday As Integer
    Friend intWebErrors As Integer
    Friend intLogErrors As Integer

    Private Const MaxWebErrorsBeforeReset As Integer = 3
    Private Const MaxLogErrorsBeforeReset As Integer = 5
        ''' <summary>
        ''' Distinct powers of two, so flags combine with Or and are tested with And; text file,
        ''' event log and web together give 4 + 8 + 16 = 28.
        ''' </summary>
        Enum enuRouting
            erToScreen = 2
            erToTextFile = 4
            erEvtLog = 8
            erWeb = 16
            erEMail = 32
            erNetSend = 64
        End Enum
    ''' <summary>
    ''' Appends one line per error to a file per calendar month, named prefix plus the culture's
    ''' abbreviated month and four-digit year, creating folder and file when missing; I/O failures
    ''' are swallowed and Finally closes an opened writer.
    ''' </summary>
    Private Sub ToTXTErrorHandler(ByVal lngErrNumber As Long, ByVal strErrorDesc As String, ByVal strLoc As String, ByVal strAdditionalInfo As String)
        Dim objWriter As StreamWriter
        Try
            If Not Directory.Exists(txtErrorStoragePath) Then
                Directory.CreateDirectory(txtErrorStoragePath)
            End If
            Dim txtErrorStoragePlusFile As String = txtErrorStoragePath & strFirstPartOfESPName & Today.ToString("MMM-yyyy") & ".txt"
            If File.Exists(txtErrorStoragePlusFile) Then
                objWriter = File.AppendText(txtErrorStoragePlusFile)
            Else
                objWriter = File.CreateText(txtErrorStoragePlusFile)
            End If
            objWriter.WriteLine(Now & "  - Error: " & lngErrNumber & "  Description: " & strErrorDesc & "  Loc: " & strLoc & "  Additional: " & strAdditionalInfo)
        Catch ex As Exception
        Finally
            If Not objWriter Is Nothing Then
                objWriter.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Formats the error once, then tests each routing bit on its own, so one call can reach
    ''' several destinations and a failure in one does not stop the next.
    ''' </summary>
    Public Sub MainErrorHandler(ByVal ErrPassed As ErrObject, ByVal ExPassed As Exception, ByVal strAdditionalInfo As String, ByVal RoutingIns As enuRouting)
        Try
            Dim lngErrNumber As Long = ErrPassed.Number
            Dim strErrorDesc As String = ExPassed.Message
            Dim strLoc As String
            Dim stack As String = ExPassed.StackTrace
            Dim stackDelimiters() As Char = {Chr(13)}
            Dim stackTrace() As String = stack.Split(stackDelimiters)
            Dim i As Integer
            For i = stackTrace.GetUpperBound(0) To 0 Step -1
                strLoc &= stackTrace(i).Substring(InStrRev(stackTrace(i), "\")) & "-"
            Next
            strLoc = strLoc.Replace(" ", "")
            ' The 50-character cut comes before the LK suffix, so the marker survives in full.
            strLoc = Left(strLoc, 50)
            strLoc &= "LK=" & intLastKnownPositionNumber
            Dim strMessage As String = "An Error occured - Error Number: " & lngErrNumber & vbCrLf & "Occured at: " & strLoc & vbCrLf & "Additional Info: " & strAdditionalInfo & vbCrLf & "Full Description: " & strErrorDesc
            If RoutingIns > 0 Then
                If (RoutingIns And enuRouting.erToTextFile) <> 0 Then
                    Try
                        ToTXTErrorHandler(lngErrNumber, strErrorDesc, strLoc, strAdditionalInfo)
                    Catch ex As Exception
                    End Try
                End If
                If (RoutingIns And enuRouting.erEvtLog) <> 0 Then
                    Dim ErrorEvent As New System.Diagnostics.EventLog
                    Try
                        ' Counts writes per instance and is never reset here. With a limit of 5,
                        ' errors one to five are logged, and the sixth is logged with the
                        ' suppression notice. After that the counter is 6 and nothing more is
                        ' written.
                        If intLogErrors < MaxLogErrorsBeforeReset Then
                            intLogErrors += 1
                            ' Creating a source needs administrative rights; if that fails the
                            ' Catch skips the write, but the counter has already been incremented.
                            If Not System.Diagnostics.EventLog.SourceExists("PT5 Service") Then
                                System.Diagnostics.EventLog.CreateEventSource("PT5 Service", "Application")
                            End If
                            ErrorEvent.Source = "PT5 Service"
                            System.Diagnostics.EventLog.WriteEntry("PT5 Service", strMessage, EventLogEntryType.Error)
                        ElseIf intLogErrors = MaxLogErrorsBeforeReset Then
                            intLogErrors += 1
                            If Not System.Diagnostics.EventLog.SourceExists("PT5 Service") Then
                                System.Diagnostics.EventLog.CreateEventSource("PT5 Service", "Application")
                            End If
                            ErrorEvent.Source = "PT5 Service"
                            System.Diagnostics.EventLog.WriteEntry("PT5 Service", "Print Tracker has had a number of errors today and will not be reporting further errors to the eventlog for the remainder of the day or is restarted - whichever is sooner.  Errors will still be tracked in the err folder.  " & strMessage, EventLogEntryType.Error)
                        End If
                    Catch ex As Exception
                    Finally
                        If Not ErrorEvent Is Nothing Then
                            ErrorEvent.Close()
                        End If
                    End Try
                End If
                If (RoutingIns And enuRouting.erWeb) <> 0 Then
                    ' The counter is checked before it is incremented, so at most three web
                    ' reports are sent per instance.
                    If intWebErrors < MaxWebErrorsBeforeReset Then
                        ' Incremented before the request, so failed or timed-out attempts also use
                        ' up the allowance.
                        intWebErrors += 1
                        Dim ErrorReqObj As System.Net.WebRequest
                        Dim ErrorResponse As System.Net.WebResponse
                        Try
                            ' Only the description is escaped; location, number and version go
                            ' into the query as they are.
                            ErrorReqObj = System.Net.WebRequest.Create("http://www.errors.example/cgi-bin/pt5error.cgi?" & strLoc & ":err-" & lngErrNumber & ":ver:" & strAppVersion & "-" & Uri.EscapeDataString(strErrorDesc))
                            ' Milliseconds, so the caller can block for up to 50 seconds waiting
                            ' for a response.
                            ErrorReqObj.Timeout() = 50000
                            ErrorResponse = ErrorReqObj.GetResponse()
                            ErrorResponse.Close()
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
