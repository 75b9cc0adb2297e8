' Converts loosely typed values to String and Boolean. Nothing becomes an empty string or False,
' and unconvertible booleans raise an error that quotes the input.
Namespace WMI
    Friend Module Functions
        Public DEFAULT_TIMEOUT As TimeSpan = New TimeSpan(0, 0, 2)

        Public Function CVNull(ByVal input As Object) As String
            If input Is Nothing Then Return ""
            Return input.ToString
        End Function

        Public Function CVBool(ByVal input As Object) As Boolean
            If input Is Nothing Then Return False
            Try
                ' CBool on a string accepts True or False, or a number: for example, "0" yields
                ' False and "2" yields True.
                Return CBool(input.ToString)
            Catch ex As Exception
                Throw New System.ApplicationException("Cannot convert '" & input.ToString & "' to boolean: " & ex.Message)
            End Try
        End Function
    End Module
End Namespace
