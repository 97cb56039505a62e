Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' Legt Quelldateien an, liest Zieldateien und startet das Programm wie ein Nutzer.
''' </summary>
Module mdlHilfen

  Function NeuerOrdner() As String
    Dim Ordner As String = Path.Combine(Path.GetTempPath, "AlteNor-Test-" & Guid.NewGuid.ToString("N"))
    Directory.CreateDirectory(Ordner)
    Return Ordner
  End Function

  ''' <summary>
  ''' Runs the statements in the SQLite file, which stands for an exchange database here.
  ''' </summary>
  Function Schreibe(Datei As String, ParamArray Anweisungen As String()) As String
    Using Verbindung As New SqliteConnection("Data Source=" & Datei)
      Verbindung.Open()
      For Each Anweisung As String In Anweisungen
        Using Befehl As New SqliteCommand(Anweisung, Verbindung)
          Befehl.ExecuteNonQuery()
        End Using
      Next
    End Using
    Return Datei
  End Function

  Function Lies(Datei As String, Sql As String) As List(Of Object())
    Dim Zeilen As New List(Of Object())
    Using Verbindung As New SqliteConnection("Data Source=" & Datei & ";FailIfMissing=True")
      Verbindung.Open()
      Using Befehl As New SqliteCommand(Sql, Verbindung), Leser As SqliteDataReader = Befehl.ExecuteReader()
        While Leser.Read()
          Dim Werte(Leser.FieldCount - 1) As Object
          Leser.GetValues(Werte)
          Zeilen.Add(Werte)
        End While
      End Using
    End Using
    Return Zeilen
  End Function

  ''' <summary>
  ''' A small source with one table Kunde of two rows.
  ''' </summary>
  Function KleineQuelle(Datei As String) As String
    Return Schreibe(Datei, "CREATE TABLE Kunde (Nr int PRIMARY KEY, Name nvarchar(50))", "INSERT INTO Kunde VALUES (1, 'Meier'), (2, 'Huber')")
  End Function

  ''' <summary>
  ''' A text file under the name of an exchange database.
  ''' </summary>
  Function KeineDatenbank(Datei As String) As String
    File.WriteAllText(Datei, "Dies ist keine Datenbank, sondern ein Text, der lang genug für einen Kopf ist.")
    Return Datei
  End Function

  ''' <summary>
  ''' Artikel is declared in MultiBaseCS.Tabellen.txt with Preis as System.Double, so "1.5" and
  ''' "1.50" meet in the target's key and the table is skipped; Lager converts.
  ''' </summary>
  Function QuelleMitKonflikt(Datei As String) As String
    Return Schreibe(Datei, "CREATE TABLE Artikel (Preis nvarchar(20) PRIMARY KEY)", "INSERT INTO Artikel VALUES ('1.5'), ('1.50')",
                    "CREATE TABLE Lager (Nr int)", "INSERT INTO Lager VALUES (1)")
  End Function

  ''' <summary>
  ''' Runs the built program under Mono as a user does.
  ''' </summary>
  Function Starte(ParamArray Argumente As String()) As (Code As Integer, Ausgabe As String)
    Dim Programm As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DORDALOR-Konverter.exe")
    Dim Info As New ProcessStartInfo("mono", """" & Programm & """ " & String.Join(" ", Argumente.Select(Function(sArgument) """" & sArgument & """"))) With {
      .UseShellExecute = False, .RedirectStandardOutput = True}
    Using Prozess As Process = Process.Start(Info)
      Dim Ausgabe As String = Prozess.StandardOutput.ReadToEnd()
      Prozess.WaitForExit()
      Return (Prozess.ExitCode, Ausgabe)
    End Using
  End Function

End Module
