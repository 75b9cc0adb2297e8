' Replacement for SQL Server Compact 4.0's ADO.NET provider (System.Data.SqlServerCe) that does the
' real work on SQLite through Mono.Data.Sqlite. SqlCeCommand: the SQL CE text is translated to SQLite
' (SqlCeDialect), the parameters the statement names are bound with their values in storage form
' (SqlCeValues), and a reader's rows are read in full before ExecuteReader returns, so the reader
' stays usable after the command is disposed.
Namespace System.Data.SqlServerCe

    Public NotInheritable Class SqlCeCommand
        Inherits DbCommand

        Private mConnection As SqlCeConnection
        Private ReadOnly mParameters As New SqlCeParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(commandText As String)
            Me.CommandText = commandText
        End Sub

        Public Sub New(commandText As String, connection As SqlCeConnection)
            Me.CommandText = commandText
            mConnection = connection
        End Sub

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None
        Public Shadows Property Transaction As SqlCeTransaction

        Public Shadows Property Connection As SqlCeConnection
            Get
                Return mConnection
            End Get
            Set(value As SqlCeConnection)
                mConnection = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
            Set(value As DbConnection)
                mConnection = DirectCast(value, SqlCeConnection)
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return Transaction
            End Get
            Set(value As DbTransaction)
                Transaction = DirectCast(value, SqlCeTransaction)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As SqlCeParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqlCeParameter()
        End Function

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Execute(Function(command) If(command Is Nothing, 0, command.ExecuteNonQuery()))
        End Function

        Public Shadows Function ExecuteReader() As SqlCeDataReader
            Return Execute(AddressOf ReadAll)
        End Function

        ''' <summary>The behavior is not needed: the rows are read in full before this returns.</summary>
        Public Shadows Function ExecuteReader(behavior As CommandBehavior) As SqlCeDataReader
            Return ExecuteReader()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader()
        End Function

        ''' <summary>The first column of the first row, typed like the reader's; Nothing when there is no row.</summary>
        Public Overrides Function ExecuteScalar() As Object
            Using reader As SqlCeDataReader = ExecuteReader()
                Return If(reader.Read() AndAlso reader.FieldCount > 0, reader.GetValue(0), Nothing)
            End Using
        End Function

        ''' <summary>
        ''' Runs work on a SQLite command holding the translated text and the parameters it names, or on
        ''' Nothing when the text holds no statement (only blanks or comments, as a script's last batch
        ''' may). The connection is locked meanwhile, since a SQLite connection serves one statement at a time.
        ''' </summary>
        Private Function Execute(Of T)(work As Func(Of SqliteCommand, T)) As T
            If mConnection Is Nothing Then Throw New InvalidOperationException("The command has no connection.")
            Dim translation As SqlCeDialect.Translation = SqlCeDialect.Translate(CommandText)

            SyncLock mConnection
                If mConnection.Inner Is Nothing Then Throw New InvalidOperationException("The command needs an open connection.")
                If translation.Text = "" Then Return work(Nothing)
                Using command As SqliteCommand = mConnection.Inner.CreateCommand()
                    command.CommandText = translation.Text
                    If CommandTimeout > 0 Then command.CommandTimeout = CommandTimeout
                    If Transaction IsNot Nothing Then command.Transaction = Transaction.Inner

                    For Each name As String In translation.Parameters
                        Dim parameter As SqlCeParameter = mParameters.Find(name)
                        If parameter Is Nothing Then Throw New SqlCeException("The parameter " & name & " was not supplied. [" & translation.Text & "]")
                        command.Parameters.Add(New SqliteParameter(name, SqlCeValues.ToStorage(parameter.Value)))
                    Next

                    Return SqlCeException.Wrap(Function() work(command), translation.Text)
                End Using
            End SyncLock
        End Function

        ''' <summary>Reads every result set, each value converted by its column's declared type.</summary>
        Private Shared Function ReadAll(command As SqliteCommand) As SqlCeDataReader
            Dim results As New List(Of SqlCeDataReader.ResultSet)
            If command Is Nothing Then Return New SqlCeDataReader(results, -1)

            Using reader As SqliteDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        Dim result As New SqlCeDataReader.ResultSet(reader.FieldCount)
                        For i As Integer = 0 To reader.FieldCount - 1
                            result.Names(i) = reader.GetName(i)
                            result.Types(i) = reader.GetDataTypeName(i)
                        Next
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            For i As Integer = 0 To row.Length - 1
                                row(i) = SqlCeValues.FromStorage(ReadStored(reader, i), result.Types(i))
                            Next
                            result.Rows.Add(row)
                        End While
                        results.Add(result)
                    End If
                Loop While reader.NextResult()

                Return New SqlCeDataReader(results, reader.RecordsAffected)
            End Using
        End Function

        ''' <summary>
        ''' The value as Mono.Data.Sqlite types it by the declared type; when that fails (say a datetime
        ''' column holding text in another format), the stored text, integer or real.
        ''' </summary>
        Private Shared Function ReadStored(reader As SqliteDataReader, ordinal As Integer) As Object
            If reader.IsDBNull(ordinal) Then Return DBNull.Value
            Try
                Return reader.GetValue(ordinal)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            End Try
            Try
                Return reader.GetString(ordinal)
            Catch ex As InvalidCastException
            End Try
            Try
                Return reader.GetInt64(ordinal)
            Catch ex As InvalidCastException
            End Try
            Return reader.GetDouble(ordinal)
        End Function
    End Class

End Namespace
