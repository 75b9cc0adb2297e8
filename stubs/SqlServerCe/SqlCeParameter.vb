' Replacement for SQL Server Compact 4.0's ADO.NET provider (System.Data.SqlServerCe) that does the
' real work on SQLite through Mono.Data.Sqlite. SqlCeParameter and SqlCeParameterCollection: named
' parameters (@Name, matched without regard to case); a value of Nothing is sent as NULL.
Namespace System.Data.SqlServerCe

    Public NotInheritable Class SqlCeParameter
        Inherits DbParameter

        Private mValue As Object = DBNull.Value

        Public Sub New()
        End Sub

        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Overrides Property Value As Object
            Get
                Return mValue
            End Get
            Set(value As Object)
                mValue = If(value, DBNull.Value)
            End Set
        End Property

        Public Overrides Property ParameterName As String = ""
        ''' <summary>
        ''' DbType stays Object until it is set, and assigning Value never changes it here, unlike
        ''' SQL Server Compact's parameter, which infers DbType from the value assigned.
        ''' </summary>
        Public Overrides Property DbType As DbType = DbType.Object
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean = True
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current

        Public Overrides Sub ResetDbType()
            DbType = DbType.Object
        End Sub

        Public Overrides Function ToString() As String
            Return ParameterName
        End Function
    End Class

    Public NotInheritable Class SqlCeParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly mItems As New List(Of SqlCeParameter)

        Public Overloads Function Add(parameter As SqlCeParameter) As SqlCeParameter
            If parameter Is Nothing Then Throw New ArgumentNullException(NameOf(parameter))
            mItems.Add(parameter)
            Return parameter
        End Function

        Public Overloads Overrides Function Add(value As Object) As Integer
            Add(DirectCast(value, SqlCeParameter))
            Return mItems.Count - 1
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As SqlCeParameter
            Return Add(New SqlCeParameter(parameterName, value))
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each value As Object In values
                Add(value)
            Next
        End Sub

        ''' <summary>The parameter of that name, with or without its @, without regard to case.</summary>
        Friend Function Find(parameterName As String) As SqlCeParameter
            Dim index As Integer = IndexOf(parameterName)
            Return If(index < 0, Nothing, mItems(index))
        End Function

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return mItems
            End Get
        End Property

        Public Overrides ReadOnly Property IsFixedSize As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsSynchronized As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub Clear()
            mItems.Clear()
        End Sub

        Public Overloads Overrides Function Contains(value As Object) As Boolean
            Return mItems.Contains(TryCast(value, SqlCeParameter))
        End Function

        Public Overloads Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            DirectCast(mItems, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return mItems.GetEnumerator()
        End Function

        Public Overloads Overrides Function IndexOf(value As Object) As Integer
            Return mItems.IndexOf(TryCast(value, SqlCeParameter))
        End Function

        Public Overloads Overrides Function IndexOf(parameterName As String) As Integer
            Dim name As String = If(parameterName, "").TrimStart("@"c)
            Return mItems.FindIndex(Function(p) String.Equals(If(p.ParameterName, "").TrimStart("@"c), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            mItems.Insert(index, DirectCast(value, SqlCeParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            mItems.Remove(DirectCast(value, SqlCeParameter))
        End Sub

        Public Overloads Overrides Sub RemoveAt(index As Integer)
            mItems.RemoveAt(index)
        End Sub

        Public Overloads Overrides Sub RemoveAt(parameterName As String)
            mItems.RemoveAt(CheckedIndex(parameterName))
        End Sub

        Protected Overloads Overrides Function GetParameter(index As Integer) As DbParameter
            Return mItems(index)
        End Function

        Protected Overloads Overrides Function GetParameter(parameterName As String) As DbParameter
            Return mItems(CheckedIndex(parameterName))
        End Function

        Protected Overloads Overrides Sub SetParameter(index As Integer, value As DbParameter)
            mItems(index) = DirectCast(value, SqlCeParameter)
        End Sub

        Protected Overloads Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            mItems(CheckedIndex(parameterName)) = DirectCast(value, SqlCeParameter)
        End Sub

        Private Function CheckedIndex(parameterName As String) As Integer
            Dim index As Integer = IndexOf(parameterName)
            If index < 0 Then Throw New IndexOutOfRangeException("No parameter named " & parameterName & ".")
            Return index
        End Function
    End Class

End Namespace
