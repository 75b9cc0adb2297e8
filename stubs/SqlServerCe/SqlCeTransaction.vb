' Replacement for SQL Server Compact 4.0's ADO.NET provider (System.Data.SqlServerCe) that does the
' real work on SQLite through Mono.Data.Sqlite. SqlCeTransaction: a SQLite transaction; after Commit
' or Rollback its Connection is Nothing, as in ADO.NET.
Namespace System.Data.SqlServerCe

    Public NotInheritable Class SqlCeTransaction
        Inherits DbTransaction

        Private mConnection As SqlCeConnection
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(connection As SqlCeConnection, inner As SqliteTransaction)
            mConnection = connection
            Me.Inner = inner
        End Sub

        Public Shadows ReadOnly Property Connection As SqlCeConnection
            Get
                Return mConnection
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            If mConnection Is Nothing Then Throw New InvalidOperationException("The transaction has already been committed or rolled back.")
            SqlCeException.Wrap(Sub() Inner.Commit(), "COMMIT")
            mConnection = Nothing
        End Sub

        Public Overrides Sub Rollback()
            If mConnection Is Nothing Then Throw New InvalidOperationException("The transaction has already been committed or rolled back.")
            SqlCeException.Wrap(Sub() Inner.Rollback(), "ROLLBACK")
            mConnection = Nothing
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' An open transaction that is disposed is rolled back.
            If disposing AndAlso mConnection IsNot Nothing AndAlso mConnection.State = ConnectionState.Open Then Rollback()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
