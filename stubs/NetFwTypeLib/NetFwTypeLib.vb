' Stand-in for the Windows Firewall COM type library (FirewallAPI.dll) that the agent's service
' installer and Modules/Firewall.vb program against. There is no Windows Firewall here: these are
' the interfaces and enums they name, with the members they call, and nothing implements them.
Namespace NetFwTypeLib

    Public Enum NET_FW_IP_PROTOCOL_
        NET_FW_IP_PROTOCOL_TCP = 6
        NET_FW_IP_PROTOCOL_UDP = 17
        NET_FW_IP_PROTOCOL_ANY = 256
    End Enum

    Public Enum NET_FW_SCOPE_
        NET_FW_SCOPE_ALL = 0
        NET_FW_SCOPE_LOCAL_SUBNET = 1
        NET_FW_SCOPE_CUSTOM = 2
    End Enum

    Public Enum NET_FW_IP_VERSION_
        NET_FW_IP_VERSION_V4 = 0
        NET_FW_IP_VERSION_V6 = 1
        NET_FW_IP_VERSION_ANY = 2
    End Enum

    Public Enum NET_FW_PROFILE_TYPE_
        NET_FW_PROFILE_DOMAIN = 0
        NET_FW_PROFILE_STANDARD = 1
        NET_FW_PROFILE_CURRENT = 2
    End Enum

    Public Interface INetFwMgr
        ReadOnly Property LocalPolicy As INetFwPolicy
    End Interface

    Public Interface INetFwPolicy
        ReadOnly Property CurrentProfile As INetFwProfile
        Function GetProfileByType(profileType As NET_FW_PROFILE_TYPE_) As INetFwProfile
    End Interface

    Public Interface INetFwProfile
        Property FirewallEnabled As Boolean
        ReadOnly Property GloballyOpenPorts As INetFwOpenPorts
    End Interface

    Public Interface INetFwOpenPorts
        Inherits IEnumerable
        Sub Add(port As INetFwOpenPort)
        Sub Remove(portNumber As Integer, ipProtocol As NET_FW_IP_PROTOCOL_)
    End Interface

    Public Interface INetFwOpenPort
        Property Name As String
        Property Protocol As NET_FW_IP_PROTOCOL_
        Property Port As Integer
        Property Scope As NET_FW_SCOPE_
        Property IpVersion As NET_FW_IP_VERSION_
        Property Enabled As Boolean
    End Interface

End Namespace
