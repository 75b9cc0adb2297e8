' Replacement for SQL Server Compact 4.0's ADO.NET provider (System.Data.SqlServerCe) that does the
' real work on SQLite through Mono.Data.Sqlite. SqlCeDataReader: rows already read from SQLite and
' typed by their columns' declared SQL CE types; the typed getters also convert from the stored form
' (Guid from text or 16 bytes, Boolean from 0/1, DateTime from ISO text, Int32 from a 64-bit integer).
Namespace System.Data.SqlServerCe

    ''' <summary>
    ''' Serves result sets that are already held in memory: mResults has one ResultSet per
    ''' statement, mResult picks the current set and mRow the current row. mRow starts at -1, so the
    ''' first Read moves it to row 0. NextResult moves to the next set and resets mRow; past the
    ''' last set, Current falls back to an empty set with no columns. Every getter goes through
    ''' GetValue, which needs Read to have returned True. The typed getters throw
    ''' InvalidCastException on DBNull and otherwise convert through SqlCeValues.ConvertTo.
    ''' </summary>
    Public NotInheritable Class SqlCeDataReader
        Inherits DbDataReader

        Friend NotInheritable Class ResultSet
            Public ReadOnly Names As String()
            Public ReadOnly Types As String()
            Public ReadOnly Rows As New List(Of Object())

            Public Sub New(fieldCount As Integer)
                ReDim Names(fieldCount - 1)
                ReDim Types(fieldCount - 1)
            End Sub
        End Class

        Private Shared ReadOnly NoResult As New ResultSet(0)
        Private ReadOnly mResults As List(Of ResultSet)
        Private ReadOnly mRecordsAffected As Integer
        Private mResult As Integer
        Private mRow As Integer = -1
        Private mClosed As Boolean

        Friend Sub New(results As List(Of ResultSet), recordsAffected As Integer)
            mResults = results
            mRecordsAffected = recordsAffected
        End Sub

        Private ReadOnly Property Current As ResultSet
            Get
                If mClosed Then Throw New InvalidOperationException("The reader is closed.")
                Return If(mResult < mResults.Count, mResults(mResult), NoResult)
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Dim result As ResultSet = Current
            If mRow < result.Rows.Count Then mRow += 1
            Return mRow < result.Rows.Count
        End Function

        Public Overrides Function NextResult() As Boolean
            If mClosed Then Throw New InvalidOperationException("The reader is closed.")
            mResult += 1
            mRow = -1
            Return mResult < mResults.Count
        End Function

        Public Overrides Sub Close()
            mClosed = True
        End Sub

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return mClosed
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return Current.Rows.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return Current.Names.Length
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return mRecordsAffected
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides Function GetName(ordinal As Integer) As String
            Return Current.Names(ordinal)
        End Function

        ''' <summary>Case-sensitive match first, then any case; a missing column throws IndexOutOfRangeException.</summary>
        Public Overrides Function GetOrdinal(name As String) As Integer
            Dim names As String() = Current.Names
            Dim index As Integer = Array.IndexOf(names, name)
            If index < 0 Then index = Array.FindIndex(names, Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
            If index < 0 Then Throw New IndexOutOfRangeException(name)
            Return index
        End Function

        ''' <summary>The column's declared type, e.g. nvarchar(100), or "" for an expression.</summary>
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return Current.Types(ordinal)
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Dim declared As Type = SqlCeValues.ColumnType(Current.Types(ordinal))
            If declared IsNot Nothing Then Return declared
            Dim value As Object = Current.Rows.Select(Function(row) row(ordinal)).FirstOrDefault(Function(v) Not TypeOf v Is DBNull)
            Return If(value Is Nothing, GetType(Object), value.GetType())
        End Function

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Dim result As ResultSet = Current
            If mRow < 0 OrElse mRow >= result.Rows.Count Then Throw New InvalidOperationException("No data exists for the row/column.")
            Return result.Rows(mRow)(ordinal)
        End Function

        Public Overrides Function GetValues(values As Object()) As Integer
            Dim count As Integer = Math.Min(values.Length, FieldCount)
            For i As Integer = 0 To count - 1
                values(i) = GetValue(i)
            Next
            Return count
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return TypeOf GetValue(ordinal) Is DBNull
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return [Get](Of String)(ordinal)
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return [Get](Of Boolean)(ordinal)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return [Get](Of Guid)(ordinal)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As DateTime
            Return [Get](Of DateTime)(ordinal)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return [Get](Of Byte)(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return [Get](Of Short)(ordinal)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return [Get](Of Integer)(ordinal)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return [Get](Of Long)(ordinal)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return [Get](Of Double)(ordinal)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return [Get](Of Single)(ordinal)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return [Get](Of Decimal)(ordinal)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return [Get](Of String)(ordinal)(0)
        End Function

        ''' <summary>Copies bytes of the value; with buffer Nothing it returns the value's length.</summary>
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
            Return CopyPart([Get](Of Byte())(ordinal), dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
            Return CopyPart([Get](Of String)(ordinal).ToCharArray(), dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

        ''' <summary>
        ''' In this stub GetSchemaTable always throws NotSupportedException, unlike the SQL Server
        ''' Compact provider's reader, which returns a DataTable describing the columns.
        ''' </summary>
        Public Overrides Function GetSchemaTable() As DataTable
            Throw New NotSupportedException("GetSchemaTable is not provided by this SQL Server Compact replacement.")
        End Function

        Private Function [Get](Of T)(ordinal As Integer) As T
            Dim value As Object = GetValue(ordinal)
            If TypeOf value Is DBNull Then Throw New InvalidCastException("The value of column " & GetName(ordinal) & " is NULL.")
            Return DirectCast(SqlCeValues.ConvertTo(value, GetType(T)), T)
        End Function

        Private Shared Function CopyPart(Of T)(data As T(), dataOffset As Long, buffer As T(), bufferOffset As Integer, length As Integer) As Long
            If buffer Is Nothing Then Return data.Length
            Dim count As Integer = CInt(Math.Max(0, Math.Min(length, data.Length - dataOffset)))
            Array.Copy(data, dataOffset, buffer, bufferOffset, count)
            Return count
        End Function
    End Class

End Namespace
