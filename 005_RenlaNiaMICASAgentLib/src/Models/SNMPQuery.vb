' Pairs a Guid identifier with an OID string for one SNMP query.
Namespace Models

    Public Class SNMPQuery

        Public Property ID As Guid
        Public Property OID As String

    End Class

End Namespace
