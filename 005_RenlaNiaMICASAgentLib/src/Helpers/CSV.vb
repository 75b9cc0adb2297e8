' Turns single values into CSV field text. Strings are quoted when they contain quotes, commas or
' CRLF, and line breaks are dropped. Integers, booleans and dates become plain text, and a chosen
' sentinel value becomes an empty field.
Namespace Helpers
    Public Class CSV
        Public Shared Function FormatCSV(ByVal value As String) As String
            If value Is Nothing Then value = ""

            ' Quotes inside the value are doubled, so a"b becomes "a""b".
            If value.IndexOf(""""c) >= 0 Then
                value = """" & value.Replace("""", """""") & """"

            ElseIf value.IndexOf(","c) >= 0 OrElse value.IndexOf(vbCrLf) >= 0 Then
                value = """" & value & """"
            End If

            ' CR and LF are removed after quoting, so x,y followed by CRLF and z becomes "x,yz"
            ' and stays on one line.
            Return value.Replace(vbCr, "").Replace(vbLf, "")
        End Function

        ''' <summary>
        ''' Lets a marker value such as -1 produce an empty field.
        ''' </summary>
        Public Shared Function FormatCSV(ByVal value As Integer, ByVal SuppressValue As Integer) As String
            If value = SuppressValue Then
                Return ""

            Else
                Return value.ToString()
            End If
        End Function

        Public Shared Function FormatCSV(ByVal value As Integer) As String
            Return value.ToString()
        End Function

        Public Shared Function FormatCSV(ByVal value As Boolean, ByVal YesNoFormat As Boolean) As String
            If YesNoFormat Then
                Return IIf(value, "yes", "no")

            Else
                Return IIf(value, "true", "false")
            End If
        End Function

        Public Shared Function FormatCSV(ByVal value As Date, ByVal IncludeTime As Boolean) As String
            ' Date.MinValue is treated as no date and gives an empty field.
            If value.Equals(Date.MinValue) Then
                Return ""

            Else
                If IncludeTime Then
                    Return value.ToString("yyyy-MM-dd HH:mm:ss")

                Else
                    Return value.ToString("yyyy-MM-dd")
                End If
            End If
        End Function
    End Class
End Namespace
