' Reads typed column values from a data reader row by column name, turning missing columns and
' database nulls into fixed defaults so entity constructors can read rows without their own
' checks. Each getter probes the column with FieldExists, then looks up the ordinal again and
' reads it with the matching typed call.
Imports System.Data.Common
Imports System.Runtime.CompilerServices

Namespace Data
Public Class DataHelper
#Region "Constructors"
    Public Sub New()
    End Sub

#End Region

#Region "Private Methods"

#End Region

    ''' <summary>
    ''' A missing column and a null both give an empty string, so callers cannot tell an absent
    ''' value from a blank one.
    ''' </summary>
    Public Shared Function GetString(objReader As IDataReader, FieldName As String) As String
        If FieldExists(objReader, FieldName) Then
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            If objReader.IsDBNull(objOrdinal) Then
                Return ""
            End If
            Return objReader.GetString(objOrdinal)
        End If
        Return ""
    End Function

    Public Shared Function GetBoolean(objReader As IDataReader, FieldName As String) As Boolean
        If FieldExists(objReader, FieldName) Then
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            If objReader.IsDBNull(objOrdinal) Then
                Return False
            End If
            Return objReader.GetBoolean(objOrdinal)
        End If
        Return False
    End Function

    ''' <summary>
    ''' A missing column or a null gives Nothing, which for a Guid is Guid.Empty.
    ''' </summary>
    Public Shared Function GetGUID(objReader As IDataReader, FieldName As String) As Guid
        If FieldExists(objReader, FieldName) Then
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            If objReader.IsDBNull(objOrdinal) Then
                Return Nothing
            End If
            Return objReader.GetGuid(objOrdinal)
        End If
        Return Nothing
    End Function

    Public Shared Function GetDouble(objReader As IDataReader, FieldName As String) As Double
        If FieldExists(objReader, FieldName) Then
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            If objReader.IsDBNull(objOrdinal) Then
                Return 0
            End If
            Return objReader.GetDouble(objOrdinal)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' A missing column or a null yields a boxed Integer 0 rather than Nothing or DBNull, so code
    ''' that casts the result must expect an Integer in that case.
    ''' </summary>
    Public Shared Function GetValue(objReader As IDataReader, FieldName As String) As Object
        If FieldExists(objReader, FieldName) Then
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            If objReader.IsDBNull(objOrdinal) Then
                Return 0
            End If
            Return objReader.GetValue(objOrdinal)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' DefaultValue covers both a missing column and a null. For example, GetInteger(r, "X", 5)
    ''' returns 5 in both cases. A non-null value is read with GetInt32, so the column must hold a
    ''' 32-bit integer.
    ''' </summary>
    Public Shared Function GetInteger(objReader As IDataReader, FieldName As String, Optional DefaultValue As Integer = 0) As Integer
        If FieldExists(objReader, FieldName) Then
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            If objReader.IsDBNull(objOrdinal) Then
                Return DefaultValue
            End If
            Return objReader.GetInt32(objOrdinal)
        End If
        Return DefaultValue
    End Function

    ''' <summary>
    ''' A missing column or a null gives Nothing, which is DateTime.MinValue, so callers can compare
    ''' the result with Nothing to detect it.
    ''' </summary>
    Public Shared Function GetDateTime(objReader As IDataReader, FieldName As String) As DateTime
        If FieldExists(objReader, FieldName) Then
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            If objReader.IsDBNull(objOrdinal) Then
                Return Nothing
            End If
            Return objReader.GetDateTime(objOrdinal)
        End If
        Return Nothing
    End Function

    <DebuggerStepThrough()>
    Public Shared Function FieldExists(objReader As IDataReader, FieldName As String) As Boolean
        Try
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            Return (objOrdinal <> -1)
        Catch ex As Exception
            Debug.Print("WARNING: Field " & FieldName & " not found.")
            Return False
        End Try
    End Function

    Public Shared Function GetByte(objReader As IDataReader, FieldName As String) As Byte
        If FieldExists(objReader, FieldName) Then
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            If objReader.IsDBNull(objOrdinal) Then
                Return 0
            End If
            Return objReader.GetByte(objOrdinal)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Reads a binary column in two passes. A GetBytes call with a Nothing buffer returns the total
    ''' length, which sizes the array, and a second call copies that many bytes from offset 0. A
    ''' zero-length value yields an empty array, while a missing column or a null yields Nothing.
    ''' </summary>
    Public Shared Function GetBytes(objReader As IDataReader, FieldName As String) As Byte()
        If FieldExists(objReader, FieldName) Then
            ' Get the ordinal of the field
            Dim objOrdinal As Integer = objReader.GetOrdinal(FieldName)
            ' Return if the field value is null
            If objReader.IsDBNull(objOrdinal) Then
                Return Nothing
            End If
            ' Get the buffer size for the field
            Dim objBufferLength As Integer = objReader.GetBytes(objOrdinal, 0, Nothing, 0, 0)
            ' Create the byte array to hold the data
            Dim objByteArray(objBufferLength - 1) As Byte
            ' Read the field data into the byte buffer
            objReader.GetBytes(objOrdinal, 0, objByteArray, 0, objBufferLength)
            ' Return the buffer
            Return objByteArray
        End If
        Return Nothing
    End Function
End Class

End Namespace
