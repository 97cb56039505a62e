''' <summary>
''' Enthält das Ergebnis einer Konvertierung und liefert einen
''' fertigen, für den Nutzer geeigneten Bericht.
''' </summary>
Public Class clsKonvertierungsergebnis
   Private _Quelle As String = ""
   Private _Ziel As String = ""
   ''' <summary>
   ''' A fresh instance counts as failed until Erfolgreich is set.
   ''' </summary>
   Private _Erfolgreich As Boolean = False
   Private _Fehlermeldung As String = ""
   Private _Abgebrochen As Boolean = False
   Private _Dauer As TimeSpan = TimeSpan.Zero
   Private _Tabellen As Integer = 0
   Private _Zeilen As Long = 0
   Private _Indizes As Integer = 0
   Private _GroesseQuelle As Long = 0
   Private _GroesseZiel As Long = 0
   ''' <summary>
   ''' Created with the instance and exposed read-only, so the list is never Nothing; callers add
   ''' entries to it rather than replacing it.
   ''' </summary>
   Private _Uebersprungen As New List(Of String)

#Region "Eigenschaften"

   ''' <summary>
   ''' Enthält den Pfad der ausgewerteten CE-Datenbank.
   ''' </summary>
   Public Property Quelle As String
      Get
         Return _Quelle
      End Get
      Set(value As String)
         _Quelle = value
      End Set
   End Property


   ''' <summary>
   ''' Enthält den Pfad der geschriebenen Zieldatei.
   ''' </summary>
   Public Property Ziel As String
      Get
         Return _Ziel
      End Get
      Set(value As String)
         _Ziel = value
      End Set
   End Property


   ''' <summary>
   ''' Gibt an, ob die Konvertierung erfolgreich durchgeführt werden konnte.
   ''' </summary>
   Public Property Erfolgreich As Boolean
      Get
         Return _Erfolgreich
      End Get
      Set(value As Boolean)
         _Erfolgreich = value
      End Set
   End Property


   ''' <summary>
   ''' Enthält Fehlermeldungen, sollten welche aufgetreten sein.
   ''' </summary>
   Public Property Fehlermeldung As String
      Get
         Return _Fehlermeldung
      End Get
      Set(value As String)
         _Fehlermeldung = value
      End Set
   End Property


   ''' <summary>
   ''' Gibt an, ob der Job abgebrochen wurde.
   ''' </summary>
   Public Property Abgebrochen As Boolean
      Get
         Return _Abgebrochen
      End Get
      Set(value As Boolean)
         _Abgebrochen = value
      End Set
   End Property


   ''' <summary>
   ''' Die Dauer der Konvertierung.
   ''' </summary>
   Public Property Dauer As TimeSpan
      Get
         Return _Dauer
      End Get
      Set(value As TimeSpan)
         _Dauer = value
      End Set
   End Property


   ''' <summary>
   ''' Die Anzahl der konvertierten Tabellen.
   ''' </summary>
   Public Property Tabellen As Integer
      Get
         Return _Tabellen
      End Get
      Set(value As Integer)
         _Tabellen = value
      End Set
   End Property


   ''' <summary>
   ''' Die Anzahl der exportierten Zeilen.
   ''' </summary>
   Public Property Zeilen As Long
      Get
         Return _Zeilen
      End Get
      Set(value As Long)
         _Zeilen = value
      End Set
   End Property


   ''' <summary>
   ''' Die Anzahl der in der Zieldatei definierten Indizes.
   ''' </summary>
   Public Property Indizes As Integer
      Get
         Return _Indizes
      End Get
      Set(value As Integer)
         _Indizes = value
      End Set
   End Property


   ''' <summary>
   ''' Die Größe der Quelldatei in Bytes.
   ''' </summary>
   Public Property GroesseQuelle As Long
      Get
         Return _GroesseQuelle
      End Get
      Set(value As Long)
         _GroesseQuelle = value
      End Set
   End Property


   ''' <summary>
   ''' Die Größe der Zieldatei in Bytes.
   ''' </summary>
   Public Property GroesseZiel As Long
      Get
         Return _GroesseZiel
      End Get
      Set(value As Long)
         _GroesseZiel = value
      End Set
   End Property


   ''' <summary>
   ''' Gibt zurück, welche Inhalte ausgelassen wurden.
   ''' </summary>
   Public ReadOnly Property Uebersprungen As List(Of String)
      Get
         Return _Uebersprungen
      End Get
   End Property

#End Region

   ''' <summary>
   ''' Liefert die verständliche Erklärung der Konvertierung.
   ''' </summary>
   Public Overrides Function ToString() As String
      ' Every unsuccessful result, aborted ones included, is reduced to file name and
      ' Fehlermeldung. Counts are left out, and the text after the colon is empty if no message
      ' was set.
      If Not Erfolgreich Then
         Return System.IO.Path.GetFileName(Quelle) & ": " & Fehlermeldung
      Else
         Dim Bericht As New System.Text.StringBuilder
         Bericht.Append(System.IO.Path.GetFileName(Quelle))
         Bericht.Append(" -> ")
         Bericht.Append(System.IO.Path.GetFileName(Ziel))
         ' N0 groups digits by the current culture, e.g. 1234 tables show as "1,234" or "1.234".
         Bericht.Append(", " & Tabellen.ToString("N0") & " Tabellen")
         Bericht.Append(", " & Zeilen.ToString("N0") & " Zeilen")
         Bericht.Append(", " & Indizes.ToString("N0") & " Indizes")
         ' N1 rounds to one decimal, so 12.34 seconds show as "12.3 s".
         Bericht.Append(", " & Dauer.TotalSeconds.ToString("N1") & " s")
         ' Sizes are shown only when a source size was set. / divides as Double, so 3,145,728
         ' bytes show as "3.0 MB".
         If GroesseQuelle > 0 Then
            Bericht.Append(", " & (GroesseQuelle / (1024 * 1024)).ToString("N1") & " MB" &
                                  " -> " & (GroesseZiel / (1024 * 1024)).ToString("N1") & " MB")
         End If
         ' Only the number of skipped items goes into the text; their names stay in Uebersprungen.
         If Uebersprungen.Count > 0 Then Bericht.Append(", " & Uebersprungen.Count & "x übersprungen")
         Return Bericht.ToString
      End If
   End Function
End Class
