' Lists SSDP device types; its only member, Basic, takes the default value 0.
Namespace Protocols.Net.SSDP

    Public Enum DeviceType
        Basic
    End Enum

End Namespace
