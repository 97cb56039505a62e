Imports System.IO
Imports Xunit

''' <summary>
''' Die Kommandozeile, gestartet wie von einem Nutzer: mono DORDALOR-Konverter.exe ...
''' </summary>
Public Class clsKommandozeileTests

  <Fact>
  Public Sub Hilfe_gibt_0_zurueck()
    ' -? prints the usage, including the accepted source extensions, and exits with 0.
    Dim Lauf = Starte("-?")
    Assert.Equal(0, Lauf.Code)
    Assert.Contains("Quellformate: .dordalor, .mbcex, .mbcx", Lauf.Ausgabe)
  End Sub

  <Fact>
  Public Sub Unbekanntes_Argument_gibt_1_zurueck()
    ' A .txt name is neither a known source nor a target, so the run stops with code 1.
    Dim Lauf = Starte("Liste.txt")
    Assert.Equal(1, Lauf.Code)
    Assert.Contains("Unbekanntes Argument: Liste.txt", Lauf.Ausgabe)
  End Sub

  <Fact>
  Public Sub Ein_Ziel_fuer_zwei_Quellen_gibt_1_zurueck()
    Dim Ordner As String = NeuerOrdner()
    ' A named target is allowed only for a single source; with two sources nothing is written, not
    ' even for the valid ones.
    Dim Lauf = Starte(KleineQuelle(Path.Combine(Ordner, "A.dordalor")), KleineQuelle(Path.Combine(Ordner, "B.dordalor")), Path.Combine(Ordner, "Ziel.mbs"))
    Assert.Equal(1, Lauf.Code)
    Assert.Contains("Eine Zieldatei l", Lauf.Ausgabe)
    Assert.False(File.Exists(Path.Combine(Ordner, "Ziel.mbs")))
  End Sub

  <Fact>
  Public Sub Eine_Quelle_neben_sich_und_in_ein_benanntes_Ziel()
    Dim Ordner As String = NeuerOrdner()
    Dim Quelle As String = KleineQuelle(Path.Combine(Ordner, "Quelle.dordalor"))

    ' Without a target, the .mbs is written beside the source under the same base name.
    Dim Lauf = Starte(Quelle)
    Assert.Equal(0, Lauf.Code)
    Assert.Contains("Quelle.dordalor -> Quelle.mbs, 1 Tabellen, 2 Zeilen", Lauf.Ausgabe)
    Assert.Equal(2, Lies(Path.Combine(Ordner, "Quelle.mbs"), "SELECT * FROM Kunde").Count)

    Lauf = Starte(Quelle, Path.Combine(Ordner, "Benannt.mbs"))
    Assert.Equal(0, Lauf.Code)
    Assert.Equal(2, Lies(Path.Combine(Ordner, "Benannt.mbs"), "SELECT * FROM Kunde").Count)
  End Sub

  <Fact>
  Public Sub Stapel_mit_fehlender_Quelle_wandelt_die_andere_um_und_gibt_1_zurueck()
    Dim Ordner As String = NeuerOrdner()
    ' A missing source is reported but does not stop the batch; the other file is still converted,
    ' and the exit code 1 marks the failure.
    Dim Lauf = Starte(Path.Combine(Ordner, "Fehlt.dordalor"), KleineQuelle(Path.Combine(Ordner, "Da.dordalor")))
    Assert.Equal(1, Lauf.Code)
    Assert.Contains("Fehlt.dordalor: Die Datei ist nicht vorhanden.", Lauf.Ausgabe)
    Assert.Contains("Da.dordalor -> Da.mbs", Lauf.Ausgabe)
    Assert.True(File.Exists(Path.Combine(Ordner, "Da.mbs")))
  End Sub

End Class
