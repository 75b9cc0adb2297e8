Imports System.Text

Namespace Data

    ''' <summary>
    ''' One discovery target with its state and packed SNMP credentials.
    ''' </summary>
    Public Class DiscoveryQueueItem

        ''' <summary>
        ''' Holds the Base64 text of the five packed SNMP fields. Only the reader constructor and
        ''' SetConnectionInfo write it, and every SNMP getter reads it back through ConnectionInfo.
        ''' </summary>
        Private mstrConnectionInfo As String

        ''' <summary>
        ''' Underlying values follow declaration order: Queued is 0, Found is 1 and NoResponse is 2.
        ''' </summary>
        Public Enum Status
            Queued
            Found
            NoResponse
        End Enum

        Public Sub New()
            ' Nothing
        End Sub

        Public Sub New(ByVal objReader As System.Data.IDataReader)
            ' The stored integer is turned into text and parsed back into Status, so 2 gives
            ' NoResponse. An integer outside the declared members still parses, into an unnamed
            ' Status value, instead of throwing.
            State = CType([Enum].Parse(GetType(Data.DiscoveryQueueItem.Status), DataHelper.GetInteger(objReader, "State", 0).ToString), Data.DiscoveryQueueItem.Status)
            IPAddress = DataHelper.GetString(objReader, "IPAddress")
            Comment = DataHelper.GetString(objReader, "Comment")
            ' Kept as the stored Base64 text without decoding; the getters decode it on each read.
            mstrConnectionInfo = DataHelper.GetString(objReader, "ConnectionInfo")
        End Sub

        ''' <summary>
        ''' Only the community is stored; the four SNMPv3 fields are packed as empty strings.
        ''' </summary>
        Public Sub New(ByVal State As Status, ByVal IPAddress As Net.IPAddress, ByVal SNMPCommunity As String)
            Me.State = State
            ' The address is stored as text so that Sortable can parse it back; passing Nothing
            ' makes ToString throw here.
            Me.IPAddress = IPAddress.ToString
            Me.Comment = ""
            Me.SetConnectionInfo(SNMPCommunity, "", "", "", "")
        End Sub

        ''' <summary>
        ''' ConnectionInfo stays Nothing here. The SNMP getters compare Nothing equal to
        ''' String.Empty and return "".
        ''' </summary>
        Public Sub New(ByVal State As Status, ByVal IPAddress As Net.IPAddress)
            Me.State = State
            Me.IPAddress = IPAddress.ToString
        End Sub

        Public Sub New(ByVal State As Status, ByVal IPAddress As Net.IPAddress, ByVal SNMPCommunity As String, ByVal SNMPV3UserName As String, ByVal SNMPV3AuthenticationKey As String, ByVal SNMPV3PrivacyKey As String, ByVal SNMPV3ContextName As String)
            Me.State = State
            Me.IPAddress = IPAddress.ToString
            Me.Comment = ""
            Me.SetConnectionInfo(SNMPCommunity, "", "", "", "")
            ' This second packing replaces the value written by the line above, so the given
            ' SNMPv3 values are the ones kept.
            Me.SetConnectionInfo(SNMPCommunity, SNMPV3UserName, SNMPV3AuthenticationKey, SNMPV3PrivacyKey, SNMPV3ContextName)
        End Sub

        Public Property State As Status
        Public Property IPAddress As String
        Public Property Comment As String

        Public ReadOnly Property ConnectionInfo As String
            Get
                Return mstrConnectionInfo
            End Get
        End Property

        Public ReadOnly Property Sortable As String
            Get
                ' An empty or Nothing address gives an empty key. Text that is not a valid address
                ' makes IPAddress.Parse throw.
                If IPAddress = String.Empty Then
                    Return ""
                Else
                    Dim objIP As Net.IPAddress = Net.IPAddress.Parse(IPAddress)
                    ' IPv4 gives 4 bytes and IPv6 gives 16, so the key has 4 or 16 dot-joined
                    ' groups.
                    Dim bytIPP As Byte() = objIP.GetAddressBytes
                    Dim strNEW As String = ""
                    For Each bytB As Byte In bytIPP
                        If strNEW <> String.Empty Then
                            strNEW += "."
                        End If
                        strNEW += bytB.ToString("000")
                    Next
                    Return strNEW
                End If
            End Get
        End Property

        ''' <summary>
        ''' The five fields are joined with ":" in a fixed order and Base64-encoded from UTF-8. A
        ''' field containing ":" shifts every later field when the getters split the string.
        ''' </summary>
        Public Sub SetConnectionInfo(ByVal SNMPCommunity As String, ByVal SNMPV3UserName As String, ByVal SNMPV3AuthenticationKey As String, ByVal SNMPV3PrivacyKey As String, ByVal SNMPV3ContextName As String)
            ' For example, community "public" with no SNMPv3 values packs "public::::", and its
            ' colon split yields five entries, four of them empty.
            mstrConnectionInfo = Convert.ToBase64String(Encoding.UTF8.GetBytes(SNMPCommunity + ":" + SNMPV3UserName + ":" + SNMPV3AuthenticationKey + ":" + SNMPV3PrivacyKey + ":" + SNMPV3ContextName))
        End Sub

        Public ReadOnly Property SNMPCommunity As String
            Get
                ' Each getter decodes and splits the whole string again on every call, and needs
                ' at least as many colons in the packed text as its index.
                If ConnectionInfo = String.Empty Then
                    Return ""
                Else
                    ' Index 0 of the colon split. The getters below use 1 to 4 in the order the
                    ' fields were packed.
                    Return Encoding.UTF8.GetString(Convert.FromBase64String(Me.ConnectionInfo)).Split(":"c)(0)
                End If
            End Get
        End Property

        Public ReadOnly Property SNMPV3Username As String
            Get
                If ConnectionInfo = String.Empty Then
                    Return ""
                Else
                    Return Encoding.UTF8.GetString(Convert.FromBase64String(Me.ConnectionInfo)).Split(":"c)(1)
                End If
            End Get
        End Property

        Public ReadOnly Property SNMPV3AuthenticationKey As String
            Get
                If ConnectionInfo = String.Empty Then
                    Return ""
                Else
                    Return Encoding.UTF8.GetString(Convert.FromBase64String(Me.ConnectionInfo)).Split(":"c)(2)
                End If
            End Get
        End Property


        Public ReadOnly Property SNMPV3PrivacyKey As String
            Get
                If ConnectionInfo = String.Empty Then
                    Return ""
                Else
                    Return Encoding.UTF8.GetString(Convert.FromBase64String(Me.ConnectionInfo)).Split(":"c)(3)
                End If
            End Get
        End Property

        Public ReadOnly Property SNMPV3ContextName As String
            Get
                If ConnectionInfo = String.Empty Then
                    Return ""
                Else
                    ' Index 4 needs all four separators. Text from the reader constructor with
                    ' fewer colons makes this index fall outside the split array and throw.
                    Return Encoding.UTF8.GetString(Convert.FromBase64String(Me.ConnectionInfo)).Split(":"c)(4)
                End If
            End Get
        End Property


    End Class

End Namespace
