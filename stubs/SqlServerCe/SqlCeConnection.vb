' Replacement for SQL Server Compact 4.0's ADO.NET provider (System.Data.SqlServerCe) that does the
' real work on SQLite through Mono.Data.Sqlite. SqlCeConnection: the file named by "Data Source=" keeps
' its .sdf name but is a SQLite database, created on first open when it is missing. The SQL CE-only
' keywords of the connection string (Password, Max Database Size, Persist Security Info, ...) are
' ignored.
Namespace System.Data.SqlServerCe

    Public NotInheritable Class SqlCeConnection
        Inherits DbConnection

        Private mConnectionString As String = ""
        Private mPath As String = ""

        ''' <summary>The open SQLite connection, Nothing while closed.</summary>
        Friend Inner As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(value As String)
                If Inner IsNot Nothing Then Throw New InvalidOperationException("The connection string cannot be changed while the connection is open.")
                mConnectionString = If(value, "")
                mPath = ResolvePath(mConnectionString)
            End Set
        End Property

        ''' <summary>The full path of the database file.</summary>
        Public Overrides ReadOnly Property Database As String
            Get
                Return mPath
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return mPath
            End Get
        End Property

        ''' <summary>The version of the SQLite library doing the work.</summary>
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                If Inner Is Nothing Then Throw New InvalidOperationException("The connection is closed.")
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(Inner Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Overrides Sub Open()
            If Inner IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            If mPath = "" Then Throw New InvalidOperationException("The connection string names no Data Source.")

            ' No enlistment in an ambient transaction: Mono's WCF leaves TransactionScopes on its threads,
            ' and an enlisted connection would hold the database's write lock until they end.
            Dim connection As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = mPath, .Enlist = False}.ConnectionString)
            Try
                SqlCeException.Wrap(Sub() connection.Open(), mPath)
            Catch
                connection.Dispose()
                Throw
            End Try
            Inner = connection
        End Sub

        Public Overrides Sub Close()
            SyncLock Me ' waits for a statement running on this connection (SqlCeCommand locks it too)
                If Inner IsNot Nothing Then
                    Inner.Dispose()
                    Inner = Nothing
                End If
            End SyncLock
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException("A SQL Server Compact connection has a single database.")
        End Sub

        Public Shadows Function BeginTransaction() As SqlCeTransaction
            Return BeginTransaction(IsolationLevel.Unspecified)
        End Function

        Public Shadows Function BeginTransaction(level As IsolationLevel) As SqlCeTransaction
            Return DirectCast(BeginDbTransaction(level), SqlCeTransaction)
        End Function

        Protected Overrides Function BeginDbTransaction(level As IsolationLevel) As DbTransaction
            If Inner Is Nothing Then Throw New InvalidOperationException("The connection is closed.")
            ' SQLite knows only serializable transactions; Mono.Data.Sqlite accepts this level or none.
            Return New SqlCeTransaction(Me, If(level = IsolationLevel.Serializable, Inner.BeginTransaction(level), Inner.BeginTransaction()))
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCeCommand() With {.Connection = Me}
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' The full path from "Data Source=". |DataDirectory| is the AppDomain's DataDirectory (or its
        ''' base folder); on Linux a Windows-style path whose file does not exist has its backslashes
        ''' turned into slashes.
        ''' </summary>
        Private Shared Function ResolvePath(connectionString As String) As String
            Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            Dim value As Object = Nothing
            If Not builder.TryGetValue("Data Source", value) AndAlso Not builder.TryGetValue("DataSource", value) Then Return ""

            Dim source As String = Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
            If source = "" Then Return ""
            If source.StartsWith("|DataDirectory|", StringComparison.OrdinalIgnoreCase) Then
                Dim folder As String = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
                source = Path.Combine(If(folder, AppDomain.CurrentDomain.BaseDirectory), source.Substring("|DataDirectory|".Length).TrimStart("\"c, "/"c))
            End If
            If Path.DirectorySeparatorChar = "/"c AndAlso source.Contains("\") AndAlso Not File.Exists(source) Then
                source = source.Replace("\"c, "/"c)
            End If
            Return Path.GetFullPath(source)
        End Function
    End Class

End Namespace
