' Pairs a Guid identifier with the string value of one SNMP result.
Namespace Models

    Public Class SNMPResult

        Public Property ID As Guid
        Public Property Value As String

    End Class

End Namespace
