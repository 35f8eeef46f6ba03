' Reads switch settings from an OLE DB database. LoadSwitchTable first fetches one BPPASwitch
' value for the current machine name. It then clears SwitchTable and refills it from every BPPA
' row, keying the trimmed first column to the integer second column. Both queries run only while
' objDBConnection is open, but they execute on ProgramState.MainService._plogConnection.
' SwitchTable is never created in this class, so the caller must supply it before loading.
Imports System.Data.OleDb
Imports System
Imports System.Collections
Imports Microsoft.Win32
Imports System.Data.SqlClient

Friend Class SwitchLoader

   Friend EventLogEntries() As EventLogEntry
   Friend Flags() As Boolean
   Friend SwitchTable As Hashtable
   Dim masterintBPPASwitch As Integer
   Sub Dispose()

   End Sub

   Friend Sub LoadSwitchTable(ByVal objDBConnection As OleDbConnection)

      Dim objCmd As New OleDbCommand
      ProgramState.ErrorHandler.intLastKnownPositionNumber = 60700000
      Dim objReader As OleDb.OleDbDataReader
      Dim intPosition As Integer = ProgramState.ErrorHandler.intLastKnownPositionNumber
      Try
         If objDBConnection.State = ConnectionState.Open Then
            objCmd.Connection = ProgramState.MainService._plogConnection
            objCmd.CommandText = "Select BPPASwitch from StartUp where MName=?"
            ' OLE DB binds parameters by position to the ? placeholder, so the "@MName" name is
            ' not used for matching.
            objCmd.Parameters.Add(New OleDbParameter("@MName", ProgramState.MachineName))
            ' If no row matches, ExecuteScalar returns Nothing, which CInt turns into 0.
            masterintBPPASwitch = CInt(objCmd.ExecuteScalar())
         End If
      Catch exError As Exception
         ReportError(exError, ErrorRoutines.enuRouting.Standard, CStr(intPosition + 1000))
      End Try

      ' This runs even if the first query failed. A duplicate trimmed key makes Add throw, so
      ' loading stops at that row and the error is reported with the position plus 2000.
      SwitchTable.Clear()
      Try
         If objDBConnection.State = ConnectionState.Open Then
            objCmd.Connection = ProgramState.MainService._plogConnection
            objCmd.Parameters.Clear()
            objCmd.CommandText = "Select * from BPPA"
            objReader = objCmd.ExecuteReader
            While objReader.Read()
               SwitchTable.Add(objReader.GetString(0).Trim, objReader.GetInt32(1))
            End While
         End If
      Catch exError As Exception
         ReportError(exError, ErrorRoutines.enuRouting.Standard, CStr(intPosition + 2000))
      Finally
         If Not (objCmd Is Nothing) Then
            objCmd.Dispose()
         End If
         If Not (objReader Is Nothing) Then
            objReader.Close()
            objReader = Nothing
         End If
      End Try
   End Sub
End Class
