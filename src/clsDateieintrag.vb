''' <summary>
''' Ein Eintrag in der Dateiliste. Trägt für die UI-Bindung den Status und
''' gegebenenfalls den Konvertierungsbericht.
''' </summary>
Public Class clsDateieintrag
   ''' <summary>
   ''' The numeric values feed Zustand; a value outside this list is shown as an empty text.
   ''' </summary>
   Public Enum eStatus
      Wartet = 0
      Laeuft = 1
      Fertig = 2
      Fehler = 3
      Abgebrochen = 4
   End Enum

   ''' <summary>
   ''' A new entry starts as waiting until UebernimmErgebnis sets its outcome.
   ''' </summary>
   Private _Status As eStatus = eStatus.Wartet
   Private _Pfad As String = ""
   Private _Groesse As Double = 0
   Private _GroesseZiel As Double = 0
   Private _Ergebnis As String = ""
   Private _Bericht As clsKonvertierungsergebnis = Nothing


   ''' <summary>
   ''' Der gesamte Pfad. Nur fürs Arbeiten in Code gedacht, keine Notwendigkeit den Endanwendern
   ''' einzublenden!
   ''' </summary>
   <ComponentModel.Browsable(False)>
   Public Property Pfad As String
      Get
         Return _Pfad
      End Get
      Set(value As String)
         _Pfad = value
      End Set
   End Property


   ''' <summary>
   ''' Der Dateiname, der immer angezeigt werden soll
   ''' </summary>
   Public ReadOnly Property Datei As String
      Get
         Return System.IO.Path.GetFileName(Pfad)
      End Get
   End Property


   ''' <summary>
   ''' Der Ordner, der immer angezeigt werden soll.
   ''' </summary>
   Public ReadOnly Property Ordner As String
      Get
         Return System.IO.Path.GetDirectoryName(Pfad)
      End Get
   End Property


   ''' <summary>
   ''' Macht sowas wie <c>System.IO.Path.GetFileNameWithoutExtension(Dateipfad) &amp; ".mbs"</c> im Ordner der Quelldatei.
   ''' </summary>
   <ComponentModel.Browsable(False)>
   Public ReadOnly Property Zieldatei As String
      Get
         ' An empty or blank path yields no target, so no file name is built from an empty string.
         If Pfad.Trim() = "" Then
            Return ""
         Else
            ' The target sits beside the source with its extension replaced, e.g.
            ' C:\Daten\kunden.sdf gives C:\Daten\kunden.mbs.
            Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Pfad), System.IO.Path.GetFileNameWithoutExtension(Pfad) & ".mbs")
         End If
      End Get
   End Property


   ''' <summary>
   ''' Die Größe der Dateien (immer in MB ausgeben).
   ''' </summary>
   Public Property Groesse As Double
      Get
         Return _Groesse
      End Get
      Set(value As Double)
         _Groesse = value
      End Set
   End Property


   ''' <summary>
   ''' Die Größe der Dateien (immer in MB ausgeben).
   ''' </summary>
   Public Property GroesseZiel As Double
      Get
         Return _GroesseZiel
      End Get
      Set(value As Double)
         _GroesseZiel = value
      End Set
   End Property

#Region "Status und Ergebnis"

   ''' <summary>
   ''' Enthält den Stand der Konvertierung.
   ''' </summary>
   <ComponentModel.Browsable(False)>
   Public Property Status As eStatus
      Get
         Return _Status
      End Get
      Set(value As eStatus)
         _Status = value
      End Set
   End Property


   ''' <summary>
   ''' Wandelt den Status in einen für die Ausgabe geeigneten Text um.
   ''' </summary>
   Public ReadOnly Property Zustand As String
      Get
         Select Case _Status
            Case eStatus.Wartet : Return "wartet"
            Case eStatus.Laeuft : Return "läuft"
            Case eStatus.Fertig : Return "fertig"
            Case eStatus.Fehler : Return "Fehler"
            Case eStatus.Abgebrochen : Return "abgebrochen"
            Case Else : Return ""
         End Select
      End Get
   End Property


   ''' <summary>
   ''' Die Spalte, die grob das Ergebnis anzeigt.
   ''' </summary>
   Public Property Ergebnis As String
      Get
         Return _Ergebnis
      End Get
      Set(value As String)
         _Ergebnis = value
      End Set
   End Property


   ''' <summary>
   ''' Der Bericht nach der Konvertierung. Wird hier hinterlegt und
   ''' an der entsprechenden Stelle im Programm abgerufen.
   ''' </summary>
   <ComponentModel.Browsable(False)>
   Public Property Bericht As clsKonvertierungsergebnis
      Get
         Return _Bericht
      End Get
      Set(value As clsKonvertierungsergebnis)
         _Bericht = value
      End Set
   End Property

#End Region

   ''' <summary>
   ''' Konstruktor.
   ''' </summary>
   ''' <param name="Dateipfad">Der Dateipfad der Quelldatei.</param>
   Public Sub New(ByVal Dateipfad As String)
      Me.Pfad = Dateipfad
      ' A missing file leaves Groesse at 0 instead of failing the constructor.
      If System.IO.File.Exists(Dateipfad) Then
         ' Bytes are divided by 1,048,576, so 5,242,880 bytes give 5.0 MB.
         Me.Groesse = (New System.IO.FileInfo(Dateipfad).Length) / (1024 * 1024)
      End If
   End Sub

   ''' <summary>
   ''' Ergebnis must not be Nothing, since its members are read at once. The parameter hides the
   ''' property of the same name, so Me.Ergebnis is used below.
   ''' </summary>
   Public Sub UebernimmErgebnis(ByVal Ergebnis As clsKonvertierungsergebnis)
      Bericht = Ergebnis
      ' Same byte-to-MB conversion as Groesse: 3,145,728 bytes give 3.0.
      GroesseZiel = (Ergebnis.GroesseZiel) / (1024 * 1024)
      ' Erfolgreich takes precedence over Abgebrochen; a result that is neither successful nor
      ' aborted counts as an error.
      Status = If(Ergebnis.Erfolgreich, eStatus.Fertig, If(Ergebnis.Abgebrochen, eStatus.Abgebrochen, eStatus.Fehler))
      ' The abort text is checked first, so it replaces any Fehlermeldung.
      If Ergebnis.Abgebrochen Then
         Me.Ergebnis = "Abgebrochen, keine Zieldatei angelegt."
      ElseIf Not Ergebnis.Erfolgreich Then
         Me.Ergebnis = Ergebnis.Fehlermeldung
      Else
         ' N0 uses the current culture, so 12345 rows show as "12,345" or "12.345".
         Me.Ergebnis = Ergebnis.Tabellen.ToString("N0") & " Tabellen, " & Ergebnis.Zeilen.ToString("N0") & " Zeilen, " & Ergebnis.Indizes.ToString("N0") & " Indizes, " & Ergebnis.Dauer.TotalSeconds.ToString("N1") & " s"
      End If
   End Sub
End Class
