Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Eine gepackte Austauschdatei (.mbcex, .mbcx): ein ZIP-Archiv, dessen einziger Eintrag die
''' Austauschdatenbank ist.
''' </summary>
Public Class clsAustauscharchiv

  ''' <summary>
  ''' Die Endung der Austauschdatenbank im Archiv, etwa ".dordalor".
  ''' </summary>
  Public Shared Function DatenbankEndung(Archiv As String) As String
    Dim Eintrag As ZipArchiveEntry = OeffneEintrag(Archiv)
    Using Eintrag.Archive
      Return Path.GetExtension(Eintrag.Name)
    End Using
  End Function

  Public Shared Sub Entpacke(Archiv As String, Datenbankdatei As String)
    Dim Eintrag As ZipArchiveEntry = OeffneEintrag(Archiv)
    Using Eintrag.Archive
      Eintrag.ExtractToFile(Datenbankdatei, True)
    End Using
  End Sub

  ''' <summary>
  ''' The caller disposes the entry's Archive.
  ''' </summary>
  Private Shared Function OeffneEintrag(Archiv As String) As ZipArchiveEntry
    Dim Zip As ZipArchive
    Try
      Zip = ZipFile.OpenRead(Archiv)
    Catch ex As InvalidDataException
      Throw New Exception("Die Datei ist kein gepacktes Austauscharchiv: " & ex.Message)
    End Try
    ' Folder entries have an empty Name.
    Dim Eintrag As ZipArchiveEntry = Zip.Entries.FirstOrDefault(Function(oEintrag) oEintrag.Name <> "")
    If Eintrag Is Nothing Then
      Zip.Dispose()
      Throw New Exception("Das Archiv enthält keine Austauschdatenbank.")
    End If
    Return Eintrag
  End Function

End Class
