' A list of MfpDevice objects that adds no members of its own to Generic.List.
Namespace Data
    Public Class MfpDeviceList

        Inherits Generic.List(Of MfpDevice)


    End Class
End Namespace
