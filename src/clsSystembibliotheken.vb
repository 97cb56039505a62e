''' <summary>
''' Macht die nativen Bibliotheken bereit, die eine Umwandlung braucht.
''' </summary>
Public Class clsSystembibliotheken

  Private Shared ReadOnly _Sperre As New Object
  Private Shared _Bereit As Boolean = False

  ''' <summary>
  ''' Initialises SQLite once a process; a missing library throws with a message for the user.
  ''' </summary>
  Public Shared Sub Bereitstellen()
    SyncLock _Sperre
      If _Bereit Then Exit Sub
      Try
        If clsSQLite.sqlite3_initialize() <> 0 Then
          Throw New Exception("Die SQLite-Bibliothek ließ sich nicht initialisieren.")
        End If
      Catch ex As DllNotFoundException
        Throw New Exception("Die SQLite-Bibliothek (sqlite3) wurde nicht gefunden: " & ex.Message)
      End Try
      _Bereit = True
    End SyncLock
  End Sub

End Class
