' Starts either the window interface or a console batch conversion, depending on the command line.
' With no arguments, or with "-gui" anywhere, the form opens and any other arguments become files
' for its list. Otherwise the process attaches to the caller's console, converts each source file
' in turn and returns the number of failed conversions as its exit code.
Imports System.Runtime.InteropServices

Module mdlMain

    ''' <summary>
    ''' Passed to AttachConsole, where -1 selects the console of the parent process.
    ''' </summary>
    Private Const cKonsoleDesAufrufers As Integer = -1

    'Die Anwendung ist WinExe (kein Konsolenfenster), ersatzweise klinken
    'wir uns in die Konsole ein, wenn für die Oberfläche keine Argumente
    'stehen.
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function AttachConsole(ByVal dwProcessId As Integer) As Boolean
    End Function

    ''' <summary>
    ''' WinForms needs a single-threaded apartment on the thread that runs Application.Run.
    ''' </summary>
    <STAThread>
    Public Function Main() As Integer

        Dim asCmdArgs As String() = Environment.GetCommandLineArgs()
        ' Index 0 holds the program path, so a length of 1 means no user arguments.
        If asCmdArgs.Length <= 1 Then
            StarteOberflaeche(New String() {})
            Return 0
        End If

        Dim lArguments As String() = asCmdArgs.Skip(1).ToArray()

        'Eine oder mehrere Dateien in die Oberfläche geben
        If lArguments.Any(Function(sArgument) sArgument.Trim().ToLower() = "-gui") Then
            StarteOberflaeche(lArguments.Where(Function(sArgument) sArgument.Trim().ToLower() <> "-gui").ToArray())
            Return 0
        End If

        'Ohne die Oberfläche, also im Konsolenbetrieb, hängen wir uns an eine
        'Konsole (ggfs. die des Aufrufers), um Hilfe und Fortschritt zu zeigen.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then AttachConsole(cKonsoleDesAufrufers)

        ' The return value of Main becomes the process exit code.
        Return StapelUmwandeln(lArguments)

    End Function

    Private Sub StarteOberflaeche(ByVal Dateien As String())

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim frmHaupt As New frmHaupt()
        ' NimmDateienAuf is called only when files are given, so a plain start shows an empty
        ' list.
        If Dateien IsNot Nothing AndAlso Dateien.Length > 0 Then
            frmHaupt.NimmDateienAuf(Dateien)
        End If
        Application.Run(frmHaupt)

    End Sub

    ''' <summary>
    ''' Arguments are sorted by extension. A help switch returns 0 at once, and an unknown extension
    ''' returns 1 before anything is converted. If several .mbs arguments appear, the last one wins.
    ''' For "a.dordalor b.mbcx" there are two sources and no target.
    ''' </summary>
    Private Function StapelUmwandeln(ByVal Argumente As String()) As Integer

        Dim lQuellen As New List(Of String)
        Dim sZiel As String = ""
        Dim lFehler As Integer = 0

        For Each sArgument As String In Argumente
            Dim sBereinigt As String = sArgument.Trim().ToLower()
            If sBereinigt = "-?" OrElse sBereinigt = "/?" OrElse sBereinigt = "-h" OrElse sBereinigt = "--help" Then
                ZeigeHilfe()
                Return 0
            End If
            Select Case IO.Path.GetExtension(sArgument).Trim().ToLower()
                Case ".dordalor", ".mbcex", ".mbcx"
                    lQuellen.Add(sArgument.Trim())
                Case ".mbs"
                    sZiel = sArgument.Trim()
                Case Else
                    Console.WriteLine("Unbekanntes Argument: " & sArgument)
                    Return 1
            End Select
        Next

        If lQuellen.Count = 0 Then
            ZeigeHilfe()
            Return 1
        End If

        ' A single target name cannot serve several sources. An empty target lets the converter
        ' choose one per source.
        If lQuellen.Count > 1 AndAlso sZiel.Trim() <> "" Then
            Console.WriteLine("Eine Zieldatei lässt sich nur für eine einzelne Quelldatei angeben.")
            Return 1
        End If

        For Each sQuelle As String In lQuellen
            Dim konverter As New clsKonverter()
            ' vbCr jumps back to the start of the line, so each progress line overwrites the one
            ' before. PadRight(40) covers what is left of a longer previous table name.
            AddHandler konverter.Fortschritt, Sub(sTabelle As String, lNummer As Integer, lGesamt As Integer) Console.Write(vbCr & "  " & lNummer & "/" & lGesamt & " " & sTabelle.PadRight(40))
            Dim oErgebnis As clsKonvertierungsergebnis = konverter.Konvertiere(sQuelle, sZiel)
            Console.WriteLine()
            Console.WriteLine(oErgebnis.ToString())
            For Each sTabelle As String In oErgebnis.Uebersprungen
                Console.WriteLine("  übersprungen: " & sTabelle)
            Next
            ' For three sources with one failure, the result is 1.
            If Not oErgebnis.Erfolgreich Then lFehler += 1
        Next

        Return lFehler

    End Function

    Private Sub ZeigeHilfe()
        Console.WriteLine("DORDALOR-Konverter - wandelt MultiBaseCS-Austauschdateien nach SQLite um.")
        Console.WriteLine()
        Console.WriteLine("  DORDALOR-Konverter.exe                        Oberfläche öffnen")
        Console.WriteLine("  DORDALOR-Konverter.exe -gui <Datei> ...       Oberfläche mit Dateien in der Liste")
        Console.WriteLine("  DORDALOR-Konverter.exe <Quelle.dordalor>          neben die Quelle umwandeln")
        Console.WriteLine("  DORDALOR-Konverter.exe <Quelle.dordalor> <Ziel.mbs>")
        Console.WriteLine("  DORDALOR-Konverter.exe <Datei1> <Datei2> ...  Stapel")
        Console.WriteLine()
        Console.WriteLine("Quellformate: .dordalor, .mbcex, .mbcx")
        Console.WriteLine("Rückgabewert: 0, wenn alle Dateien durchliefen, sonst die Anzahl der gescheiterten.")
    End Sub

End Module
