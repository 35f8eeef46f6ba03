' Owns the one print queue monitor component, passes printed jobs to the job store and keeps the
' set of watched printers matched to the store's _monitoredPrinters list. SyncPrinters first drops
' watched printers that are no longer in that list, then adds and starts watching any listed
' printer that is missing from _printers. DisposeMonitor releases the component during shutdown.
Imports PrinterQueueWatch
Imports System.ComponentModel
Module PrinterWatchModule
    ''' <summary>
    ''' Created when the module is first used; WithEvents binds the JobDeleted handler below to this
    ''' instance.
    ''' </summary>
    Private WithEvents pmcPQWatch As PrinterMonitorComponent = New PrinterMonitorComponent
    Friend Sub DisposeMonitor()

        ErrorHandler.intLastKnownPositionNumber = 10000000
        Try
            pmcPQWatch.Dispose()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub pmcPQWatch_JobDeleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles pmcPQWatch.JobDeleted
        Try
            ' Only jobs whose Printed flag is set are queued; any other deleted job is dropped
            ' here.
            If CType(e, PrintJobEventArgs).PrintJob.Printed = True Then
                MainService.QueueJob(CType(e, PrintJobEventArgs).PrintJob)
            End If
        Catch ex As Exception
            ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.erToTextFile Or ErrorRoutines.enuRouting.erEvtLog, "1010000-Error Submitting Job.")
        End Try
    End Sub


    Friend Sub SyncPrinters()
        ErrorHandler.intLastKnownPositionNumber = 10200000
        Dim intPosition As Integer = ErrorHandler.intLastKnownPositionNumber
        Dim iCounter As Integer

        If MainService._licenseKey IsNot Nothing Then
            If MainService._licenseKey.Length >= 30 Then
                MainService._tempPath = CType(Val(CDbl(Left(MainService._licenseKey, 5)) * 2), String)
            End If
        End If

        ' Both BinarySearch passes need sorted lists: _monitoredPrinters is sorted here, and
        ' _printers stays sorted because entries are only removed or inserted at their sorted
        ' position.
        MainService._monitoredPrinters.Sort()
        'This first bit makes sure that printers are not being watched after they have been removed
        For iCounter = MainService._printers.Count - 1 To 0 Step -1
            ' Walking backwards lets RemoveAt run without shifting the indices still to be
            ' visited.
            If MainService._monitoredPrinters.BinarySearch(MainService._printers.Item(iCounter)) < 0 Then
                PrinterWatchModule.pmcPQWatch.RemovePrinter(CType(MainService._printers.Item(iCounter), String).Trim)
                MainService._printers.RemoveAt(iCounter)
            End If
        Next

        'This second part searches for newly installed printers and includes them
        Dim item As Object
        For Each item In MainService._monitoredPrinters
            If MainService._printers.BinarySearch(item) < 0 Then
                ' BinarySearch returns the complement of the insertion index when the item is
                ' missing, so Not restores it: with _printers A, C and item B the search gives -2,
                ' and Not -2 is 1.
                MainService._printers.Insert(Not MainService._printers.BinarySearch(item), item)
                Try
                    PrinterWatchModule.pmcPQWatch.AddPrinter(CType(item, String).Trim)
                Catch ex As System.ComponentModel.Win32Exception
                    Select Case ex.NativeErrorCode
                        ' Native code 1801 is ignored without any report.
                        Case 1801

                        Case 5
                            ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.erToTextFile Or ErrorRoutines.enuRouting.erEvtLog, CType(intPosition + 1000, String) & ": The Print Tracker Service does not have the appropriate permissions for this printer-" & CType(item, String).Trim)

                        Case Else
                            ' Any other code also goes to the web report, tagged with position
                            ' 10201000.
                            ErrorReporter.ReportError(ex, ErrorRoutines.enuRouting.erToTextFile Or ErrorRoutines.enuRouting.erEvtLog Or ErrorRoutines.enuRouting.erWeb, CType(intPosition + 1000, String))
                    End Select
                End Try

            End If
        Next

    End Sub

End Module
