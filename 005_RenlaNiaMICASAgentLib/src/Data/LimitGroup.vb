' Names a limit group and gives it a LimitList built on construction, whichever constructor is
' used.
Namespace Data

    Public Class LimitGroup

        Public Sub New()
            ' Both constructors build the list with True before any field is read, so it exists
            ' even when reading the row fails.
            LimitList = New LimitList(True) 'automatically load all limits
        End Sub


        Public Sub New(ByVal objReader As System.Data.IDataReader)
            LimitList = New LimitList(True) 'automatically load all limits
            ID = DataHelper.GetGUID(objReader, "ID")
            Name = DataHelper.GetString(objReader, "Name")
        End Sub

        Public Property Name As String
        Public Property LimitList As LimitList
        Public Property ID As Guid
    End Class

End Namespace
