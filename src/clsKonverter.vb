' Copies a SQL Server Compact database into a newly created SQLite file. Konvertiere first unpacks
' archive files to a temporary folder when needed. It then opens the source, removes any existing
' target and runs two passes over the table list: one creates each table and copies its rows, the
' other builds the non-primary-key indexes. Expected column types from the table catalogue are
' cached per table and steer both the declared SQLite types and the conversion of text values.
' Failures of single tables or indexes are recorded in the result and skipped, while a failed or
' cancelled run deletes the partial target.
Imports System.Data.SqlServerCe
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class clsKonverter
  ''' <summary>
  ''' Checked before every table in both passes. Nothing in this class resets it, so once it is set,
  ''' every later run on this instance stops before its first table.
  ''' </summary>
  Private _Abbruch As Boolean = False
  ''' <summary>
  ''' Keyed by trimmed, lower-cased table name; each inner map goes from lower-cased field name to
  ''' expected type. An empty map is cached for unknown tables, so the catalogue is asked only once
  ''' per table.
  ''' </summary>
  Private ReadOnly _SollFelder As New Dictionary(Of String, Dictionary(Of String, Type))
  ''' <summary>
  ''' Gesamt is twice the table count: with 5 tables the data pass reports 1 to 5 of 10 and the
  ''' index pass 6 to 10 of 10.
  ''' </summary>
  Public Event Fortschritt(Tabelle As String, Nummer As Integer, Gesamt As Integer)
  Public Event Meldung(Text As String)

  Public Property Abbruch As Boolean
    Get
      Return _Abbruch
    End Get
    Set(value As Boolean)
      _Abbruch = value
    End Set
  End Property

  ''' <summary>
  ''' Errors are caught and end up in Fehlermeldung rather than being thrown. Without a target the
  ''' file goes beside the source with extension .mbs, so C:\a\x.sdf becomes C:\a\x.mbs.
  ''' </summary>
  Public Function Konvertiere(Quelldatei As String, Optional Zieldatei As String = "") As clsKonvertierungsergebnis
    Dim Ergebnis As New clsKonvertierungsergebnis
    Ergebnis.Quelle = Quelldatei
    Dim Stoppuhr As Stopwatch = Stopwatch.StartNew
    Dim entpacktePfad As String = ""
    Dim Quelle As SqlCeConnection = Nothing
    Dim Ziel As clsSQLite = Nothing
    ' Set just before the target is replaced, so the early returns for a missing or unopenable
    ' source leave an existing target file untouched.
    Dim ZieldateiAngelegt As Boolean = False
    Try
      If Not File.Exists(Quelldatei) Then
        Ergebnis.Fehlermeldung = "Die Datei ist nicht vorhanden."
        Return Ergebnis
      End If
      Ergebnis.GroesseQuelle = New FileInfo(Quelldatei).Length
      clsSystembibliotheken.Bereitstellen()
      If Zieldatei.Trim = "" Then
        Zieldatei = Path.Combine(Path.GetDirectoryName(Quelldatei), Path.GetFileNameWithoutExtension(Quelldatei) & ".mbs")
      End If
      Ergebnis.Ziel = Zieldatei
      entpacktePfad = EntpackeBeiBedarf(Quelldatei)
      RaiseEvent Meldung("Öffne " & Path.GetFileName(entpacktePfad))
      Quelle = OeffneQuelle(entpacktePfad)
      If Quelle Is Nothing Then
        Ergebnis.Fehlermeldung = "Die Datei konnte nicht als SQL-Server-Compact-Datenbank geöffnet werden."
        Return Ergebnis
      End If
      ' Removing an old target lets the CREATE TABLE statements start on an empty file.
      If File.Exists(Zieldatei) Then
        File.Delete(Zieldatei)
      End If
      RaiseEvent Meldung("Lege " & Path.GetFileName(Zieldatei) & " an")
      ZieldateiAngelegt = True
      Ziel = New clsSQLite(Zieldatei)
      ' Both settings trade crash safety for speed; a broken result is acceptable because an
      ' unsuccessful run deletes the file anyway.
      Ziel.Ausfuehren("PRAGMA synchronous = OFF")
      Ziel.Ausfuehren("PRAGMA journal_mode = MEMORY")
      UebertrageAlleTabellen(Quelle, Ziel, Ergebnis)
      ' Skipped tables and indexes only add to Uebersprungen, so such a run still counts as
      ' successful; a cancel sets the message and therefore fails.
      Ergebnis.Erfolgreich = (Ergebnis.Fehlermeldung.Trim = "")
    Catch ex As Exception
      Ergebnis.Fehlermeldung = ex.Message
    Finally
      If Quelle IsNot Nothing Then
        Quelle.Close()
      End If
      If Ziel IsNot Nothing Then
        Ziel.Dispose()
      End If
      ' Covers failures and cancels alike; if deleting the partial file fails, the reason is
      ' appended to the existing message.
      If ZieldateiAngelegt AndAlso Not Ergebnis.Erfolgreich Then
        Try
          If File.Exists(Zieldatei) Then
            File.Delete(Zieldatei)
          End If
        Catch ex As Exception
          Ergebnis.Fehlermeldung &= " Die unvollständige Zieldatei ließ sich nicht löschen: " & ex.Message
        End Try
      End If
      ' A differing path means EntpackeBeiBedarf made a temp folder. Directory.Delete is not
      ' recursive, and any error here is swallowed so cleanup never masks the result.
      If entpacktePfad.Trim <> "" AndAlso entpacktePfad <> Quelldatei Then
        Try
          If File.Exists(entpacktePfad) Then
            File.Delete(entpacktePfad)
          End If
          Directory.Delete(Path.GetDirectoryName(entpacktePfad))
        Catch
        End Try
      End If
      Stoppuhr.Stop()
      Ergebnis.Dauer = Stoppuhr.Elapsed
      ' After a failed run the target was normally deleted, so its size stays unset.
      If File.Exists(Ergebnis.Ziel) Then
        Ergebnis.GroesseZiel = New FileInfo(Ergebnis.Ziel).Length
      End If
    End Try
    Return Ergebnis
  End Function

  ''' <summary>
  ''' Only .mbcex and .mbcx, in any letter case, are unpacked, each into a fresh GUID-named temp
  ''' folder. Any other path is returned unchanged, which Konvertiere relies on to decide whether to
  ''' clean up.
  ''' </summary>
  Private Function EntpackeBeiBedarf(Quelldatei As String) As String
    Dim Endung As String = Path.GetExtension(Quelldatei).Trim.ToLower
    If Endung = ".mbcex" OrElse Endung = ".mbcx" Then
      RaiseEvent Meldung("Entpacke " & Path.GetFileName(Quelldatei))
      Dim Ziel As String = Path.Combine(Path.GetTempPath, "DORDALOR-Konverter-" & System.Guid.NewGuid.ToString("N"))
      Directory.CreateDirectory(Ziel)
      Dim Datenbankdatei As String = Path.Combine(Ziel, Path.GetFileNameWithoutExtension(Quelldatei) & clsAustauscharchiv.DatenbankEndung(Quelldatei))
      clsAustauscharchiv.Entpacke(Quelldatei, Datenbankdatei)
      Return Datenbankdatei
    Else
      Return Quelldatei
    End If
  End Function

  Private Function OeffneQuelle(Datei As String) As SqlCeConnection
    ' 4091 is the largest Max Database Size, in megabytes, that SQL Server Compact accepts.
    Dim Verbindungszeichenkette As String = "Data Source=" & Datei & "; Max Database Size=4091; Persist Security Info=False;"
    Dim Verbindung As SqlCeConnection = Nothing
    Try
      Verbindung = New SqlCeConnection(Verbindungszeichenkette)
      Verbindung.Open()
      Return Verbindung
    Catch ex As Exception
      ' Returning Nothing instead of throwing lets Konvertiere report a specific "cannot open"
      ' message.
      Verbindung?.Dispose()
      RaiseEvent Meldung("Die Datei ließ sich nicht öffnen: " & ex.Message)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' A table whose copy throws is listed in Uebersprungen and the loop moves on. Tabellen and
  ''' Zeilen count only fully copied tables.
  ''' </summary>
  Private Sub UebertrageAlleTabellen(Quelle As SqlCeConnection, Ziel As clsSQLite, Ergebnis As clsKonvertierungsergebnis)
    Dim Tabellen As List(Of String) = LiesTabellennamen(Quelle)
    Dim Nummer As Integer = 0
    RaiseEvent Meldung(Tabellen.Count & " Tabellen gefunden")
    For Each Tabelle As String In Tabellen
      If _Abbruch Then
        Ergebnis.Fehlermeldung = "Abgebrochen."
        Ergebnis.Abgebrochen = True
        Exit Sub
      End If
      Nummer += 1
      RaiseEvent Fortschritt(Tabelle, Nummer, Tabellen.Count * 2)
      Try
        Ergebnis.Zeilen += UebertrageTabelle(Quelle, Ziel, Tabelle)
        Ergebnis.Tabellen += 1
      Catch ex As Exception
        Ergebnis.Uebersprungen.Add(Tabelle & ": " & ex.Message)
        RaiseEvent Meldung("übersprungen - " & Tabelle & ": " & ex.Message)
      End Try
    Next
    ' After a cancel, no indexes are built: the index pass checks it first and marks the run as
    ' cancelled, also when the cancel came during the last table.
    ErzeugeAlleIndizes(Quelle, Ziel, Tabellen, Ergebnis)
  End Sub

  Private Sub ErzeugeAlleIndizes(Quelle As SqlCeConnection, Ziel As clsSQLite, Tabellen As List(Of String), Ergebnis As clsKonvertierungsergebnis)
    ' Case-insensitive because SQLite index names share one namespace per database, across all
    ' tables.
    Dim VergebeneNamen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Dim Nummer As Integer = 0
    RaiseEvent Meldung("Lege die Indizes an")
    For Each Tabelle As String In Tabellen
      If _Abbruch Then
        Ergebnis.Fehlermeldung = "Abgebrochen."
        Ergebnis.Abgebrochen = True
        Exit Sub
      End If
      Nummer += 1
      RaiseEvent Fortschritt("Indizes: " & Tabelle, Tabellen.Count + Nummer, Tabellen.Count * 2)
      Try
        Ergebnis.Indizes += ErzeugeIndizes(Quelle, Ziel, Tabelle, VergebeneNamen, Ergebnis)
      Catch ex As Exception
        Ergebnis.Uebersprungen.Add("Indizes von " & Tabelle & ": " & ex.Message)
        RaiseEvent Meldung("übersprungen - Indizes von " & Tabelle & ": " & ex.Message)
      End Try
    Next
  End Sub

  Private Function ErzeugeIndizes(Quelle As SqlCeConnection, Ziel As clsSQLite, Tabelle As String, VergebeneNamen As HashSet(Of String), Ergebnis As clsKonvertierungsergebnis) As Integer
    Dim Reihenfolge As New List(Of String)
    Dim Spalten As New Dictionary(Of String, List(Of String))
    Dim Eindeutig As New Dictionary(Of String, Boolean)
    Dim Anzahl As Integer = 0
    ' Primary-key indexes are excluded because ErzeugeTabelle already declares them. Ordering by
    ' ORDINAL_POSITION appends each index's columns in key order.
    Using Befehl As New SqlCeCommand("SELECT INDEX_NAME, COLUMN_NAME, [UNIQUE], COLLATION FROM INFORMATION_SCHEMA.INDEXES WHERE TABLE_NAME = @Tabelle AND PRIMARY_KEY = 0 ORDER BY INDEX_NAME, ORDINAL_POSITION", Quelle)
      Befehl.Parameters.AddWithValue("@Tabelle", Tabelle)
      Using Leser As SqlCeDataReader = Befehl.ExecuteReader
        Do While Leser.Read
          Dim Indexname As String = Leser.GetString(0)
          Dim Spaltenausdruck As String = "[" & Leser.GetString(1) & "]"
          ' A COLLATION of 2 gives DESC; null or any other value stays ascending.
          If Not Leser.IsDBNull(3) AndAlso Convert.ToInt32(Leser.GetValue(3)) = 2 Then
            Spaltenausdruck &= " DESC"
          End If
          ' UNIQUE is taken from each index's first row. Reihenfolge keeps first-seen order for
          ' creation.
          If Not Spalten.ContainsKey(Indexname) Then
            Spalten.Add(Indexname, New List(Of String))
            Eindeutig.Add(Indexname, Convert.ToBoolean(Leser.GetValue(2)))
            Reihenfolge.Add(Indexname)
          End If
          Spalten(Indexname).Add(Spaltenausdruck)
        Loop
      End Using
    End Using
    For Each Indexname As String In Reihenfolge
      Dim Name As String = Indexname
      ' On a clash the table name is prefixed: IX_Name already used elsewhere becomes
      ' Artikel_IX_Name on table Artikel. If that is also taken, the index is dropped with no
      ' Uebersprungen entry.
      If VergebeneNamen.Contains(Name) Then
        Name = Tabelle & "_" & Indexname
      End If
      If VergebeneNamen.Contains(Name) Then Continue For
      Dim Anweisung As String = "CREATE " & If(Eindeutig(Indexname), "UNIQUE ", "") & "INDEX [" & Name & "] ON [" & Tabelle & "] (" & String.Join(", ", Spalten(Indexname)) & ")"
      Try
        Ziel.Ausfuehren(Anweisung)
        ' A name is reserved only after a successful CREATE, so a failed index does not block it.
        VergebeneNamen.Add(Name)
        Anzahl += 1
      Catch ex As Exception
        Ergebnis.Uebersprungen.Add("Index " & Indexname & " auf " & Tabelle & ": " & ex.Message)
      End Try
    Next
    Return Anzahl
  End Function

  Private Function LiesTabellennamen(Quelle As SqlCeConnection) As List(Of String)
    Dim Ergebnis As New List(Of String)
    ' Only real tables, sorted by name; this list and order drive both passes.
    Using Befehl As New SqlCeCommand("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'TABLE' ORDER BY TABLE_NAME", Quelle)
      Using Leser As SqlCeDataReader = Befehl.ExecuteReader
        Do While Leser.Read
          Ergebnis.Add(Leser.GetString(0))
        Loop
      End Using
    End Using
    Return Ergebnis
  End Function

  Private Function UebertrageTabelle(Quelle As SqlCeConnection, Ziel As clsSQLite, Tabelle As String) As Long
    Dim Daten As New DataTable
    Dim Zeilen As Long = 0
    If Quelle.State <> ConnectionState.Open Then Quelle.Open()
    Using Befehl As New SqlCeCommand("SELECT * FROM [" & Tabelle & "]", Quelle)
      Using Adapter As New SqlCeDataAdapter(Befehl)
        ' FillSchema supplies MaxLength, AllowDBNull and PrimaryKey for ErzeugeTabelle. The whole
        ' table is held in memory.
        Adapter.FillSchema(Daten, SchemaType.Source)
        Adapter.Fill(Daten)
      End Using
    End Using
    ' The table is created outside the transaction, so it stays in the target, empty, even when
    ' its rows fail, and empty source tables are still created.
    ErzeugeTabelle(Ziel, Tabelle, Daten)
    If Daten.Rows.Count = 0 Then
      Return 0
    End If
    Dim Spaltenliste As New StringBuilder
    Dim Platzhalterliste As New StringBuilder
    ' Expected types are looked up once per column, not once per row.
    Dim Feldtypen(Daten.Columns.Count - 1) As Type
    For Index As Integer = 0 To Daten.Columns.Count - 1
      If Index > 0 Then
        Spaltenliste.Append(", ")
        Platzhalterliste.Append(", ")
      End If
      Spaltenliste.Append("[" & Daten.Columns(Index).ColumnName & "]")
      Platzhalterliste.Append("?")
      Feldtypen(Index) = SollTyp(Tabelle, Daten.Columns(Index).ColumnName)
    Next
    ' All rows of a table go in one transaction. On any error it is rolled back and rethrown, so
    ' UebertrageAlleTabellen records the table as skipped.
    Ziel.Ausfuehren("BEGIN")
    Try
      Using Anweisung As clsSQLite.clsAnweisung = Ziel.Vorbereiten("INSERT INTO [" & Tabelle & "] (" & Spaltenliste.ToString & ") VALUES (" & Platzhalterliste.ToString & ")")
        For Each Zeile As DataRow In Daten.Rows
          ' Binde receives the zero-based column index, in the same order as Spaltenliste.
          For Index As Integer = 0 To Daten.Columns.Count - 1
            If Zeile.IsNull(Index) Then
              Anweisung.Binde(Index, System.DBNull.Value)
            Else
              Anweisung.Binde(Index, WertFuerSollTyp(Zeile(Index), Feldtypen(Index)))
            End If
          Next
          Anweisung.Ausfuehren()
          Zeilen += 1
        Next
      End Using
      Ziel.Ausfuehren("COMMIT")
    Catch
      Ziel.Ausfuehren("ROLLBACK")
      Throw
    End Try
    Return Zeilen
  End Function

  ''' <summary>
  ''' Returns Nothing when the table or field is unknown to the catalogue or the field has no
  ''' DataType. For duplicate field names the first one wins.
  ''' </summary>
  Private Function SollTyp(Tabelle As String, Spalte As String) As Type
    Dim Schluessel As String = Tabelle.Trim.ToLowerInvariant
    Dim Felder As Dictionary(Of String, Type) = Nothing
    If Not _SollFelder.TryGetValue(Schluessel, Felder) Then
      Felder = New Dictionary(Of String, Type)
      Dim Tabellen As New NORNERIO.MultiBaseCS.Tables.clsTables
      Dim TabObj As NORNERIO.MultiBaseCS.Tables.clsTable = Tabellen.TableByName(Tabelle)
      If TabObj IsNot Nothing Then
        For Index As Integer = 0 To TabObj.Fields.Count - 1
          Dim Feld As NORNERIO.MultiBaseCS.Tables.clsField = TabObj.Fields.Field(Index)
          Dim FeldName As String = Feld.FieldName.Trim.ToLowerInvariant
          If Feld.DataType IsNot Nothing AndAlso Not Felder.ContainsKey(FeldName) Then
            Felder.Add(FeldName, Feld.DataType)
          End If
        Next
      End If
      _SollFelder.Add(Schluessel, Felder)
    End If
    Dim Name As String = Spalte.Trim.ToLowerInvariant
    Dim Typ As Type = Nothing
    If Felder.TryGetValue(Name, Typ) Then Return Typ Else Return Nothing
  End Function

  ''' <summary>
  ''' Only non-empty strings are converted, and only for numeric expected types. Decimals try
  ''' invariant first, then current culture: "1.5" gives 1.5 at once, while "1,5" under a German
  ''' culture gives 1.5 on the second try. Integers use invariant only, so "42" becomes 42L but
  ''' "4.0" stays text. Unparseable text is returned unchanged.
  ''' </summary>
  Private Function WertFuerSollTyp(Wert As Object, Typ As Type) As Object
    If Typ Is Nothing Then Return Wert
    Dim Text As String = TryCast(Wert, String)
    If Text Is Nothing Then Return Wert
    Text = Text.Trim
    If Text = "" Then Return Wert
    Select Case Typ.FullName
      Case "System.Double", "System.Single", "System.Decimal"
        Dim Zahl As Double
        If Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Zahl) Then Return Zahl
        If Double.TryParse(Text, NumberStyles.Any, CultureInfo.CurrentCulture, Zahl) Then Return Zahl
      Case "System.Int16", "System.Int32", "System.Int64", "System.Byte"
        Dim Ganzzahl As Long
        If Long.TryParse(Text, NumberStyles.Integer, CultureInfo.InvariantCulture, Ganzzahl) Then Return Ganzzahl
    End Select
    Return Wert
  End Function

  Private Sub ErzeugeTabelle(Ziel As clsSQLite, Tabelle As String, Aufbau As DataTable)
    Dim Befehl As New StringBuilder
    Befehl.Append("CREATE TABLE [" & Tabelle & "] (")
    For Index As Integer = 0 To Aufbau.Columns.Count - 1
      Dim Spalte As DataColumn = Aufbau.Columns(Index)
      If Index > 0 Then Befehl.Append(", ")
      Befehl.Append("[" & Spalte.ColumnName & "] ")
      ' The catalogue type wins; the source column type is used only when SollTyp returns Nothing.
      Befehl.Append(SQLiteTyp(If(SollTyp(Tabelle, Spalte.ColumnName), Spalte.DataType), Textlaenge(Spalte)))
      If Not Spalte.AllowDBNull Then Befehl.Append(" NOT NULL")
    Next
    If Aufbau.PrimaryKey IsNot Nothing AndAlso Aufbau.PrimaryKey.Length > 0 Then
      Dim Spalten As New List(Of String)
      For Each Spalte As DataColumn In Aufbau.PrimaryKey
        Spalten.Add("[" & Spalte.ColumnName & "]")
      Next
      Befehl.Append(", PRIMARY KEY (" & String.Join(", ", Spalten) & ")")
    End If
    Befehl.Append(")")
    Ziel.Ausfuehren(Befehl.ToString)
  End Sub

  ''' <summary>
  ''' Above 4000 gives 0, meaning plain TEXT; 1 to 4000 is kept, e.g. 100 gives TEXT(100); 0 or a
  ''' negative MaxLength gives 255.
  ''' </summary>
  Private Shared Function Textlaenge(Spalte As DataColumn) As Integer
    If Spalte.MaxLength > 4000 Then
      Return 0
    ElseIf Spalte.MaxLength > 0 Then
      Return Spalte.MaxLength
    Else
      Return 255
    End If
  End Function

  ''' <summary>
  ''' Matching uses the lower-cased full type name. A Nothing type yields an empty declaration, so
  ''' the column has no declared type. Every unmatched type, strings included, becomes TEXT, with
  ''' the length from Textlaenge unless it is 0.
  ''' </summary>
  Private Shared Function SQLiteTyp(Typ As Type, Textlaenge As Integer) As String
    If Typ Is Nothing Then Return ""
    Select Case Typ.FullName.ToLower.Trim
      Case "system.integer", "system.int", "system.int16", "system.int32", "system.int64"
        Return "INTEGER"
      Case "system.guid"
        Return "TEXT(38)"
      Case "system.date", "system.datetime"
        Return "DATETIME"
      Case "system.boolean"
        Return "NUMERIC"
      Case "system.byte"
        Return "INTEGER"
      Case "system.double", "system.single", "system.decimal"
        Return "REAL"
      Case "system.object", "system.byte[]"
        Return "BLOB"
      Case Else
        If Textlaenge = 0 Then
          Return "TEXT"
        Else
          Return "TEXT(" & Textlaenge & ")"
        End If
    End Select
  End Function

End Class
