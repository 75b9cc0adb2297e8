' Stores request parameters in a hashtable keyed by the lowercased field name, so adds, removals
' and lookups ignore case and a repeated field replaces the earlier entry.
Namespace Protocols.Http
Public Class RequestParameterCollection
  Inherits Hashtable
  Public Overloads Sub Add(Name As String, Value As String)
    Me.Add(New RequestParameter(Name, Value))
  End Sub
  Public Overloads Sub Add(Header As RequestParameter)
    ' An existing field is overwritten, where Hashtable.Add would throw on the duplicate key.
    If Me.Contains(Header.Field.ToLower) Then
      MyBase.Item(Header.Field.ToLower) = Header
    Else
      MyBase.Add(Header.Field.ToLower, Header)
    End If
  End Sub

  Public Overloads Sub Remove(Field As String)
    MyBase.Remove(Field.ToLower)
  End Sub
  Public Function [Get](Field As String) As String
    If Me.Contains(Field.ToLower) Then
      ' Item lowercases the field again, so "Content-Type" finds "content-type".
      Return Me.Item(Field).Value
    Else
      Return ""
    End If
  End Function

  Default Public Overloads Property Item(Field As String) As RequestParameter
    Get
      Return MyBase.Item(Field.ToLower)
    End Get
    Set(value As RequestParameter)
      Me.Add(value)
    End Set
  End Property
End Class
End Namespace
