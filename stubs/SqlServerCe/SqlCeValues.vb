' Replacement for SQL Server Compact 4.0's ADO.NET provider (System.Data.SqlServerCe) that does the
' real work on SQLite through Mono.Data.Sqlite. SqlCeValues: how SQL CE values are stored in SQLite
' and typed again when read.
'   Guid     -> lower-case text "xxxxxxxx-xxxx-..." (uniqueidentifier columns are created COLLATE NOCASE,
'               so quoted literals of either case match)
'   DateTime -> text "yyyy-MM-dd HH:mm:ss.fff" (sorts and compares in time order; GETDATE() gives the same form)
'   Boolean  -> integer 0/1; an enum -> its integer; Byte() -> blob; Decimal -> real
' Read back, a value is typed by its column's declared type: uniqueidentifier -> Guid, bit -> Boolean,
' datetime -> DateTime, int/integer -> Int32, tinyint -> Byte, smallint -> Int16, bigint -> Int64,
' float -> Double, real -> Single, numeric/decimal/money -> Decimal, image/varbinary/binary -> Byte(),
' nvarchar/nchar/ntext/varchar/char/text -> String. Expressions (COUNT(*), last_insert_rowid()) keep
' SQLite's Int64/Double/String/Byte().
Namespace System.Data.SqlServerCe

    Friend Module SqlCeValues

        Friend Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

        Private ReadOnly ColumnTypes As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase) From {
            {"uniqueidentifier", GetType(Guid)}, {"guid", GetType(Guid)},
            {"bit", GetType(Boolean)}, {"bool", GetType(Boolean)}, {"boolean", GetType(Boolean)},
            {"datetime", GetType(DateTime)}, {"datetime2", GetType(DateTime)}, {"smalldatetime", GetType(DateTime)}, {"date", GetType(DateTime)},
            {"int", GetType(Integer)}, {"integer", GetType(Integer)}, {"tinyint", GetType(Byte)},
            {"smallint", GetType(Short)}, {"bigint", GetType(Long)},
            {"float", GetType(Double)}, {"double", GetType(Double)}, {"real", GetType(Single)},
            {"numeric", GetType(Decimal)}, {"decimal", GetType(Decimal)}, {"money", GetType(Decimal)},
            {"image", GetType(Byte())}, {"varbinary", GetType(Byte())}, {"binary", GetType(Byte())}, {"blob", GetType(Byte())},
            {"nvarchar", GetType(String)}, {"nchar", GetType(String)}, {"ntext", GetType(String)},
            {"varchar", GetType(String)}, {"char", GetType(String)}, {"text", GetType(String)}}

        ''' <summary>The .NET type of a declared column type such as "nvarchar(50)"; Nothing when unknown or empty.</summary>
        Friend Function ColumnType(declaredType As String) As Type
            Dim name As String = If(declaredType, "")
            Dim cut As Integer = name.IndexOf("("c)
            If cut >= 0 Then name = name.Substring(0, cut)
            Dim result As Type = Nothing
            ColumnTypes.TryGetValue(name.Trim().Trim("["c, "]"c, """"c), result)
            Return result
        End Function

        ''' <summary>A parameter value in the form it is stored in SQLite.</summary>
        Friend Function ToStorage(value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If TypeOf value Is Guid Then Return DirectCast(value, Guid).ToString("D")
            If TypeOf value Is DateTime Then Return DirectCast(value, DateTime).ToString(DateFormat, CultureInfo.InvariantCulture)
            If TypeOf value Is Boolean Then Return If(DirectCast(value, Boolean), 1L, 0L)
            If TypeOf value Is [Enum] Then Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
            If TypeOf value Is Decimal Then Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            If TypeOf value Is Char Then Return value.ToString()
            If TypeOf value Is Byte() OrElse Type.GetTypeCode(value.GetType()) <> TypeCode.Object Then Return value
            Return value.ToString()
        End Function

        ''' <summary>A stored value typed by its column's declared type; left as read when it does not convert.</summary>
        Friend Function FromStorage(value As Object, declaredType As String) As Object
            Try
                Return ConvertTo(value, ColumnType(declaredType))
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Return value
            End Try
        End Function

        ''' <summary>Converts a non-null value to target (Nothing: unchanged).</summary>
        Friend Function ConvertTo(value As Object, target As Type) As Object
            If target Is Nothing OrElse TypeOf value Is DBNull OrElse target.IsInstanceOfType(value) Then Return value

            If target Is GetType(Guid) Then
                If TypeOf value Is String Then Return Guid.Parse(DirectCast(value, String))
                If TypeOf value Is Byte() AndAlso DirectCast(value, Byte()).Length = 16 Then Return New Guid(DirectCast(value, Byte()))
                Throw New InvalidCastException("A " & value.GetType().Name & " is not a Guid.")
            End If

            If target Is GetType(Boolean) AndAlso TypeOf value Is String Then
                Dim text As String = DirectCast(value, String).Trim()
                If text = "1" Then Return True
                If text = "0" Then Return False
                Return Boolean.Parse(text)
            End If

            If target Is GetType(DateTime) AndAlso TypeOf value Is String Then
                Return DateTime.Parse(DirectCast(value, String), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces)
            End If

            If target Is GetType(Byte()) Then
                If TypeOf value Is String Then Return Encoding.UTF8.GetBytes(DirectCast(value, String))
                If TypeOf value Is Guid Then Return DirectCast(value, Guid).ToByteArray()
                Throw New InvalidCastException("A " & value.GetType().Name & " is not binary data.")
            End If

            If target Is GetType(String) Then
                If TypeOf value Is Guid Then Return DirectCast(value, Guid).ToString("D")
                If TypeOf value Is DateTime Then Return DirectCast(value, DateTime).ToString(DateFormat, CultureInfo.InvariantCulture)
                If TypeOf value Is Byte() Then Return Encoding.UTF8.GetString(DirectCast(value, Byte()))
            End If

            Return Convert.ChangeType(value, target, CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
