' Starts a companion executable from the same folder and then stays running. A named mutex taken
' at startup lets only the first instance go on, and any later instance simply returns. The first
' instance waits for a second named mutex to become free, killing the companion processes if it
' never does, then launches the companion and sleeps. The last-known-position number changes
' before each stage, so a reported error shows the stage reached.
Imports System.Threading
Module Module1
    Sub Main()
        ' Keeps everything through the last backslash, so D:\App\DataScheduler.exe gives D:\App\
        ' and the Err path below ends in a separator.
        Dim CurrentDirectory As String = Left(System.Reflection.Assembly.GetExecutingAssembly.Location, InStrRev(System.Reflection.Assembly.GetExecutingAssembly.Location, "\"))
        Const strExecutableToKeepAlive As String = "TorneRen"
        Const strMyName As String = "DataScheduler"
        Dim oErrorHandler As New ErrorRoutines
        Try
            With oErrorHandler
                .strFirstPartOfESPName = "e-"
                .txtErrorStoragePath = CurrentDirectory & "Err\"
                .booNeverShowToScreen = True
                .intLastKnownPositionNumber = 2000000
            End With
        Catch ex As Exception
        End Try
        Try
            Dim blnStarterCreatedNew As Boolean
            ' blnStarterCreatedNew is True only when no other handle to a mutex of this name
            ' already existed.
            Dim StarterMutex As New Threading.Mutex(True, "PrintTracker5StarterService", blnStarterCreatedNew)
            oErrorHandler.intLastKnownPositionNumber = 22200000
            If blnStarterCreatedNew Then
                oErrorHandler.intLastKnownPositionNumber = 22201000
                Dim blnMutexReturnValue As Boolean
                Dim intCounter As Integer
                Do
                    Dim KeepAliveMutex As Threading.Mutex = Nothing
                    Try
                        ' Each pass creates the mutex and closes it at once; the flag is True only
                        ' when nothing else holds it open.
                        KeepAliveMutex = New Threading.Mutex(True, "PrintTracker5MonitorComponent", blnMutexReturnValue)
                    Catch ex As Exception
                    Finally
                        If Not KeepAliveMutex Is Nothing Then
                            KeepAliveMutex.Close()
                            KeepAliveMutex = Nothing
                        End If
                    End Try
                    intCounter += 1
                    System.Threading.Thread.Sleep(1000)
                Loop Until blnMutexReturnValue = True Or intCounter > 180
                oErrorHandler.intLastKnownPositionNumber = 22202000
                Try
                    ' Once the waiting runs out, the companion processes are killed, and after a
                    ' 30-second pause the thrown exception is caught just below and reported
                    ' before the launch goes ahead.
                    If Not blnMutexReturnValue Then
                        Dim ExistingProcesses() As Process = Process.GetProcessesByName(strExecutableToKeepAlive)
                        If Not ExistingProcesses Is Nothing Then
                            Dim myProcess As Process
                            For Each myProcess In ExistingProcesses
                                myProcess.Kill()
                            Next
                        End If
                        ExistingProcesses = Nothing
                        System.Threading.Thread.Sleep(30000) 'Give it time to completely kill everything.
                        Throw New GeneralPurposeException("The Print Tracker Service had to forceably shut down the " & strExecutableToKeepAlive & " executable.")
                    End If
                Catch ex As Exception
                    oErrorHandler.MainErrorHandler(Err, ex, "", ErrorRoutines.enuRouting.erToTextFile Or ErrorRoutines.enuRouting.erEvtLog Or ErrorRoutines.enuRouting.erWeb)
                End Try
                oErrorHandler.intLastKnownPositionNumber = 22203000
                ' Removes "DataScheduler.exe" (name length plus 4) from the end of the path. For
                ' example "C:\PT\DataScheduler.exe" becomes "C:\PT\TorneRen.exe". The
                ' executable must carry exactly that name.
                Dim strKeeperApp As String = System.Reflection.Assembly.GetExecutingAssembly.Location.Substring(0, System.Reflection.Assembly.GetExecutingAssembly.Location.Length - strMyName.Length - 4) & strExecutableToKeepAlive & ".exe"
                Dim p As Process
                ' Passes this process's id as /p:id; a failed start goes to the outer Catch with
                ' no retry.
                p = System.Diagnostics.Process.Start(strKeeperApp, "/p:" & Process.GetCurrentProcess.Id)
                Try
                    ' If AboveNormal cannot be set, High is tried; a second failure leaves the
                    ' default priority.
                    p.PriorityClass = ProcessPriorityClass.AboveNormal
                Catch ex As Exception
                    Try
                        p.PriorityClass = ProcessPriorityClass.High
                    Catch ex1 As Exception
                    End Try
                End Try
                oErrorHandler.intLastKnownPositionNumber = 22204000
                ' Nothing ends this loop, so the first instance keeps running until stopped from
                ' outside.
                Do
                    System.Threading.Thread.Sleep(1000000)
                Loop
            End If
        Catch ex As Exception
            oErrorHandler.MainErrorHandler(Err, ex, "", ErrorRoutines.enuRouting.erToTextFile Or ErrorRoutines.enuRouting.erEvtLog Or ErrorRoutines.enuRouting.erWeb)
        End Try
    End Sub
End Module
