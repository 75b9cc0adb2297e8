Option Compare Text
Option Explicit On
Imports Microsoft.Win32
Namespace Modules
''' <summary>
''' Adds and removes globally open ports in the current Windows Firewall profile through HNetCfg COM
''' objects created from their ProgIDs. OpenFirewallPort adds an enabled entry for all scopes, named
''' after ruleName. CloseFirewallPort finds entries by that name and removes each match by its port
''' and protocol, so the name is what ties the two calls together.
''' </summary>
Public Module Firewall
    Public Sub OpenFirewallPort(ByVal ruleName As String, ByVal port As Integer, ByVal protocol As String)
        Dim firewall As Type = Type.GetTypeFromProgID("HNetCfg.FwMgr")
        Dim fwMgr As NetFwTypeLib.INetFwMgr = Activator.CreateInstance(firewall)

        Dim firewallPolicy As NetFwTypeLib.INetFwPolicy = fwMgr.LocalPolicy()
        Dim openPort As NetFwTypeLib.INetFwOpenPort

        openPort = Activator.CreateInstance(Type.GetTypeFromProgID("HNetCfg.FWOpenPort"))
        openPort.Name = ruleName
        ' Option Compare Text makes this match case-insensitive, so "TCP" also gives TCP; any
        ' other text gives UDP.
        If protocol = "tcp" Then
            openPort.Protocol = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP
        Else
            openPort.Protocol = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_UDP
        End If
        openPort.Port = port
        openPort.Scope = NetFwTypeLib.NET_FW_SCOPE_.NET_FW_SCOPE_ALL
        openPort.Enabled = True

        firewallPolicy.CurrentProfile.GloballyOpenPorts.Add(openPort)
    End Sub
    Public Sub CloseFirewallPort(ByVal ruleName As String)
        Try
            Dim firewall As Type = Type.GetTypeFromProgID("HNetCfg.FwMgr")
            Dim fwMgr As NetFwTypeLib.INetFwMgr = Activator.CreateInstance(firewall)

            Dim firewallPolicy As NetFwTypeLib.INetFwPolicy = fwMgr.LocalPolicy()
            For Each port In firewallPolicy.CurrentProfile.GloballyOpenPorts
                If port.Name = ruleName Then
                    firewallPolicy.CurrentProfile.GloballyOpenPorts.Remove(port.port, port.protocol)

                End If
            Next
        Catch ex As Exception
            ' Any failure while reading or changing the policy is written to the console and then
            ' rethrown to the caller.
            Console.WriteLine("Error while running : netsh advfirewall firewall delete rule name=""NOMAD" + ruleName + """")
            Throw
        End Try
    End Sub
End Module
End Namespace
