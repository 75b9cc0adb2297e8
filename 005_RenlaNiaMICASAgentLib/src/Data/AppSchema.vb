Namespace Data

    Public Class AppSchema

        Public Sub New()
            ' Nothing
        End Sub

        ''' <summary>
        ''' Only Name and Version are set here; KeyAssembly and AppVersion stay Nothing.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Version As Version)
            Me.Name = Name
            Me.Version = Version
        End Sub

        ''' <summary>
        ''' AppVersion is not read from the row and stays Nothing.
        ''' </summary>
        Public Sub New(ByVal objReader As System.Data.IDataReader)
            Name = DataHelper.GetString(objReader, "Name")
            KeyAssembly = DataHelper.GetString(objReader, "KeyAssembly")
            ' The stored text must parse as a Version of two to four dot-separated numbers, such
            ' as "2.1.0". Otherwise the Version constructor throws and no object is built.
            Version = New Version(DataHelper.GetString(objReader, "Version"))
        End Sub

        Public Property Name As String
        Public Property Version As Version
        Public Property KeyAssembly As String
        Public Property AppVersion As String

    End Class

End Namespace
