' Wraps a list of remote discovery commands in one object.
Namespace Models
Public Class DiscoveryRangesUpdate
    Public Property DiscoveryRanges As List(Of RemoteDiscoveryCommand)
End Class
End Namespace
