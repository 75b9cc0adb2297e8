' Gathers printer and Aquos telemetry over SNMP one device at a time. It also runs the remote
' commands the server queues for this agent, and offers helpers for walking a device and picking
' values out of SNMP result dictionaries. GetDeviceTelemetry chooses which reads to run from a
' flag set. Each reader compares fresh data with a per-device snapshot held in shared fields,
' stores the new snapshot and returns only what changed. ExecuteCommands runs register, firmware,
' discovery and walk commands in that order, reporting each to the server right after it runs.
' Local records and settings go through SqlCeProvider.
Imports Microsoft.VisualBasic.FileIO
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Proxy
Imports Newtonsoft.Json
Imports RemoteDiscoveryCommand = RenlaNia.MICASAgent.Lib.Models.RemoteDiscoveryCommand
Imports SnmpSharpNet
Imports System.Configuration
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Text

Namespace SNMP
Public Class SNMPHelper
  ''' <summary>
  ''' Starting OID for a full walk; repeated GetNext calls from here visit every object the device
  ''' exposes under it.
  ''' </summary>
  Private Const SNMP_ROOT_OID As String = "1.3"
  ''' <summary>
  ''' Per-device cache of the OID query list fetched from the server, keyed by the local device ID.
  ''' It is reused until it expires or a refresh is asked for.
  ''' </summary>
  Private Shared mobjDeviceSNMPQueryList As New DeviceSNMPQueryList
  ''' <summary>
  ''' Together with the next field, holds the SNMPDebugging app setting once it has been read
  ''' successfully, so the config is not read on every log call.
  ''' </summary>
  Private Shared mblnLoggingSettingChecked As Boolean = False
  Private Shared mblnLoggingEnabled As Boolean = False
  ''' <summary>
  ''' These four caches hold the last toner, alert, supply and job counter snapshot per device ID.
  ''' The readers compare fresh data with them so that only changes are sent, and the
  ''' UnexpectedDeviceException handler empties them for the device it names.
  ''' </summary>
  Private Shared mobjDeviceSNMPTonerLevelList As New DeviceSNMPTonerLevelList
  Private Shared mobjDeviceSNMPAlertList As New DeviceSNMPAlertList
  Private Shared mobjDeviceSNMPSupplyLevelList As New DeviceSNMPSupplyLevelList
  Private Shared mobjDeviceJobCounterList As New DeviceJobCounterList

  ''' <summary>
  ''' Bit flags choosing which reads GetDeviceTelemetry runs. All is -1, so every bit is set and
  ''' each (Flags And x) &gt; 0 test passes. For example TonerLevels Or SupplyLevels is 10, and 10
  ''' And 4 is 0, so the OID queries are skipped.
  ''' </summary>
  <Flags>
  Public Enum ExecuteQueryFlags
    All = -1

    SNMPAlerts = 1
    TonerLevels = 2
    OIDs = 4
    SupplyLevels = 8
    AquosSettings = 16
    JobCounters = 32
  End Enum

  ''' <summary>
  ''' Builds one TelemetryUpdate, or returns Nothing in several cases: the device must not be
  ''' queried, is unregistered, has no network address, is neither Printer nor Aquos, or has nothing
  ''' new to send. Serial and MAC are captured first so that later changes to the device object, for
  ''' example during the SNMP reads, can be detected.
  ''' </summary>
  Public Shared Function GetDeviceTelemetry(MfpHelperID As Guid, objDevice As MfpDevice, RefreshCache As Boolean, Flags As ExecuteQueryFlags) As TelemetryUpdate
    Dim objData As TelemetryUpdate = Nothing

    Dim strSerialNumber As String
    Dim strMACAddress As String

    strSerialNumber = objDevice.SerialNumber
    strMACAddress = objDevice.MACAddress

    ' Null becomes empty so that the later <> comparisons against the device's current values
    ' compare strings.
    If strSerialNumber Is Nothing Then strSerialNumber = ""
    If strMACAddress Is Nothing Then strMACAddress = ""

    If Globals.QueryMFP(objDevice) Then
      If objDevice.RenlaNiaRegistrationId <> Guid.Empty Then
        If objDevice.NetworkAddress <> String.Empty Then
          If objDevice.DeviceType = MfpDevice.DeviceTypes.Printer Then
            objData = New TelemetryUpdate(MfpDevice.DeviceTypes.Printer)
            objData.Device.ID = objDevice.RenlaNiaRegistrationId
            ' The OID list is fetched from the server through GetDevice only when no cached list
            ' exists, RefreshCache is set or the cached list has expired. The rebuilt list then
            ' replaces the cache entry for this device.
            If (Flags And ExecuteQueryFlags.OIDs) > 0 Then
              Dim objQuery As Data.SNMPQuery
              objQuery = mobjDeviceSNMPQueryList.GetDeviceSNMPQuery(objDevice.ID)
              If objQuery Is Nothing OrElse RefreshCache OrElse objQuery.IsExpired Then
                Dim objProxy As New AgentServices
                Dim objDeviceData As Device
                objDeviceData = objProxy.GetDevice(MfpHelperID, objDevice.RenlaNiaRegistrationId, True)
                If objDeviceData.SNMPQueries Is Nothing Then
                  objQuery = New Data.SNMPQuery
                Else
                  objQuery = New Data.SNMPQuery(objDeviceData.SNMPQueries.ToArray)
                End If
                objProxy = Nothing
                mobjDeviceSNMPQueryList.Item(objDevice.ID) = objQuery
              End If
              ' Each OID is read on its own. A Nothing or empty reply is skipped without touching
              ' the query. Otherwise the warnings are cleared before the results are assigned, so
              ' the warnings logged belong to that OID alone. ClearResults beforehand keeps
              ' results of an earlier cycle out of this one.
              If objQuery.Count > 0 Then
                WriteDebug("Found " & objQuery.Count.ToString & " OIDs to query for " & objDevice.NetworkAddress.ToString)
                Try
                  Dim objSNMPWrapper As New SNMPWrapper(objDevice)
                  objQuery.ClearResults()
                  For Each strOID As String In objQuery.SNMPQueryString
                    WriteDebug("  OID: " & strOID)
                    Dim objResults As Dictionary(Of Oid, SnmpSharpNet.AsnType) = objSNMPWrapper.Get(strOID)
                    If objResults Is Nothing OrElse objResults.Count = 0 Then
                    Else
                      objQuery.Warnings.Clear()
                      objQuery.SNMPResults = objResults
                      If objQuery.Warnings.Count = 0 Then
                        WriteDebug("  Retrieved OID result for " & objDevice.NetworkAddress.ToString & ", " & strOID & "[" & objQuery.Debug & "]")
                      Else
                        For Each strWarning As String In objQuery.Warnings
                          WriteDebug("  WARNING: " & strWarning)
                        Next
                      End If
                    End If
                  Next
                  ' Holds results gathered across all OIDs. An exception inside the loop skips
                  ' this assignment and is only logged, so the reads below still run.
                  objData.PrinterTelemetry.SNMPResults = objQuery.Results
                  objSNMPWrapper = Nothing
                Catch ex As Exception
                  WriteDebug(ex.ToString)
                  Globals.LogException(ex)
                End Try
              End If
            End If
            ' Job counters run before toner levels because GetSNMPTonerLevels fills each toner's
            ' PrintCount from the job counter cache that this call refreshes.
            If (Flags And ExecuteQueryFlags.JobCounters) > 0 Then objData.PrinterTelemetry.JobCounters = GetSNMPJobCounters(objDevice, RefreshCache)
            If (Flags And ExecuteQueryFlags.TonerLevels) > 0 Then objData.PrinterTelemetry.TonerLevels = GetSNMPTonerLevels(objDevice, RefreshCache)
            ' ClearExistingAlerts is passed by reference, so GetSNMPAlerts can set it when the
            ' device looks reset or has no alerts left.
            If (Flags And ExecuteQueryFlags.SNMPAlerts) > 0 Then
              objData.PrinterTelemetry.ClearExistingAlerts = False
              objData.PrinterTelemetry.Alerts = GetSNMPAlerts(objDevice, RefreshCache, objData.PrinterTelemetry.ClearExistingAlerts)
            End If
            If (Flags And ExecuteQueryFlags.SupplyLevels) > 0 Then objData.PrinterTelemetry.SupplyLevels = GetSNMPSupplyLevels(objDevice, RefreshCache)

          End If
          ' Aquos devices get their own update type holding only board data; the printer reads
          ' above do not apply to them.
          If objDevice.DeviceType = MfpDevice.DeviceTypes.Aquos Then
            objData = New TelemetryUpdate(MfpDevice.DeviceTypes.Aquos)
            objData.Device.ID = objDevice.RenlaNiaRegistrationId
            If (Flags And ExecuteQueryFlags.AquosSettings) > 0 Then objData.AquosTelemetry = GetSNMPAquosData(objDevice, RefreshCache)
          End If

          If objData IsNot Nothing Then
            ' The update is kept only if a refresh was asked, some reading changed, or the
            ' device's serial or MAC differ from the values captured on entry. Otherwise Nothing
            ' is returned so the caller sends nothing.
            If (RefreshCache OrElse objData.HasData OrElse strMACAddress <> objDevice.MACAddress) OrElse (strSerialNumber <> objDevice.SerialNumber) Then
              Try
                ' Checked again after the reads; device details and local records are written only
                ' if the device may still be queried.
                If Globals.QueryMFP(objDevice) Then
                  objData.Device.Location = objDevice.Location
                  objData.Device.NetworkAddress = objDevice.NetworkAddress

                  ' The serial goes into the update and the local store only when it changed or a
                  ' refresh was asked. UpdateMfpDeviceSerial receives the old serial alongside the
                  ' device.
                  If Not String.IsNullOrEmpty(objDevice.SerialNumber) Then
                    If RefreshCache OrElse strSerialNumber <> objDevice.SerialNumber Then
                      objData.Device.SerialNumber = objDevice.SerialNumber
                      Using objProvider As New SqlCeProvider
                        objProvider.UpdateMfpDeviceSerial(objDevice, strSerialNumber)
                      End Using
                    End If
                  End If

                  ' Unlike the serial, a non-empty MAC is always put into the update; the local
                  ' record is saved only on a change or a refresh.
                  If Not String.IsNullOrEmpty(objDevice.MACAddress) Then
                    objData.Device.MACAddress = objDevice.MACAddress
                    If RefreshCache OrElse strMACAddress <> objDevice.MACAddress Then
                      Using objProvider As New SqlCeProvider
                        objProvider.SaveMfpDevice(objDevice)
                      End Using
                    End If
                  End If
                  ' Every update that reaches this point stamps the device's last notification
                  ' time in the local store.
                  Using objProvider As New SqlCeProvider
                    objDevice.LastNotification = Now
                    objProvider.UpdateMfpDeviceLastNotification(objDevice)
                  End Using
                End If
              Catch objError As UnexpectedDeviceException
                ' Drops every cached snapshot for the device the exception names, so the next
                ' cycle starts fresh for it, then passes the exception up to the caller.
                mobjDeviceSNMPQueryList.AddOrUpdate(objError.ExpectedDevice.ID, Nothing)
                mobjDeviceSNMPTonerLevelList.AddOrUpdate(objError.ExpectedDevice.ID, Nothing)
                mobjDeviceSNMPSupplyLevelList.AddOrUpdate(objError.ExpectedDevice.ID, Nothing)
                mobjDeviceJobCounterList.AddOrUpdate(objError.ExpectedDevice.ID, Nothing)
                mobjDeviceSNMPAlertList.AddOrUpdate(objError.ExpectedDevice.ID, Nothing)
                ' Rethrow unexpectedDevice Exception
                Throw objError
              Catch ex As Exception
                ' Other failures are logged against the device, and the partly filled update is
                ' still returned.
                Globals.LogException(objDevice, ex)
              End Try
            Else
              objData = Nothing
            End If
          End If
        End If
      End If
    Else
      objData = Nothing
    End If

    Return objData
  End Function

  ''' <summary>
  ''' Parse the TelemetryResponse from the server, where it provides an update per Product reporting its current status and state.
  ''' </summary>
  ''' <returns>True if the server indicates that it has pending commands in its queue for this agent. Status is False otherwise.</returns>
  Public Shared Function ParseUpdateResults(Response As TelemetryResponse) As Boolean
    Dim objDevice As MfpDevice
    Dim objProvider As New SqlCeProvider
    ' Results whose ID matches no local device are ignored. Only HandledByOtherDevice and
    ' InvalidProductRegistrationID change local state, to HandledByOtherAgent and Disabled
    ' respectively.
    For Each Result In Response.Results
      objDevice = objProvider.GetMfpDeviceByRegistrationID(Result.ID)
      If objDevice IsNot Nothing Then
        Select Case Result.Result
          Case TelemetryResult.TelemetryUpdateResultTypes.OK
            ' Do nothing - device is in the desired state on the server. 
          Case TelemetryResult.TelemetryUpdateResultTypes.HandledByOtherDevice
            objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.HandledByOtherAgent)
            objProvider.UpdateMfpDeviceState(objDevice)
          Case TelemetryResult.TelemetryUpdateResultTypes.InvalidProductRegistrationID
            objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.Disabled)
            objProvider.UpdateMfpDeviceState(objDevice)
          Case TelemetryResult.TelemetryUpdateResultTypes.Error
            ' Do nothing. 
        End Select
      End If
    Next
    objProvider = Nothing
    Return Response.HasPendingCommands
  End Function

  ''' <summary>
  ''' Execute all commands that are pending in the Agent object.
  ''' </summary>
  ''' <param name="Agent"></param>
  ''' <returns>True if the execution of one of the pending commands resulted in a new MFPHelper having been discovered or one or more MfpHelper settings having been changed, and consequently the server needs to be notified.</returns>
  Public Shared Function ExecuteCommands(Agent As Agent) As Boolean
    ' Each command's state is sent back to the server straight after it runs, whatever its
    ' outcome, Success or Error.
    Dim result As Boolean = False

    ' Each command list may be Nothing and is then skipped. Only discovery and SNMP walk commands
    ' can set the return value, and a single True from either makes the whole call return True.
    If Agent.RemoteRegisterCommands IsNot Nothing Then
      For Each Command As RemoteRegisterCommand In Agent.RemoteRegisterCommands
        ExecuteRegisterCommand(Command)
        Dim objProxy As New AgentServices
        ' A failure in UpdateRemoteCommandState is not caught here, so it ends the loop and the
        ' whole call.
        objProxy.UpdateRemoteCommandState(Agent.ID, Command)
        objProxy = Nothing
      Next
    End If

    If Agent.RemoteFirmwareUpdateCommands IsNot Nothing Then
      For Each Command As RemoteFirmwareUpdateCommand In Agent.RemoteFirmwareUpdateCommands
        ExecuteFirmwareScheduleCommand(Command)
        Dim objProxy As New AgentServices
        objProxy.UpdateRemoteCommandState(Agent.ID, Command)
        objProxy = Nothing
      Next
    End If

    If Agent.RemoteDiscoveryCommands IsNot Nothing Then
      For Each Command As RemoteDiscoveryCommand In Agent.RemoteDiscoveryCommands
        If ExecuteRemoteDiscoveryCommand(Command) Then result = True
        Dim objProxy As New AgentServices
        objProxy.UpdateRemoteCommandState(Agent.ID, Command)
        objProxy = Nothing
      Next
    End If
    If Agent.RemoteSNMPWalkCommands IsNot Nothing Then
      For Each Command As RemoteSNMPWalkCommand In Agent.RemoteSNMPWalkCommands
        If ExecuteRemoteSNMPWalkCommand(Command) Then result = True
        Dim objProxy As New AgentServices
        objProxy.UpdateRemoteCommandState(Agent.ID, Command)
        objProxy = Nothing
      Next
    End If
    Return result
  End Function

  ''' <summary>
  ''' Runs one SNMP walk the server asked for and uploads the results as CSV. It returns False on
  ''' every path, so it never makes ExecuteCommands ask for a notification. Any exception, including
  ''' one from the upload, ends as an Error status holding the exception message.
  ''' </summary>
  Private Shared Function ExecuteRemoteSNMPWalkCommand(Command As RemoteSNMPWalkCommand) As Boolean
    Dim objWalkResults As SortedDictionary(Of String, SNMPWalkResult) = Nothing

    Dim objSettings As MfpHelperSettings
    Dim objStringWriter As New StringWriter
    Dim objDevice As MfpDevice = Nothing

    Try
      Dim objProvider As New SqlCeProvider
      objSettings = objProvider.GetMfpHelperSettings
      objProvider = Nothing

      ' A local setting that refuses walks at this agent; no device is contacted.
      If objSettings.DisableRemoteSNMPWalk Then
        Command.Status = AgentRemoteCommand.CommandStatuses.Error
        Command.StatusMessage = "Remote SNMP Walk Command Disabled at Agent."
      Else
        ' When an address is given, the device table is not consulted and a fixed community string
        ' is used. Otherwise the device is looked up by manufacturer, model and serial, and its
        ' network address is checked before walking.
        If Command.IPAddress <> String.Empty Then
          objWalkResults = SNMPWalk(Command.IPAddress, "public")
          ' This Success is replaced further down by the outcome of the upload.
          Command.Status = AgentRemoteCommand.CommandStatuses.Success
          Command.StatusMessage = ""
        Else
          Dim objDatabase As New SqlCeProvider
          objDevice = objDatabase.GetMfpDevice(Command.Manufacturer, Command.ModelName, Command.SerialNumber)
          objDatabase = Nothing
          If objDevice Is Nothing Then
            Command.Status = AgentRemoteCommand.CommandStatuses.Error
            Command.StatusMessage = "Device not found"
          Else
            objDevice.CheckNetworkAddress()
            If objDevice.SNMPV3Enabled Then
              objWalkResults = SNMPWalk(objDevice.NetworkAddress, objDevice(objSettings.DealershipID))
            Else
              objWalkResults = SNMPWalk(objDevice.NetworkAddress, objDevice(objSettings.DealershipID))
            End If
          End If
        End If
        ' Submit the results back to the server :
        If objWalkResults IsNot Nothing Then
          ' OsaController writes the walk results as CSV text into the string writer, and that
          ' text becomes the request body.
          Dim objExporter As New OsaController
          objExporter.ExportSNMPWalk(objStringWriter, objWalkResults)

          objExporter = Nothing
          If objDevice IsNot Nothing Then
            ' Switch command to the address we found.
            Command.IPAddress = objDevice.NetworkAddress
          End If
          ' The command ID in the query string ties the upload to the server's record of this
          ' command.
          Dim objRequest As HttpWebRequest = WebRequest.Create(Globals.GetRenlaNiaServerUrlSetting() & "/DesktopModules/Evritia%20-%20RenlaNia%20-%20ProductDiagnostics/1.0/AgentServicesExt.ashx/snmpwalk?id=" & Command.ID.ToString)

          Dim objData As New MemoryStream(Encoding.UTF8.GetBytes(objStringWriter.ToString))

          objRequest.Method = "POST"
          objRequest.ContentType = "text/csv"
          ' Expires is the current UTC time in RFC 1123 form. The signature is generated from the
          ' request after the method, content type and Expires are already set, so keep that
          ' order.
          objRequest.Headers.Add("Expires", Now.ToUniversalTime.ToString("r"))
          objRequest.Headers.Add("Authorization", "YOUR_APP_ID:" & RequestSigningHelper.GenerateSignature(objRequest, "YOUR_SIGNING_SECRET"))
          ' The body is copied into the request stream first; GetResponse then completes the
          ' request.
          objData.CopyTo(objRequest.GetRequestStream())
          ' Make the Request, and capture the Response 
          ' (even though the Response has no body)
          objRequest.GetResponse()
          Command.Status = AgentRemoteCommand.CommandStatuses.Success
          Command.StatusMessage = ""
        Else
          ' Reached whenever the walk gave Nothing, including when the device was not found, so
          ' that case also ends with this message.
          Command.Status = AgentRemoteCommand.CommandStatuses.Error
          Command.StatusMessage = "No result"
        End If
      End If
    Catch ex As Exception
      Command.Status = AgentRemoteCommand.CommandStatuses.Error
      Command.StatusMessage = ex.Message
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Execute a single remote discovery command.
  ''' </summary>
  ''' <param name="Command"></param>
  ''' <returns>A True value indicates that this command requires a notification to be sent to the server.</returns>
  Private Shared Function ExecuteRemoteDiscoveryCommand(Command As RemoteDiscoveryCommand) As Boolean
    Dim objDevice As MfpDevice
    Dim objRange As DiscoveryRange
    Dim objSettings As MfpHelperSettings
    Dim objDevices As MfpDeviceList
    Dim objDeviceIP As IPAddress
    Dim result As Boolean = False

    ' Add and Update both upsert the range keyed by RangeStart: an existing range is loaded and
    ' overwritten, otherwise a new one is created. Only ScanDetected and ScanRange can return
    ' True, and only when they queue at least one address.
    Try

      Select Case Command.Command
        Case RemoteDiscoveryCommand.CommandTypes.Update, RemoteDiscoveryCommand.CommandTypes.Add
          Using objProvider As New SqlCeProvider
            objRange = objProvider.GetDiscoveryRange(Command.RangeStart)
            If objRange Is Nothing Then
              objRange = New DiscoveryRange
              objRange.RangeStart = Command.RangeStart
            End If
            objRange.RangeEnd = Command.RangeEnd
            objRange.Name = Command.Name
            ' Maps the command's interval type to the range's one to one. Any other value leaves
            ' the loaded or default interval type in place.
            Select Case Command.ScheduleIntervalType
              Case RemoteDiscoveryCommand.IntervalTypes.None
                objRange.ScheduleIntervalType = DiscoveryRange.IntervalTypes.None
              Case RemoteDiscoveryCommand.IntervalTypes.Daily
                objRange.ScheduleIntervalType = DiscoveryRange.IntervalTypes.Daily
              Case RemoteDiscoveryCommand.IntervalTypes.Weekly
                objRange.ScheduleIntervalType = DiscoveryRange.IntervalTypes.Weekly
              Case RemoteDiscoveryCommand.IntervalTypes.Monthly
                objRange.ScheduleIntervalType = DiscoveryRange.IntervalTypes.Monthly
            End Select
            objRange.ScheduleIntervalValue = Command.ScheduleIntervalValue
            objRange.ScheduleIntervalData = Command.ScheduleIntervalData
            objProvider.SaveDiscoveryRange(objRange)
          End Using
          Command.Status = AgentRemoteCommand.CommandStatuses.Success
          Command.StatusMessage = ""
        ' Delete also finds the range by its start address only, and reports an error when none
        ' matches.
        Case RemoteDiscoveryCommand.CommandTypes.Delete
          Using objProvider As New SqlCeProvider
            objRange = objProvider.GetDiscoveryRange(Command.RangeStart)
            If objRange IsNot Nothing Then
              objProvider.DeleteDiscoveryRange(objRange)
              Command.Status = AgentRemoteCommand.CommandStatuses.Success
              Command.StatusMessage = ""
            Else
              Command.Status = AgentRemoteCommand.CommandStatuses.Error
              Command.StatusMessage = "No such range."
            End If
          End Using

        Case RemoteDiscoveryCommand.CommandTypes.ScanDetected
          Using objProvider As New SqlCeProvider
            ' Registered and Detected are combined as flags, so devices in either state are queued
            ' again. Each NetworkAddress must parse as an IP address; otherwise the exception
            ' stops the loop and marks the command Error, while items already queued stay saved.
            objDevices = objProvider.ListMfpDevices(MfpDevice.RegistrationStates.Registered Or MfpDevice.RegistrationStates.Detected)
            objSettings = objProvider.GetMfpHelperSettings
            For Each objDevice In objDevices
              objDeviceIP = IPAddress.Parse(objDevice.NetworkAddress)
              ' SNMPv3 devices carry user name, keys and context name into the queue item. Others
              ' carry only the value the device returns for the dealership ID.
              If objDevice.SNMPV3Enabled Then
                objProvider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, objDeviceIP, objDevice(objSettings.DealershipID), objDevice.SNMPV3UserName, objDevice.SNMPV3AuthenticationKey(objSettings.DealershipID), objDevice.SNMPV3PrivacyKey(objSettings.DealershipID), objDevice.SNMPV3ContextName))
              Else
                objProvider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, objDeviceIP, objDevice(objSettings.DealershipID)))
              End If
              result = True
            Next
          End Using
          Command.Status = AgentRemoteCommand.CommandStatuses.Success
          Command.StatusMessage = ""
        Case RemoteDiscoveryCommand.CommandTypes.ScanRange
          Using objProvider As New SqlCeProvider
            Dim intFirstHost As Integer
            Dim intLastHost As Integer

            ' Only the last octet varies: the first three octets come from RangeStart, and those
            ' of RangeEnd are ignored. A start ending in .10 and an end ending in .20 queue eleven
            ' hosts. If the end octet is smaller, nothing is queued and the command still
            ' succeeds.
            intFirstHost = Integer.Parse(Command.RangeStart.Split(".")(3))
            intLastHost = Integer.Parse(Command.RangeEnd.Split(".")(3))

            For intIP As Integer = intFirstHost To intLastHost
              objDeviceIP = IPAddress.Parse(Command.RangeStart.Split(".")(0) & "." & Command.RangeStart.Split(".")(1) & "." & Command.RangeStart.Split(".")(2) & "." & intIP.ToString)
              ' For every host in the range, SNMPData is decrypted once in IsSNMPV3 and again for
              ' each field, with the settings re-read each time.
              If IsSNMPV3(Command.SNMPData) Then
                objProvider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, objDeviceIP, GetSNMPSetting(Command.SNMPData, SNMPFields.SNMPCommunity), GetSNMPSetting(Command.SNMPData, SNMPFields.Username), GetSNMPSetting(Command.SNMPData, SNMPFields.AuthenticationKey), GetSNMPSetting(Command.SNMPData, SNMPFields.PrivacyKey), GetSNMPSetting(Command.SNMPData, SNMPFields.ContextName)))
              Else
                objProvider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, objDeviceIP, GetSNMPSetting(Command.SNMPData, SNMPFields.SNMPCommunity)))
              End If
              result = True
            Next
          End Using
          Command.Status = AgentRemoteCommand.CommandStatuses.Success
          Command.StatusMessage = ""
      End Select
    Catch ex As Exception
      Command.Status = AgentRemoteCommand.CommandStatuses.Error
      Command.StatusMessage = ex.Message
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Decodes SNMPData from Base64, decrypts it with the dealership and helper IDs from local
  ''' settings, and splits it on "|". Four or more parts mean v3 credentials are present.
  ''' </summary>
  Private Shared Function IsSNMPV3(SNMPData As String) As Boolean
    Dim objSettings As MfpHelperSettings
    Dim strTemp() As String
    Dim objProvider As New SqlCeProvider
    objSettings = objProvider.GetMfpHelperSettings
    objProvider = Nothing
    strTemp = Security.Decrypt(Encoding.UTF8.GetString(Convert.FromBase64String(SNMPData)), objSettings.DealershipID, objSettings.MFPHelperID).Split("|")
    Return strTemp.Length >= 4
  End Function

  ''' <summary>
  ''' Positions of the fields within the decrypted, pipe-separated SNMP data.
  ''' </summary>
  Private Enum SNMPFields
    SNMPCommunity = 0
    Username = 1
    AuthenticationKey = 2
    PrivacyKey = 3
    ContextName = 4
  End Enum

  ''' <summary>
  ''' Returns one field of the decrypted SNMP data. ContextName is optional and gives "" when only
  ''' four parts exist. The other fields are indexed directly, so asking for a v3 field from a
  ''' single-part value throws IndexOutOfRangeException.
  ''' </summary>
  Private Shared Function GetSNMPSetting(SNMPData As String, SNMPField As SNMPFields) As String
    Dim objSettings As MfpHelperSettings
    Dim strTemp() As String
    Dim objProvider As New SqlCeProvider
    objSettings = objProvider.GetMfpHelperSettings
    objProvider = Nothing

    strTemp = Security.Decrypt(Encoding.UTF8.GetString(Convert.FromBase64String(SNMPData)), objSettings.DealershipID, objSettings.MFPHelperID).Split("|")
    Select Case SNMPField
      Case SNMPFields.SNMPCommunity
        Return strTemp(0)
      Case SNMPFields.Username
        Return strTemp(1)
      Case SNMPFields.AuthenticationKey
        Return strTemp(2)
      Case SNMPFields.PrivacyKey
        Return strTemp(3)
      Case SNMPFields.ContextName
        If strTemp.Length > 4 Then
          Return strTemp(4)
        Else
          Return ""
        End If

      Case Else
        Return ""
    End Select

  End Function

  ''' <summary>
  ''' Saves the firmware schedule in the local store. Only the file name part of DownloadURL is
  ''' kept, so a URL ending in /files/fw.bin stores fw.bin.
  ''' </summary>
  Private Shared Sub ExecuteFirmwareScheduleCommand(Command As RemoteFirmwareUpdateCommand)
    Try
      Dim objProvider As New SqlCeProvider
      objProvider.SaveFirmwareUpdate(New FirmwareUpdate(Command.ProductRegistrationID, Command.ScheduledDateTime, Command.Version, Command.FirmwareVersionID, Path.GetFileName(Command.DownloadURL)))
      objProvider = Nothing
      Command.Status = AgentRemoteCommand.CommandStatuses.Success
      Command.StatusMessage = ""
    Catch ex As Exception
      Command.Status = AgentRemoteCommand.CommandStatuses.Error
      Command.StatusMessage = ex.Message
    End Try
  End Sub

  ''' <summary>
  ''' The final status comes from reading the device again after registration: Success only if it is
  ''' now Registered. An exception from registration is recorded first but then replaced by that
  ''' result. Reading the device again assumes it still exists.
  ''' </summary>
  Private Shared Sub ExecuteRegisterCommand(Command As RemoteRegisterCommand)
    Dim objDevice As MfpDevice
    Dim objProvider As New SqlCeProvider

    objDevice = objProvider.GetMfpDevice(Command.Manufacturer, Command.ModelName, Command.SerialNumber)
    If objDevice Is Nothing Then
      Command.Status = AgentRemoteCommand.CommandStatuses.Error
      Command.StatusMessage = "Device not found"
    Else
      Try
        Dim objController As New OsaController
        objController.RegisterRenlaNiaDevice(objDevice, True)
        objController = Nothing
      Catch ex As Exception
        Command.Status = AgentRemoteCommand.CommandStatuses.Error
        Command.StatusMessage = ex.Message
      End Try
      objDevice = objProvider.GetMfpDevice(Command.Manufacturer, Command.ModelName, Command.SerialNumber)
      If objDevice.RegistrationStatus = MfpDevice.RegistrationStates.Registered Then
        Command.Status = AgentRemoteCommand.CommandStatuses.Success
        Command.StatusMessage = ""
      Else
        Command.Status = AgentRemoteCommand.CommandStatuses.Error
        Command.StatusMessage = "Device not registered (" & objDevice.RegistrationStatus.ToString & ")"
      End If

    End If
    objProvider = Nothing
  End Sub

  ''' <summary>
  ''' Reads SNMPDebugging once. A missing or empty value turns logging off for good. An unparseable
  ''' value leaves the setting unchecked, so it is read again on the next call, with logging off
  ''' meanwhile because TryParse sets False on failure.
  ''' </summary>
  Public Shared ReadOnly Property IsSNMPLoggingEnabled() As Boolean
    Get
      If Not mblnLoggingSettingChecked Then
        Dim strLogEnabled As String = ConfigurationManager.AppSettings("SNMPDebugging")
        If strLogEnabled = String.Empty Then
          mblnLoggingSettingChecked = True
          mblnLoggingEnabled = False
        Else
          If Boolean.TryParse(strLogEnabled, mblnLoggingEnabled) Then mblnLoggingSettingChecked = True
        End If
      End If
      Return mblnLoggingEnabled
    End Get
  End Property

  ''' <summary>
  ''' Locking on the class type keeps appends from concurrent callers from interleaving in the log
  ''' file. Nothing is written while logging is off.
  ''' </summary>
  Public Shared Sub WriteDebug(message As String)
    If IsSNMPLoggingEnabled Then
      SyncLock (GetType(SNMPHelper))
        File.AppendAllText(" " & System.IO.Path.Combine(DatabaseUtilities.GetDataDirectory(), "snmpdebuglog.txt"), Now.ToString("dd MMM yyyy hh:mm:ss") & " " & message & vbCrLf)
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' One row of a walk: an OID and its value as text.
  ''' </summary>
  Public Class SNMPWalkResult
    Public Property OID As String
    Public Property Value As String
    Public Sub New(OID As String, Value As String)
      Me.OID = OID
      Me.Value = Value
    End Sub
    ''' <summary>
    ''' Sort key for the walk's SortedDictionary. "A " marks OIDs in the printer key list and "B "
    ''' all others, so key OIDs come first. Then follows the OID padded or cut to 128 characters,
    ''' then the value. Ordering is by text, so "1.3.6.1.10" sorts before "1.3.6.1.2".
    ''' </summary>
    Public ReadOnly Property Key As String
      Get
        Return IIf(Array.IndexOf(Globals.KeyOIDs(MfpDevice.DeviceTypes.Printer), OID.ToString) >= 0, "A ", "B ").ToString & Left(OID & Space(128), 128) & Value
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Walks the device with repeated GetNext calls from the root OID, and each reply's last OID
  ''' becomes the next request. The walk stops on an EndOfMibView value, a Nothing reply or a reply
  ''' with no entries. Rows with the same Key are kept once. Exceptions are suppressed on the
  ''' wrapper and its timeout is set to 5000 before the loop.
  ''' </summary>
  Private Shared Function SNMPWalk(SNMPWrapper As SNMPWrapper) As SortedDictionary(Of String, SNMPWalkResult)
    Dim objGetNextResults As Dictionary(Of Oid, AsnType) = Nothing
    Dim objWalkResults As SortedDictionary(Of String, SNMPWalkResult) = New SortedDictionary(Of String, SNMPWalkResult)
    Dim objPacketToSend As Pdu = New Pdu(PduType.GetNext)

    Dim strWalkOID As String = SNMP_ROOT_OID

    Dim objWalkResult As SNMPWalkResult

    With SNMPWrapper
      .SuppressExceptions = True
      .Timeout = 5000

      Do
        objGetNextResults = .GetNext(strWalkOID)
        If objGetNextResults IsNot Nothing Then
          strWalkOID = ""
          For Each obj In objGetNextResults
            objWalkResult = New SNMPWalkResult(obj.Key.ToString, obj.Value.ToString)
            If Not objWalkResults.ContainsKey(objWalkResult.Key.ToString) Then objWalkResults.Add(objWalkResult.Key.ToString, objWalkResult)
            strWalkOID = obj.Key.ToString()
            ' EndOfMibView means nothing lies beyond this OID; its row has already been added
            ' before the loop exits.
            If TypeOf obj.Value Is EndOfMibView Then
              Exit Do
            End If
          Next

        Else
          strWalkOID = ""
        End If
      Loop While objGetNextResults IsNot Nothing AndAlso strWalkOID <> String.Empty

    End With

    Return objWalkResults


  End Function

  ''' <summary>
  ''' These overloads build an SNMPWrapper from a community string or from v3 credentials, then run
  ''' the shared walk.
  ''' </summary>
  Public Shared Function SNMPWalk(Address As String, SNMPCommunity As String) As SortedDictionary(Of String, SNMPWalkResult)
    Return SNMPWalk(New SNMPWrapper(Address, SNMPCommunity))
  End Function

  Public Shared Function SNMPWalk(Address As String, SNMPCommunity As String, SNMPV3Username As String, SNMPV3AuthenticationKey As String, SNMPV3PrivacyKey As String, SNMPV3AuthenticationAlgorithm As AuthenticationDigests, SNMPV3PrivacyAlgorithm As PrivacyProtocols, SNMPV3ContextName As String) As SortedDictionary(Of String, SNMPWalkResult)
    Return SNMPWalk(New SNMPWrapper(Address, SNMPCommunity, SNMPV3Username, SNMPV3AuthenticationKey, SNMPV3PrivacyKey, SNMPV3AuthenticationAlgorithm, SNMPV3PrivacyAlgorithm, SNMPV3ContextName))
  End Function

  ''' <summary>
  ''' Returns only the alerts that are new or changed since the cached snapshot. When the cache was
  ''' cleared with nothing new it returns an empty list, and it returns Nothing when nothing changed
  ''' or on error. ClearExisting tells the caller the server should drop its stored alerts.
  ''' </summary>
  Private Shared Function GetSNMPAlerts(Device As MfpDevice, RefreshCache As Boolean, ByRef ClearExisting As Boolean) As List(Of SNMPAlert)
    Dim objAlertList As List(Of SNMPAlert)
    Dim objAlert As SNMPAlert
    Dim objSNMPAlerts As SNMPAlertList = Nothing
    Dim objCachedAlert As SNMPAlert = Nothing
    Dim blnChanged As Boolean = False
    Dim blnUpdate As Boolean = False
    Dim objSNMPAlertsChanged As New List(Of SNMPAlert)
    Dim blnClearAlerts As Boolean = False

    Try
      ' default to not clearing existing alerts
      ClearExisting = False

      WriteDebug("Querying device: " & Device.NetworkAddress.ToString)

      Dim objProvider As New SNMPProvider(Device)

      ' A failed ListAlerts becomes an empty list, which the rules below treat as all alerts
      ' cleared.
      Try
        objAlertList = objProvider.ListAlerts()
      Catch ex As Exception
        Globals.LogException(Device, ex)
        objAlertList = New List(Of SNMPAlert)
      End Try

      objProvider = Nothing
      objSNMPAlerts = mobjDeviceSNMPAlertList.GetDeviceAlerts(Device.ID)
      If objSNMPAlerts Is Nothing Then
        blnClearAlerts = True
        objSNMPAlerts = New SNMPAlertList
      End If

      ' Stop any time that a device has been reset, so the maximum
      ' index numer found in the stored alert data is bigger than the
      ' maximum index number in the latest query result (data from the device).
      ' When this occurs, clear all the stored alert data, and act as if 
      ' everything is fresh.
      If objSNMPAlerts.Count > 0 AndAlso objAlertList.Count > 0 AndAlso objAlertList.Max(Function(Alert) Alert.AlertIndex) < objSNMPAlerts.Max(Function(Alert) Alert.AlertIndex) Then
        ' For example, a cached maximum index of 12 against a device maximum of 5 clears the
        ' cache, so every current alert is then sent as new.
        objSNMPAlerts.Clear()
        blnUpdate = True
        ClearExisting = True
      End If

      If objAlertList.Count = 0 Then
        ' If the device returned no alerts, but the stored collection of device alerts has data this indicates that all the alerts have been cleared in the print device, so
        ' clear the stored collection of alerts for the device.
        If objSNMPAlerts.Count > 0 OrElse objSNMPAlerts.Count = 0 AndAlso blnClearAlerts Then
          objSNMPAlerts.Clear()
          blnUpdate = True
          ClearExisting = True
        End If
      Else
        For Each objAlert In objAlertList
          blnChanged = False
          ' Alerts are matched to the cache by AlertIndex. A match counts as changed on
          ' RefreshCache, or when severity, sub-unit type, sub-unit subtype or alert code differ.
          If objSNMPAlerts.Count > 0 AndAlso objSNMPAlerts.Contains(objAlert.AlertIndex) Then
            objCachedAlert = objSNMPAlerts(objAlert.AlertIndex)
          End If

          If objCachedAlert Is Nothing Then
            ' no current/last telem data, new alert
            blnChanged = True
          Else
            ' Force refresh
            If RefreshCache OrElse objCachedAlert.AlertIndex <> objAlert.AlertIndex Then
              blnChanged = True
            Else
              If objCachedAlert.SeverityLevel <> objAlert.SeverityLevel OrElse objCachedAlert.SubUnitType <> objAlert.SubUnitType OrElse objCachedAlert.SubUnitSubType <> objAlert.SubUnitSubType OrElse objCachedAlert.AlertCode <> objAlert.AlertCode Then
                ' alert properties changed, consider it a change even if the alert code has not changed (to cover digi firmware issue, where alert code remains 0)
                blnChanged = True
              End If
            End If
          End If

          If blnChanged Then
            blnUpdate = True
            ' Replacing by index keeps at most one cached entry per AlertIndex.
            If objSNMPAlerts.Exists(objAlert.AlertIndex) Then objSNMPAlerts.Remove(objAlert.AlertIndex)
            objSNMPAlerts.Add(objAlert)
            objSNMPAlertsChanged.Add(objAlert)
          End If
        Next
      End If

      If blnUpdate Then
        mobjDeviceSNMPAlertList.AddOrUpdate(Device.ID, objSNMPAlerts)
        'Only return a list of updated records instead of the whole cache.
        Return objSNMPAlertsChanged
      End If
    Catch ex As Exception
      Globals.LogException(Device, ex)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the toner levels that are new or whose remaining amount changed, or an empty list when
  ''' none changed or on error. Generic readings are tried first. When they are not valid, a
  ''' provider chosen for the device replaces them, if one exists.
  ''' </summary>
  Private Shared Function GetSNMPTonerLevels(Device As MfpDevice, RefreshCache As Boolean) As List(Of TonerLevel)
    Dim objTonerLevelList As List(Of TonerLevel)
    Dim objTonerLevel As TonerLevel
    Dim objSNMPTonerLevels As SNMPTonerLevelList = Nothing
    Dim objJobCounters As JobCounterList = Nothing
    Dim objCachedTonerLevel As TonerLevel = Nothing
    Dim blnChanged As Boolean = False
    Dim blnUpdate As Boolean = False
    Dim objTonerLevelsChanged As New List(Of TonerLevel)
    Try

      If Device.IsSimulator Then
        Debug.Print(Device.ID)
      End If

      WriteDebug("Querying device: " & Device.NetworkAddress.ToString)

      Dim objProvider As New TonerLevelReadingProviders.GenericTonerLevelReadingProvider(Device)

      objTonerLevelList = objProvider.ListTonerLevels()
      If Not objProvider.ReadingsValid Then
        Dim objVendorProvider = TonerLevelReadingProviders.TonerLevelReadingProviderBase.Create(Device)

        If Not objVendorProvider Is Nothing Then
          objTonerLevelList = objVendorProvider.ListTonerLevels()
        End If
      End If

      objProvider = Nothing
      If objTonerLevelList.Count > 0 Then
        blnChanged = False
        objSNMPTonerLevels = mobjDeviceSNMPTonerLevelList.GetDeviceTonerLevels(Device.ID)
        If objSNMPTonerLevels Is Nothing Then
          objSNMPTonerLevels = New SNMPTonerLevelList
        End If
        objJobCounters = mobjDeviceJobCounterList.GetDeviceJobCounters(Device.ID)
        If objJobCounters Is Nothing Then
          objJobCounters = New JobCounterList
        End If
        For Each objTonerLevel In objTonerLevelList
          ' PrintCount comes from the cached job counters, so it reflects the last
          ' GetSNMPJobCounters call for this device. With no cache it is taken from an empty list.
          objTonerLevel.PrintCount = objJobCounters.GetPrintCount(objTonerLevel.TonerType, True)
          If objSNMPTonerLevels.Count > 0 AndAlso objSNMPTonerLevels.Contains(objTonerLevel.TonerType) Then
            objCachedTonerLevel = objSNMPTonerLevels(objTonerLevel.TonerType)
          End If
          If objCachedTonerLevel Is Nothing Then
            ' no current/last telem data, new toner level
            blnChanged = True
          Else
            If RefreshCache OrElse objCachedTonerLevel.TonerRemaining <> objTonerLevel.TonerRemaining Then
              blnChanged = True
            End If
          End If

          If blnChanged Then
            blnUpdate = True
            ' Cached entries are keyed by TonerType, so a reading replaces the earlier one of the
            ' same type.
            If objSNMPTonerLevels.Exists(objTonerLevel.TonerType) Then objSNMPTonerLevels.Remove(objTonerLevel.TonerType)
            objSNMPTonerLevels.Add(objTonerLevel)
            objTonerLevelsChanged.Add(objTonerLevel)
          End If
        Next
      End If
      If blnUpdate Then
        'Update the cached toner levels for this device.
        mobjDeviceSNMPTonerLevelList.AddOrUpdate(Device.ID, objSNMPTonerLevels)
      End If
    Catch ex As Exception
      Globals.LogException(Device, ex)

    End Try
    Return objTonerLevelsChanged
  End Function

  ''' <summary>
  ''' Reads the Aquos board data in one provider call. There is no cache, RefreshCache is not used,
  ''' and Nothing is returned on error.
  ''' </summary>
  Private Shared Function GetSNMPAquosData(Device As MfpDevice, RefreshCache As Boolean) As AquosTelemetry
    Try
      WriteDebug("Querying device: " & Device.NetworkAddress.ToString)
      Dim objProvider As New SNMPProvider(Device)
      Dim objResults As AquosTelemetry = objProvider.GetAquosBoardData()
      objProvider = Nothing
      Return objResults
    Catch ex As Exception
      Globals.LogException(Device, ex)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Works like the toner reader but is keyed by the pair of supply type and colour. Tuple compares
  ''' by value, so a newly built tuple finds the cached entry. Returns the changed entries, or
  ''' Nothing when nothing changed, the device reported none, or an error occurred.
  ''' </summary>
  Private Shared Function GetSNMPSupplyLevels(Device As MfpDevice, RefreshCache As Boolean) As List(Of SNMPSupplyLevel)
    Dim objSupplyLevelList As List(Of SNMPSupplyLevel)
    Dim objSupplyLevel As SNMPSupplyLevel
    Dim objSNMPSupplyLevels As SNMPSupplyLevelList = Nothing
    Dim objCachedSupplyLevel As SNMPSupplyLevel = Nothing
    Dim blnChanged As Boolean = False
    Dim blnUpdate As Boolean = False
    Dim objType As Tuple(Of SNMPSupplyLevel.SupplyTypes, TonerLevel.TonerTypes)
    Dim objResults As New List(Of SNMPSupplyLevel)
    Try
      WriteDebug("Querying device: " & Device.NetworkAddress.ToString)

      Dim objProvider As New SNMPProvider(Device)

      objSupplyLevelList = objProvider.ListMarkerSuppliesLevels()
      objProvider = Nothing
      If objSupplyLevelList.Count > 0 Then
        blnChanged = False
        objSNMPSupplyLevels = mobjDeviceSNMPSupplyLevelList.GetDeviceSupplyLevels(Device.ID)
        If objSNMPSupplyLevels Is Nothing Then objSNMPSupplyLevels = New SNMPSupplyLevelList
        For Each objSupplyLevel In objSupplyLevelList
          objType = New Tuple(Of SNMPSupplyLevel.SupplyTypes, TonerLevel.TonerTypes)(objSupplyLevel.SupplyType, objSupplyLevel.ColorType)
          If objSNMPSupplyLevels.Count > 0 AndAlso objSNMPSupplyLevels.Contains(objType) Then objCachedSupplyLevel = objSNMPSupplyLevels(objType)
          If objCachedSupplyLevel Is Nothing Then
            ' no current/last telem data, new supply level
            blnChanged = True
          Else
            If RefreshCache OrElse objCachedSupplyLevel.Value <> objSupplyLevel.Value Then blnChanged = True
          End If
          If blnChanged Then
            blnUpdate = True
            If objSNMPSupplyLevels.Exists(objType) Then objSNMPSupplyLevels.Remove(objType)
            objSNMPSupplyLevels.Add(objSupplyLevel)
            objResults.Add(objSupplyLevel)
          End If
        Next
        If blnUpdate Then
          mobjDeviceSNMPSupplyLevelList.AddOrUpdate(Device.ID, objSNMPSupplyLevels)
          Return objResults
        End If
      End If
    Catch ex As Exception
      Globals.LogException(Device, ex)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Caches counters by colour type index and counter type index. Returns the changed counters, or
  ''' an empty list when nothing changed or on error.
  ''' </summary>
  Private Shared Function GetSNMPJobCounters(Device As MfpDevice, RefreshCache As Boolean) As List(Of JobCounter)
    Dim objJobCounterList As JobCounterList
    Dim objJobCounters As JobCounterList = Nothing
    Dim objCachedJobCounter As JobCounter = Nothing
    Dim objJobCounter As JobCounter
    Dim blnChanged As Boolean = False
    ' Starts as False through the Visual Basic default for Boolean.
    Dim blnUpdate As Boolean
    Dim objResults As New List(Of JobCounter)

    Try
      If Device.IsSimulator Then
        Debug.Print(Device.ID)
      End If

      WriteDebug("Querying device: " & Device.NetworkAddress.ToString)

      Dim objProvider As New SNMPProvider(Device)

      objJobCounterList = objProvider.ListJobCounters()

      objProvider = Nothing
      If objJobCounterList.Count > 0 Then
        blnChanged = False
        objJobCounters = mobjDeviceJobCounterList.GetDeviceJobCounters(Device.ID)
        If objJobCounters Is Nothing Then
          objJobCounters = New JobCounterList
        End If
        For Each objJobCounter In objJobCounterList
          If objJobCounters.Count > 0 AndAlso objJobCounters.Exists(objJobCounter.JobColorTypeIndex, objJobCounter.JobCounterTypeIndex) Then
            objCachedJobCounter = objJobCounters.Item(objJobCounter.JobColorTypeIndex, objJobCounter.JobCounterTypeIndex)
          End If
          ' For example, a cached reading taken 30 hours ago counts as missing, so the counter is
          ' sent again even if its count is unchanged.
          If objCachedJobCounter IsNot Nothing Then
            ' Refresh telemetry every 24 hours.
            If objCachedJobCounter.ReadingDate < Date.Now.AddHours(-24) Then objCachedJobCounter = Nothing
          End If
          If objCachedJobCounter Is Nothing Then
            ' no Cached telem data, new JobCounter
            blnChanged = True
          Else
            If RefreshCache OrElse objCachedJobCounter.Count <> objJobCounter.Count Then blnChanged = True
          End If
          If blnChanged Then
            blnUpdate = True
            If objJobCounters.Exists(objJobCounter.JobColorTypeIndex, objJobCounter.JobCounterTypeIndex) Then
              objJobCounters.Remove(objJobCounter.JobColorTypeIndex, objJobCounter.JobCounterTypeIndex)
            End If
            objJobCounters.Add(objJobCounter)
            objResults.Add(objJobCounter)
          End If
        Next

      End If
      If blnUpdate Then
        mobjDeviceJobCounterList.AddOrUpdate(Device.ID, objJobCounters)
      End If

    Catch ex As Exception
      Globals.LogException(Device, ex)
    End Try
    Return objResults
  End Function

  ''' <summary>
  ''' Returns the value of the first entry the dictionary enumerates, or "" for Nothing or empty
  ''' input; this suits replies to a single OID.
  ''' </summary>
  Public Shared Function GetValue(Results As Dictionary(Of Oid, AsnType)) As String
    If Results IsNot Nothing Then
      For Each objItem As KeyValuePair(Of Oid, AsnType) In Results
        Return objItem.Value.ToString
      Next
    End If
    Return ""
  End Function

  ''' <summary>
  ''' Lists the index suffix of each key containing IndexOID. With IndexOID
  ''' "1.3.6.1.2.1.43.11.1.1.3", a key "1.3.6.1.2.1.43.11.1.1.3.1.2" gives ".1.2". Replace removes
  ''' every occurrence of the root text in the key.
  ''' </summary>
  Public Shared Function GetIndexValues(Results As Dictionary(Of Oid, AsnType), IndexOID As String) As String()
    Dim objItemList As New List(Of String)
    Dim objResults As Dictionary(Of Oid, AsnType) = GetResultSubset(Results, IndexOID, "", False)
    For Each objItem As KeyValuePair(Of Oid, AsnType) In objResults
      objItemList.Add(objItem.Key.ToString.Replace(IndexOID, ""))
    Next
    Return objItemList.ToArray
  End Function

  ''' <summary>
  ''' OIDRoot &amp; IndexValue forms the target text. Exact mode compares whole OID strings; the
  ''' other mode is a substring test anywhere in the key, not a prefix test.
  ''' </summary>
  Public Shared Function GetResultSubset(Results As Dictionary(Of Oid, AsnType), OIDRoot As String, IndexValue As String, Optional UseExactKeyMatch As Boolean = False) As Dictionary(Of Oid, AsnType)
    Dim strOID As String = OIDRoot & IndexValue
    If UseExactKeyMatch Then
      Return (From objOID In Results Where objOID.Key.ToString = strOID).ToDictionary(Function(objOID) (objOID.Key), Function(objOID) (objOID.Value))
    Else
      Return (From objOID In Results Where objOID.Key.ToString.Contains(strOID)).ToDictionary(Function(objOID) (objOID.Key), Function(objOID) (objOID.Value))
    End If
  End Function

  ''' <summary>
  ''' Does the same lookup as the overload below, but turns an empty result into DefaultValue as
  ''' text, so 0 gives "0".
  ''' </summary>
  Public Shared Function GetResultValueByOID(Results As Dictionary(Of Oid, AsnType), OIDRoot As String, IndexValue As String, UseExactKeyMatch As Boolean, DefaultValue As Integer) As String
    Dim strReturn As String
    strReturn = GetResultValueByOID(Results, OIDRoot, IndexValue, UseExactKeyMatch)
    If String.IsNullOrEmpty(strReturn) Then
      Return DefaultValue.ToString
    Else
      Return strReturn
    End If
  End Function

  ''' <summary>
  ''' Takes the first matching entry's value and removes null characters from it; returns "" when
  ''' nothing matches.
  ''' </summary>
  Public Shared Function GetResultValueByOID(Results As Dictionary(Of Oid, AsnType), OIDRoot As String, IndexValue As String, UseExactKeyMatch As Boolean) As String
    Dim objResults As Dictionary(Of Oid, AsnType)
    objResults = GetResultSubset(Results, OIDRoot, IndexValue, UseExactKeyMatch)
    If objResults.Count > 0 Then
      Return objResults.First.Value.ToString.Replace(vbNullChar, "")
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Finds one supply's colorant index in the supplies results, then reads that colorant's text
  ''' from the colorant results. An index of "0" or an empty colorant table gives "black", and no
  ''' index at all gives "". For IndexValue ".1.3" with index 2, the lookup key is
  ''' "1.3.6.1.2.1.43.12.1.1.4.1.2".
  ''' </summary>
  Public Shared Function GetColorantDescription(SuppliesResults As Dictionary(Of Oid, AsnType), ColorantResults As Dictionary(Of Oid, AsnType), IndexValue As String) As String
    Dim strDescription As String = "black"
    Dim strIndex As String
    strIndex = GetResultValueByOID(SuppliesResults, "1.3.6.1.2.1.43.11.1.1.3", IndexValue, True)
    If strIndex <> String.Empty Then
      If strIndex = "0" Then
        strDescription = "black"
      Else
        If ColorantResults.Count = 0 Then
          strDescription = "black"
        Else
          strDescription = GetResultValueByOID(ColorantResults, "1.3.6.1.2.1.43.12.1.1.4", ".1." & strIndex, True)
        End If
      End If
    Else
      strDescription = ""
    End If
    Return strDescription
  End Function

  ''' <summary>
  ''' Selects every result row that shares an index with a row under OIDRoot whose value matches
  ''' Value, exactly or as a prefix. If "...1.5.1.2" under the root holds the value, the pair ".1.2"
  ''' is taken and all rows in Results ending in ".1.2" are returned. Returns Nothing when the root
  ''' has no rows; an empty Value in prefix mode matches nothing.
  ''' </summary>
  Public Shared Function GetResultSubsetByValue(Results As Dictionary(Of Oid, AsnType), OIDRoot As String, Value As String, UseExactKeyMatch As Boolean) As Dictionary(Of Oid, AsnType)
    Dim strValue As String = Value


    Dim objSubset As Dictionary(Of Oid, AsnType) = New Dictionary(Of Oid, AsnType)
    Dim objIndexes As List(Of String) = New List(Of String)
    Dim objResults As Dictionary(Of Oid, AsnType)

    objResults = GetResultSubset(Results, OIDRoot, "")
    If objResults.Count > 0 Then
      If UseExactKeyMatch Then
        objIndexes = (From objOIDValue In objResults Where (objOIDValue.Value).ToString = strValue.ToString).Select(Function(objOIDValue) GetIndexPair(objOIDValue.Key.ToString)).ToList
      Else
        objIndexes = (From objOIDValue In objResults Where strValue.ToString.Length > 0 AndAlso Left((objOIDValue.Value).ToString, strValue.ToString.Length) = strValue.ToString).Select(Function(objOIDValue) GetIndexPair(objOIDValue.Key.ToString)).ToList
      End If
      For Each obj In Results
        If objIndexes.Exists(Function(IndexValue) obj.Key.ToString.EndsWith(IndexValue)) Then
          If Not objSubset.ContainsKey(obj.Key) Then objSubset.Add(obj.Key, obj.Value)
        End If
      Next
      Return objSubset
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Returns the last two dot-separated parts with a leading dot, so "1.3.6.7.3" gives ".7.3".
  ''' Fewer than three parts give "".
  ''' </summary>
  Private Shared Function GetIndexPair(OID As String) As String
    Dim strParts As String() = OID.Split(".")
    If strParts.Length > 2 Then
      Return "." & strParts(strParts.Length - 2) & "." & strParts(strParts.Length - 1)
    End If
    Return ""
  End Function

End Class
End Namespace
