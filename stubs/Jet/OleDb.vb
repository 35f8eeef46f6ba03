' Stand-in for the Jet OLE DB provider behind System.Data.OleDb, which Mono does not implement.
' These Friend classes are compiled into TorneRen, where they take the place of the framework's
' types of the same names, and run the Jet SQL that TorneRen sends on SQLite (Mono.Data.Sqlite):
' a .mdb file here is an SQLite file, and only Data Source of a connection string is used. Only
' the members that TorneRen calls are present.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

   Friend Class OleDbConnection
      Implements IDisposable

      Public Property ConnectionString As String
      Friend Sqlite As SqliteConnection

      Friend Shared Function DataSourceOf(ByVal strConnection As String) As String
         Dim builder As New DbConnectionStringBuilder
         builder.ConnectionString = strConnection
         Return CStr(builder("Data Source"))
      End Function

      Public ReadOnly Property State As ConnectionState
         Get
            If Sqlite Is Nothing Then Return ConnectionState.Closed
            Return Sqlite.State
         End Get
      End Property

      Public Sub Open()
         Sqlite = New SqliteConnection("Data Source=" & DataSourceOf(ConnectionString) & ";FailIfMissing=True")
         Try
            Sqlite.Open()
         Catch ex As SqliteException
            Throw New OleDbException(ex)
         End Try
      End Sub

      Public Sub Close()
         If Sqlite IsNot Nothing Then Sqlite.Close()
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
         Close()
      End Sub
   End Class

   Friend Class OleDbCommand
      Implements IDisposable

      ' SQLite has no Alter Column: the table is rebuilt with the column's new type.
      Private Shared ReadOnly AlterColumn As New Regex("^\s*Alter\s+Table\s+\[(.+)\]\s+Alter\s+Column\s+(\S+)\s+(.+?)\s*$", RegexOptions.IgnoreCase)

      Public Property Connection As OleDbConnection
      Public Property CommandText As String
      Public ReadOnly Property Parameters As New OleDbParameterCollection

      Public Sub New()
      End Sub

      Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
         CommandText = cmdText
         Me.Connection = connection
      End Sub

      Public Function ExecuteNonQuery() As Integer
         Return CInt(Run(Function(cmd) cmd.ExecuteNonQuery()))
      End Function

      Public Function ExecuteScalar() As Object
         Return Run(Function(cmd) cmd.ExecuteScalar())
      End Function

      Public Function ExecuteReader(Optional ByVal behavior As CommandBehavior = CommandBehavior.Default) As OleDbDataReader
         Return New OleDbDataReader(CType(Run(Function(cmd) cmd.ExecuteReader(behavior)), SqliteDataReader))
      End Function

      ''' <summary>
      ''' This stub's Dispose does nothing, unlike the framework's OleDbCommand, which disposes the
      ''' command when Dispose is called.
      ''' </summary>
      Public Sub Dispose() Implements IDisposable.Dispose
      End Sub

      Private Function Run(ByVal action As Func(Of SqliteCommand, Object)) As Object
         Try
            Dim mAlter As Match = AlterColumn.Match(CommandText)
            If mAlter.Success Then
               RebuildTable(mAlter.Groups(1).Value, mAlter.Groups(2).Value, mAlter.Groups(3).Value)
               Return 0
            End If
            ' A connection that was never opened makes this a NullReferenceException in this stub,
            ' whereas the framework's OleDbCommand throws InvalidOperationException for a
            ' connection that is not open.
            Dim cmd As SqliteCommand = Connection.Sqlite.CreateCommand()
            cmd.CommandText = CommandText
            ' "?" placeholders bind by position, whatever the parameters are named.
            For Each param As OleDbParameter In Parameters
               cmd.Parameters.Add(New SqliteParameter With {.Value = param.Value})
            Next
            Return action(cmd)
         Catch ex As SqliteException
            Throw New OleDbException(ex)
         End Try
      End Function

      Private Sub RebuildTable(ByVal strTable As String, ByVal strColumn As String, ByVal strType As String)
         Dim aColumns As New List(Of String)
         Dim aIndexes As New List(Of String)
         Dim bFound As Boolean
         Dim cmd As SqliteCommand = Connection.Sqlite.CreateCommand()
         cmd.CommandText = "Select [" & strColumn & "] from [" & strTable & "] limit 0"
         cmd.ExecuteNonQuery()
         cmd.CommandText = "PRAGMA table_info([" & strTable & "])"
         Using reader As SqliteDataReader = cmd.ExecuteReader()
            While reader.Read()
               Dim strName As String = reader.GetString(1)
               Dim strDefinition As String = "[" & strName & "] " & If(String.Equals(strName, strColumn, StringComparison.OrdinalIgnoreCase), strType, reader.GetString(2))
               If Not reader.IsDBNull(4) Then strDefinition &= " DEFAULT " & reader.GetString(4)
               aColumns.Add(strDefinition)
            End While
         End Using
         cmd.CommandText = "Select sql from sqlite_master where type='index' and tbl_name=? and sql is not null"
         cmd.Parameters.Add(New SqliteParameter With {.Value = strTable})
         Using reader As SqliteDataReader = cmd.ExecuteReader()
            While reader.Read()
               aIndexes.Add(reader.GetString(0))
            End While
         End Using
         cmd.Parameters.Clear()
         Dim aStatements As New List(Of String) From {
            "BEGIN",
            "Alter Table [" & strTable & "] Rename To [" & strTable & "_rebuild]",
            "Create Table [" & strTable & "] (" & String.Join(", ", aColumns) & ")",
            "Insert into [" & strTable & "] Select * from [" & strTable & "_rebuild]",
            "Drop Table [" & strTable & "_rebuild]"}
         aStatements.AddRange(aIndexes)
         aStatements.Add("COMMIT")
         Try
            For Each strStatement As String In aStatements
               cmd.CommandText = strStatement
               cmd.ExecuteNonQuery()
            Next
         Catch ex As SqliteException
            cmd.CommandText = "ROLLBACK"
            cmd.ExecuteNonQuery()
            Throw
         End Try
      End Sub
   End Class

   Friend Class OleDbDataReader
      Private ReadOnly _reader As SqliteDataReader

      Friend Sub New(ByVal reader As SqliteDataReader)
         _reader = reader
      End Sub

      Public ReadOnly Property HasRows As Boolean
         Get
            Return _reader.HasRows
         End Get
      End Property

      Public Function Read() As Boolean
         Return _reader.Read()
      End Function

      Public Function GetOrdinal(ByVal name As String) As Integer
         Return _reader.GetOrdinal(name)
      End Function

      Public Function GetValue(ByVal ordinal As Integer) As Object
         Return _reader.GetValue(ordinal)
      End Function

      ''' <summary>
      ''' CStr converts a non-text value to text here, where the framework's
      ''' OleDbDataReader.GetString throws InvalidCastException for a column that does not hold a
      ''' string.
      ''' </summary>
      Public Function GetString(ByVal ordinal As Integer) As String
         Return CStr(_reader.GetValue(ordinal))
      End Function

      ''' <summary>
      ''' CInt converts text or floating values here, rounding a double such as 2.5 to 2, where the
      ''' framework's GetInt32 throws InvalidCastException for a column that is not a 32-bit
      ''' integer.
      ''' </summary>
      Public Function GetInt32(ByVal ordinal As Integer) As Integer
         Return CInt(_reader.GetValue(ordinal))
      End Function

      ''' <summary>
      ''' One row a column with ColumnName, DataType and ColumnSize (n of a char(n) column).
      ''' </summary>
      Public Function GetSchemaTable() As DataTable
         Return _reader.GetSchemaTable()
      End Function

      Public Sub Close()
         _reader.Close()
      End Sub
   End Class

   ''' <summary>
   ''' The name is not kept: parameters bind to "?" by position.
   ''' </summary>
   Friend Class OleDbParameter
      Public Property Value As Object

      Public Sub New(ByVal name As String, ByVal value As Object)
         Me.Value = value
      End Sub
   End Class

   Friend Class OleDbParameterCollection
      Inherits List(Of OleDbParameter)

      Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
         Dim param As New OleDbParameter(parameterName, value)
         Add(param)
         Return param
      End Function
   End Class

   ''' <summary>
   ''' ErrorCode is Jet's result for a missing table (-2147217865) or column (-2147217904), else
   ''' E_FAIL; the one error's NativeError is SQLite's result code.
   ''' </summary>
   Friend Class OleDbException
      Inherits DbException

      Public ReadOnly Property Errors As New OleDbErrorCollection

      Friend Sub New(ByVal ex As SqliteException)
         MyBase.New(ex.Message, If(ex.Message.Contains("no such table"), -2147217865, If(ex.Message.Contains("no such column"), -2147217904, -2147467259)))
         Errors.Add(New OleDbError(CInt(ex.ErrorCode)))
      End Sub
   End Class

   Friend Class OleDbErrorCollection
      Inherits List(Of OleDbError)
   End Class

   Friend Class OleDbError
      Public ReadOnly Property NativeError As Integer

      Friend Sub New(ByVal iNativeError As Integer)
         NativeError = iNativeError
      End Sub
   End Class

End Namespace
