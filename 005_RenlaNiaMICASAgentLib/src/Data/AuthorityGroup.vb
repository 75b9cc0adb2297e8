' Holds a named access group read from a data reader row by its ID and Name columns; its ACL list
' is always a new instance and is not filled from the reader.
Imports RenlaNia.MICASAgent.Lib.Models


Namespace Data
    Public Class AuthorityGroup

#Region "  Class Level Variable  "

#End Region

#Region "  Class Constructors  "

        Public Sub New()
        End Sub

        Public Sub New(objReader As IDataReader)
            ID = DataHelper.GetGUID(objReader, "ID")
            Name = DataHelper.GetString(objReader, "Name")
        End Sub

#End Region

#Region "  Class Properties  "

        Public Property ID() As Guid

        Public Property Name As String
        Public Property ACLList As New ACLList(True)

#End Region

#Region "  Class Methods  "

#End Region

#Region "  Supporting Procedures and Functions  "

#End Region

    End Class
End Namespace
