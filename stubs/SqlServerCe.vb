' Stand-in for SQL Server Compact (System.Data.SqlServerCe), a native Windows engine that does
' not run here. A source database is an SQLite file; the classes wrap Mono.Data.Sqlite and carry
' only the members that clsKonverter calls.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

   ''' <summary>
   ''' Opening attaches an in-memory INFORMATION_SCHEMA whose TABLES and INDEXES are filled from
   ''' SQLite's own catalogue, so the catalogue queries of SQL Server Compact run unchanged.
   ''' </summary>
   Public Class SqlCeConnection
      Implements IDisposable

      Private Const cKatalog As String =
         "ATTACH DATABASE ':memory:' AS INFORMATION_SCHEMA;" &
         "CREATE TABLE INFORMATION_SCHEMA.TABLES (TABLE_NAME TEXT, TABLE_TYPE TEXT);" &
         "CREATE TABLE INFORMATION_SCHEMA.INDEXES (TABLE_NAME TEXT, INDEX_NAME TEXT, COLUMN_NAME TEXT, [UNIQUE] INTEGER, COLLATION INTEGER, PRIMARY_KEY INTEGER, ORDINAL_POSITION INTEGER);" &
         "INSERT INTO INFORMATION_SCHEMA.TABLES SELECT name, @Typ FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\';" &
         "INSERT INTO INFORMATION_SCHEMA.INDEXES SELECT t.TABLE_NAME, i.name, x.name, i.[unique], x.[desc] + 1, i.origin = 'pk', x.seqno + 1 " &
         "FROM INFORMATION_SCHEMA.TABLES t, pragma_index_list(t.TABLE_NAME, 'main') i, pragma_index_xinfo(i.name, 'main') x WHERE x.key = 1 AND x.name IS NOT NULL;"

      Private ReadOnly _Verbindung As SqliteConnection

      Public Sub New(Verbindungszeichenkette As String)
         Dim Teile As New DbConnectionStringBuilder With {.ConnectionString = Verbindungszeichenkette}
         _Verbindung = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = CStr(Teile("Data Source")), .FailIfMissing = True}.ToString)
      End Sub

      Friend ReadOnly Property Verbindung As SqliteConnection
         Get
            Return _Verbindung
         End Get
      End Property

      Public ReadOnly Property State As ConnectionState
         Get
            Return _Verbindung.State
         End Get
      End Property

      ''' <summary>
      ''' Fails for a missing file, and through the catalogue for a file that is no database.
      ''' </summary>
      Public Sub Open()
         _Verbindung.Open()
         Try
            Using Befehl As New SqliteCommand(cKatalog, _Verbindung)
               Befehl.Parameters.AddWithValue("@Typ", "TABLE")
               Befehl.ExecuteNonQuery()
            End Using
         Catch
            _Verbindung.Close()
            Throw
         End Try
      End Sub

      Public Sub Close()
         _Verbindung.Close()
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
         _Verbindung.Dispose()
      End Sub

   End Class

   Public Class SqlCeCommand
      Implements IDisposable

      Private ReadOnly _Befehl As SqliteCommand

      Public Sub New(Sql As String, Verbindung As SqlCeConnection)
         _Befehl = New SqliteCommand(Sql, Verbindung.Verbindung)
      End Sub

      Friend ReadOnly Property Befehl As SqliteCommand
         Get
            Return _Befehl
         End Get
      End Property

      Public ReadOnly Property Parameters As SqlCeParameterCollection
         Get
            Return New SqlCeParameterCollection(_Befehl.Parameters)
         End Get
      End Property

      Public Function ExecuteReader() As SqlCeDataReader
         Return New SqlCeDataReader(_Befehl.ExecuteReader())
      End Function

      Public Sub Dispose() Implements IDisposable.Dispose
         _Befehl.Dispose()
      End Sub

   End Class

   Public Class SqlCeParameterCollection

      Private ReadOnly _Parameter As SqliteParameterCollection

      Friend Sub New(Parameter As SqliteParameterCollection)
         _Parameter = Parameter
      End Sub

      Public Sub AddWithValue(Name As String, Wert As Object)
         _Parameter.AddWithValue(Name, Wert)
      End Sub

   End Class

   Public Class SqlCeDataReader
      Implements IDisposable

      Private ReadOnly _Leser As SqliteDataReader

      Friend Sub New(Leser As SqliteDataReader)
         _Leser = Leser
      End Sub

      Public Function Read() As Boolean
         Return _Leser.Read()
      End Function

      Public Function GetString(Index As Integer) As String
         Return _Leser.GetString(Index)
      End Function

      Public Function IsDBNull(Index As Integer) As Boolean
         Return _Leser.IsDBNull(Index)
      End Function

      Public Function GetValue(Index As Integer) As Object
         Return _Leser.GetValue(Index)
      End Function

      Public Sub Dispose() Implements IDisposable.Dispose
         _Leser.Dispose()
      End Sub

   End Class

   ''' <summary>
   ''' Mono.Data.Sqlite reads the key, NOT NULL and the length of a declared type such as
   ''' nvarchar(100) from the source's CREATE TABLE.
   ''' </summary>
   Public Class SqlCeDataAdapter
      Implements IDisposable

      Private ReadOnly _Adapter As SqliteDataAdapter

      Public Sub New(Befehl As SqlCeCommand)
         _Adapter = New SqliteDataAdapter(Befehl.Befehl)
      End Sub

      Public Function FillSchema(Tabelle As DataTable, Art As SchemaType) As DataTable
         Return _Adapter.FillSchema(Tabelle, Art)
      End Function

      Public Function Fill(Tabelle As DataTable) As Integer
         Return _Adapter.Fill(Tabelle)
      End Function

      Public Sub Dispose() Implements IDisposable.Dispose
         _Adapter.Dispose()
      End Sub

   End Class

End Namespace
