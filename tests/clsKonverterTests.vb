Imports System.IO
Imports System.IO.Compression
Imports AlteNor
Imports Xunit

''' <summary>
''' Die Umwandlung durch clsKonverter.Konvertiere, wie Fenster und Kommandozeile sie aufrufen.
''' </summary>
Public Class clsKonverterTests

  <Fact>
  Public Sub Uebertraegt_Aufbau_und_Zeilen()
    Dim Ordner As String = NeuerOrdner()
    Dim Quelle As String = Schreibe(Path.Combine(Ordner, "Kunden.dordalor"),
      "CREATE TABLE Kunde (Nr int PRIMARY KEY, Name nvarchar(40) NOT NULL, Seit datetime, Bild image, Id uniqueidentifier, Menge smallint, Gewicht real, Betrag decimal(10, 2))",
      "INSERT INTO Kunde VALUES (1, 'Müller-Lüdenscheidt', '2024-02-29 13:45:00', x'00FF10', '{6F9619FF-8B86-D011-B42D-00C04FC964FF}', 3, 0.5, 12.34), (2, 'Öz', NULL, NULL, NULL, NULL, NULL, NULL)")

    Dim Ergebnis As clsKonvertierungsergebnis = New clsKonverter().Konvertiere(Quelle)

    Assert.True(Ergebnis.Erfolgreich, Ergebnis.Fehlermeldung)
    Dim Ziel As String = Path.Combine(Ordner, "Kunden.mbs")
    ' int PRIMARY KEY becomes INTEGER NOT NULL plus a table-level key, nvarchar(40) keeps its
    ' length as TEXT(40), uniqueidentifier becomes TEXT(38), smallint becomes INTEGER, and real
    ' and decimal both become REAL.
    Assert.Equal("CREATE TABLE [Kunde] ([Nr] INTEGER NOT NULL, [Name] TEXT(40) NOT NULL, [Seit] DATETIME, [Bild] BLOB, [Id] TEXT(38), [Menge] INTEGER, [Gewicht] REAL, [Betrag] REAL, PRIMARY KEY ([Nr]))",
                 Lies(Ziel, "SELECT sql FROM sqlite_master WHERE name = 'Kunde'")(0)(0))
    ' date(Seit, '+1 day') proves SQLite can read the stored date text: 2024-02-29 plus one day in
    ' a leap year gives 2024-03-01.
    Dim Zeilen As List(Of Object()) = Lies(Ziel, "SELECT quote(Nr), quote(Name), date(Seit, '+1 day'), quote(Bild), quote(Id), typeof(Menge) || typeof(Gewicht) || typeof(Betrag) FROM Kunde ORDER BY Nr")
    ' The Guid comes back in lower case and in braces, as Guid.ToString("B") writes it, whatever
    ' case the source held.
    Assert.Equal(New Object() {"1", "'Müller-Lüdenscheidt'", "2024-03-01", "X'00FF10'", "'{6f9619ff-8b86-d011-b42d-00c04fc964ff}'", "integerrealreal"}, Zeilen(0))
    ' NULLs stay NULL in every column; date() of NULL reads back as DBNull, while quote() gives
    ' the text NULL.
    Assert.Equal(New Object() {"2", "'Öz'", DBNull.Value, "NULL", "NULL", "nullnullnull"}, Zeilen(1))
  End Sub

  <Fact>
  Public Sub Abbruch_waehrend_der_letzten_Tabelle_laesst_kein_Ziel_zurueck()
    Dim Quelle As String = KleineQuelle(Path.Combine(NeuerOrdner(), "Kunden.dordalor"))
    Dim Konverter As New clsKonverter
    ' The first progress event sets Abbruch, and the small source has a single table, so the
    ' cancel lands during its last table.
    AddHandler Konverter.Fortschritt, Sub(Tabelle As String, Nummer As Integer, Gesamt As Integer) Konverter.Abbruch = True

    Dim Ergebnis As clsKonvertierungsergebnis = Konverter.Konvertiere(Quelle)

    Assert.True(Ergebnis.Abgebrochen)
    Assert.False(Ergebnis.Erfolgreich)
    ' No target remains, even though that table may already have been copied.
    Assert.False(File.Exists(Path.ChangeExtension(Quelle, ".mbs")))
  End Sub

  ''' <summary>
  ''' SQLite keeps index names apart only in ASCII case, so IX_Öl and IX_öl can both stand in the
  ''' source, while the converter compares them without case and renames the second one.
  ''' </summary>
  <Fact>
  Public Sub Uebernimmt_Indizes_und_benennt_doppelte_Namen_um()
    Dim Quelle As String = Schreibe(Path.Combine(NeuerOrdner(), "Indizes.dordalor"),
      "CREATE TABLE Kunde (Nr int PRIMARY KEY, Name nvarchar(50), Ort nvarchar(50))",
      "CREATE UNIQUE INDEX [IX_Öl] ON Kunde (Name, Ort DESC)",
      "CREATE INDEX IX_Ort ON Kunde (Ort)",
      "CREATE TABLE Lager (Nr int, Ort nvarchar(50))",
      "CREATE INDEX [IX_öl] ON Lager (Ort)")

    Dim Ergebnis As clsKonvertierungsergebnis = New clsKonverter().Konvertiere(Quelle)

    Assert.True(Ergebnis.Erfolgreich, Ergebnis.Fehlermeldung)
    Assert.Equal(2, Ergebnis.Tabellen)
    ' The primary key travels inside CREATE TABLE, so only the three named indexes are counted.
    Assert.Equal(3, Ergebnis.Indizes)
    ' Sorted by SQL text, CREATE INDEX comes before CREATE UNIQUE. The Lager index is renamed with
    ' its table name as a prefix because IX_Öl already holds that name when case is ignored, and
    ' DESC survives on the second column.
    Assert.Equal(New String() {"CREATE INDEX [IX_Ort] ON [Kunde] ([Ort])",
                               "CREATE INDEX [Lager_IX_öl] ON [Lager] ([Ort])",
                               "CREATE UNIQUE INDEX [IX_Öl] ON [Kunde] ([Name], [Ort] DESC)"},
                 Lies(Ergebnis.Ziel, "SELECT sql FROM sqlite_master WHERE type = 'index' ORDER BY sql").Select(Function(Zeile) CStr(Zeile(0))))
  End Sub

  <Fact>
  Public Sub Unlesbare_Quellen_melden_sich_und_lassen_das_alte_Ziel_stehen()
    Dim Ordner As String = NeuerOrdner()
    Dim Quelle As String = KeineDatenbank(Path.Combine(Ordner, "Text.dordalor"))
    ' An old target is written first to prove that a failed conversion leaves it untouched.
    File.WriteAllText(Path.Combine(Ordner, "Text.mbs"), "alt")

    Dim Ergebnis As clsKonvertierungsergebnis = New clsKonverter().Konvertiere(Quelle)

    Assert.False(Ergebnis.Erfolgreich)
    Assert.Equal("Die Datei konnte nicht als SQL-Server-Compact-Datenbank geöffnet werden.", Ergebnis.Fehlermeldung)
    Assert.Equal("alt", File.ReadAllText(Path.Combine(Ordner, "Text.mbs")))
    ' A missing source gives its own message instead of the open failure.
    Assert.Equal("Die Datei ist nicht vorhanden.", New clsKonverter().Konvertiere(Path.Combine(Ordner, "Fehlt.dordalor")).Fehlermeldung)
  End Sub

  <Fact>
  Public Sub Gepackte_Datei_wird_neben_sich_umgewandelt()
    Dim Ordner As String = NeuerOrdner()
    Dim Quelle As String = KleineQuelle(Path.Combine(Ordner, "Roh.dordalor"))
    Dim Paket As String = Path.Combine(Ordner, "Paket.mbcex")
    Using Archiv As ZipArchive = ZipFile.Open(Paket, ZipArchiveMode.Create)
      Archiv.CreateEntryFromFile(Quelle, "Paket.dordalor")
    End Using
    ' Counts the temporary working folders before the run, to check afterwards that unpacking
    ' leaves none behind.
    Dim Vorher As Integer = Directory.GetDirectories(Path.GetTempPath, "DORDALOR-Konverter-*").Length

    Dim Ergebnis As clsKonvertierungsergebnis = New clsKonverter().Konvertiere(Paket)

    Assert.True(Ergebnis.Erfolgreich, Ergebnis.Fehlermeldung)
    ' The target sits beside the archive and is named after it, not after the entry inside.
    Assert.Equal(Path.Combine(Ordner, "Paket.mbs"), Ergebnis.Ziel)
    Assert.Equal(2, Lies(Ergebnis.Ziel, "SELECT * FROM Kunde").Count)
    Assert.Equal(Vorher, Directory.GetDirectories(Path.GetTempPath, "DORDALOR-Konverter-*").Length)
  End Sub

  <Fact>
  Public Sub Gepackte_Datei_ohne_Archiv_scheitert_ohne_Ziel()
    Dim Ordner As String = NeuerOrdner()
    Dim Paket As String = Path.Combine(Ordner, "Kaputt.mbcex")
    File.WriteAllText(Paket, "kein Archiv")

    Dim Ergebnis As clsKonvertierungsergebnis = New clsKonverter().Konvertiere(Paket)

    Assert.False(Ergebnis.Erfolgreich)
    ' ZipFile.OpenRead rejects plain text, and clsAustauscharchiv turns that error into this
    ' message.
    Assert.StartsWith("Die Datei ist kein gepacktes Austauscharchiv", Ergebnis.Fehlermeldung)
    Assert.False(File.Exists(Path.Combine(Ordner, "Kaputt.mbs")))
  End Sub

  ''' <summary>
  ''' MultiBaseCS.Tabellen.txt declares Artikel.Preis as System.Double and Artikel.Bestand as
  ''' System.Int32; Bezeichnung is not named there.
  ''' </summary>
  <Fact>
  Public Sub Deklarierte_Feldtypen_bestimmen_Spalte_und_Wert()
    ' Preis and Bestand are text columns in the source, but the field list declares them as Double
    ' and Int32.
    Dim Quelle As String = Schreibe(Path.Combine(NeuerOrdner(), "Lager.dordalor"),
      "CREATE TABLE Artikel (Nr int, Preis nvarchar(20), Bestand nvarchar(10), Bezeichnung nvarchar(30))",
      "INSERT INTO Artikel VALUES (1, '1.5', '42', '7'), (2, 'teuer', 'viele', 'Mutter')")

    Dim Ergebnis As clsKonvertierungsergebnis = New clsKonverter().Konvertiere(Quelle)

    Assert.True(Ergebnis.Erfolgreich, Ergebnis.Fehlermeldung)
    ' Declared types win over the source's nvarchar: Preis becomes REAL and Bestand INTEGER, while
    ' the undeclared Bezeichnung keeps TEXT(30).
    Assert.Equal("CREATE TABLE [Artikel] ([Nr] INTEGER, [Preis] REAL, [Bestand] INTEGER, [Bezeichnung] TEXT(30))",
                 Lies(Ergebnis.Ziel, "SELECT sql FROM sqlite_master WHERE name = 'Artikel'")(0)(0))
    Dim Zeilen As List(Of Object()) = Lies(Ergebnis.Ziel, "SELECT quote(Preis), quote(Bestand), quote(Bezeichnung) FROM Artikel ORDER BY Nr")
    ' Values that parse become numbers ('1.5' gives 1.5, '42' gives 42), while the undeclared
    ' column keeps '7' as text.
    Assert.Equal(New Object() {"1.5", "42", "'7'"}, Zeilen(0))
    ' Values that do not parse stay text instead of failing the row, since SQLite accepts any
    ' value in a REAL or INTEGER column.
    Assert.Equal(New Object() {"'teuer'", "'viele'", "'Mutter'"}, Zeilen(1))
  End Sub

  <Fact>
  Public Sub Abgelehnte_Zeilen_ueberspringen_die_Tabelle_mit_der_Meldung_von_SQLite()
    Dim Quelle As String = QuelleMitKonflikt(Path.Combine(NeuerOrdner(), "Konflikt.dordalor"))

    Dim Ergebnis As clsKonvertierungsergebnis = New clsKonverter().Konvertiere(Quelle)

    Assert.True(Ergebnis.Erfolgreich, Ergebnis.Fehlermeldung)
    ' The rejection is reported as the table name plus SQLite's own message, and only that table
    ' is skipped, not the whole file.
    Assert.Equal("Artikel: UNIQUE constraint failed: Artikel.Preis", Assert.Single(Ergebnis.Uebersprungen))
    Assert.Equal(1, Ergebnis.Tabellen)
    ' Artikel exists in the target but holds none of its rows, while Lager is copied unaffected.
    Assert.Empty(Lies(Ergebnis.Ziel, "SELECT * FROM Artikel"))
    Assert.Single(Lies(Ergebnis.Ziel, "SELECT * FROM Lager"))
  End Sub

End Class
