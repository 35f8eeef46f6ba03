' Stand-in for the JRO (Jet Replication Objects) COM library's JetEngine, which there is no COM to
' create here. Compiled into TorneRen beside the OleDb stand-in: the databases are SQLite files.
Imports System.Data.OleDb

Namespace Global.JRO

   Friend Class JetEngine
      ''' <summary>
      ''' Writes the compacted copy of the source database at the destination's Data Source, which
      ''' must not exist yet.
      ''' </summary>
      Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal Destconnection As String)
         Using source As New OleDbConnection
            source.ConnectionString = SourceConnection
            source.Open()
            Dim cmdCompact As New OleDbCommand("VACUUM INTO ?", source)
            cmdCompact.Parameters.AddWithValue("Destination", OleDbConnection.DataSourceOf(Destconnection))
            cmdCompact.ExecuteNonQuery()
         End Using
      End Sub
   End Class

End Namespace
