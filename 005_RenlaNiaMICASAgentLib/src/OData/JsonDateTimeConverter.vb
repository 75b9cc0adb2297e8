' Writes Date values to JSON as a DateTimeOffset, so the output carries an offset. Reads them back
' by parsing the token's text with Date.Parse.
Imports Newtonsoft.Json

Namespace OData
Public Class JsonDateTimeConverter
    Inherits JsonConverter(Of Date)
    Public Overrides Sub WriteJson(writer As JsonWriter, value As Date, serializer As JsonSerializer)
        writer.WriteValue(New DateTimeOffset(value))
    End Sub
    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Date, hasExistingValue As Boolean, serializer As JsonSerializer) As Date
        Return Date.Parse(reader.Value.ToString)
    End Function
End Class
End Namespace
