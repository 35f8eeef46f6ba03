' Holds the process-wide state shared by the other modules: the job store, database paths, the
' supervising process, the error handler and the detected operating system. PlatformInfo reads
' Environment.OSVersion once at construction and maps it to an OsVersion value.
Imports System.Collections, System.Threading, System.IO, PrinterQueueWatch, ADODB
Module ProgramState
#Region " Declarations "
#Region " Public Module Variable Declarations "
    Public MainService As PrintJobStore
    Friend PlogDatabasePath As String
    Friend StatDatabasePath As String
    Friend SystemDate As DateTime
    ''' <summary>
    ''' The text and integer forms of each year bound are separate constants and must be changed
    ''' together.
    ''' </summary>
    Friend Const MinYearText As String = "1970"
    Friend Const MinYear As Integer = 1970
    Friend Const MaxYearText As String = "2037"
    Friend Const MaxYear As Integer = 2037
    Friend Const StarterServiceName As String = "PrintTracker5StarterService"
    Friend Const MonitorComponentName As String = "PrintTracker5MonitorComponent"
    ''' <summary>
    ''' Set by Main from the /p: argument; Nothing makes ShutdownIfMonitorExited treat the process
    ''' as gone.
    ''' </summary>
    Friend MonitorProcess As Process
    Friend Platform As PlatformInfo
    Public MachineName As String
    Public OverflowFolder As String
    Public ErrorHandler As ErrorRoutines
    ''' <summary>
    ''' Becomes True only after the job store has started without throwing.
    ''' </summary>
    Friend IsInitialized As Boolean


#End Region

#End Region

    Friend Class PlatformInfo
        Friend OsInfo As OperatingSystem
        Friend CurrentVersion As OsVersion

        Friend Sub New()
            OsInfo = Environment.OSVersion
            Dim verInfo As Version = OsInfo.Version
            Select Case OsInfo.Platform
                Case PlatformID.Win32NT
                    ' An NT major version other than 4 or 5 matches no case, so CurrentVersion
                    ' keeps its default, Unknown, rather than UnknownNt.
                    Select Case verInfo.Major
                        Case 4
                            CurrentVersion = OsVersion.WindowsNt4
                        Case 5
                            Select Case verInfo.Minor
                                Case 0
                                    CurrentVersion = OsVersion.Windows2000
                                Case 1
                                    CurrentVersion = OsVersion.WindowsXp
                                Case 2
                                    CurrentVersion = OsVersion.Windows2003
                                Case Else
                                    CurrentVersion = OsVersion.UnknownNt
                            End Select
                    End Select
                Case PlatformID.Win32Windows
                    ' Only the minor version is checked on this platform: 0, 10 and 90.
                    Select Case verInfo.Minor
                        Case 0
                            CurrentVersion = OsVersion.Windows95
                        Case 10
                            CurrentVersion = OsVersion.Windows98
                        Case 90
                            CurrentVersion = OsVersion.WindowsMe
                        Case Else
                            CurrentVersion = OsVersion.Unknown
                    End Select
            End Select
        End Sub

        ''' <summary>
        ''' Unknown is 0, so an unassigned CurrentVersion reads as Unknown, including on platforms
        ''' other than Win32NT and Win32Windows.
        ''' </summary>
        Friend Enum OsVersion As Integer
            Unknown = 0
            UnknownNt = 1
            Windows95 = 2
            Windows98 = 3
            WindowsMe = 4
            WindowsNt4 = 5
            Windows2000 = 6
            WindowsXp = 7
            Windows2003 = 8
        End Enum
    End Class
End Module
