' Probes network devices over SNMP and turns their answers into a DetectedDevice, and also holds
' the shared OID and label constants, event-log helpers and install-folder cleanup. Discovery runs
' in two phases. A single get of DEVICE_TYPE_OID decides whether the host answered and what type
' it is. KeyOIDs then supplies the follow-up OIDs for that type, and each reply goes through
' ParseResult, which changes the one DetectedDevice in place. Replies are read in KeyOIDs order,
' and the manufacturer and serial flags set by earlier replies steer how later ones are read. The
' discovery overloads of QueryMFP report through two delegates, while the MfpDevice overload
' copies fresh readings into a stored device.
Imports System.Text
Imports System.Text.RegularExpressions
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.SNMP
Imports System.Net
Imports System.Threading
Imports SnmpSharpNet

''' <summary>
''' Each QueryMFP call builds its own SNMPWrapper and DetectedDevice, so probes share no discovery
''' state; the only module-level fields are the two cleanup arrays at the end.
''' </summary>
Public Module Globals

    ''' <summary>
    ''' Every logging helper sets this as the EventLog source before writing; WriteEntry registers a
    ''' missing source, which needs rights to create event sources.
    ''' </summary>
    Public Const EVENTLOG As String = "Sharp MICAS Agent Service"
    Public Const MFPUSERID As String = "100"
    Public Const TITLE_HEADING As String = "Agent Management Console"

    ''' <summary>
    ''' Both QueryMFP paths fetch this first; any reply marks the host as contacted, and ParseResult
    ''' searches its value text for the three private strings below to pick DeviceType.
    ''' </summary>
    Public Const DEVICE_TYPE_OID As String = "1.3.6.1.2.1.25.3.2.1.2.1"
    ''' <summary>
    ''' Matched with IndexOf anywhere in the returned value's text rather than by equality, and
    ''' tested first, so it wins over the two strings below.
    ''' </summary>
    Private Const HRDEVICEPRINTER As String = "1.3.6.1.2.1.25.3.1.5" 'http://oidref.com/1.3.6.1.2.1.25.3.1.5 hrDevicePrinter
    ''' <summary>
    ''' Tested last; a hit selects the non-printer device type and, in ParseResult, also fixes the
    ''' manufacturer and clears the third-party flag.
    ''' </summary>
    Private Const HRDEVICEOTHER As String = "1.3.6.1.2.1.25.3.1.1" 'http://oidref.com/1.3.6.1.2.1.25.3.1.1 hrDeviceOther
    ''' <summary>
    ''' Tested second, with the same substring search as the other two type strings.
    ''' </summary>
    Private Const HRDEVICEPRINTER_HPLJ400 As String = "0.1.3.6.1.2.1.25.3.1" 'http://oidref.com/1.3.6.1.2.1.25.3.1 hrDevicePrinter

    ''' <summary>
    ''' ParseResult's Select Case compares the dotted string form of each returned OID with these
    ''' values, so a value must equal the returned text exactly, including any instance suffix;
    ''' KeyOIDs lists them for the printer type.
    ''' </summary>
    Public Class PrinterOIDS

        ''' <summary>
        ''' The trimmed reply replaces any manufacturer already set and recomputes the third-party
        ''' flag whenever it is non-empty.
        ''' </summary>
        Public Const MANUFACTURER_OID As String = "1.3.6.1.2.1.43.8.2.1.14.1.1" 'http://oidref.com/1.3.6.1.2.1.43.8.2.1.14.1.1    prtConsoleDescription
        Public Const NAME_OID As String = "1.3.6.1.2.1.1.5.0" 'http://oidref.com/1.3.6.1.2.1.1.5    sysName
        Public Const LOCATION_OID As String = "1.3.6.1.2.1.1.6.0" 'http://oidref.com/1.3.6.1.2.1.1.6  sysLocation
        Public Const CONTACT_OID As String = "1.3.6.1.2.1.1.4" 'http://oidref.com/1.3.6.1.2.1.1.4  System Contact
        Public Const DESCRIPTION_OID As String = "1.3.6.1.2.1.25.3.2.1.3.1" 'http://oidref.com/1.3.6.1.2.1.25.3.2.1.3.1 hrDeviceDescr
        ''' <summary>
        ''' Listed in KeyOIDs just before DESCRIPTION_OID; its Case only sets a manufacturer by
        ''' substring search, and several description branches fetch the same OID again by its
        ''' literal value to read key/value tokens from it.
        ''' </summary>
        Public Const DESCRIPTION_OID_HP As String = "1.3.6.1.2.1.1.1.0" 'SCP Sx   System Description
        ''' <summary>
        ''' Fetched only on demand by one description branch, which splits the reply on commas and
        ''' then on colons.
        ''' </summary>
        Public Const DESCRIPTION_OID_HP2 As String = "1.3.6.1.4.1.11.2.3.9.1.1.7.0" 'SCP Sx JetDirect 
        ''' <summary>
        ''' Both MAC OIDs are in KeyOIDs; MACAddress keeps the first reply whose ParseMAC result is
        ''' non-empty, so the second fills in only when the first gave nothing usable.
        ''' </summary>
        Public Const MAC_OID As String = "1.3.6.1.2.1.2.2.1.6.1" 'http://oidref.com/1.3.6.1.2.1.2.2.1.6.* ifPhysAddress 
        Public Const MAC_OID2 As String = "1.3.6.1.2.1.2.2.1.6.2" 'http://oidref.com/1.3.6.1.2.1.2.2.1.6.* ifPhysAddress for Lexmark and Sharp (some reported as ".2")

        ''' <summary>
        ''' Shares one Case with most vendor serial OIDs below; there the first reply usually wins
        ''' because IsSerialSet blocks later ones, apart from the OIDs that belong to manufacturers
        ''' with their own rules.
        ''' </summary>
        Public Const SERIAL_OID As String = "1.3.6.1.2.1.43.5.1.1.17.1" 'http://oidref.com/1.3.6.1.2.1.43.5.1.1.17.1 prtGeneralSerialNumber
        Public Const SERIAL_OID_CANON As String = "1.3.6.1.4.1.1602.1.2.1.4.0" 'http://oidref.com/1.3.6.1.4.1.1602.1.2.1.4.0 
        Public Const SERIAL_OID_EPSON As String = "1.3.6.1.4.1.1248.1.2.2.1.1.1.5.1" 'http://oidref.com/1.3.6.1.4.1.1248.1.2.2.1.1.1.5.1 
        Public Const SERIAL_OID_PANASONIC As String = "1.3.6.1.4.1.258.405.1.1.1.5.0" 'http://oidref.com/1.3.6.1.4.1.258.405.1.1.1.5.0 
        Public Const SERIAL_OID_RICOH As String = "1.3.6.1.4.1.367.3.2.1.2.1.4.0" 'http://oidref.com/1.3.6.1.4.1.367.3.2.1.2.1.4.0 enterprise.ricoh.product.printer.rPTprinter.rPTSystem.rPTCapabilities.rPTProductInfo.rPTSerialNumber
        Public Const SERIAL_OID_KYOCERA As String = "1.3.6.1.4.1.1347.43.5.1.1.28.1" 'http://oidref.com/1.3.6.1.4.1.1347.43.5.1.1.28.1 prtGeneralSerialNumber
        Public Const SERIAL_OID_LEXMARK As String = "1.3.6.1.4.1.641.2.1.2.1.6" 'http://oidref.com/1.3.6.1.4.1.641.2.1.2.1.6
        Public Const SERIAL_OID_LEXMARK2 As String = "1.3.6.1.4.1.641.2.1.2.1.6.1" 'http://oidref.com/1.3.6.1.4.1.641.2.1.2.1.6.1 
        Public Const SERIAL_OID_LEXMARK3 As String = "1.3.6.1.4.1.641.6.2.3.1.5.1" 'http://oidref.com/1.3.6.1.4.1.641.6.2.3.1.5.1 
        ''' <summary>
        ''' This OID and the next share a Case that assigns only for two exact manufacturer names
        ''' and never checks IsSerialSet, so when both answer the later one in KeyOIDs order is the
        ''' value left.
        ''' </summary>
        Public Const SERIAL_OID_PANTUM As String = "1.3.6.1.4.1.40093.1.1.1.5" 'http://oidref.com/1.3.6.1.4.1.40093.1.1.1.5 System Name
        Public Const SERIAL_OID_PANTUM2 As String = "1.3.6.1.4.1.40093.6.1.2" 'http://oidref.com/1.3.6.1.4.1.40093.6.1.2 System Serial Number
        ''' <summary>
        ''' Last serial OID in KeyOIDs; NUL characters are stripped from its reply, and a model
        ''' containing the serial is cut off before it.
        ''' </summary>
        Public Const SERIAL_OID_DELL As String = "1.3.6.1.4.1.674.10898.1.1.1.0"


    End Class

    ''' <summary>
    ''' OIDs for the non-printer device type; KeyOIDs takes contact, serial and description from
    ''' here and name and location from PrinterOIDS, since those two values are identical.
    ''' </summary>
    Public Class AquosOIDs
        Public Const NAME_OID_AQUOS As String = "1.3.6.1.2.1.1.5.0" 'http://oidref.com/1.3.6.1.2.1.1.5 sysName
        Public Const SERIAL_OID_AQUOS As String = "1.3.6.1.4.1.2385.1.1.3.2.1.2.1.0" 'http://oidref.com/1.3.6.1.4.1.2385.1.1.3.2.1.2.1.0 enterprise.sharp.ns_print_mgnt.version_info.serial_number
        Public Const DESCRIPTION_OID_AQUOS As String = "1.3.6.1.4.1.2385.1.1.3.2.1.3.1.0" 'http://oidref.com/1.3.6.1.4.1.2385.1.1.3.2.1.3.1.0 enterprise.sharp.ns_print_mgnt.version_info.firmware_version
        ''' <summary>
        ''' ParseResult matches this value through an equal string literal in the contact Case,
        ''' where the reply is only searched for a serial pattern.
        ''' </summary>
        Public Const CONTACT_OID_AQUOS As String = "1.3.6.1.4.1.2385.1.1.1.2.1.10" 'http://oidref.com/1.3.6.1.4.1.2385.1.1.1.2.1.10  enterprise.sharp.ns_common_mgnt.serv_info_group.contact_name_string
        Public Const LOCATION_OID_AQUOS As String = "1.3.6.1.2.1.1.6.0" 'http://oidref.com/1.3.6.1.2.1.1.6  sysLocation

    End Class

    ''' <summary>
    ''' Fixed human-readable label strings, grouped into settings, readings and events so callers
    ''' reference them by category.
    ''' </summary>
    Public Class SkywellHeadings

        Public Class SettingTypes
            Public Const APP_VERSION As String = "App Version"
            Public Const BOOSTER_PUMP_MAX As String = "Booster Pump Max"
            Public Const BOOSTER_PUMP_PRIME_TIME As String = "Booster Pump Prime Time"
            Public Const COLD_TANK_SET_POINT As String = "Cold Tank Set Point Degrees C"
            Public Const FIRMWARE_VERSION As String = "Firmware Version"
            Public Const HOT_TANK_SET_POINT As String = "Hot Tank Set Point Degrees C"
            Public Const IS_COLLECTION_TO_STORAGE_TANK_ON As String = "Is Collection To Storage Tank On"
            Public Const IS_COOLER_COMPRESSOR_ON As String = "Is Cooler Compressor On"
            Public Const IS_DEFROST_ON As String = "Is Defrost On"
            Public Const IS_DEHUMIDIFIER_ON As String = "Is Dehumidifier On"
            Public Const IS_HOT_TANK_ON As String = "Is Hot Tank On"
            Public Const IS_NEGATIVE_ION_ON As String = "Is Neg Ion On"
            Public Const IS_OZONE_ON As String = "Is Ozone On"
            Public Const IS_RECIRCULATION_ON As String = "Is Recirculation On"
            Public Const IS_REFRESH_MODE_ON As String = "Is Refresh Mode On"
            Public Const IS_SERVICE_MODE_ON As String = "Is Service Mode On"
            Public Const IS_UV_COLD_TANK_ON As String = "Is UV Cold Tank On"
            Public Const IS_UV_COLLECTION_TANK_ON As String = "Is UV Collection Tank On"
            Public Const REFRESH_MODE_END_TIME As String = "Refresh Mode End Time"
            Public Const UV_COLD_MAXIMUM_FILTRATION_VALUE As String = "Uv Cold Max Filtration Value"
            Public Const UV_COLD_MAXIMUM_RECIRCULATION_VALUE As String = "Uv Cold Max Recirc Value"
            Public Const UV_COLD_SENSOR_FAULT_MINIMUM As String = "Uv Cold Sensor Fault Minimum"
            Public Const UV_COLLECTION_MAXIMUM_VALUE As String = "Uv Collection Max Value"
            Public Const UV_COLLECTION_SENSOR_FAULT_MINIMUM As String = "Uv Collection Sensor Fault Minimum"
            Public Const WATER_TYPE_BEING_DISPENSED As String = "Water Type Being Dispensed"

        End Class

        Public Class ReadingTypes
            Public Const AMBIENT_HUMIDITY As String = "Ambient Humidity"
            Public Const AMBIENT_TEMPERATURE As String = "Ambient Temp Degrees C"
            Public Const BOOSTER_PUMP_BLOCKAGE_COUNTER_MAX As String = "Booster Pump Blockage Counter Max"
            Public Const COLD_TANK_LEVEL As String = "Cold Tank Level"
            Public Const COLD_TEMPERATURE As String = "Cold Temp Degrees C"
            Public Const COLLECTION_LEVEL As String = "Collection Tank Level"
            Public Const DEFROST_TEMPERATURE As String = "Defrost Temp Degrees C"
            Public Const DEHUMIDIFIER_FAN_LOAD As String = "Dehumidifier Fan Load"
            Public Const FAN_SPEED As String = "Fan Speed Pct"
            Public Const HEAT_SINK_TEMPERATURE As String = "Heat Sink Degrees C"
            Public Const HOT_TANK_BOTTOM_TEMPERATURE As String = "Hot Tank Bottom Degrees C"
            Public Const HOT_TANK_TOP_TEMPERATURE As String = "Hot Tank Top Degrees C"
            Public Const HOT_TEMPERATURE As String = "Hot Temp Degrees C"
            Public Const HOT_WATER_LEVEL As String = "Hot Water Level"
            Public Const PH_VALUE As String = "Ph Value"
            Public Const UV_1_SENSOR_VALUE As String = "UV 1 Sensor Value"
            Public Const UV_2_SENSOR_VALUE As String = "UV 2 Sensor Value"
            Public Const WATER_DISPENSED As String = "Water Dispensed L"
            Public Const WATER_GENERATED As String = "Water Generated L"

        End Class

        Public Class EventTypes
            Public Const BOOSTER_PUMP_BLOCKAGE_FAULT As String = "Booster Pump Blockage Fault"
            Public Const COLLECTION_DOOR_OPEN As String = "Is Collection Door Open"
            Public Const EMPTY_TANK As String = "Is Empty Tank Check"
            Public Const OZONE_1_FAULT As String = "Is Ozone 1 Fault On"
            Public Const OZONE_2_FAULT As String = "Is Ozone 2 Fault On"
            Public Const PH_FAULT As String = "Is Ph Fault On"
            Public Const RECIRCULATION_ERROR As String = "Recirculation Error"
            ''' <summary>
            ''' The text is identical to SettingTypes.IS_SERVICE_MODE_ON, so a lookup by label text
            ''' alone cannot tell the event from the setting.
            ''' </summary>
            Public Const SERVICE_MODE As String = "Is Service Mode On"
            Public Const TDS_FAULT As String = "Is Tds Fault On"
            Public Const UV_1_FAULT As String = "Is Uv 1 Fault On"
            Public Const UV_2_FAULT As String = "Is Uv 2 Fault On"
        End Class

    End Class

#Region "Version Strings"

    ''' <summary>
    ''' Formats major, minor and build with at least two digits each and drops the revision, so
    ''' 3.7.12 becomes 03.07.12; a two-part Version has Build -1, which the 00 format writes as -01.
    ''' </summary>
    Public Function ToLongString(ByVal Version As Version) As String

        Return Version.Major.ToString("00") & "." & Version.Minor.ToString("00") & "." & Version.Build.ToString("00")

    End Function

    ''' <summary>
    ''' Like ToLongString except that an undefined build (-1) prints as 00, so 2.5 gives 02.05.00;
    ''' parts of 100 or more keep all their digits, so 1.2.345 gives 01.02.345.
    ''' </summary>
    Public Function ToShortString(ByVal Version As Version) As String

        Return Version.Major.ToString("00") & "." & Version.Minor.ToString("00") & "." & If(Version.Build = -1, "00", Version.Build.ToString("00"))

    End Function

#End Region

    ''' <summary>
    ''' Changes a url to use https instead of http
    ''' </summary>
    Public Function UseHttps(ByVal Url As String) As String

        Dim objUri As New UriBuilder(Url)
        ' Only the http default port is cleared, so the https result falls back to its own default
        ' port; any other explicit port, such as 8080, is carried over unchanged.
        If objUri.Scheme = "http" AndAlso objUri.Port = 80 Then
            objUri.Port = -1
        End If
        ' Port -1 tells UriBuilder to omit the port, and the scheme is replaced whether the input
        ' was http or already https.
        objUri.Scheme = "https"

        Return objUri.ToString

    End Function

