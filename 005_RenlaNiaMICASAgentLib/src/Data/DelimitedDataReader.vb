' Reads a pipe-separated text stream as a forward-only IDataReader in which every field is a
' string. The constructor takes the first line as the column names, lowercased. Each later call to
' Read, or a single ReadLast, loads one data line into the current value list. The typed getters
' then convert the chosen field's text when they are called. Name lookups match the lowercased
' header, so column names are matched without regard to case, and Close or Dispose releases both
' the reader and the stream it was given.
Imports System.IO

Namespace Data
  Public Class DelimitedDataReader
    Implements IDataReader

#Region "  Variables and properties"

    ''' <summary>
    ''' Underlying stream, which this reader closes. Close sets it to Nothing, and that is what
    ''' makes IsClosed report True afterwards.
    ''' </summary>
    Private mobjStream As Stream
    Private mobjStreamReader As StreamReader
    ''' <summary>
    ''' Header names in file order, stored lowercased; the list index is the column ordinal used by
    ''' GetName and GetOrdinal.
    ''' </summary>
    Private mobjColumns As New List(Of String)
    ''' <summary>
    ''' Raw field strings of the current record, replaced on each successful Read or ReadLast. Their
    ''' count follows the current line's pipes, so it can differ from FieldCount.
    ''' </summary>
    Private mobjValues As New List(Of String)
    ''' <summary>
    ''' Set only by the constructor, when there is no stream or the stream is empty; Read and
    ''' ReadLast test this flag.
    ''' </summary>
    Private mblnIsClosed As Boolean = False

    Public ReadOnly Property Depth() As Integer Implements System.Data.IDataReader.Depth
      Get
        Return 0
      End Get
    End Property

    Public ReadOnly Property IsClosed() As Boolean Implements System.Data.IDataReader.IsClosed
      Get
        Return mblnIsClosed OrElse mobjStream Is Nothing
      End Get
    End Property

    Public ReadOnly Property RecordsAffected() As Integer Implements System.Data.IDataReader.RecordsAffected
      Get
        Return -1
      End Get
    End Property

    Public ReadOnly Property FieldCount() As Integer Implements System.Data.IDataRecord.FieldCount
      Get
        ' Counts header columns, not fields in the current line.
        Return mobjColumns.Count
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements System.Data.IDataRecord.Item
      Get
        Return mobjValues(i)
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal name As String) As Object Implements System.Data.IDataRecord.Item
      Get
        Return mobjValues(GetOrdinal(name))
      End Get
    End Property

#End Region

