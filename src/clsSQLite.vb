Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>
''' Die SQLite-Zieldatei (.mbs), angesprochen direkt über die native Bibliothek sqlite3. Text geht
''' als UTF-16 hinein und heraus.
''' </summary>
Public Class clsSQLite
  Implements IDisposable

  ''' <summary>
  ''' Native result codes the class checks: OK after open, prepare and each bind, ROW to keep
  ''' stepping, and DONE as the one successful end of a step loop.
  ''' </summary>
  Private Const SQLITE_OK As Integer = 0
  Private Const SQLITE_ROW As Integer = 100
  Private Const SQLITE_DONE As Integer = 101
  ''' <summary>
  ''' SQLITE_TRANSIENT: SQLite copies a bound text or blob at once.
  ''' </summary>
  Private Shared ReadOnly SQLITE_TRANSIENT As New IntPtr(-1)

  ''' <summary>
  ''' Zero means not open or already closed; after a failed open it may still hold a handle, which
  ''' the constructor's Dispose closes.
  ''' </summary>
  Private _Db As IntPtr = IntPtr.Zero

#Region "sqlite3"

  ''' <summary>
  ''' Friend so clsSystembibliotheken can call it before any connection exists; it returns 0 on
  ''' success.
  ''' </summary>
  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Friend Shared Function sqlite3_initialize() As Integer
  End Function

  ''' <summary>
  ''' CharSet.Unicode hands the path over as UTF-16, matching the 16 variant; the handle comes back
  ''' through Db by reference.
  ''' </summary>
  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Unicode)>
  Private Shared Function sqlite3_open16(Datei As String, ByRef Db As IntPtr) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_close(Db As IntPtr) As Integer
  End Function

  ''' <summary>
  ''' Returns a pointer into SQLite's own memory, so Fehlertext copies the text into a managed
  ''' string straight away.
  ''' </summary>
  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_errmsg16(Db As IntPtr) As IntPtr
  End Function

  ''' <summary>
  ''' Bytes = -1 lets SQLite read the SQL up to its terminator, and with Rest as Zero only the first
  ''' statement of a multi-statement string is compiled; the rest is ignored.
  ''' </summary>
  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Unicode)>
  Private Shared Function sqlite3_prepare16_v2(Db As IntPtr, Sql As String, Bytes As Integer, ByRef Anweisung As IntPtr, Rest As IntPtr) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_step(Anweisung As IntPtr) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_reset(Anweisung As IntPtr) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_clear_bindings(Anweisung As IntPtr) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_finalize(Anweisung As IntPtr) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_bind_null(Anweisung As IntPtr, Index As Integer) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_bind_int64(Anweisung As IntPtr, Index As Integer, Wert As Long) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_bind_double(Anweisung As IntPtr, Index As Integer, Wert As Double) As Integer
  End Function

  ''' <summary>
  ''' Bytes is a byte count, not a character count, which is why Binde passes Text.Length * 2.
  ''' </summary>
  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Unicode)>
  Private Shared Function sqlite3_bind_text16(Anweisung As IntPtr, Index As Integer, Wert As String, Bytes As Integer, Freigabe As IntPtr) As Integer
  End Function

  <DllImport("sqlite3", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function sqlite3_bind_blob(Anweisung As IntPtr, Index As Integer, Wert As Byte(), Bytes As Integer, Freigabe As IntPtr) As Integer
  End Function

#End Region

  ''' <summary>
  ''' Legt die Datei an oder öffnet sie.
  ''' </summary>
  Public Sub New(Datei As String)
    ' The message is read before Dispose because Dispose zeroes _Db, and Fehlertext needs the
    ' handle.
    If sqlite3_open16(Datei, _Db) <> SQLITE_OK Then
      Dim Meldung As String = Fehlertext()
      Dispose()
      Throw New Exception(Meldung)
    End If
  End Sub

  ''' <summary>
  ''' Führt eine Anweisung aus; Zeilen, die sie liefert (etwa von einem PRAGMA), werden verworfen.
  ''' </summary>
  Public Sub Ausfuehren(Sql As String)
    ' Using finalizes the statement even when stepping throws.
    Using Anweisung As clsAnweisung = Vorbereiten(Sql)
      Anweisung.Ausfuehren()
    End Using
  End Sub

  Public Function Vorbereiten(Sql As String) As clsAnweisung
    Dim Anweisung As IntPtr = IntPtr.Zero
    ' Syntax errors and unknown tables fail here, before any row is touched.
    If sqlite3_prepare16_v2(_Db, Sql, -1, Anweisung, IntPtr.Zero) <> SQLITE_OK Then
      Throw New Exception(Fehlertext())
    End If
    ' The statement keeps this connection only to fetch error texts; the caller owns and disposes
    ' it.
    Return New clsAnweisung(Me, Anweisung)
  End Function

  ''' <summary>
  ''' SQLite's own message for the last failure on this connection.
  ''' </summary>
  Private Function Fehlertext() As String
    Return Marshal.PtrToStringUni(sqlite3_errmsg16(_Db))
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    ' The Zero check makes a second Dispose, or one after a failed constructor, do nothing.
    If _Db <> IntPtr.Zero Then
      sqlite3_close(_Db)
      _Db = IntPtr.Zero
    End If
  End Sub

  ''' <summary>
  ''' Eine vorbereitete Anweisung, die für jede Zeile neu gebunden und ausgeführt wird.
  ''' </summary>
  Public Class clsAnweisung
    Implements IDisposable

    ''' <summary>
    ''' Used only to read the connection's message after a failed bind or step.
    ''' </summary>
    Private ReadOnly _Datei As clsSQLite
    Private _Anweisung As IntPtr

    Friend Sub New(Datei As clsSQLite, Anweisung As IntPtr)
      _Datei = Datei
      _Anweisung = Anweisung
    End Sub

    ''' <summary>
    ''' Index counts from 0 over the ? placeholders.
    ''' </summary>
    Public Sub Binde(Index As Integer, Wert As Object)
      ' SQLite numbers parameters from 1, so Index 0 binds the first ?.
      Dim Stelle As Integer = Index + 1
      Dim Ergebnis As Integer
      Select Case True
        ' Select Case True takes the first case that holds, so Nothing and DBNull become NULL
        ' before any type test.
        Case Wert Is Nothing, TypeOf Wert Is DBNull
          Ergebnis = sqlite3_bind_null(_Anweisung, Stelle)
        Case TypeOf Wert Is Boolean
          ' Booleans are stored as the integers 1 and 0.
          Ergebnis = sqlite3_bind_int64(_Anweisung, Stelle, If(CBool(Wert), 1, 0))
        Case TypeOf Wert Is Byte, TypeOf Wert Is Short, TypeOf Wert Is Integer, TypeOf Wert Is Long
          ' Byte, Short and Integer widen to a 64-bit integer without loss.
          Ergebnis = sqlite3_bind_int64(_Anweisung, Stelle, CLng(Wert))
        Case TypeOf Wert Is Single, TypeOf Wert Is Double, TypeOf Wert Is Decimal
          ' Decimal turns into a double, so 12.34 is stored as the nearest binary fraction and
          ' read back with REAL type.
          Ergebnis = sqlite3_bind_double(_Anweisung, Stelle, CDbl(Wert))
        Case TypeOf Wert Is Byte()
          Dim Bytes As Byte() = CType(Wert, Byte())
          Ergebnis = sqlite3_bind_blob(_Anweisung, Stelle, Bytes, Bytes.Length, SQLITE_TRANSIENT)
        Case Else
          Dim Text As String
          If TypeOf Wert Is Date Then
            ' ISO text, which SQLite's date functions read.
            Text = CDate(Wert).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
          ElseIf TypeOf Wert Is Guid Then
            ' With braces: the 38 characters of TEXT(38).
            Text = CType(Wert, Guid).ToString("B")
          Else
            ' Strings pass unchanged; other types, such as Char or an unsigned integer, are bound
            ' as their invariant-culture text.
            Text = Convert.ToString(Wert, CultureInfo.InvariantCulture)
          End If
          ' Length counts UTF-16 code units of two bytes each: for 'Öz' that is 2 × 2 = 4 bytes.
          Ergebnis = sqlite3_bind_text16(_Anweisung, Stelle, Text, Text.Length * 2, SQLITE_TRANSIENT)
      End Select
      ' A failed bind, such as an Index past the last placeholder, raises the connection's
      ' message.
      If Ergebnis <> SQLITE_OK Then Throw New Exception(_Datei.Fehlertext())
    End Sub

    ''' <summary>
    ''' Runs the statement for the bound row and makes it ready for the next one.
    ''' </summary>
    Public Sub Ausfuehren()
      Dim Ergebnis As Integer
      ' Rows the statement returns are stepped past and dropped; the loop stops at DONE or at any
      ' error code.
      Do
        Ergebnis = sqlite3_step(_Anweisung)
      Loop While Ergebnis = SQLITE_ROW
      ' Constraint violations surface here, and their text, for example 'UNIQUE constraint failed:
      ' Artikel.Preis' in the tests, is the connection's message.
      If Ergebnis <> SQLITE_DONE Then Throw New Exception(_Datei.Fehlertext())
      ' Reset rewinds the statement and clear_bindings sets every parameter back to NULL, so a
      ' parameter the next row leaves unbound is NULL rather than the previous row's value.
      sqlite3_reset(_Anweisung)
      sqlite3_clear_bindings(_Anweisung)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      ' Finalize runs once; Zero then marks the statement as released.
      If _Anweisung <> IntPtr.Zero Then
        sqlite3_finalize(_Anweisung)
        _Anweisung = IntPtr.Zero
      End If
    End Sub

  End Class

End Class