#Region "Logging"
    ''' <summary>
    ''' Adds model, serial and network address when a device is given; when the exception has an
    ''' inner exception only that one is written, so the outer exception's message and stack do not
    ''' appear.
    ''' </summary>
    Public Sub LogException(ByVal Device As MfpDevice, ByVal Ex As Exception)
        Using objLog As New EventLog()
            Dim strInfo As String = ""

            If Device IsNot Nothing Then
                strInfo = "Model: " & Device.ModelName & ", Serial: " & Device.SerialNumber & ", Network Address: " & Device.NetworkAddress.ToString & vbCrLf
            End If

            objLog.Source = EVENTLOG

            ' Only one level is unwrapped; Exception.ToString of the inner exception still
            ' includes any exceptions nested inside it.
            If Ex.InnerException IsNot Nothing Then
                objLog.WriteEntry(strInfo & Ex.InnerException.ToString, EventLogEntryType.Error)
            Else
                objLog.WriteEntry(strInfo & Ex.ToString, EventLogEntryType.Error)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the exception text, its StatusCode as an integer in parentheses and then the request
    ''' URI, for example text followed by (404): RequestUri: and the URI; with no message the entry
    ''' ends after the colon.
    ''' </summary>
    Public Sub LogException(ByVal Message As System.Net.Http.HttpRequestMessage, ByVal Ex As RenlaNia.MICASAgent.Lib.OData.ODataException)
        Using objLog As New EventLog()
            Dim strInfo As String = ""

            If Message IsNot Nothing Then
                strInfo = "RequestUri: " & Message.RequestUri.ToString
            End If

            objLog.Source = EVENTLOG

            objLog.WriteEntry(Ex.ToString & "(" & CInt(Ex.StatusCode).ToString & "): " & strInfo, EventLogEntryType.Error)
        End Using

    End Sub
    ''' <summary>
    ''' Same unwrapping rule as the device overload, without a device prefix; the discovery QueryMFP
    ''' uses it when the device-added callback throws.
    ''' </summary>
    Public Sub LogException(ByVal Ex As Exception)
        Using objLog As New EventLog()
            objLog.Source = EVENTLOG

            If Ex.InnerException IsNot Nothing Then
                objLog.WriteEntry(Ex.InnerException.ToString, EventLogEntryType.Error)
            Else
                objLog.WriteEntry(Ex.ToString, EventLogEntryType.Error)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the message unchanged as an Error entry, with no prefix and no exception detail.
    ''' </summary>
    Public Sub LogError(ByVal Message As String)
        Using objLog As New EventLog()
            objLog.Source = EVENTLOG
            objLog.WriteEntry(Message, EventLogEntryType.Error)
        End Using
    End Sub
    Public Sub LogInformation(ByVal Message As String)
    End Sub
#End Region

    ''' <summary>
    ''' Creates a new provider on each call and returns the server URL field of the settings it
    ''' loads; this method keeps no copy of the value between calls.
    ''' </summary>
    Public Function GetRenlaNiaServerUrlSetting() As String
        Dim objProvider As SqlCeProvider
        Dim objSettings As MfpHelperSettings

        objProvider = New SqlCeProvider
        objSettings = objProvider.GetMfpHelperSettings
        objProvider = Nothing

        Return objSettings.RenlaNiaURL
    End Function

    ''' <summary>
    ''' Reads the disable-unknowndevicereporting appSettings key; a missing key or text
    ''' Boolean.TryParse rejects, such as yes or 1, yields False, while true in any letter case
    ''' yields True.
    ''' </summary>
    Public Function IsUnknownDeviceReportingDisabled() As Boolean
        Dim blnValue As Boolean = False
        Dim strValue As String = System.Configuration.ConfigurationManager.AppSettings.Item("disable-unknowndevicereporting")

        If Boolean.TryParse(strValue, blnValue) Then
            Return blnValue
        Else
            Return False
        End If


    End Function

