' Replacement for SQL Server Compact 4.0's ADO.NET provider (System.Data.SqlServerCe) that does the
' real work on SQLite through Mono.Data.Sqlite. SqlCeException: a failed statement, carrying SQLite's
' error text and the statement as it was sent to SQLite.
Namespace System.Data.SqlServerCe

    <Serializable>
    Public NotInheritable Class SqlCeException
        Inherits DbException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub

        ''' <summary>The SQLite result code (1 = SQL error, 5 = busy, 19 = constraint, ...).</summary>
        Public ReadOnly Property NativeError As Integer
            Get
                Dim sqlite As SqliteException = TryCast(InnerException, SqliteException)
                Return If(sqlite Is Nothing, 0, CInt(sqlite.ErrorCode))
            End Get
        End Property

        ''' <summary>Runs work, turning a SQLite failure into a SqlCeException naming the statement.</summary>
        Friend Shared Function Wrap(Of T)(work As Func(Of T), statement As String) As T
            Try
                Return work()
            Catch ex As SqliteException
                If statement.Length > 400 Then statement = statement.Substring(0, 400) & "..."
                Throw New SqlCeException(ex.Message.Replace(Environment.NewLine, ": ") & " [" & statement & "]", ex)
            End Try
        End Function

        Friend Shared Sub Wrap(work As Action, statement As String)
            Wrap(Function()
                     work()
                     Return True
                 End Function, statement)
        End Sub
    End Class

End Namespace
