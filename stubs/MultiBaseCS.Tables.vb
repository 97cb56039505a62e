' Stand-in for the maker's table definitions (NORNERIO.MultiBaseCS.Tables), which no registry
' serves. The definitions come from MultiBaseCS.Tabellen.txt beside this assembly: one line a
' field, Tabelle;Feld;Typ, Typ a .NET type name such as System.Double.
Imports System.IO

Namespace NORNERIO.MultiBaseCS.Tables

   Public Class clsTables

      Private ReadOnly _Tabellen As New Dictionary(Of String, clsTable)(StringComparer.OrdinalIgnoreCase)

      Public Sub New()
         Dim Datei As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MultiBaseCS.Tabellen.txt")
         For Each Zeile As String In File.ReadAllLines(Datei)
            Dim Teile As String() = Zeile.Split(";"c)
            If Teile.Length <> 3 Then Continue For
            If Not _Tabellen.ContainsKey(Teile(0).Trim) Then _Tabellen.Add(Teile(0).Trim, New clsTable)
            _Tabellen(Teile(0).Trim).Fields.Liste.Add(New clsField(Teile(1).Trim, Type.GetType(Teile(2).Trim, False, True)))
         Next
      End Sub

      ''' <summary>
      ''' Nothing for an unknown table.
      ''' </summary>
      Public Function TableByName(Name As String) As clsTable
         Dim Tabelle As clsTable = Nothing
         _Tabellen.TryGetValue(Name, Tabelle)
         Return Tabelle
      End Function

   End Class

   Public Class clsTable

      Private ReadOnly _Fields As New clsFields

      Public ReadOnly Property Fields As clsFields
         Get
            Return _Fields
         End Get
      End Property

   End Class

   Public Class clsFields

      Private ReadOnly _Liste As New List(Of clsField)

      Friend ReadOnly Property Liste As List(Of clsField)
         Get
            Return _Liste
         End Get
      End Property

      Public ReadOnly Property Count As Integer
         Get
            Return _Liste.Count
         End Get
      End Property

      Public Function Field(Index As Integer) As clsField
         Return _Liste(Index)
      End Function

   End Class

   Public Class clsField

      Private ReadOnly _FieldName As String
      Private ReadOnly _DataType As Type

      Friend Sub New(FieldName As String, DataType As Type)
         _FieldName = FieldName
         _DataType = DataType
      End Sub

      Public ReadOnly Property FieldName As String
         Get
            Return _FieldName
         End Get
      End Property

      ''' <summary>
      ''' Nothing when the type name is unknown.
      ''' </summary>
      Public ReadOnly Property DataType As Type
         Get
            Return _DataType
         End Get
      End Property

   End Class

End Namespace