#Region "  Query Printer/MFP  "

    ''' <summary>
    ''' IPAddress.Parse throws FormatException for text that is not an IP literal, before any SNMP
    ''' traffic; passing Nothing as the token gives the default token, which never signals
    ''' cancellation.
    ''' </summary>
    Public Sub QueryMFP(ByVal Address As String, ByVal SNMPCommunity As String, ByVal SNMPV3Username As String, ByVal SNMPV3AuthenticationKey As String, ByVal SNMPV3PrivacyKey As String, ByVal SNMPV3AuthenticationAlgorithm As AuthenticationDigests, ByVal SNMPV3PrivacyAlgorithm As PrivacyProtocols, ByVal SNMPV3ContextName As String, ByVal DeviceAddedCallback As DeviceAddedDelegate, ByVal NoResponseCallback As NoResponseDelegate)
        QueryMFP(System.Net.IPAddress.Parse(Address), SNMPCommunity, SNMPV3Username, SNMPV3AuthenticationKey, SNMPV3PrivacyKey, SNMPV3AuthenticationAlgorithm, SNMPV3PrivacyAlgorithm, SNMPV3ContextName, DeviceAddedCallback, NoResponseCallback, Nothing)
    End Sub

    ''' <summary>
    ''' Same parse as above, but the caller's token is forwarded so the follow-up loop can stop
    ''' early.
    ''' </summary>
    Public Sub QueryMFP(ByVal Address As String, ByVal SNMPCommunity As String, ByVal SNMPV3Username As String, ByVal SNMPV3AuthenticationKey As String, ByVal SNMPV3PrivacyKey As String, ByVal SNMPV3AuthenticationAlgorithm As AuthenticationDigests, ByVal SNMPV3PrivacyAlgorithm As PrivacyProtocols, ByVal SNMPV3ContextName As String, ByVal DeviceAddedCallback As DeviceAddedDelegate, ByVal NoResponseCallback As NoResponseDelegate, ByVal CancellationToken As System.Threading.CancellationToken)
        QueryMFP(System.Net.IPAddress.Parse(Address), SNMPCommunity, SNMPV3Username, SNMPV3AuthenticationKey, SNMPV3PrivacyKey, SNMPV3AuthenticationAlgorithm, SNMPV3PrivacyAlgorithm, SNMPV3ContextName, DeviceAddedCallback, NoResponseCallback, CancellationToken)
    End Sub


    ''' <summary>
    ''' Community-only form: it passes empty SNMPv3 user, keys and context, the zero values of both
    ''' algorithm enums and the default cancellation token.
    ''' </summary>
    Public Sub QueryMFP(ByVal Address As IPAddress, ByVal SNMPCommunity As String, ByVal DeviceAddedCallback As DeviceAddedDelegate, ByVal NoResponseCallback As NoResponseDelegate)
        QueryMFP(Address, SNMPCommunity, "", "", "", Nothing, Nothing, "", DeviceAddedCallback, NoResponseCallback, Nothing)
    End Sub

    ''' <summary>
    ''' Probes one address and reports at most one outcome: NoResponseCallback when the type get
    ''' fails or no type is recognised, DeviceAddedCallback with the filled device otherwise, and
    ''' neither when cancellation is seen during the follow-up gets. Both callbacks run on the
    ''' calling thread.
    ''' </summary>
    Public Sub QueryMFP(ByVal Address As IPAddress, ByVal SNMPCommunity As String, ByVal SNMPV3Username As String, ByVal SNMPV3AuthenticationKey As String, ByVal SNMPV3PrivacyKey As String, ByVal SNMPV3AuthenticationAlgorithm As AuthenticationDigests, ByVal SNMPV3PrivacyAlgorithm As PrivacyProtocols, ByVal SNMPV3ContextName As String, ByVal DeviceAddedCallback As DeviceAddedDelegate, ByVal NoResponseCallback As NoResponseDelegate, ByVal CancellationToken As System.Threading.CancellationToken)

        Dim objResults As Dictionary(Of Oid, AsnType)
        Dim objDevice As New DetectedDevice
        Dim blnHasContacted As Boolean = False

        ' The device starts as third-party; only a manufacturer check in ParseResult or below
        ' clears the flag.
        objDevice.IsThirdParty = True

        Dim objSNMP As New SNMPWrapper(Address.ToString, SNMPCommunity, SNMPV3Username, SNMPV3AuthenticationKey, SNMPV3PrivacyKey, SNMPV3AuthenticationAlgorithm, SNMPV3PrivacyAlgorithm, SNMPV3ContextName)
        ' The Nothing checks below are what decide whether the host answered; a Nothing result is
        ' read as no reply.
        objSNMP.SuppressExceptions = True
        ' Only this first get, which decides contact, uses 4000 with one retry; the loop below
        ' sets 500 for every follow-up get, including the extra gets ParseResult makes through the
        ' same wrapper.
        objSNMP.Timeout = 4000 '(For Java/Lexmark and PHP.net/Linux and SCP S3)
        objSNMP.Retry = 1

        blnHasContacted = False

        blnHasContacted = False

        'Identify as printer
        objResults = objSNMP.Get(DEVICE_TYPE_OID)

        ' Any non-Nothing result counts as contact even when ParseResult recognises no type, so
        ' such a host is later reported as not a printer rather than as timed out.
        If objResults IsNot Nothing Then
            blnHasContacted = True
            ParseResult(objSNMP, objResults, objDevice)
        End If

        If blnHasContacted Then
            ' A type that KeyOIDs does not list returns an empty array, so the loop makes no gets.
            Dim arrOIDs() As String = KeyOIDs(objDevice.DeviceType)
            For Each strOID As String In arrOIDs
                objSNMP.Timeout = 500
                objResults = objSNMP.Get(strOID)

                If objResults IsNot Nothing Then
                    ParseResult(objSNMP, objResults, objDevice)
                End If

                ' Cancellation is checked only after a get returns, so a request in flight runs to
                ' its timeout; leaving here skips both callbacks, and the caller gets no report
                ' for this address.
                If CancellationToken <> Nothing AndAlso CancellationToken.IsCancellationRequested Then
                    Exit Sub
                End If
                objSNMP.Timeout = 500
            Next


        End If

        ' A host that is silent on the type OID gets this message whatever else it might answer.
        If Not blnHasContacted Then
            If NoResponseCallback IsNot Nothing Then
                NoResponseCallback.Invoke(Address, "Timed out waiting for a response")
            End If
        Else

            ' A device read as manufacturer Unknown with model Processor Type is demoted to the
            ' Unknown type before the type test below.
            If objDevice.Manufacturer IsNot Nothing AndAlso objDevice.Manufacturer = "Unknown" AndAlso objDevice.Model IsNot Nothing AndAlso objDevice.Model = "Processor Type" Then
                objDevice.DeviceType = MfpDevice.DeviceTypes.Unknown
            End If

            ' For an enum, <> Nothing compares against its zero value, so this branch runs for
            ' every type except the zero member.
            If objDevice.DeviceType <> Nothing Then

                ' In Visual Basic, = String.Empty is also true for Nothing, so a name that was
                ' never set gets the placeholder as well.
                If objDevice.Name = String.Empty Then
                    objDevice.Name = "Name not set"
                End If

                ' Exact, case-sensitive match, so Unknown with a capital letter is kept.
                If objDevice.Location = "unknown" Then
                    objDevice.Location = ""
                End If

                ' An unset manufacturer leaves the device third-party.
                ' Only the one name compared here makes the device first-party.
                objDevice.IsThirdParty = If(objDevice.Manufacturer IsNot Nothing AndAlso objDevice.Manufacturer.ToLower = "sharp", False, True)

                ' The address is set only on this success path; failure reports pass the address
                ' separately.
                objDevice.Address = Address

                ' Credentials are taken from the wrapper's device, not from the call arguments, so
                ' the reported device carries the wrapper's encrypted form and its salt.
                objDevice.EncryptedSNMPCommunity = objSNMP.Device.EncryptedSNMPCommunity
                objDevice.Salt = objSNMP.Device.Salt

                ' SNMPv3 fields are copied only when the wrapper reports v3 as enabled; otherwise
                ' they keep DetectedDevice's defaults.
                If objSNMP.Device.SNMPV3Enabled Then
                    objDevice.SNMPV3Enabled = True
                    objDevice.SNMPV3UserName = objSNMP.Device.SNMPV3UserName
                    objDevice.SNMPV3ContextName = objSNMP.Device.SNMPV3ContextName
                    objDevice.EncryptedSNMPV3AuthenticationKey = objSNMP.Device.EncryptedSNMPV3AuthenticationKey
                    objDevice.EncryptedSNMPV3PrivacyKey = objSNMP.Device.EncryptedSNMPV3PrivacyKey
                    objDevice.SNMPV3AuthenticationAlgorithm = objSNMP.Device.SNMPV3AuthenticationAlgorithm
                    objDevice.SNMPV3PrivacyAlgorithm = objSNMP.Device.SNMPV3PrivacyAlgorithm
                End If

                ' Any exception from the callback, including the NullReferenceException raised
                ' when the callback is Nothing, is logged without device details and does not
                ' leave QueryMFP.
                Try
                    DeviceAddedCallback.Invoke(objDevice)
                Catch ex As Exception
                    LogException(ex)
                End Try

            Else

                ' The second failure reason: the host answered, but its type value matched none of
                ' the known type strings.
                If NoResponseCallback IsNot Nothing Then
                    NoResponseCallback.Invoke(Address, "Not a Printer or Aquos board")
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Applies each returned OID and value pair to objData in place and returns True when a
    ''' recognised Case set blnSuccess; the callers here ignore the result. One device receives many
    ''' calls, so each Case depends on Manufacturer and IsSerialSet as left by earlier replies, and
    ''' some Cases make extra gets through objSNMPWrapper.
    ''' </summary>
    Private Function ParseResult(ByVal objSNMPWrapper As SNMPWrapper, ByVal objResults As Dictionary(Of Oid, AsnType), ByVal objData As DetectedDevice) As Boolean
        Dim blnSuccess As Boolean = False

        For Each objResult As KeyValuePair(Of Oid, AsnType) In objResults
            ' Keys are compared by their dotted text, so a returned OID with any other suffix
            ' matches no Case and is skipped without notice.
            Select Case objResult.Key.ToString
                Case DEVICE_TYPE_OID 'is not a printer then ignore

                    'Printer - has to be this to be a printer  
                    'Other   - to accomodate aquos boards
                    If objResult.Value.ToString.IndexOf(HRDEVICEPRINTER) >= 0 Then
                        objData.DeviceType = MfpDevice.DeviceTypes.Printer
                    ElseIf objResult.Value.ToString.IndexOf(HRDEVICEPRINTER_HPLJ400) >= 0 Then
                        objData.DeviceType = MfpDevice.DeviceTypes.Printer
                    ElseIf objResult.Value.ToString.IndexOf(HRDEVICEOTHER) >= 0 Then
                        ' This sets the manufacturer and first-party status together; a later
                        ' description reply can still change both.
                        objData.DeviceType = MfpDevice.DeviceTypes.Aquos
                        objData.Manufacturer = "Sharp"
                        objData.IsThirdParty = False
                    End If

                    ' Success is reported even when none of the three type strings matched,
                    ' leaving DeviceType unchanged.
                    blnSuccess = True
                Case PrinterOIDS.MANUFACTURER_OID
                    ' The trimmed text, even when empty, replaces any manufacturer set earlier,
                    ' including the one set by the type Case.
                    objData.Manufacturer = objResult.Value.ToString.Trim

                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer <> String.Empty Then
                        objData.IsThirdParty = If(objData.Manufacturer.ToLower = "sharp", False, True)
                    End If

                    blnSuccess = True
                Case PrinterOIDS.NAME_OID
                    objData.Name = objResult.Value.ToString.Trim
                    blnSuccess = True
                Case PrinterOIDS.LOCATION_OID
                    objData.Location = objResult.Value.ToString.Trim
                    If Not objData.IsSerialSet Then
                        Dim objMatch As Match = Regex.Match(objResult.Value.ToString.Trim, "\(S\/*N: (.*)\)")
                        ' Groups.Count includes group 0, so 2 means the single capture group is
                        ' present; the location text itself is stored unchanged above.
                        If objMatch.Success And objMatch.Groups.Count >= 2 Then
                            objData.Serial = objMatch.Groups(1).Value
                            objData.IsSerialSet = True
                        End If
                    End If
                    blnSuccess = True
                ' The contact text is not stored; it is only searched for the same serial pattern.
                ' The literal equals the contact OID that KeyOIDs lists for the non-printer type.
                Case PrinterOIDS.CONTACT_OID, "1.3.6.1.4.1.2385.1.1.1.2.1.10" 'Aquo (alternative oid is a note)
                    If Not objData.IsSerialSet Then
                        Dim objMatch As Match = Regex.Match(objResult.Value.ToString.Trim, "\(S\/*N: (.*)\)")
                        If objMatch.Success And objMatch.Groups.Count >= 2 Then
                            objData.Serial = objMatch.Groups(1).Value
                            objData.IsSerialSet = True
                        End If
                    End If
                    blnSuccess = True
                ' The literal equals the description OID listed for the non-printer type; only
                ' text starting with the one vendor word tested here changes anything, and this
                ' Case never sets blnSuccess.
                Case "1.3.6.1.4.1.2385.1.1.3.2.1.3.1.0" 'Aquos - Description
                    If objResult.Value.ToString.ToLower.IndexOf("sharp ") = 0 Then
                        objData.Manufacturer = "Sharp"
                        objData.Model = Replace(objResult.Value.ToString, "SHARP ", "").Trim
                    End If

                ' Identifies manufacturer and model from the description text: prefixes are tested
                ' on lower-cased text and must sit at index 0, so a vendor word later in the text
                ' is ignored, and the order of the ElseIf chain matters where prefixes overlap,
                ' such as a longer company form tested before its short form.
                Case PrinterOIDS.DESCRIPTION_OID
                    If objResult.Value.ToString.ToLower.IndexOf("sharp ") = 0 Then
                        objData.Manufacturer = "Sharp"
                        ' The module's Replace removes every case-insensitive occurrence of the
                        ' prefix plus its space, not only the leading one, so Abc Laser abc
                        ' Edition with prefix Abc becomes Laser Edition.
                        objData.Model = Replace(objResult.Value.ToString, "SHARP ", "").Trim
                    ElseIf objResult.Value.ToString.ToLower.IndexOf("samsung ") = 0 Then
                        objData.Manufacturer = "Samsung"
                        objData.Model = Replace(objResult.Value.ToString, "Samsung ", "").Trim

                        ' When no serial is known yet, the system description is fetched and split
                        ' on semicolons; a token whose first space-separated word is s/n supplies
                        ' its second word as the serial, so MDL Z;S/N 123 gives 123.
                        If Not objData.IsSerialSet Then
                            Dim objSerialResults As Dictionary(Of Oid, AsnType)
                            objSerialResults = objSNMPWrapper.Get("1.3.6.1.2.1.1.1.0")
                            If objSerialResults IsNot Nothing AndAlso objSerialResults.Count > 0 Then
                                For Each objItem As KeyValuePair(Of Oid, AsnType) In objSerialResults
                                    Dim arrTokens() As String = objItem.Value.ToString.Split(";")
                                    For Each strToken As String In arrTokens
                                        ' A token that starts with a space has an empty first
                                        ' word, so text such as MDL Z; S/N 123 is not found.
                                        Dim arrItems() As String = strToken.Split(" ")
                                        If arrItems.Length > 1 Then
                                            Dim strKey As String = arrItems(0)
                                            Dim strValue As String = arrItems(1)

                                            Select Case strKey.ToLower
                                                Case "s/n"
                                                    If Not objData.IsSerialSet Then
                                                        objData.Serial = strValue
                                                        objData.IsSerialSet = True
                                                    End If
                                            End Select

                                        End If
                                    Next

                                Next
                            End If

                        End If

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("brother ") = 0 Then
                        objData.Manufacturer = "Brother"
                        objData.Model = Replace(objResult.Value.ToString, "Brother ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("canon ") = 0 Then
                        objData.Manufacturer = "Canon"
                        objData.Model = Replace(objResult.Value.ToString, "Canon ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("ricoh ") = 0 Then
                        objData.Manufacturer = "Ricoh"
                        objData.Model = Replace(objResult.Value.ToString, "RICOH ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("epson ") = 0 Then
                        objData.Manufacturer = "Epson"
                        objData.Model = Replace(objResult.Value.ToString, "EPSON ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("oki data corp ") = 0 Then
                        objData.Manufacturer = "OKI"
                        objData.Model = Replace(objResult.Value.ToString, "OKI DATA CORP ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("oki ") = 0 Then
                        objData.Manufacturer = "OKI"
                        objData.Model = Replace(objResult.Value.ToString, "OKI ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("konica minolta ") = 0 Then
                        objData.Manufacturer = "Konica Minolta"
                        objData.Model = Replace(objResult.Value.ToString, "Konica Minolta ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("konica ") = 0 Then
                        objData.Manufacturer = "Konica Minolta"
                        objData.Model = Replace(objResult.Value.ToString, "Konica ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("toshiba ") = 0 Then
                        objData.Manufacturer = "Toshiba"
                        objData.Model = Replace(objResult.Value.ToString, "TOSHIBA ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("dell ") = 0 Then
                        objData.Manufacturer = "Dell"
                        objData.Model = Replace(objResult.Value.ToString, "Dell ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("ibm ") = 0 Then
                        objData.Manufacturer = "IBM"

                        If Regex.IsMatch(Replace(objResult.Value.ToString, "IBM ", "").Trim, "IBM Infoprint\s.*\s") Then
                            objData.Model = Regex.Match(Replace(objResult.Value.ToString, "IBM ", "").Trim, "IBM Infoprint\s.*\s").Value.Trim
                        Else

                            objData.Model = Replace(objResult.Value.ToString, "IBM ", "").Trim

                            If objData.Model.ToLower.IndexOf("infoprint 21") >= 0 Then
                                objData.Model = "Infoprint 21"
                            End If
                        End If
                    ElseIf objResult.Value.ToString.ToLower.IndexOf("panasonic ") = 0 Then
                        objData.Manufacturer = "Panasonic"
                        objData.Model = Replace(objResult.Value.ToString, "Panasonic ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("unisys ") = 0 Then
                        objData.Manufacturer = "Unisys"
                        objData.Model = Replace(objResult.Value.ToString, "Unisys ", "").Trim

                    ElseIf objResult.Value.ToString.ToLower.IndexOf("lexmark ") = 0 Then
                        objData.Manufacturer = "Lexmark"

                        'Get the model from the description oid
                        Dim objSerialResults As Dictionary(Of Oid, AsnType)
                        Dim intPos As Integer

                        ' The model is the system description up to the character before the word
                        ' version, with the vendor word removed; a description that begins with
                        ' version, or has none, leaves the model unset.
                        objSerialResults = objSNMPWrapper.Get("1.3.6.1.2.1.1.1.0")

                        If objSerialResults IsNot Nothing AndAlso objSerialResults.Count > 0 Then
                            For Each objItem As KeyValuePair(Of Oid, AsnType) In objSerialResults
                                intPos = objItem.Value.ToString.ToLower.IndexOf("version")
                                If intPos > 0 Then
                                    objData.Model = Replace(objItem.Value.ToString.Substring(0, intPos - 1), "Lexmark ", "").Trim
                                    ' The serial is the first word left after removing
                                    ' manufacturer, model and a space from the description, so
                                    ' model X1 with description text ending in X1 AB12 rest gives
                                    ' AB12; this overwrites any serial set earlier.
                                    Dim arrTokens() As String = Replace(objResult.Value.ToString, objData.Manufacturer & " " & objData.Model & " ", "").Split(" ")

                                    If arrTokens.Length > 0 Then
                                        objData.Serial = arrTokens(0)
                                        objData.IsSerialSet = True
                                    End If
                                End If
                            Next
                        End If


                    ElseIf objResult.Value.ToString.ToLower.IndexOf("officejet ") = 0 Then
                        objData.Manufacturer = "Hewlett Packard"
                        objData.Model = objResult.Value.ToString.Trim

                        'Get the serial number from the description oid
                        Dim objSerialResults As Dictionary(Of Oid, AsnType)

                        ' Reads comma-separated key:value tokens from the vendor-specific OID; key
                        ' sn sets the serial if none is set yet, and key mdl replaces the model
                        ' with the two-letter prefix removed.
                        objSerialResults = objSNMPWrapper.Get(PrinterOIDS.DESCRIPTION_OID_HP2)
                        If objSerialResults IsNot Nothing AndAlso objSerialResults.Count > 0 Then

                            For Each objItem As KeyValuePair(Of Oid, AsnType) In objSerialResults
                                Dim arrTokens() As String = objItem.Value.ToString.Split(",")
                                For Each strToken As String In arrTokens
                                    Dim arrItems() As String = strToken.Split(":")
                                    If arrItems.Length > 1 Then
                                        ' Only the text between the first and second colon is the
                                        ' value, and keys are not trimmed, so a token that follows
                                        ' a comma and a space is not recognised.
                                        Dim strKey As String = strToken.Split(":")(0)
                                        Dim strValue As String = strToken.Split(":")(1)

                                        Select Case strKey.ToLower
                                            Case "sn"
                                                If Not objData.IsSerialSet Then
                                                    objData.Serial = strValue
                                                    objData.IsSerialSet = True
                                                End If
                                            Case "mdl"
                                                objData.Model = Replace(strValue, "HP ", "")
                                        End Select

                                    End If
                                Next
                            Next
                        End If

                    ElseIf objResult.Value.ToString.IndexOf("hp ") = 0 Then 'get serial number from a different string
                        objData.Manufacturer = "Hewlett Packard"
                        objData.Model = Replace(objResult.Value.ToString, "hp ", "").Trim

                        'Get the serial number from the description oid
                        ParseHPData(objSNMPWrapper, objData)

                    ElseIf objResult.Value.ToString.IndexOf("HP ") = 0 Then  'get serial number from a different string
                        objData.Manufacturer = "Hewlett Packard"
                        objData.Model = Replace(objResult.Value.ToString, "HP ", "").Trim

                        'Get the serial number from the description oid
                        ParseHPData(objSNMPWrapper, objData)

                    ElseIf objResult.Value.ToString.ToUpper.IndexOf("COMCOLOR") = 0 Then
                        objData.Manufacturer = "RISO"
                        objData.Model = objResult.Value.ToString.Trim

                    Else
                        ' A manufacturer already set by the console-description or
                        ' system-description OID is removed from the model text. With none set,
                        ' the first word of a multi-word description becomes the manufacturer, so
                        ' Abc Model 9 gives Abc and Model 9; text without a space, or starting
                        ' with one, sets nothing.
                        If objData.Manufacturer <> String.Empty Then
                            If objResult.Value.ToString.ToLower.IndexOf(objData.Manufacturer.ToLower & " ") = 0 Then
                                objData.Model = Replace(objResult.Value.ToString, objData.Manufacturer & " ", "").Trim
                            ElseIf objResult.Value.ToString.ToLower.IndexOf(" ") < 0 Then
                                'single word
                                objData.Model = objResult.Value.ToString
                            Else
                                ' With a known manufacturer that is not at the start, every
                                ' occurrence of its name is removed wherever it appears, without
                                ' needing a following space.
                                objData.Model = Replace(objResult.Value.ToString, objData.Manufacturer, "").Trim
                            End If
                        Else
                            If objResult.Value.ToString.IndexOf(" ") > 0 Then
                                objData.Manufacturer = objResult.Value.ToString.Split(" ")(0)
                                objData.Model = Replace(objResult.Value.ToString, objData.Manufacturer & " ", "").Trim
                            End If
                        End If
                    End If

                    ' Recomputed after the chain so that whichever branch set a manufacturer
                    ' decides third-party status; an empty manufacturer leaves the earlier flag.
                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer <> String.Empty Then
                        objData.IsThirdParty = If(objData.Manufacturer.ToLower = "sharp", False, True)
                    End If

                    'these should be unknown
                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer.ToLower.Trim = "snagit" Then
                        objData.DeviceType = MfpDevice.DeviceTypes.Unknown
                    End If
                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer.ToLower.Trim = "send" Then
                        objData.DeviceType = MfpDevice.DeviceTypes.Unknown
                    End If
                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer.ToLower.Trim = "pdffactory" Then
                        objData.DeviceType = MfpDevice.DeviceTypes.Unknown
                    End If
                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer.ToLower.Trim = "efi" Then
                        If objData.Model IsNot Nothing AndAlso objData.Model.ToLower.IndexOf("fiery") >= 0 Then
                            objData.DeviceType = MfpDevice.DeviceTypes.Unknown
                        End If
                    End If
                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer.ToLower.Trim = "fiery" Then
                        objData.DeviceType = MfpDevice.DeviceTypes.Unknown
                    End If
                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer.ToLower.Trim = "processor" Then
                        objData.DeviceType = MfpDevice.DeviceTypes.Unknown
                    End If
                    If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer.ToLower.Trim = "cpu" Then
                        objData.DeviceType = MfpDevice.DeviceTypes.Unknown
                    End If

                    ' Runs after the demotion checks, so those see the raw names, and before the
                    ' pattern table, which matches against the normalised names.
                    NormalizeManufacturer(objData)

                    If objData.Model IsNot Nothing Then

                        ' Only the first applicable rule trims the model: text before a semicolon
                        ' not at index 0; else, when the serial contains a hyphen, text before the
                        ' serial's first segment; else text before v or v1 between spaces.
                        If objData.Model.IndexOf(";"c) > 0 Then
                            objData.Model = objData.Model.Split(";")(0).Trim
                        ElseIf objData.Serial IsNot Nothing AndAlso objData.Serial.IndexOf("-"c) >= 0 Then
                            ' With model X500 ABC-123 and serial ABC-123, the split on ABC with
                            ' empty entries removed leaves X500 as the first part.
                            objData.Model = objData.Model.Split(New String() {objData.Serial.Split("-")(0)}, StringSplitOptions.RemoveEmptyEntries)(0).Trim
                        ElseIf objData.Model.IndexOf(" v ") >= 0 Then
                            objData.Model = objData.Model.Split(New String() {" v "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim
                        ElseIf objData.Model.IndexOf(" v1 ") >= 0 Then
                            objData.Model = objData.Model.Split(New String() {" v1 "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim
                        End If


                    End If

                    ' The patterns run only for models containing a space. ParseModel applies a
                    ' pattern only when the manufacturer equals its first argument, ignoring case,
                    ' so list order sets priority within each manufacturer.
                    If objData.Model IsNot Nothing AndAlso objData.Model.IndexOf(" "c) >= 0 Then

                        ' "(?<TAG>.+)" means capture the following text as "TAG"
                        '     . -   anything or nothing
                        '     + -   one or more of anything
                        '\s*-	Any white-space character(zero or more times)
                        '\d*-	Any digit	(zero or more times)
                        '\d+- Any digit	(one or more times)
                        '(x|y) - Capture either x or y

                        'Specialization (Lowercase)
                        'Some rules are specific manufacturer
                        'Some rules are not
                        Dim objPatterns As New List(Of Pattern)
                        ' Unanchored, greedy patterns like this end the capture at the last place
                        ' where the rest still matches, so X 1 2.0 gives X 1; the next entry for
                        ' the same manufacturer is tried only when no space followed by digits or
                        ' dots appears.
                        objPatterns.Add(New Pattern("canon", "(?<model>.+) [0-9.]+"))
                        objPatterns.Add(New Pattern("canon", "(?<model>.+) R[0-9.]+\/PH"))
                        ' ParseModel matches with IgnoreCase, so a bracket such as [A-Z] also
                        ' accepts lower case, and ^ anchors to the model left after the prefix was
                        ' removed.
                        objPatterns.Add(New Pattern("dell", "^([A-Z]{1}aser Printer (?<model>[0-9A-Za-z]+) .*)")) 'Dell Laser Printer 5310n - "D Laser Printer E515dn - Dell"
                        objPatterns.Add(New Pattern("dell", "^(Laser Printer (?<model>[0-9A-Za-z]+))")) 'Laser Printer 5210n
                        objPatterns.Add(New Pattern("dell", "^(Laser MFP (?<model>[0-9A-Za-z]+))")) 'Laser MFP 5110cn
                        objPatterns.Add(New Pattern("dell", "^(MFP Laser (?<model>[0-9A-Za-z]+))")) 'MFP Laser 5110cn v2
                        objPatterns.Add(New Pattern("dell", "^(MFP (?<model>[0-9A-Za-z]+))"))
                        objPatterns.Add(New Pattern("dell", "^(Dell Color Laser )(?<model>[0-9A-Za-z]+)"))
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (Mono Laser Printer).*")) 'Dell Mono Laser Printer 1230c, B2360d MULTIFUNCTION, etc
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (Laser Printer).*"))  'Dell Laser Printer 5230dn
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (Color MFP).*")) 'Dell Color MFP 5130cdn Multifunction Printer (3001352.001), Dell Color MFP 3115cn v6
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (Color Printer).*")) 'Dell Color Printer 3130cn, Dell Color Printer 3110cn v7, Dell Color Printer 1320c, Dell Color Printer C1660W, Dell Color Printer 1350cnw, Dell Color Printer 3330dn Crosshatch
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (Color Laser).*")) 'Dell Color Laser 2145cn Printer
                        objPatterns.Add(New Pattern("dell", "^(Color MFP) (?<model>[0-9A-Za-z]+) Multifunction Printer"))
                        objPatterns.Add(New Pattern("dell", "^(Color MFP) (?<model>[0-9A-Za-z]+)"))
                        objPatterns.Add(New Pattern("dell", "^(Color Printer) (?<model>[0-9A-Za-z]+)"))
                        objPatterns.Add(New Pattern("dell", "^(Color Laser) (?<model>[0-9A-Za-z]+)"))
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (Laser MFP).*"))   'Dell Multifunction Laser Printer 5135cn
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (Mono MFP).*")) 'Dell Mono MFP 3335dn Crosshatch
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (MFP).*"))   'Dell Multifunction Laser Printer 3115cn v5
                        objPatterns.Add(New Pattern("dell", "^(?<model>[0-9A-Za-z]+) (Laser).*"))
                        ' The quantifiers limit the captured code, so S2810dn rest gives S2810dn,
                        ' while a code with one digit too many or too few fails.
                        objPatterns.Add(New Pattern("dell", "^(?<model>S[0-9]{3,5}[A-Za-z]{2,3}) .*")) 'S2810dn DSK.2810.MFPS.EWPS.COM -- Part Number: 861VX (01R90FS) Smart Multifunction Printer
                        objPatterns.Add(New Pattern("dell", "^(?<model>V[0-9]{3,5}) series.*")) ' V513w series
                        objPatterns.Add(New Pattern("dell", "^(?<model>B[0-9]{3,5}dnf) .*")) 'B2360dnf
                        objPatterns.Add(New Pattern("dell", "^(?<model>B[0-9]{0,5}) .* -- Part Number.+")) 'B1160w DSK.2810.MFPS.EWPS.COM -- Part Number: D3DK9 () Mono Laser Muly-Function Printer
                        objPatterns.Add(New Pattern("dell", "^(Printer (?<model>[0-9A-Za-z]+))")) 'Printer 1100
                        objPatterns.Add(New Pattern("hewlett packard", "^Color LaserJet .+ MFP (?<model>[0-9A-Za-z]+)"))
                        objPatterns.Add(New Pattern("hewlett packard", "^Color LaserJet Pro (?<model>[0-9A-Za-z]+)"))
                        objPatterns.Add(New Pattern("hewlett packard", "^(?<model>Designjet [0-9A-Za-z ]+) \([0-9]{1,3}.{1,2} sized*\)"))
                        objPatterns.Add(New Pattern("hewlett packard", "^(?<model>OfficeJet .+) [e-]{0,2}all-in-one.*")) 'OfficeJet 6500A plus e-all-in-one series
                        objPatterns.Add(New Pattern("hewlett packard", "^(?<model>ENVY .+) All-in-one.*")) 'Envy 5640 Series All-in-One
                        objPatterns.Add(New Pattern("hewlett packard", "^(?<model>Photo [0-9A-Za-z]+) All-in-one.*")) 'Photo C4780 All-in-One
                        ' Captures the whole text from the start whenever at least two more spaces
                        ' follow the first word, so later entries for this manufacturer only see
                        ' text that fails this form.
                        objPatterns.Add(New Pattern("hewlett packard", "^(?<model>LaserJet .+ .+)"))
                        objPatterns.Add(New Pattern("hewlett packard", "^(?<model>.+) printer")) 'Tango X printer
                        objPatterns.Add(New Pattern("hewlett packard", "^(?<model>.+) mfp$")) 'Color Laserjet 4730 mfp
                        objPatterns.Add(New Pattern("ibm", "^(?<model>Infoprint [0-9A-Za-z]+ Eco) .+ .+"))
                        objPatterns.Add(New Pattern("ibm", "^(?<model>InfoPrint [0-9A-Za-z]+) .+ .+"))
                        objPatterns.Add(New Pattern("infoprint", "^InfoPrint (?<model>[0-9A-Za-z]+) .+ .+"))
                        objPatterns.Add(New Pattern("kodak", "^(?<model>Verite [0-9A-Za-z]+ Plus) .+"))
                        objPatterns.Add(New Pattern("kodak", "^(?<model>Verite [0-9A-Za-z]+) .+"))
                        objPatterns.Add(New Pattern("kodak", "^(?<model>Verite [0-9A-Za-z]+) .+"))
                        ' Requires two spaces after the first word: X2 abc 1.0 gives X2, but X2
                        ' abc is left unchanged.
                        objPatterns.Add(New Pattern("lexmark", "^(?<model>[0-9A-Za-z]+) [A-Za-z0-9]* [A-Za-z0-9.]*"))
                        objPatterns.Add(New Pattern("oki", "^(?<model>.+) MFP"))
                        objPatterns.Add(New Pattern("ricoh", "^(?<model>Aficio SP .+) [A-Za-z0-9]* [A-Za-z0-9.]*"))
                        objPatterns.Add(New Pattern("source technologies", "^(?<model>[A-Za-z0-9-]+) [A-Za-z0-9]* [A-Za-z0-9.]*"))
                        objPatterns.Add(New Pattern("unisys", "^(?<model>[A-Za-z0-9-]+) [A-Za-z0-9]* [A-Za-z0-9.]*"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>AltaLink [0-9A-Za-z]+) MFP"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>DocuPrint [0-9A-Za-z]+) Network Laser.*"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>[0-9A-Za-z]+) Copier.*"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>[0-9A-Za-z]+) Printer.*"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>.+) with EFI Fiery Controller")) 'WorkCentre 7830 with EFI Fiery Controller for Xerox
                        objPatterns.Add(New Pattern("xerox", "^(?<model>AltaLink [0-9A-Za-z]+) Multifunction Printer"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>VersaLink [0-9A-Za-z ]+) Multifunction Printer"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>VersaLink [0-9A-Za-z ]+) Printer"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>Workcentre [0-9A-Za-z ]+) .*[-]*Printer"))
                        objPatterns.Add(New Pattern("xerox", "^(?<model>Phaser [0-9A-Za-z]+)MFP$"))

                        For Each objItem As Pattern In objPatterns
                            ' ParseModel rewrites objData.Model on success, so stopping at the
                            ' first match keeps later patterns from running on the shortened text.
                            If ParseModel(objData, objItem.Manufacturer, objItem.RegExPattern) = True Then
                                Exit For
                            End If
                        Next

                    End If

                    ' Runs whether or not a pattern matched, and Replace drops every occurrence of
                    ' series, not only the trailing one, so X series Y series becomes X Y.
                    If objData.Model IsNot Nothing AndAlso objData.Model.EndsWith(" series", StringComparison.InvariantCultureIgnoreCase) Then
                        objData.Model = Replace(objData.Model, " series", "")
                    End If

                    blnSuccess = True
                Case PrinterOIDS.SERIAL_OID_LEXMARK3 '"1.3.6.1.4.1.641.6.2.3.1.5.1"
                    ' Assigns without checking IsSerialSet, so this reply overwrites any serial
                    ' read from the OIDs listed before it in KeyOIDs.
                    objData.Serial = objResult.Value.ToString.Trim
                    objData.IsSerialSet = True
                    blnSuccess = True
                Case PrinterOIDS.SERIAL_OID_PANTUM, PrinterOIDS.SERIAL_OID_PANTUM2 '"1.3.6.1.4.1.40093.1.1.1.5", "1.3.6.1.4.1.40093.6.1.2"

                    'Special Case: need to handle being able to detect older Pantum Models
                    'Pantum 2500W shows the firmware version in the SERIAL_OID_PANTUM2 OID

                    'Pantum works differently due to a firmware bug.
                    'We have to use the device name and ip address from the SERIAL_OID_PANTUM OID
                    'but the serial # is in the SERIAL_OID_PANTUM2 OID

                    If ValueIsAnyOf(objData.Manufacturer, {"Pantum", "Sharp"}) Then
                        ' ValueIsAnyOf is an exact, case-sensitive comparison, so only the two
                        ' names spelled as ParseResult sets them qualify; this Case sets no
                        ' success flag.
                        objData.Serial = objResult.Value.ToString.Trim
                        objData.IsSerialSet = True
                    End If

                Case PrinterOIDS.SERIAL_OID, PrinterOIDS.SERIAL_OID_CANON, PrinterOIDS.SERIAL_OID_EPSON, PrinterOIDS.SERIAL_OID_PANASONIC, PrinterOIDS.SERIAL_OID_RICOH, PrinterOIDS.SERIAL_OID_KYOCERA, PrinterOIDS.SERIAL_OID_LEXMARK, PrinterOIDS.SERIAL_OID_LEXMARK2, AquosOIDs.SERIAL_OID_AQUOS, PrinterOIDS.SERIAL_OID_DELL
                    ' The first rule accepts even an empty reply and marks the serial as set,
                    ' which blocks later OIDs; a manufacturer in the excluded list gets a generic
                    ' OID only through the last rule, which needs non-empty text.
                    If Not objData.IsSerialSet AndAlso (objData.Manufacturer Is Nothing OrElse Not ValueIsAnyOf(objData.Manufacturer, {"Pantum", "Dell", "Lexmark"})) Then
                        objData.Serial = objResult.Value.ToString.Trim
                        objData.IsSerialSet = True
                    ElseIf (objResult.Key.ToString = PrinterOIDS.SERIAL_OID_LEXMARK OrElse objResult.Key.ToString = PrinterOIDS.SERIAL_OID_LEXMARK2) AndAlso objData.Manufacturer = "Lexmark" Then
                        objData.Serial = objResult.Value.ToString.Trim
                        objData.IsSerialSet = True
                    ElseIf objResult.Key.ToString = PrinterOIDS.SERIAL_OID_DELL AndAlso objData.Manufacturer = "Dell" Then
                        ' NUL characters are removed before comparing; if the model contains the
                        ' serial, only the text before it is kept, so model B1 XYZ9 with serial
                        ' XYZ9 becomes B1.
                        objData.Serial = objResult.Value.ToString.Trim.Replace(Chr(0), "")
                        objData.IsSerialSet = True
                        If objData.Serial IsNot Nothing AndAlso objData.Model IsNot Nothing AndAlso objData.Model.IndexOf(objData.Serial) >= 0 Then
                            objData.Model = objData.Model.Trim.Split(New String() {objData.Serial}, StringSplitOptions.RemoveEmptyEntries)(0).Trim
                        End If
                    ElseIf Not objData.IsSerialSet AndAlso objResult.Value.ToString.Trim <> String.Empty Then
                        objData.Serial = objResult.Value.ToString.Trim
                        objData.IsSerialSet = True
                    End If


                    blnSuccess = True
                ' Matches a substring anywhere in the lower-cased text, in a fixed order; it comes
                ' after MANUFACTURER_OID and before DESCRIPTION_OID in KeyOIDs, so it overrides
                ' the former and feeds the generic branch of the latter.
                Case PrinterOIDS.DESCRIPTION_OID_HP ' Some inkjets are not SxJ

                    If objResult.Value.ToString.ToLower.IndexOf("kyocera") >= 0 Then
                        objData.Manufacturer = "Kyocera"
                        blnSuccess = True
                    ElseIf objResult.Value.ToString.ToLower.IndexOf("sharp") >= 0 Then
                        objData.Manufacturer = "Sharp"
                        blnSuccess = True
                    ElseIf objResult.Value.ToString.ToLower.IndexOf("pantum") >= 0 Then
                        objData.Manufacturer = "Pantum"
                        blnSuccess = True
                    End If

                Case PrinterOIDS.MAC_OID, PrinterOIDS.MAC_OID2
                    If String.IsNullOrEmpty(objData.MACAddress) Then
                        ' ParseMAC may return empty text, which leaves the field open for the
                        ' second MAC OID.
                        objData.MACAddress = ParseMAC(objResult.Value.ToString.Trim)
                    End If

                    ' For one manufacturer the raw MAC text with spaces removed becomes the
                    ' serial, but only when no serial has been set.
                    If Not objData.IsSerialSet AndAlso objData.Manufacturer = "RISO" Then
                        If objResult.Value.ToString.Trim <> String.Empty Then
                            objData.Serial = objResult.Value.ToString.Trim.Replace(" ", "")
                            objData.IsSerialSet = True
                            blnSuccess = True
                        End If
                    End If


            End Select
        Next

        ' A final pass removes NUL characters that any branch copied into the serial.
        If objData.Serial IsNot Nothing AndAlso objData.Serial.IndexOf(Chr(0)) >= 0 Then
            objData.Serial = objData.Serial.Replace(Chr(0), "")
        End If

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Maps lower-cased company spellings to one canonical name and returns True only when a
    ''' mapping applied. For product-line words found in the manufacturer slot it also puts the line
    ''' name in front of the model; those branches require Model to be set.
    ''' </summary>
    Public Function NormalizeManufacturer(ByVal objData As DetectedDevice) As Boolean

        If objData.Manufacturer IsNot Nothing Then
            Select Case objData.Manufacturer.ToLower
                Case "toshiba corporation"
                    objData.Manufacturer = "Toshiba"
                    Return True
                Case "konica"
                    objData.Manufacturer = "Konica Minolta"
                    Return True
                Case "ips co."
                    objData.Manufacturer = "InfoPrint"
                    If objData.Model.StartsWith("infoprint ", StringComparison.InvariantCultureIgnoreCase) Then
                        objData.Model = Replace(objData.Model, "infoprint ", "")
                    End If
                    Return True
                Case "oki data corp", "okidata"
                    objData.Manufacturer = "OKI"
                    Return True
                Case "samsung electronics"
                    objData.Manufacturer = "Samsung"
                    Return True
                ' The line name is put back in front of the model unless the model already begins
                ' with it, ignoring case; the branches below that add a line name work the same
                ' way.
                Case "ecosys"
                    objData.Manufacturer = "Kyocera"
                    If Not objData.Model.StartsWith("ecosys", StringComparison.InvariantCultureIgnoreCase) Then
                        objData.Model = "ECOSYS " & objData.Model
                    End If
                    Return True
                Case "taskalfa"
                    objData.Manufacturer = "Kyocera"
                    If Not objData.Model.StartsWith("taskalfa", StringComparison.InvariantCultureIgnoreCase) Then
                        objData.Model = "TASKalfa " & objData.Model
                    End If
                    Return True
                Case "envy"
                    objData.Manufacturer = "Hewlett Packard"
                    If Not objData.Model.StartsWith("envy", StringComparison.InvariantCultureIgnoreCase) Then
                        objData.Model = "Envy " & objData.Model
                    End If
                    Return True
                Case "hp", "hewlett-packard"
                    objData.Manufacturer = "Hewlett Packard"
                    Return True
                Case "deskjet"
                    objData.Manufacturer = "Hewlett Packard"
                    If Not objData.Model.StartsWith("deskjet", StringComparison.InvariantCultureIgnoreCase) Then
                        objData.Model = "DeskJet " & objData.Model
                    End If
                    Return True
                Case "officejet"
                    objData.Manufacturer = "Hewlett Packard"
                    If Not objData.Model.StartsWith("officejet", StringComparison.InvariantCultureIgnoreCase) Then
                        objData.Model = "OfficeJet " & objData.Model
                    End If
                    Return True
                Case "lexmark international"
                    objData.Manufacturer = "Lexmark"
                    Return True
                Case "murata machinery ltd"
                    objData.Manufacturer = "Muratec"
                    Return True
                Case "unisys corp."
                    objData.Manufacturer = "Unisys"
                    Return True
            End Select
        End If

        Return False

    End Function

    ''' <summary>
    ''' Applies the pattern only when the device's trimmed, lower-cased manufacturer equals the
    ''' lower-cased argument, which is not trimmed, so table names must have no surrounding spaces;
    ''' the match itself ignores case.
    ''' </summary>
    Public Function ParseModel(ByVal objData As DetectedDevice, ByVal Manufacturer As String, ByVal RegExPattern As String) As Boolean
        If objData.Manufacturer IsNot Nothing AndAlso objData.Manufacturer.ToLower.Trim = Manufacturer.ToLower Then
            If objData.Model IsNot Nothing Then

                Dim objMatch As Match = Regex.Match(objData.Model, RegExPattern, RegexOptions.IgnoreCase)
                If objMatch.Success Then
                    ' Success needs a group named model that took part in the match; its text
                    ' replaces the model untrimmed.
                    If objMatch.Groups.Item("model").Success Then
                        objData.Model = objMatch.Groups("model").Value
                        Return True
                    End If
                End If
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Equality is exact and case-sensitive; CompareTo must not be Nothing because its Length is
    ''' read first.
    ''' </summary>
    Public Function ValueIsAnyOf(ByVal Value As String, ByVal CompareTo() As String) As Boolean
        If CompareTo.Length = 0 Then
            Return False
        End If

        For Each strValue As String In CompareTo
            If strValue = Value Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' A six-character value is taken as raw address bytes and each UTF-8 byte written as two hex
    ''' digits and a space, so ABCDEF gives 41 42 43 44 45 46; any other text passes through to the
    ''' final filter.
    ''' </summary>
    Public Function ParseMAC(ByVal Value As String) As String
        Dim strTemp As String

        If Value Is Nothing Then
            strTemp = ""
        ElseIf Value.Length = 6 Then
            Dim intBytes() As Byte = Encoding.UTF8.GetBytes(Value)
            strTemp = ""

            For Each intByte As Byte In intBytes
                strTemp = strTemp & intByte.ToString("X2") & " "
            Next
        Else
            strTemp = Value
        End If

        ' Upper-cases the text and keeps only hex digits and spaces, so 00:1A:2B:3C:4D:5E becomes
        ' 001A2B3C4D5E.
        Return Regex.Replace(strTemp.ToUpper.Trim(), "([^0-9A-F ])", String.Empty)

    End Function

    ''' <summary>
    ''' Reads comma-separated key:value tokens from the system description: sn sets the serial if
    ''' none is set, and pid sets the model only when it is still empty or Nothing. Keys are not
    ''' trimmed, so in MFG:X, SN:1 the key after the space is missed.
    ''' </summary>
    Public Sub ParseHPData(ByVal objSNMPWrapper As SNMPWrapper, ByVal objData As DetectedDevice)
        Dim objSerialResults As Dictionary(Of Oid, AsnType) = objSNMPWrapper.Get("1.3.6.1.2.1.1.1.0")

        If objSerialResults IsNot Nothing AndAlso objSerialResults.Count > 0 Then

            For Each objItem As KeyValuePair(Of Oid, AsnType) In objSerialResults
                Dim arrTokens() As String = objItem.Value.ToString.Split(",")
                For Each strToken As String In arrTokens
                    Dim arrItems() As String = strToken.Split(":")
                    If arrItems.Length > 1 Then
                        Dim strKey As String = strToken.Split(":")(0)
                        Dim strValue As String = strToken.Split(":")(1)

                        Select Case strKey.ToLower
                            Case "sn"
                                If Not objData.IsSerialSet Then
                                    objData.Serial = strValue
                                    objData.IsSerialSet = True
                                End If
                            Case "pid"
                                If objData.Model = String.Empty Then
                                    objData.Model = Replace(strValue, "HP ", "")
                                End If

                        End Select

                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' The search text is matched literally and case-insensitively, and every occurrence is
    ''' replaced, not only a leading one.
    ''' </summary>
    Public Function Replace(ByVal Value As String, ByVal StringToReplace As String, ByVal ReplaceWith As String) As String
        ' Unqualified Replace calls in this module resolve to this function, not to the Visual
        ' Basic Strings.Replace; ReplaceWith is read as a regex substitution, so a $ in it is not
        ' literal.
        Return System.Text.RegularExpressions.Regex.Replace(Value, System.Text.RegularExpressions.Regex.Escape(StringToReplace), ReplaceWith, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The order is significant because ParseResult reads fields set by earlier replies: name,
    ''' location and contact first, then both manufacturer sources, then the description, then
    ''' serials and finally MAC; any other type yields an empty array.
    ''' </summary>
    Public Function KeyOIDs(ByVal DeviceType As MfpDevice.DeviceTypes) As String()
        Select Case DeviceType
            Case MfpDevice.DeviceTypes.Printer
                Return New String() {PrinterOIDS.NAME_OID, PrinterOIDS.LOCATION_OID, PrinterOIDS.CONTACT_OID, PrinterOIDS.MANUFACTURER_OID, PrinterOIDS.DESCRIPTION_OID_HP, PrinterOIDS.DESCRIPTION_OID, PrinterOIDS.SERIAL_OID, PrinterOIDS.SERIAL_OID_CANON, PrinterOIDS.SERIAL_OID_EPSON, PrinterOIDS.SERIAL_OID_PANASONIC, PrinterOIDS.SERIAL_OID_RICOH, PrinterOIDS.SERIAL_OID_KYOCERA, PrinterOIDS.SERIAL_OID_LEXMARK, PrinterOIDS.SERIAL_OID_LEXMARK2, PrinterOIDS.SERIAL_OID_LEXMARK3, PrinterOIDS.SERIAL_OID_PANTUM, PrinterOIDS.SERIAL_OID_PANTUM2, PrinterOIDS.SERIAL_OID_DELL, PrinterOIDS.MAC_OID, PrinterOIDS.MAC_OID2}
            Case MfpDevice.DeviceTypes.Aquos
                Return New String() {PrinterOIDS.NAME_OID, PrinterOIDS.LOCATION_OID, AquosOIDs.CONTACT_OID_AQUOS, AquosOIDs.SERIAL_OID_AQUOS, AquosOIDs.DESCRIPTION_OID_AQUOS}
        End Select
        Return {}
    End Function

