' Holds one multifunction device's identity, network location, registration state and SNMP
' credentials, built either from explicit values or from a database row. The data-reader
' constructor normalizes stored values and re-resolves the address from the saved host name, while
' the value constructor looks up a host name from the address. Both rely on Manufacturer and
' ModelName being set before SerialNumber, whose setter rewrites the value. SNMP secrets are held
' only in encrypted form, tied to a caller-supplied dealership ID and a per-device salt, and a
' shared map loaded once marks which addresses are simulated.
Imports System.Xml.XPath
Imports System.xml.xmlnode
Imports System.IO
Imports System.IO.Compression
Imports System.Collections.Generic
Imports Torvalix.WebServices.MFPService
Imports System.Net
Imports System.Net.Sockets
Imports System.Web
Imports System.Web.HttpUtility
Imports SnmpSharpNet
Imports Newtonsoft
Namespace Data
Public Class MfpDevice

    ''' <summary>
    ''' Backing field for SerialNumber, holding the value after FixSharpSerialNumber has run.
    ''' </summary>
    Private mstrSerial As String
    Private mintRegistrationstatus As RegistrationStates = RegistrationStates.Detected
    ''' <summary>
    ''' Sentinel passed in place of a secret to mean the stored encrypted value must be left as is;
    ''' SetSNMPV3Settings compares each secret argument to it.
    ''' </summary>
    Public Const NOT_EDITED As String = "!!NotEdited1234567890123456789##"

    ''' <summary>
    ''' Shared across all instances, mapping a network address to its walk file; Nothing until
    ''' IsSimulator first loads it or AddSimulator replaces it.
    ''' </summary>
    Private Shared mobjSimulatedDevices As Dictionary(Of String, String)

    Public Sub New()

    End Sub

    Public Sub New(Manufacturer As String, ModelName As String, SerialNumber As String, NetworkAddress As String,
                   MACAddress As String, WebServicePort As Integer, IsThirdParty As Boolean, ConnectionType As Data.MfpDevice.MfpConnectionTypes, DeviceType As MfpDevice.DeviceTypes)
        MyBase.New()
        ' Manufacturer and ModelName are assigned before SerialNumber because the SerialNumber
        ' setter reads them to decide whether to shorten the value.
        Me.Manufacturer = Manufacturer
        Me.ModelName = ModelName
        Me.SerialNumber = SerialNumber
        Me.LastNotification = Now
        Me.IsThirdParty = IsThirdParty
        Me.NetworkAddress = NetworkAddress
        Me.MACAddress = MACAddress
        Me.WebServicePort = WebServicePort
        Me.ConnectionType = ConnectionType
        Me.DeviceType = DeviceType
        ' A fresh salt per device, so secrets later encrypted by SetSNMPV3Settings do not share a
        ' salt with other devices.
        Me.mgidSalt = Guid.NewGuid()
        Me.mintRegistrationstatus = RegistrationStates.Detected
		' Runs last so ConnectionType and NetworkAddress are already set; a USB device or a non-IP
		' address leaves HostName unset.
		SetHostName()
    End Sub

    Public Sub New(objReader As System.Data.IDataReader)
        Department = GetString(objReader, "Department")
        Manufacturer = GetString(objReader, "Manufacturer")
        ModelName = GetString(objReader, "ModelName")
        SerialNumber = GetString(objReader, "SerialNumber")
        Name = GetString(objReader, "Name")
        Location = GetString(objReader, "Location")
        IsThirdParty = GetBoolean(objReader, "IsThirdParty")
        NetworkAddress = GetString(objReader, "NetworkAddress")
        MACAddress = GetString(objReader, "MACAddress")
        ' Property initializers run before this body, so the fallback passed here is -1 when the
        ' column yields nothing.
        WebServicePort = GetInteger(objReader, "WebServicePort", Me.WebServicePort)
        HostName = GetString(objReader, "HostName")
        RenlaNiaRegistrationId = GetGUID(objReader, "RenlaNiaRegistrationID")
        LastNotification = GetDateTime(objReader, "LastNotification")
        CurrentOSAPageId = GetInteger(objReader, "OSAPageId", 0)
        CurrentOSAPortalId = GetInteger(objReader, "OSAPortalId", 0)
        CurrentOSAPageDateTime = GetDateTime(objReader, "OSAPageDateTime")
        AllowEmailToPrint = GetBoolean(objReader, "AllowEmailToPrint")
        DataCollectionEnabled = DataHelper.GetBoolean(objReader, "DataCollectionEnabled")
        HasReportedError = GetBoolean(objReader, "HasReportedError")
        DateAdded = GetDateTime(objReader, "DateAdded")
        ' The stored integer is parsed back into the enum; a fallback of 0 gives Network here and
        ' Unknown for DeviceType below, although new instances default to Printer.
        ConnectionType = CInt(System.Enum.Parse(GetType(MfpConnectionTypes), GetInteger(objReader, "ConnectionType", 0).ToString()))
        DeviceType = CInt(System.Enum.Parse(GetType(DeviceTypes), GetInteger(objReader, "DeviceTypeIndex", 0).ToString()))
        ' The salt must be read together with the encrypted fields that follow, since decrypting
        ' them later needs this same salt.
        mgidSalt = GetGUID(objReader, "Salt")
        mstrEncryptedSNMPCommunity = GetString(objReader, "SNMPCommunity")
        SNMPV3Enabled = GetBoolean(objReader, "SNMPV3Enabled")
        SNMPV3UserName = GetString(objReader, "SNMPV3UserName")
        SNMPV3ContextName = GetString(objReader, "SNMPV3ContextName")
        mstrEncryptedSNMPV3AuthenticationKey = GetString(objReader, "SNMPV3AuthenticationKey")
        mstrEncryptedSNMPV3PrivacyKey = GetString(objReader, "SNMPV3PrivacyKey")
        SNMPV3AuthenticationAlgorithm = CInt(System.Enum.Parse(GetType(AuthenticationDigests), GetInteger(objReader, "SNMPV3AuthenticationAlgorithm", 0).ToString()))
        SNMPV3PrivacyAlgorithm = CInt(System.Enum.Parse(GetType(PrivacyProtocols), GetInteger(objReader, "SNMPV3PrivacyAlgorithm", 0).ToString()))
        ' The fallback of 1 maps to Registered, unlike the Detected default of a freshly built
        ' instance.
        mintRegistrationstatus = CInt(System.Enum.Parse(GetType(RegistrationStates), GetInteger(objReader, "RegistrationStatusIndex", 1).ToString()))
        ' A row marked third party but whose manufacturer matches the value FixSharpSerialNumber
        ' treats specially is read as not third party.
        If IsThirdParty AndAlso Manufacturer = "Sharp" Then
            IsThirdParty = False
        End If

        If (Not SerialNumber Is Nothing AndAlso SerialNumber.IndexOf(vbNullChar) >= 0) Then
            ' Assigning back runs the setter again, so the shortening rule is applied to the
            ' serial with null characters removed.
            SerialNumber = SerialNumber.Replace(vbNullChar, "")
        End If

        ' Makes a DNS lookup while the row is being read; if the saved host name now resolves
        ' elsewhere, NetworkAddress changes and NetworkAddressUpdated is set.
        CheckNetworkAddress()


    End Sub

	Public ReadOnly Property ID As String
		Get
			Return GetDeviceKey(Manufacturer, ModelName, SerialNumber)
		End Get
	End Property

	''' <summary>
	''' Joins the parts with single spaces, so maker "M", model "X" and serial "123" give "M X 123";
	''' the ID property passes the already shortened serial.
	''' </summary>
	Public Shared Function GetDeviceKey(Manufacturer As String, ModelName As String, SerialNumber As String) As String
		Return $"{Manufacturer} {ModelName} {SerialNumber}"
	End Function

    ''' <summary>
    ''' Only CheckNetworkAddress sets this, and only when DNS gives a different non-empty address.
    ''' </summary>
    Public ReadOnly Property NetworkAddressUpdated As Boolean

    Public Property Department As String
    Public Property IsThirdParty As Boolean = False
    Public Property RenlaNiaRegistrationId As Guid
    Public Property Credentials As CREDENTIALS_TYPE
    Public Property Name As String
    Public Property Location As String
    Public Property NetworkAddress As String

    Public Property MACAddress As String

    Public Property WebServicePort As Integer = -1

    Public Property HostName As String

    Public Property ModelName As String

    Public Property Manufacturer As String

    Public Property CurrentOSAPortalId As Integer = -1

    Public Property CurrentOSAPageId As Integer = -1
    Public Property CurrentOSAPageDateTime As DateTime
    Public Property LastNotification As DateTime

    Public Property AllowEmailToPrint As Boolean
    Public Property OSAVersion As String
    Public Property DataCollectionEnabled As Boolean = True

    Public Property SNMPV3Enabled As Boolean = False


    Public Property HasReportedError As Boolean = False

    Public Property DateAdded As DateTime


    ''' <summary>
    ''' Powers of two so states can be combined as flags, with All (-1) having every bit set.
    ''' </summary>
    <Flags>
    Public Enum RegistrationStates
        All = -1
        Registered = 1
        Detected = 2
        Disabled = 4
        HandledByOtherAgent = 8
    End Enum

    Public Enum MfpConnectionTypes
        Network = 0
        USB = 1
    End Enum


    Public Property ConnectionType As Data.MfpDevice.MfpConnectionTypes = MfpConnectionTypes.Network

    Public Enum DeviceTypes
        Unknown = 0
        Printer = 1
        Aquos = 2
        Skywell = 3
    End Enum

    Public Property DeviceType As Data.MfpDevice.DeviceTypes = DeviceTypes.Printer

    Private mgidSalt As Guid

    Public Enum MfpDeviceSortOrders
        Department = 0
        ModelName = 1
        ''' <summary>
        ''' Members after ModelName count on from 1, so Name is 2 and AllowEmailToPrint is 8.
        ''' </summary>
        Name
        SerialNumber
        Location
        NetworkAddress
        Registered
        LastNotification
        AllowEmailToPrint
    End Enum



    Public Property SNMPV3UserName As String
    Public Property SNMPV3ContextName As String
    Private mstrEncryptedSNMPV3AuthenticationKey As String
    Private mstrEncryptedSNMPV3PrivacyKey As String
    Private mstrEncryptedSNMPCommunity As String

    Public Property SNMPV3AuthenticationAlgorithm As AuthenticationDigests = AuthenticationDigests.MD5
    Public Property SNMPV3PrivacyAlgorithm As PrivacyProtocols = PrivacyProtocols.DES


    Public ReadOnly Property EncryptedSNMPV3AuthenticationKey As String
        Get
            Return mstrEncryptedSNMPV3AuthenticationKey
        End Get
    End Property

    Public ReadOnly Property EncryptedSNMPV3PrivacyKey As String
        Get
            Return mstrEncryptedSNMPV3PrivacyKey
        End Get
    End Property

    Public ReadOnly Property EncryptedSNMPCommunity As String
        Get
            Return mstrEncryptedSNMPCommunity
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property, so indexing a device by a dealership ID yields the decrypted
    ''' community string.
    ''' </summary>
    Default Public ReadOnly Property SNMPCommunity(DealershipID As Guid) As String
        Get
            Return Decrypt(EncryptedSNMPCommunity, DealershipID, Salt)
        End Get
    End Property

    Public ReadOnly Property SNMPV3AuthenticationKey(DealershipID As Guid) As String
        Get
            Return Decrypt(EncryptedSNMPV3AuthenticationKey, DealershipID, Salt)
        End Get
    End Property

    ''' <summary>
    ''' Any failure inside the decryption gives an empty string, so a wrong dealership ID or salt
    ''' looks the same as no stored secret.
    ''' </summary>
    Public Shared Function Decrypt(Value As String, DealershipID As Guid, Salt As Guid) As String
        Try
            Return Security.Decrypt(Value, DealershipID, Salt)
        Catch e As Exception
            Return ""
        End Try
    End Function

    Public ReadOnly Property SNMPV3PrivacyKey(DealershipID As Guid) As String
        Get
            Return Decrypt(EncryptedSNMPV3PrivacyKey, DealershipID, Salt)
        End Get
    End Property

    Public ReadOnly Property Salt As Guid
        Get
            Return mgidSalt
        End Get
    End Property

    Public ReadOnly Property RegistrationStatus As RegistrationStates
        Get
            Return mintRegistrationstatus
        End Get
    End Property


    ''' <summary>
    ''' Takes values that are already encrypted together with the salt they were made with; the two
    ''' must match or the decrypting properties return empty strings.
    ''' </summary>
    Public Sub SetEncryptedSNMPV3Settings(Salt As Guid, SNMPCommunity As String, SNMPUserName As String, SNMPV3AuthenticationKey As String, SNMPV3PrivacyKey As String, SNMPV3AuthenticationAlgorithm As SnmpSharpNet.AuthenticationDigests, SNMPV3PrivacyAlgorithm As SnmpSharpNet.PrivacyProtocols, SNMPV3ContextName As String)
		mgidSalt = Salt
		SNMPV3UserName = SNMPUserName
		mstrEncryptedSNMPV3AuthenticationKey = SNMPV3AuthenticationKey
		mstrEncryptedSNMPV3PrivacyKey = SNMPV3PrivacyKey
		Me.SNMPV3AuthenticationAlgorithm = SNMPV3AuthenticationAlgorithm
        Me.SNMPV3PrivacyAlgorithm = SNMPV3PrivacyAlgorithm
        mstrEncryptedSNMPCommunity = SNMPCommunity
        Me.SNMPV3ContextName = SNMPV3ContextName

		' In Visual Basic a Nothing user name also equals String.Empty, so both a null and an
		' empty name turn SNMPv3 off.
		Me.SNMPV3Enabled = SNMPUserName <> String.Empty
	End Sub

	Public Sub SetSNMPV3Settings(DealershipID As Guid, SNMPCommunity As String, SNMPUserName As String, SNMPV3AuthenticationKey As String, SNMPV3PrivacyKey As String, SNMPV3AuthenticationAlgorithm As SnmpSharpNet.AuthenticationDigests, SNMPV3PrivacyAlgorithm As SnmpSharpNet.PrivacyProtocols, SNMPV3ContextName As String)
		' A salt is created only when none exists, so it is in place before the encryptions below
		' and secrets that are not re-entered stay readable.
		If Me.Salt = Guid.Empty Then mgidSalt = Guid.NewGuid
		Me.SNMPV3Enabled = SNMPUserName <> String.Empty
		Me.SNMPV3UserName = SNMPUserName
        Me.SNMPV3ContextName = SNMPV3ContextName
		' A key equal to NOT_EDITED keeps its earlier encrypted value, so a form can submit
		' unchanged secrets without knowing them.
		If SNMPV3AuthenticationKey <> NOT_EDITED Then
            mstrEncryptedSNMPV3AuthenticationKey = Security.Encrypt(SNMPV3AuthenticationKey, DealershipID, Salt)
        End If
		If SNMPV3PrivacyKey <> NOT_EDITED Then
            mstrEncryptedSNMPV3PrivacyKey = Security.Encrypt(SNMPV3PrivacyKey, DealershipID, Salt)
        End If
        If SNMPCommunity <> NOT_EDITED Then
            mstrEncryptedSNMPCommunity = Security.Encrypt(SNMPCommunity, DealershipID, Salt)
        End If
		Me.SNMPV3AuthenticationAlgorithm = SNMPV3AuthenticationAlgorithm
        Me.SNMPV3PrivacyAlgorithm = SNMPV3PrivacyAlgorithm
    End Sub

    Public Sub SetRegistrationStatus(Status As RegistrationStates)
        mintRegistrationstatus = Status
    End Sub


    ''' <summary>
    ''' Replaces the whole shared map with this one address instead of adding to it, and because the
    ''' map is then non-null the simulator file is never read.
    ''' </summary>
    Public Shared Sub AddSimulator(Address As String, Walk As String)
        mobjSimulatedDevices = New Dictionary(Of String, String)
        ' The marker value is what MibWalkFile returns for this address; the walk itself is kept
        ' in SimulatorWalk.
        mobjSimulatedDevices.Add(Address, "use_property")
        SimulatorWalk = Walk
    End Sub

    Public Shared Property SimulatorWalk As String

    Public ReadOnly Property IsSimulator As Boolean
        Get
            ' Double-checked locking: the inner test repeats the outer one so that only one thread
            ' loads the file.
            If (mobjSimulatedDevices Is Nothing) Then
                SyncLock GetType(MfpDevice)
                    If (mobjSimulatedDevices Is Nothing) Then
                        Dim objDevices As New Dictionary(Of String, String)
                        Dim strPath As String = Path.Combine(DatabaseUtilities.GetDataDirectory, "simulator.dat")

                        Try
                            If (File.Exists(strPath)) Then

                                Dim objReader As StreamReader = File.OpenText(strPath)
                                Try
                                    Dim strLine As String = objReader.ReadLine

                                    ' ReadLine returns Nothing at end of file, which equals
                                    ' String.Empty in Visual Basic, so reading stops at the end or
                                    ' at the first blank line.
                                    Do Until (strLine = String.Empty)
                                        ' Each line is read as address,walk; on a repeated address
                                        ' the first line wins.
                                        If (Not (objDevices.ContainsKey(strLine.Split(",")(0)))) Then
                                            objDevices.Add(strLine.Split(",")(0), strLine.Split(",")(1))
                                        End If
                                        strLine = objReader.ReadLine
                                    Loop

                                Finally
                                    objReader.Close()
                                    objReader = Nothing
                                End Try
                            End If
                        Catch ex As Exception
                            ' A line without a comma throws when the second field is read; the
                            ' error is logged and the entries read before it are still stored.
                            LogException(ex)
                        End Try
                        mobjSimulatedDevices = objDevices
                    End If
                End SyncLock
            End If

            ' Matching is by the exact NetworkAddress string, so the same device written
            ' differently in the file is not found.
            Return mobjSimulatedDevices.ContainsKey(Me.NetworkAddress)
        End Get
    End Property

    Public ReadOnly Property MibWalkFile As String
        Get
            If (Me.IsSimulator) Then
                ' Safe to index here because IsSimulator has just confirmed the key exists.
                Return mobjSimulatedDevices.Item(Me.NetworkAddress)
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property SerialNumber As String
        Set(value As String)
            mstrSerial = FixSharpSerialNumber(Me.Manufacturer, Me.ModelName, value)
        End Set
        Get
            Return mstrSerial
        End Get
    End Property


    ''' <summary>
    ''' Empty or Nothing serials give "". For the specially handled manufacturer, outside the two
    ''' excluded models, a 10-character serial keeps its first 8 characters, so "ABCDEFGH12" becomes
    ''' "ABCDEFGH", while a 9-character serial is returned unchanged.
    ''' </summary>
    Public Shared Function FixSharpSerialNumber(Manufacturer As String, ModelName As String, SerialNumber As String) As String
        If SerialNumber = String.Empty Then
            Return ""
        End If

        If Manufacturer = "Sharp" AndAlso Not ValueIsAnyOf(ModelName, {"DX-B351PL", "DX-B352P"}) Then
            If SerialNumber.Length = 10 Then
                SerialNumber = Left(SerialNumber, 8)
            End If
        End If
        Return SerialNumber
    End Function


    Public Sub CheckNetworkAddress()
        ' With no host name there is nothing to resolve, so the stored address is kept.
        If Me.HostName <> String.Empty Then
            Dim strAddress As String = Me.GetAddressByDNSHostName()
            ' An empty result means DNS failed or gave no usable address; the current address is
            ' then kept.
            If strAddress <> String.Empty AndAlso strAddress <> Me.NetworkAddress Then
                Me.NetworkAddress = strAddress
                _NetworkAddressUpdated = True
            End If
        End If
    End Sub

    Public Sub SetHostName()
        ' Placeholder only; TryParse overwrites it, and an unparsable address leaves HostName
        ' unchanged.
        Dim Adr As IPAddress = New IPAddress(0)

        If IPAddress.TryParse(Me.NetworkAddress, Adr) Then
            Me.HostName = Me.GetDNSHostName(Adr)
        End If
    End Sub

    Private Function GetDNSHostName(Address As IPAddress) As String
        ' Only network-connected devices are looked up; any DNS error falls through to an empty
        ' result.
        If (Me.ConnectionType = MfpConnectionTypes.Network) Then
            Try
                Return Dns.GetHostEntry(Address).HostName
            Catch ex As Exception

            End Try
        End If

        Return ""
    End Function

    Private Function GetAddressByDNSHostName() As String
        Dim objIPAddress As IPAddress = Nothing

        Try
            If Me.HostName <> String.Empty Then
                For Each objTest As IPAddress In Dns.GetHostEntry(Me.HostName).AddressList
                    If objTest.ToString = Me.NetworkAddress Then
                        ' The existing network address is OK, so we're done.
                        Return objTest.ToString
                    ElseIf objTest.AddressFamily = AddressFamily.InterNetwork Then
                        objIPAddress = objTest
                    ElseIf objTest.AddressFamily = AddressFamily.InterNetworkV6 Then
                        If objIPAddress Is Nothing Then
                            objIPAddress = objTest
                        End If
                    End If
                Next
                If Not objIPAddress Is Nothing Then
                    Return objIPAddress.ToString
                End If
            End If
        Catch ex As Exception
        End Try
        ' Reached when the host name is empty, the lookup throws, or no IPv4 or IPv6 address was
        ' listed.
        Return ""
    End Function
End Class
End Namespace
