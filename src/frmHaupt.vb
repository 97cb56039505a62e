' Collects exchange files into a bound list, from a file dialog, drag-and-drop or NimmDateienAuf,
' and converts the ones not yet finished one after another on a background task. StarteStapel asks
' before overwriting targets, locks the controls and sets _Laeuft. FuehreStapelAus then runs each
' file through a new clsKonverter and passes progress, status and skipped-item notices back
' through InOberflaeche. BeendeStapel runs on the UI thread, unlocks the controls and shows a
' summary. _Laeuft, _AbbruchAngefordert and _Konverter are shared between the UI thread and the
' worker; cancelling sets both the flag and the converter's Abbruch.
Option Strict On
Option Explicit On
Option Infer On

Imports System.IO
Imports System.Threading

Partial Public Class frmHaupt

    'Fortschrittsbalken in fester Schrittweite, unabhängig von der Zahl der Tabellen
    Private Const cFortschrittSchritte As Integer = 1000

    ''' <summary>
    ''' Bound to gridDateien; the worker changes Status on these entries, so the grid is refreshed
    ''' explicitly on the UI thread afterwards.
    ''' </summary>
    Private ReadOnly _Dateien As New System.ComponentModel.BindingList(Of clsDateieintrag)
    ''' <summary>
    ''' One row per file and skipped item of the last batch, cleared at each batch start and by
    ''' LeereListe.
    ''' </summary>
    Private ReadOnly _Hinweise As New System.ComponentModel.BindingList(Of clsHinweis)

    ''' <summary>
    ''' Converter of the file now running, kept here only so Abbrechen can reach it; Nothing before
    ''' the first file and after BeendeStapel.
    ''' </summary>
    Private _Konverter As clsKonverter = Nothing
    ''' <summary>
    ''' True from StarteStapel until BeendeStapel; while set, list edits, drops, a second start and
    ''' closing the window are refused.
    ''' </summary>
    Private _Laeuft As Boolean = False
    ''' <summary>
    ''' Set on the UI thread and read by the worker before and after each file; reset at every batch
    ''' start.
    ''' </summary>
    Private _AbbruchAngefordert As Boolean = False
    ''' <summary>
    ''' Set when the user agreed to cancel while closing, so BeendeStapel closes the form once the
    ''' batch has stopped.
    ''' </summary>
    Private _SchliessenNachAbbruch As Boolean = False

    ''' <summary>
    ''' Row type for gridHinweise; the constructor starts both properties as empty strings rather
    ''' than Nothing.
    ''' </summary>
    Private Class clsHinweis

        Public Sub New()
            Datei = ""
            Hinweis = ""
        End Sub

        Public Property Datei As String

        Public Property Hinweis As String

    End Class

    Public Sub New()
        InitializeComponent()

        Me.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)

        ' Progress values are computed against cFortschrittSchritte, so the bar's Maximum must
        ' match it.
        prgFortschritt.Maximum = cFortschrittSchritte

        gridDateien.DataSource = _Dateien
        gridHinweise.DataSource = _Hinweise

        AllowDrop = True

        ' Leaves every button enabled except Abbrechen, and the empty list gets the hint text.
        Call SperreBedienung(False)
        Call ZeigeStand()

    End Sub

    'Dateien, die aus dem Explorer hereingezogen wurden
    Public Sub NimmDateienAuf(Dateien() As String)
        Call FuegeHinzu(Dateien)
    End Sub

    ''' <summary>
    ''' One handler for all toolbar buttons, dispatched by which button raised it.
    ''' </summary>
    Private Sub Menu_Clicked(sender As Object, e As System.EventArgs) Handles btnHinzufuegen.Click, btnEntfernen.Click, btnLeeren.Click, btnUmwandeln.Click, btnAbbrechen.Click

        If sender Is btnHinzufuegen Then
            Call DateienWaehlen()
        ElseIf sender Is btnEntfernen Then
            Call EntferneAuswahl()
        ElseIf sender Is btnLeeren Then
            Call LeereListe()
        ElseIf sender Is btnUmwandeln Then
            Call StarteStapel()
        ElseIf sender Is btnAbbrechen Then
            Call Abbrechen()
        End If

    End Sub

    ''' <summary>
    ''' Delete, F5 and Ctrl+O act like their buttons; the key is consumed even when the button is
    ''' disabled, so during a run Delete never reaches the grid either.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean

        'kleine Kürzel ohne weitere Formularpunkte
        Dim btn As System.Windows.Forms.ToolStripButton = Nothing

        Select Case keyData
            Case Keys.Delete
                btn = btnEntfernen
            Case Keys.F5
                btn = btnUmwandeln
            ' The combined value equals keyData only for exactly Ctrl+O; Ctrl+Shift+O falls
            ' through to the base class.
            Case Keys.O Or Keys.Control
                btn = btnHinzufuegen
        End Select

        If btn IsNot Nothing Then
            If btn.Enabled Then btn.PerformClick()

            ProcessCmdKey = True
        Else
            ProcessCmdKey = MyBase.ProcessCmdKey(msg, keyData)
        End If

    End Function

    Private Sub DateienWaehlen()

        Using Dialog As New OpenFileDialog

            With Dialog
                .Title = "Austauschdateien wählen"
                .Multiselect = True
                .Filter = "MultiBaseCS-Austauschdateien (*.dordalor;*.mbcex)|*.dordalor;*.mbcex|Alle Dateien (*.*)|*.*"
            End With

            ' Cancelling the dialog leaves the list unchanged.
            If Dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Call FuegeHinzu(Dialog.FileNames)

        End Using

    End Sub

    'Nimmt die gewählten Dateien in die Liste auf, doppelte Pfade werden übersprungen
    Private Sub FuegeHinzu(Dateien() As String)

        ' Each path is checked against the list before it is added, so repeats within one call
        ' count too: "a.mbcex" and "A.MBCEX" give "1 Datei aufgenommen, 1 schon in der Liste".
        Dim lNeu As Integer = 0
        Dim lDoppelt As Integer = 0

        For Each sDatei As String In Dateien

            If _Dateien.Any(Function(oEintrag) _
                            String.Equals(oEintrag.Pfad, sDatei, StringComparison.OrdinalIgnoreCase)) Then
                lDoppelt += 1
            Else
                _Dateien.Add(New clsDateieintrag(sDatei))
                lNeu += 1
            End If

        Next

        Call PasseSpaltenAn()

        Dim sMeldung As String = Anzahl(lNeu, "Datei", "Dateien") & " aufgenommen"
        If lDoppelt > 0 Then sMeldung &= ", " & lDoppelt & " schon in der Liste"

        Call ZeigeStand(sMeldung)

    End Sub

    Private Sub EntferneAuswahl()

        If _Laeuft Then Exit Sub

        ' Collected first and removed afterwards, since removing bound rows would change
        ' SelectedRows while it is being enumerated.
        Dim lAuswahl As New List(Of clsDateieintrag)

        For Each oZeile As DataGridViewRow In gridDateien.SelectedRows
            If TypeOf oZeile.DataBoundItem Is clsDateieintrag Then
                lAuswahl.Add(CType(oZeile.DataBoundItem, clsDateieintrag))
            End If
        Next

        For Each oEintrag As clsDateieintrag In lAuswahl
            _Dateien.Remove(oEintrag)
        Next

        Call ZeigeStand()

    End Sub

    Private Sub LeereListe()

        If _Laeuft Then Exit Sub

        _Dateien.Clear()
        _Hinweise.Clear()

        Call ZeigeStand()

    End Sub

    Private Sub Abbrechen()

        If Not _Laeuft Then Exit Sub

        'Der Konverter bricht an der nächsten Tabellengrenze ab
        _AbbruchAngefordert = True

        ' Between files the field can be Nothing; the flag still stops the worker, which checks it
        ' before each file.
        If _Konverter IsNot Nothing Then _Konverter.Abbruch = True

        Call ZeigeStand("Abbruch angefordert, die laufende Tabelle wird noch beendet")

    End Sub

    ''' <summary>
    ''' Only offers Copy for file drops while idle; the extension filter comes later in DragDrop.
    ''' </summary>
    Private Sub frmHaupt_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter

        If _Laeuft Then
            e.Effect = DragDropEffects.None
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub

    Private Sub frmHaupt_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

        If _Laeuft Then Exit Sub
        If Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Exit Sub

        Dim aEintraege() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

        Dim lDateien As New List(Of String)
        For Each sEintrag As String In aEintraege
            'Ordner und andere Dateitypen überspringt die Liste
            Dim sEndung As String = Path.GetExtension(sEintrag).Trim().ToLower()
            If sEndung = ".dordalor" OrElse sEndung = ".mbcex" OrElse sEndung = ".mbcx" Then lDateien.Add(sEintrag)
        Next

        If lDateien.Count = 0 Then
            Call ZeigeStand("Darunter war keine Austauschdatei (.dordalor, .mbcex)")
            Exit Sub
        End If

        Call FuegeHinzu(lDateien.ToArray())

    End Sub

    Private Sub StarteStapel()

        If _Laeuft Then Exit Sub

        'Geprüft wird bei Stapelstart, nicht beim Aufnehmen in die Liste, um Nachläufer fertiger Konvertierungen zu vermeiden
        Dim lOffen As New List(Of clsDateieintrag)(_Dateien.Where(Function(oEintrag) _
                                                                      oEintrag.Status <> clsDateieintrag.eStatus.Fertig))

        If lOffen.Count = 0 Then
            Call ZeigeStand("Nichts zu tun – die Liste ist leer oder alles ist umgewandelt")
            Exit Sub
        End If

        ' Asked before any state changes; answering No leaves the form exactly as it was.
        If Not ZielDateienFreigegeben(lOffen) Then Exit Sub

        _Hinweise.Clear()
        _Laeuft = True
        _AbbruchAngefordert = False

        Call SperreBedienung(True)

        ' Not awaited; the form stays responsive and learns of the end only through BeendeStapel.
        Task.Run(Sub() Call FuehreStapelAus(lOffen))

    End Sub

    'Zielbank und Fehlerlog werden überschrieben, deshalb einmal nachfragen, bevor irgendetwas geschieht
    Private Function ZielDateienFreigegeben(Offen As List(Of clsDateieintrag)) As Boolean

        ' File names of pending targets that already exist; with none, the method returns True
        ' without asking.
        Dim lVorhanden As List(Of String) = Offen.Where(Function(oEintrag) _
                                                            File.Exists(oEintrag.Zieldatei)).Select(Function(oEintrag) _
                                                                                                        Path.GetFileName(oEintrag.Zieldatei)).ToList()

        With lVorhanden

            If .Count = 0 Then Return True

            Dim sDateien As String = "    " & String.Join(vbCrLf & "    ", .Take(10).ToArray())
            ' With 13 existing targets the message lists 10 names and then "und 3 weitere".
            If .Count > 10 Then sDateien &= vbCrLf & "    und " & (.Count - 10) & " weitere"

            Dim sMeldung As String = If(.Count = 1,
                                        "Diese Zieldatei ist bereits vorhanden und wird überschrieben:",
                                        "Diese " & .Count & " Zieldateien sind bereits vorhanden und werden überschrieben:")

            sMeldung &= vbCrLf & vbCrLf & sDateien
            sMeldung &= vbCrLf & vbCrLf & "Fortfahren?"

            Return MessageBox.Show(Me, sMeldung, If(.Count = 1, "Zieldatei überschreiben", "Zieldateien überschreiben"),
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes

        End With

    End Function

    'Arbeitet die Liste nacheinander ab und meldet den Fortschritt an die Oberfläche
    Private Sub FuehreStapelAus(Offen As List(Of clsDateieintrag))

        Dim lBearbeitet As Integer = 0
        Dim lFehler As Integer = 0

        For Each oDatei As clsDateieintrag In Offen

            lBearbeitet += 1

            If _AbbruchAngefordert Then Exit For

            oDatei.Status = clsDateieintrag.eStatus.Laeuft

            Me.InOberflaeche(Sub()
                                 Me.gridDateien.Refresh()
                             End Sub)

            _Konverter = New clsKonverter()

            ' Copied per file so the handler shows this file's number even though lBearbeitet keeps
            ' changing.
            Dim iIndex As Integer = lBearbeitet
            ' Each file gets a new converter and its own handler; controls are touched only
            ' through InOberflaeche.
            AddHandler _Konverter.Fortschritt, Sub(sTabelle As String, lSchritt As Integer, lGesamt As Integer)

                                                   ' Finished files plus the fraction of the current
                                                   ' one, over all files: file 2 of 4 at step 30 of 60
                                                   ' gives (1 + 0.5) / 4 = 0.375, shown as 375 of 1000.
                                                   ' Math.Max keeps a total of zero from dividing by
                                                   ' zero.
                                                   Dim dGesamt As Double = (iIndex - 1 + (lSchritt / Math.Max(lGesamt, 1))) / Offen.Count

                                                   Me.InOberflaeche(Sub()
                                                                        Me.ZeigeStand("Datei " & iIndex & " von " & Offen.Count & " · " & sTabelle)
                                                                        ' Clamped so a step beyond its total cannot push
                                                                        ' Value past Maximum, which the progress bar would
                                                                        ' reject.
                                                                        Me.prgFortschritt.Value = Math.Min(CInt(dGesamt * cFortschrittSchritte), cFortschrittSchritte)
                                                                    End Sub)

                                               End Sub

            ' Runs synchronously on the worker thread; the file's status and the notices follow
            ' from the result.
            Dim oErgebnis As clsKonvertierungsergebnis = _Konverter.Konvertiere(oDatei.Pfad, "")

            oDatei.UebernimmErgebnis(oErgebnis)

            ' A cancelled file is not counted as a failure.
            If Not oErgebnis.Erfolgreich AndAlso Not oErgebnis.Abgebrochen Then lFehler += 1

            'Die Hinweise der Oberfläche in die Hände spielen
            Me.InOberflaeche(Sub()
                                 ' Each loop pass has its own oDatei and oErgebnis, so the queued
                                 ' delegate adds the right file's notices even if it runs after
                                 ' the loop has moved on.
                                 For Each sHinweis In oErgebnis.Uebersprungen
                                     Me._Hinweise.Add(New clsHinweis() With {.Datei = oDatei.Datei, .Hinweis = sHinweis})
                                 Next

                                 Me.gridDateien.Refresh()
                                 Me.PasseSpaltenAn()
                             End Sub)

            If _AbbruchAngefordert Then Exit For

        Next

        ' Captured before queuing, so the summary shows whether the loop ended through a cancel.
        Dim bAbgebrochen As Boolean = _AbbruchAngefordert

        Me.InOberflaeche(Sub()
                             Call Me.BeendeStapel(lBearbeitet, lFehler, bAbgebrochen)
                         End Sub)

    End Sub

    Private Sub BeendeStapel(Bearbeitet As Integer, Fehler As Integer, Abgebrochen As Boolean)

        ' Cleared first, so the Close below passes FormClosing instead of being refused again.
        _Laeuft = False
        _Konverter = Nothing

        Call SperreBedienung(False)

        ' Full even when files failed; only a cancel resets the bar to zero.
        prgFortschritt.Value = If(Abgebrochen, 0, cFortschrittSchritte)

        Dim sMeldung As String = Anzahl(Bearbeitet, "Datei", "Dateien") & " bearbeitet"
        If Fehler > 0 Then sMeldung &= ", " & Fehler & " gescheitert"
        If Abgebrochen Then sMeldung &= " – abgebrochen"
        If _Hinweise.Count > 0 Then sMeldung &= ", " & Anzahl(_Hinweise.Count, "Hinweis", "Hinweise")

        Call ZeigeStand(sMeldung)

        If _SchliessenNachAbbruch Then Me.Close()

    End Sub

    'Bringt Arbeit aus dem Hintergrund auf den rechtmäßigen Thread
    Private Sub InOberflaeche(Was As System.Action)

        ' Without a live window handle the work is dropped, the final BeendeStapel call included.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Exit Sub

        Try
            If Me.InvokeRequired Then
                ' Posted without waiting, so the worker goes on while the UI thread catches up.
                Me.BeginInvoke(Was)
            Else
                Was.Invoke()
            End If
        Catch oFehler As ObjectDisposedException
            'Das Formular ist beim Abbrechen womöglich schon fort
        End Try

    End Sub

    Private Sub ZeigeStand(Optional Text As String = "")

        ' Empty or blank text falls back to a default: the drop hint, or the count and summed
        ' Groesse, e.g. "3 Dateien, 12.3 MB" with the separators of the current culture.
        If Text.Trim() = "" Then
            If _Dateien.Count = 0 Then
                Text = "Dateien hinzufügen oder aus dem Explorer hereinziehen"
            Else
                Text = Anzahl(_Dateien.Count, "Datei", "Dateien") & ", " & _Dateien.Sum(Function(oEintrag) _
                                                                                            oEintrag.Groesse).ToString("N1") & " MB"
            End If
        End If

        lblStand.Text = Text

    End Sub

    Private Shared Function Anzahl(Wert As Integer, Einzahl As String, Mehrzahl As String) As String
        ' Only exactly 1 takes the singular, so zero reads "0 Dateien"; N0 adds thousands
        ' separators.
        Return Wert.ToString("N0") & " " & If(Wert = 1, Einzahl, Mehrzahl)
    End Function

    Private Sub PasseSpaltenAn()
        ' Measures every cell, so the cost grows with the number of rows.
        gridDateien.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
    End Sub

    Private Sub SperreBedienung(Gesperrt As Boolean)

        btnHinzufuegen.Enabled = Not Gesperrt
        btnEntfernen.Enabled = Not Gesperrt
        btnLeeren.Enabled = Not Gesperrt
        btnUmwandeln.Enabled = Not Gesperrt

        ' Always the opposite of the other buttons, so cancelling is possible only while a batch
        ' runs.
        btnAbbrechen.Enabled = Gesperrt

    End Sub

    'Schließt erst, wenn die Arbeit antwortet – laufende Speicherzugriffe sollen nicht in ein weggeworfenes Formular
    Private Sub frmHaupt_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If Not _Laeuft Then Exit Sub

        If MessageBox.Show(Me, "Es läuft noch eine Umwandlung." & vbCrLf & vbCrLf &
                           "Soll sie abgebrochen werden? Das Fenster schließt sich, sobald die laufende Tabelle beendet ist.",
                           "Umwandlung abbrechen", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question) = DialogResult.Yes Then

            _SchliessenNachAbbruch = True

            Call Abbrechen()

        End If

        ' Every close attempt during a run is refused; Yes only requests the cancel, and
        ' BeendeStapel closes the window after the current table.
        e.Cancel = True

    End Sub

End Class
