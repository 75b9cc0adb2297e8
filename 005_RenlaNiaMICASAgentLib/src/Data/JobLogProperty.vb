' Stores name/value pairs attached to a job log entry, in a list sorted and keyed by property
' name.
Namespace Data

    Public Class JobLogProperties
        Inherits SortedList(Of String, JobLogProperty)

        ''' <summary>
        ''' Both overloads key on the name, so adding a name that is already present throws from
        ''' SortedList instead of replacing the value.
        ''' </summary>
        Public Overloads Sub Add(PropertyName As String, PropertyValue As String)
            MyBase.Add(PropertyName, New JobLogProperty(PropertyName, PropertyValue))
        End Sub


        Public Overloads Sub Add(Prop As JobLogProperty)
            MyBase.Add(Prop.PropertyName, Prop)
        End Sub

    End Class
    Public Class JobLogProperty

        Sub New(objReader As IDataReader)
            PropertyName = DataHelper.GetString(objReader, "PropertyName")
            PropertyValue = DataHelper.GetString(objReader, "PropertyValue")
        End Sub

        Sub New(Name As String, Value As String)
            PropertyName = Name
            PropertyValue = Value
        End Sub

        Public Property PropertyName As String
        Public Property PropertyValue As String
    End Class
End Namespace
