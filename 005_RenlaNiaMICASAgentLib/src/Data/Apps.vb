' Plain data holder for an agent application record, filled either through its properties or from
' the current row of a data reader.
Namespace Data

    Public Class Apps

        Public Sub New()
            ' Nothing
        End Sub

        Public Sub New(ByVal objReader As System.Data.IDataReader)
            ID = DataHelper.GetGUID(objReader, "ID")
            AppName = DataHelper.GetString(objReader, "AppName")
            FriendlyName = DataHelper.GetString(objReader, "FriendlyName")
            ' The integer column is turned into text and parsed back as the enum, so a stored 1
            ' gives Enabled; Enum.Parse accepts numbers that are not defined members, so a stored
            ' 7 becomes an AgentAppStatus of 7.
            Status = CType([Enum].Parse(GetType(AgentAppStatus), DataHelper.GetInteger(objReader, "Status", 0).ToString), AgentAppStatus)
        End Sub

        Public Enum AgentAppStatus
            Disabled = 0
            Enabled = 1
            Obsolete = 2
        End Enum

        Public Property ID As Guid
        Public Property AppName As String
        Public Property FriendlyName As String
        Public Property Status As AgentAppStatus

    End Class

End Namespace
