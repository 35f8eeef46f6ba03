' Ends the program in an orderly way. ShutdownApp disposes the job store and then the queue
' monitor, and two triggers call it: a system shutdown reported through SystemEvents, and the
' periodic check from Main that the supervising process has gone.
Imports Microsoft.Win32
Module ShutdownModule
    Friend Sub ShutdownApp(ByVal bEndProcess As Boolean _
                                                )
        ErrorHandler.intLastKnownPositionNumber = 20100000
        Dim intPosition As Integer = ErrorHandler.intLastKnownPositionNumber

        ' Each disposal has its own Try, so a failure in the store still lets the monitor be
        ' disposed.
        Try
            MainService.Dispose(True)
        Catch ex As Exception

        End Try
        Try
            DisposeMonitor()
        Catch ex As Exception

        End Try

        If bEndProcess = True Then
            End
        End If
    End Sub

    'this is for events like the computer shutting down
    Friend Sub OnSessionEnding(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
        ErrorHandler.intLastKnownPositionNumber = 20200000
        Dim intPosition As Integer = ErrorHandler.intLastKnownPositionNumber
        ' Only a system shutdown triggers cleanup here; a user logoff is ignored.
        If e.Reason = Microsoft.Win32.SessionEndReasons.SystemShutdown Then
            Try
                e.Cancel = True
                Call ShutdownApp(False)
            Catch ex As Exception

            Finally
                ' Cancel is cleared in Finally so the shutdown is not held back, and End stops the
                ' process whether or not cleanup succeeded.
                e.Cancel = False
                End
            End Try
        End If

    End Sub

    Friend Sub ShutdownIfMonitorExited()
        ErrorHandler.intLastKnownPositionNumber = 20300000
        Dim intPosition As Integer = ErrorHandler.intLastKnownPositionNumber

        'THIS WILL MARK THE SERVICE IN THE DATABASE AS SHUTDOWN **IF THE PROCESS IS GONE!**
        Dim booProcessIsGone As Boolean = False

        If MonitorProcess IsNot Nothing Then
            If MonitorProcess.HasExited Then
                booProcessIsGone = True
            End If
        Else
            booProcessIsGone = True
        End If

        If booProcessIsGone Then
            Try
                MainService._statCommand.CommandText = "UPDATE Services SET Shutdown = 1 " & _
                        "WHERE MName=?"
                ' Clearing first leaves the machine name as the one value bound to the ?
                ' placeholder.
                MainService._statCommand.Parameters.Clear()
                MainService._statCommand.Parameters.AddWithValue("MName", MachineName)
                MainService._statCommand.ExecuteNonQuery()
            Catch ex As Exception

            End Try


            ' Runs even when the database update failed.
            Call ShutdownApp(True)
        End If


    End Sub

End Module