#End Region


#Region "  Query Skywell  "

    ''' <summary>
    ''' Re-reads a stored device with its saved SNMP settings and copies fresh data into it only
    ''' when the model and serial agree with what is stored. Returns True when the host answered,
    ''' False for a mismatch with no model, and throws UnexpectedDeviceException for a mismatch with
    ''' a model. A host that answers but has no recognised type still returns True without copying
    ''' anything.
    ''' </summary>
    Public Function QueryMFP(ByVal Device As MfpDevice) As Boolean

        Dim objResults As Dictionary(Of Oid, AsnType)
        Dim objDevice As New DetectedDevice
        Dim blnHasContacted As Boolean = False

        Dim objSNMP As New SNMPWrapper(Device)
        ' Every get here, follow-ups included, uses 3 retries at 5000, with no cancellation check
        ' and no demotion of processor-type devices.
        objSNMP.Retry = 3
        objSNMP.Timeout = 5000

        'Identify as printer
        objResults = objSNMP.Get(DEVICE_TYPE_OID)

        If objResults IsNot Nothing Then
            blnHasContacted = True
            ParseResult(objSNMP, objResults, objDevice)
        End If

        If blnHasContacted Then
            Dim arrOIDs() As String = KeyOIDs(objDevice.DeviceType)
            For Each strOID As String In arrOIDs

                objResults = objSNMP.Get(strOID)

                If objResults IsNot Nothing Then
                    blnHasContacted = True
                    ParseResult(objSNMP, objResults, objDevice)
                End If
            Next


        End If

        If blnHasContacted AndAlso objDevice.DeviceType <> Nothing Then
            ' IPAddress.Parse throws when the stored NetworkAddress is not an IP literal, such as
            ' a host name.
            objDevice.Address = IPAddress.Parse(Device.NetworkAddress)

            Dim strSerial As String
            ' The read serial passes through MfpDevice's fix-up helper before it is compared with
            ' the stored serial.
            strSerial = MfpDevice.FixSharpSerialNumber(objDevice.Manufacturer, objDevice.Model, objDevice.Serial)

            ' Blank stored values act as wildcards: a stored empty model with stored serial AB1
            ' accepts any model whose adjusted serial is ab1 in any letter case; strSerial must
            ' not be Nothing when a stored serial exists.
            If (Device.ModelName = String.Empty OrElse (objDevice.Model IsNot Nothing AndAlso objDevice.Model.ToLower = Device.ModelName.ToLower)) AndAlso
                (Device.SerialNumber = String.Empty OrElse strSerial.ToLower = Device.SerialNumber.ToLower) Then
                If objDevice.DeviceType = MfpDevice.DeviceTypes.Printer Then
                    If objDevice.Manufacturer IsNot Nothing AndAlso objDevice.Manufacturer.ToLower = "sharp" Then
                        objDevice.IsThirdParty = False
                    Else
                        objDevice.IsThirdParty = True
                    End If

                    If objDevice.Location = "unknown" Then
                        objDevice.Location = ""
                    End If
                End If

                ' CopyTo writes the fresh readings into the stored device; the name fallback below
                ' runs afterwards, so it sees the copied name.
                objDevice.CopyTo(Device)

                If objDevice.DeviceType = MfpDevice.DeviceTypes.Printer Then
                    If Device.Name = String.Empty Then
                        Device.Name = Device.NetworkAddress
                    End If
                End If
            Else
                ' A mismatch with no model read counts as an incomplete reply rather than a
                ' different device.
                If String.IsNullOrEmpty(objDevice.Model) Then
                    Return False
                Else
                    Throw New UnexpectedDeviceException(Device, objDevice)
                End If

            End If

        End If

        Return blnHasContacted
    End Function

#End Region

#Region "  File Cleanup  "

    ''' <summary>
    ''' Deletes each listed file and then each listed folder with its contents, relative to the
    ''' application root; each entry swallows its own failure, so one locked file does not stop the
    ''' rest.
    ''' </summary>
    Public Sub Cleanup()

        For Each strOldFile As String In mstrOldFiles
            Cleanup(strOldFile)

        Next

        For Each strSubFolder As String In mstrOldFolders
            CleanupFolder(strSubFolder)
        Next

    End Sub

    ''' <summary>
    ''' delete the file named in the File parameter.
    ''' </summary>
    Public Sub Cleanup(ByVal File As String)
        ' BaseDirectory is lower-cased and every \bin is removed, so a program running from
        ' root\bin resolves against root, and entries prefixed bin\ lead back into bin; a folder
        ' such as \binaries would also be altered, becoming \aries.
        Dim strStartupPath As String = AppDomain.CurrentDomain.BaseDirectory
        strStartupPath = strStartupPath.ToLower.Replace("\bin", "")

        Try
            If System.IO.File.Exists(System.IO.Path.Combine(strStartupPath, File)) Then
                System.IO.File.Delete(System.IO.Path.Combine(strStartupPath, File))

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' delete the folder named in the Path parameter.
    ''' </summary>
    Public Sub CleanupFolder(ByVal Path As String)
        ' Resolves the root in the same way as Cleanup(File); Directory.Delete with True removes
        ' the folder's contents recursively.
        Dim strStartupPath As String = AppDomain.CurrentDomain.BaseDirectory
        strStartupPath = strStartupPath.ToLower.Replace("\bin", "")

        Try
            If System.IO.Directory.Exists(System.IO.Path.Combine(strStartupPath, Path)) Then
                System.IO.Directory.Delete(System.IO.Path.Combine(strStartupPath, Path), True)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Paths relative to the resolved root, some with a bin\ prefix; a missing file is skipped by
    ''' the Exists check.
    ''' </summary>
    Public mstrOldFiles() As String = {"install.bat",
                                          "startsvc.bat",
                                          "stopsvc.bat",
                                          "uninstall.bat",
                                          "upgrade.bat",
                                          "bin\sharpziplib.dll",
                                          "bin\countrylistbox.dll",
                                          "bin\countrylistbox.xml",
                                          "bin\dotnetnuke.dll",
                                          "bin\dotnetnuke.xml",
                                          "bin\dotnetnuke.services.syndication.dll",
                                          "bin\dotnetnuke.webcontrols.dll",
                                          "bin\dotnetnuke.webutility.dll",
                                          "bin\dotnetnuke.webutility.xml",
                                          "bin\evritia.renlania.lib.dll",
                                          "bin\evritia.renlania.lib.pdb",
                                          "MfpHelperServices.asmx",
                                          "ultravnc\logo.bmp",
                                          "ultravnc\MSRC4Plugin.dsm",
                                          "ultravnc\vnchooks.dll",
                                          "ultravnc\winvnc.exe",
                                          "bin\RenlaNia.MfpHelper.vshost.exe",
                                          "bin\RenlaNia.MfpHelper.exe",
                                          "bin\RenlaNia.MfpHelper.exe.config",
                                          "bin\RenlaNia.MfpHelper.Lib.dll",
                                          "getresource.aspx",
                                          "renlania.aspx",
                                          "osadeviceinform.aspx",
                                          "osagetusagecounts.aspx",
                                          "osahome.aspx",
                                          "osalogin.aspx",
                                          "osaprintpdf.aspx",
                                          "trackosaform.aspx",
                                          "bin\Microsoft.Data.Edm.dll",
                                          "bin\Microsoft.Data.OData.dll",
                                          "bin\RenlaNia.MICASAgent.Lib.dll.config",
                                          "bin\RenlaNia.MICASAgent.Lib.XmlSerializers.dll",
                                          "bin\System.Spatial.dll",
                                          "bin\System.Web.Http.OData.dll",
                                          "jQuery\jquery-ui-1.9.2.custom.min.js",
                                          "jQuery\jquery.js"}

    ''' <summary>
    ''' Removed recursively after all the files.
    ''' </summary>
    Public mstrOldFolders() As String = {"ultravnc",
                                           "help"}
#End Region

#Region "Delegates"

    ''' <summary>
    ''' Called at most once per successful probe, on the thread that called QueryMFP; any exception
    ''' it throws is logged there and not rethrown.
    ''' </summary>
    Public Delegate Sub DeviceAddedDelegate(ByVal Device As RenlaNia.MICASAgent.Lib.Data.DetectedDevice)
    ''' <summary>
    ''' Receives the probed address and a short reason: either no reply to the type OID or a type
    ''' that was not recognised.
    ''' </summary>
    Public Delegate Sub NoResponseDelegate(ByVal Address As IPAddress, ByVal Comment As String)

#End Region

End Module
