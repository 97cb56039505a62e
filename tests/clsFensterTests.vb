Imports System.IO
Imports System.Windows.Forms
Imports AlteNor
Imports Xunit

''' <summary>
''' Das Fenster frmHaupt unter Xvfb: Knöpfe per PerformClick, Ablegen über OnDragDrop.
''' </summary>
Public Class clsFensterTests

  ''' <summary>
  ''' The real form, shown, with OnDragDrop opened to the tests as a drop from a file manager
  ''' reaches it.
  ''' </summary>
  Private Class clsFenster
    Inherits frmHaupt

    ''' <summary>
    ''' Showing the form and pumping messages once lets its start-up handling finish before a test
    ''' clicks or drops anything.
    ''' </summary>
    Public Sub New()
      Show()
      Application.DoEvents()
    End Sub

    Public Sub LegeAb(ParamArray Dateien As String())
      ' The paths arrive as a string array under DataFormats.FileDrop, with Copy both allowed and
      ' chosen; they need not exist, since the drop tests pass files that are never written.
      OnDragDrop(New DragEventArgs(New DataObject(DataFormats.FileDrop, Dateien), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    Public Function Knopf(Name As String) As ToolStripItem
      ' Controls.Find also searches nested controls; Items(Name) looks the button up by its Name,
      ' not its caption.
      Return CType(Controls.Find("toolLeiste", True)(0), ToolStrip).Items(Name)
    End Function

    Public ReadOnly Property Stand As String
      Get
        ' The status label that tests compare with texts such as '2 Dateien aufgenommen'.
        Return CType(Controls.Find("statusLeiste", True)(0), StatusStrip).Items("lblStand").Text
      End Get
    End Property

    Public Function Raster(Name As String) As DataGridView
      Return CType(Controls.Find(Name, True)(0), DataGridView)
    End Function

    Public Function Eintraege() As List(Of clsDateieintrag)
      ' Maps each grid row back to the clsDateieintrag it is bound to, in display order.
      Return Raster("gridDateien").Rows.Cast(Of DataGridViewRow).Select(Function(Zeile) CType(Zeile.DataBoundItem, clsDateieintrag)).ToList()
    End Function

    Public Function Namen() As String()
      ' File names without folders, as the assertions expect.
      Return Eintraege().Select(Function(Eintrag) Eintrag.Datei).ToArray()
    End Function

    Public Sub WarteBis(Bedingung As Func(Of Boolean))
      ' Polls for up to 60 seconds, pumping messages every 10 ms so results reported to the form
      ' thread can arrive; on timeout it returns quietly and the test's asserts fail instead.
      Dim Frist As Date = Date.Now.AddSeconds(60)
      Do Until Bedingung() OrElse Date.Now > Frist
        Application.DoEvents()
        Threading.Thread.Sleep(10)
      Loop
    End Sub

  End Class

  <Fact>
  Public Sub Start_mit_Dateien_zeigt_beide_mit_Groesse()
    Dim Ordner As String = NeuerOrdner()
    ' The blob alone is 1572864 bytes, which is 1.5 × 1024 × 1024, so the size column shows 1.5
    ' with one decimal.
    Dim Gross As String = Schreibe(Path.Combine(Ordner, "Gross.dordalor"), "CREATE TABLE T (B image)", "INSERT INTO T VALUES (zeroblob(1572864))")
    Using Fenster As New clsFenster
      ' Takes both files in directly, without going through a drop.
      Fenster.NimmDateienAuf({Gross, KleineQuelle(Path.Combine(Ordner, "Klein.dordalor"))})
      Assert.Equal({"Gross.dordalor", "Klein.dordalor"}, Fenster.Namen())
      ' Formatting 1.5 with N1 in the current culture makes the expected text match whatever
      ' decimal separator that culture uses.
      Assert.Equal(1.5.ToString("N1"), Fenster.Raster("gridDateien").Rows(0).Cells("colGroesse").FormattedValue)
      Assert.Equal("2 Dateien aufgenommen", Fenster.Stand)
    End Using
  End Sub

  <Fact>
  Public Sub Hinzufuegen_nimmt_einen_Pfad_nur_einmal_auf()
    Dim Ordner As String = NeuerOrdner()
    Using Fenster As New clsFenster
      Fenster.NimmDateienAuf({Path.Combine(Ordner, "A.dordalor")})
      ' a.DORDALOR differs from A.dordalor only in case, so it counts as already listed and only B
      ' is added.
      Fenster.NimmDateienAuf({Path.Combine(Ordner, "a.DORDALOR"), Path.Combine(Ordner, "B.mbcex")})
      Assert.Equal({"A.dordalor", "B.mbcex"}, Fenster.Namen())
      Assert.Equal("1 Datei aufgenommen, 1 schon in der Liste", Fenster.Stand)
    End Using
  End Sub

  <Fact>
  Public Sub Ablegen_nimmt_nur_Austauschdateien()
    Dim Ordner As String = NeuerOrdner()
    Using Fenster As New clsFenster
      Fenster.LegeAb(Path.Combine(Ordner, "Liste.txt"))
      Assert.Empty(Fenster.Eintraege())
      Assert.StartsWith("Darunter war keine Austauschdatei", Fenster.Stand)
      ' Of five names, only the three with an exchange extension stay, in drop order; Liste.txt
      ' and the extensionless D are left out.
      Fenster.LegeAb({"A.dordalor", "Liste.txt", "B.mbcx", "C.mbcex", "D"}.Select(Function(Name) Path.Combine(Ordner, Name)).ToArray())
      Assert.Equal({"A.dordalor", "B.mbcx", "C.mbcex"}, Fenster.Namen())
    End Using
  End Sub

  <Fact>
  Public Sub Entfernen_und_Leeren()
    Dim Ordner As String = NeuerOrdner()
    Using Fenster As New clsFenster
      Fenster.NimmDateienAuf({"A.dordalor", "B.dordalor", "C.dordalor"}.Select(Function(Name) Path.Combine(Ordner, Name)).ToArray())
      ' Clearing the selection first makes the middle row the only one removed.
      Fenster.Raster("gridDateien").ClearSelection()
      Fenster.Raster("gridDateien").Rows(1).Selected = True
      Fenster.Knopf("btnEntfernen").PerformClick()
      Assert.Equal({"A.dordalor", "C.dordalor"}, Fenster.Namen())
      Fenster.Knopf("btnLeeren").PerformClick()
      Assert.Empty(Fenster.Eintraege())
      ' Once the list is empty, the status falls back to the idle prompt.
      Assert.Equal("Dateien hinzufügen oder aus dem Explorer hereinziehen", Fenster.Stand)
    End Using
  End Sub

  <Fact>
  Public Sub Umwandeln_meldet_jede_Datei_und_die_Hinweise()
    Dim Ordner As String = NeuerOrdner()
    Dim Kaputt As String = KeineDatenbank(Path.Combine(Ordner, "Kaputt.dordalor"))
    Using Fenster As New clsFenster
      Fenster.NimmDateienAuf({QuelleMitKonflikt(Path.Combine(Ordner, "Konflikt.dordalor")), Kaputt})
      Fenster.Knopf("btnUmwandeln").PerformClick()
      ' Conversion runs in the background, and the convert button turns enabled again when the
      ' batch ends, which is the signal to read results.
      Fenster.WarteBis(Function() Fenster.Knopf("btnUmwandeln").Enabled)

      Dim Eintraege As List(Of clsDateieintrag) = Fenster.Eintraege()
      Assert.Equal("fertig", Eintraege(0).Zustand)
      ' The conflicting table is skipped, so the counts cover only the one table that loaded.
      Assert.StartsWith("1 Tabellen, 1 Zeilen, 0 Indizes", Eintraege(0).Ergebnis)
      Assert.True(Eintraege(0).GroesseZiel > 0)
      Assert.Equal("Fehler", Eintraege(1).Zustand)
      Assert.Equal("Die Datei konnte nicht als SQL-Server-Compact-Datenbank geöffnet werden.", Eintraege(1).Ergebnis)
      ' The skipped table shows up as exactly one note, tagged with its source file name.
      Dim Hinweis As DataGridViewRow = Assert.Single(Fenster.Raster("gridHinweise").Rows.Cast(Of DataGridViewRow))
      Assert.Equal("Konflikt.dordalor", Hinweis.Cells("colHinweisDatei").Value)
      Assert.Equal("Artikel: UNIQUE constraint failed: Artikel.Preis", Hinweis.Cells("colHinweisText").Value)
      Assert.Equal("2 Dateien bearbeitet, 1 gescheitert, 1 Hinweis", Fenster.Stand)
    End Using
  End Sub

  <Fact>
  Public Sub Abbrechen_endet_an_der_Tabellengrenze_ohne_Ziel()
    Dim Ordner As String = NeuerOrdner()
    ' Thirty tables of 20000 rows each keep the conversion running long enough to be cancelled
    ' while it works.
    Dim Anweisungen As New List(Of String) From {"CREATE TABLE T0 (Nr int, Text nvarchar(40))",
      "WITH RECURSIVE Z(Nr) AS (SELECT 1 UNION ALL SELECT Nr + 1 FROM Z WHERE Nr < 20000) INSERT INTO T0 SELECT Nr, 'Zeile ' || Nr FROM Z"}
    For Nummer As Integer = 1 To 29
      Anweisungen.Add("CREATE TABLE T" & Nummer & " AS SELECT * FROM T0")
    Next
    Dim Quelle As String = Schreibe(Path.Combine(Ordner, "Viele.dordalor"), Anweisungen.ToArray())
    Using Fenster As New clsFenster
      Fenster.NimmDateienAuf({Quelle})
      Fenster.Knopf("btnUmwandeln").PerformClick()
      ' Waits until the status reports progress on the file, so the cancel reaches a running
      ' conversion and not an idle form.
      Fenster.WarteBis(Function() Fenster.Stand.StartsWith("Datei 1 von 1"))
      Fenster.Knopf("btnAbbrechen").PerformClick()
      Fenster.WarteBis(Function() Fenster.Knopf("btnUmwandeln").Enabled)

      Assert.Equal("abgebrochen", Fenster.Eintraege()(0).Zustand)
      ' Cancelling mid-run leaves no partial target beside the source.
      Assert.False(File.Exists(Path.Combine(Ordner, "Viele.mbs")))
      Assert.Equal("1 Datei bearbeitet – abgebrochen", Fenster.Stand)
    End Using
  End Sub

End Class
