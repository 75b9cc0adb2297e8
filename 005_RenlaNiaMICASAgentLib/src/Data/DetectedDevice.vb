' Holds what was learned about a device found by discovery, its identity, address and SNMP
' settings with credentials kept in encrypted form. CopyTo then moves the identity fields onto an
' MfpDevice.
Imports System.Net
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports SnmpSharpNet

Namespace Data
Public Class DetectedDevice
    Public Property Name As String
    Public Property Location As String
    Public Property Model As String
    Public Property Address As New System.Net.IPAddress(0)
    Public Property MACAddress As String
    Public Property Serial As String
    Public Property Manufacturer As String
    Public Property IsThirdParty As Boolean
    Public Property ForceUpdate As Boolean
    Public Property Salt As Guid

    Public Property SNMPV3Enabled As Boolean = False
    Public Property SNMPV3UserName As String
    Public Property SNMPV3ContextName As String
    Public Property EncryptedSNMPV3AuthenticationKey As String
    Public Property EncryptedSNMPV3PrivacyKey As String
    Public Property EncryptedSNMPCommunity As String

    ''' <summary>
    ''' Until changed, SNMPv3 uses MD5 for authentication and DES for privacy.
    ''' </summary>
    Public Property SNMPV3AuthenticationAlgorithm As AuthenticationDigests = AuthenticationDigests.MD5
    Public Property SNMPV3PrivacyAlgorithm As PrivacyProtocols = PrivacyProtocols.DES
    Public Property DeviceType As MfpDevice.DeviceTypes = MfpDevice.DeviceTypes.Unknown
    Public Property IsSerialSet As Boolean = False
    Public Property ConnectionType As MfpDevice.MfpConnectionTypes = MfpDevice.MfpConnectionTypes.Network

    ReadOnly Property DeviceId As String
        Get
            ' Serial "A1" and model "X" give "SNA1MNX"; if both are unset the result is just
            ' "SNMN".
            Return $"SN{Serial}MN{Model}"
        End Get
    End Property

    ''' <summary>
    ''' Copies only identity and type fields; the address, connection type, salt and SNMP settings
    ''' stay on this object.
    ''' </summary>
    Public Sub CopyTo(ByVal Device As MfpDevice)
        Device.IsThirdParty = Me.IsThirdParty
        Device.Manufacturer = Me.Manufacturer
        Device.ModelName = Me.Model
        Device.Name = Me.Name
        Device.Location = Me.Location
        Device.SerialNumber = Me.Serial
        Device.DeviceType = Me.DeviceType
        Device.MACAddress = Me.MACAddress
    End Sub
End Class
End Namespace