#Region "  Methods"

    ''' <summary>
    ''' The header is read at once, so the first Read returns the first data line. For example, a
    ''' header "ID|Name" gives the columns "id" and "name". A Nothing or empty stream leaves no
    ''' columns and marks the reader closed.
    ''' </summary>
    Public Sub New(ByVal FileStream As Stream)
      If FileStream IsNot Nothing Then
        mobjStream = FileStream
        mobjStreamReader = New StreamReader(mobjStream)
        If Not mobjStreamReader.EndOfStream Then
          GetColumns()
        Else
          mblnIsClosed = True
        End If
      Else
        mblnIsClosed = True
      End If
    End Sub

    Public Sub New(ByVal FileName As String)
      ' File.OpenRead opens the file read-only, and this reader then closes that stream in Close.
      Me.New(File.OpenRead(FileName))
    End Sub

    Private Sub GetColumns()
      Dim Line = mobjStreamReader.ReadLine
      Dim Fields As String()
      If Line IsNot Nothing Then
        ' Splitting on '|' ignores quoting, so "a||b" yields three fields with an empty one in the
        ' middle.
        Fields = Line.Split("|"c)
        For Each Field In Fields
          ' Lowercased to match GetOrdinal, which lowercases the requested name.
          mobjColumns.Add(Field.ToLower)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Appends to mobjValues without clearing it, so callers clear the list first. An empty line
    ''' yields one empty field.
    ''' </summary>
    Private Sub GetValues(ByVal DataLine As String)
      Dim Fields As String()
      Fields = DataLine.Split("|"c)
      For Each Field In Fields
        mobjValues.Add(Field)
      Next
    End Sub

    Public Sub Close() Implements System.Data.IDataReader.Close
      ' The StreamReader is closed before the stream it wraps.
      If mobjStreamReader IsNot Nothing Then mobjStreamReader.Close()
      If mobjStream IsNot Nothing Then mobjStream.Close()
      mobjStreamReader = Nothing
      mobjStream = Nothing
    End Sub

    Public Function GetSchemaTable() As System.Data.DataTable Implements System.Data.IDataReader.GetSchemaTable
      Throw New System.NotImplementedException
    End Function

    Public Function NextResult() As Boolean Implements System.Data.IDataReader.NextResult
      Throw New System.NotImplementedException
    End Function

    Public Function Read() As Boolean Implements System.Data.IDataReader.Read
      If Not mblnIsClosed Then
        Dim Line As String = mobjStreamReader.ReadLine()
        ' At end of stream the previous record's values stay in mobjValues.
        If Line Is Nothing Then
          Return False
        Else
          mobjValues.Clear()
          GetValues(Line)
          Return True
        End If
      End If
      Return False
    End Function

    ''' <summary>
    ''' Reads every remaining line and keeps only the last, so a later Read returns False. If the
    ''' final line read is empty, the method returns False even when earlier lines had data.
    ''' </summary>
    Public Function ReadLast() As Boolean
      Dim Line As String
      Dim LastLine As String = ""
      If Not mblnIsClosed Then
        Do Until mobjStreamReader.EndOfStream
          Line = mobjStreamReader.ReadLine()
          If Line Is Nothing Then Exit Do
          LastLine = Line
        Loop
        If LastLine <> String.Empty Then
          mobjValues.Clear()
          GetValues(LastLine)
          Return True
        Else
          Return False
        End If
      End If
      Return False
    End Function

    Public Function GetName(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetName
      Return mobjColumns(i)
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetDataTypeName
      ' Every column is reported as a string because values are kept as raw text.
      Return "System.String"
    End Function

    Public Function GetFieldType(ByVal i As Integer) As System.Type Implements System.Data.IDataRecord.GetFieldType
      Return GetType(String)
    End Function

    Public Function GetValue(ByVal i As Integer) As Object Implements System.Data.IDataRecord.GetValue
      Return mobjValues(i)
    End Function

    Public Function GetValues(ByVal values() As Object) As Integer Implements System.Data.IDataRecord.GetValues
      ' The caller's array must hold at least as many elements as the current line has fields. The
      ' count returned is that field count, not FieldCount.
      For i As Integer = 0 To mobjValues.Count - 1
        values(i) = mobjValues(i)
      Next
      Return mobjValues.Count
    End Function

    Public Function GetOrdinal(ByVal name As String) As Integer Implements System.Data.IDataRecord.GetOrdinal
      For i As Integer = 0 To mobjColumns.Count - 1
        ' Because both sides are lowercased, "Name" matches a header "NAME". An unknown name
        ' returns -1.
        If mobjColumns(i) = name.ToLower Then Return i
      Next
      Return -1
    End Function

    Public Function GetBoolean(ByVal i As Integer) As Boolean Implements System.Data.IDataRecord.GetBoolean
      ' Values are always strings, so the TryParse branch is the one taken. "true" or "False" in
      ' any case parse normally, "1" gives True, and any other text, including "0" and empty,
      ' gives False.
      If TypeOf GetValue(i) Is String Then
        Dim blnResult As Boolean
        If Boolean.TryParse(GetValue(i).ToString, blnResult) Then
          Return blnResult
        Else
          Select Case GetValue(i).ToString
            Case "1" : Return True
            Case "0" : Return False
            Case Else : Return False
          End Select
        End If
      Else
        Return Convert.ToBoolean(GetValue(i))
      End If
    End Function

    Public Function GetByte(ByVal i As Integer) As Byte Implements System.Data.IDataRecord.GetByte
      Return Convert.ToByte(GetValue(i))
    End Function

    Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements System.Data.IDataRecord.GetBytes
      Throw New System.NotImplementedException
    End Function

    Public Function GetChar(ByVal i As Integer) As Char Implements System.Data.IDataRecord.GetChar
      Throw New System.NotImplementedException
    End Function

    Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements System.Data.IDataRecord.GetChars
      Throw New System.NotImplementedException
    End Function

    Public Function GetGuid(ByVal i As Integer) As System.Guid Implements System.Data.IDataRecord.GetGuid
      ' The Guid constructor parses the text and throws FormatException if it is not in a Guid
      ' layout.
      Dim g As New Guid(GetValue(i).ToString)
      Return g
    End Function

    Public Function GetInt16(ByVal i As Integer) As Short Implements System.Data.IDataRecord.GetInt16
      Return Convert.ToInt16(GetValue(i))
    End Function

    Public Function GetInt32(ByVal i As Integer) As Integer Implements System.Data.IDataRecord.GetInt32
      ' "off" in any case maps to 0. Other text goes through Convert.ToInt32, so "12" gives 12 and
      ' non-numeric text throws.
      If GetValue(i).ToString.ToLower = "off" Then
        Return 0
      Else
        Return Convert.ToInt32(GetValue(i))
      End If
    End Function

    Public Function GetInt64(ByVal i As Integer) As Long Implements System.Data.IDataRecord.GetInt64
      Return Convert.ToInt64(GetValue(i))
    End Function

    Public Function GetFloat(ByVal i As Integer) As Single Implements System.Data.IDataRecord.GetFloat
      Return Convert.ToSingle(GetValue(i))
    End Function

    Public Function GetDouble(ByVal i As Integer) As Double Implements System.Data.IDataRecord.GetDouble
      Return Convert.ToDouble(GetValue(i))
    End Function

    Public Function GetString(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetString
      Return Convert.ToString(GetValue(i))
    End Function

    Public Function GetDecimal(ByVal i As Integer) As Decimal Implements System.Data.IDataRecord.GetDecimal
      Return Convert.ToDecimal(GetValue(i))
    End Function

    Public Function GetDateTime(ByVal i As Integer) As System.DateTime Implements System.Data.IDataRecord.GetDateTime
      ' The literal "null" gives Date.MinValue. Otherwise the text must match the exact layout
      ' with the day before the month and a 24-hour time, or ParseExact throws FormatException.
      If GetValue(i).ToString = "null" Then
        Return Date.MinValue
      Else
        Return DateTime.ParseExact(GetValue(i).ToString, "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
      End If
    End Function

    Public Function GetData(ByVal i As Integer) As System.Data.IDataReader Implements System.Data.IDataRecord.GetData
      Return Me
    End Function

    Public Function IsDBNull(ByVal i As Integer) As Boolean Implements System.Data.IDataRecord.IsDBNull
      ' A Nothing value or the exact lowercase text "null" counts as DB null; "NULL" does not.
      If (GetValue(i) IsNot Nothing AndAlso GetValue(i).ToString <> "null") Then
        Return False
      Else
        Return True
      End If
    End Function

#End Region

#Region "  IDisposable Support"

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' disposedValue turns repeat calls into no-ops, so Close runs at most once through this path
    ''' whichever way it is entered.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If Not Me.disposedValue Then
        If disposing Then

        End If

        Close()
      End If
      Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
    End Sub

#End Region

  End Class
End Namespace
