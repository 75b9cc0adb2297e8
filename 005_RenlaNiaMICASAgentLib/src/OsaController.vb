Imports Torvalix.WebServices.MFPService
Imports System.Web
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.IO
Imports System.Data.SqlServerCe

''' <summary>
''' Keeps device records in the local SqlCeProvider store in step with what devices report, drives
''' the device's MFPCoreWS web service for printing, job status and event subscriptions, and pushes
''' device and agent data to Proxy.AgentServices. JobId and mstrUrl belong to each instance, while
''' the customer name cache and the notification handler are Shared and so seen by every instance in
''' the process.
''' </summary>
Public Class OsaController

  ''' <summary>
  ''' Goes into the SOAP security header of every client that CreateWebService builds.
  ''' </summary>
  Private Const LICENSE_KEY As String = "YOUR_OSA_LICENSE_KEY"
  ''' <summary>
  ''' Passed as the SDK version argument on every MFPCoreWS call in this class.
  ''' </summary>
  Private Const OSA_SDK_VER As String = "1.0.0.20"

  ''' <summary>
  ''' CheckJob(Device) asks the device for status only when this holds a job id; with Nothing it
  ''' does nothing.
  ''' </summary>
  Private Property JobId As OSA_JOB_ID_TYPE
  ''' <summary>
  ''' Holds the space-encoded print URL written by either MfpSetPrintJobData overload. Both CheckJob
  ''' methods use it as the prefix of their error text, so it is empty until print job data has been
  ''' set on this instance.
  ''' </summary>
  Private mstrUrl As String
  ''' <summary>
  ''' Cache behind the CustomerName property, shared by all instances; an empty value makes the
  ''' getter look the name up again.
  ''' </summary>
  Private Shared mstrCustomerName As String
  ''' <summary>
  ''' Single Shared slot, so each RegisterDeviceNotification call replaces the handler set before
  ''' it.
  ''' </summary>
  Private Shared Property DeviceNotificationHandler As DeviceNotification


  Public Sub New()
    ' Init(False) only opens and drops a provider; no device settings are fetched when an instance
    ' is created.
    Init(False)
  End Sub

  Public Shared Sub RegisterDeviceNotification(Handler As DeviceNotification)
    ' Passing Nothing turns notifications off, because OnDeviceNotification checks for Nothing
    ' before invoking.
    DeviceNotificationHandler = Handler
  End Sub

  Public Sub OnDeviceNotification(Device As Data.DeviceInfo)
    ' A handler that throws is logged here and does not reach the caller that raised the
    ' notification.
    Try
      If DeviceNotificationHandler IsNot Nothing Then
        DeviceNotificationHandler.Invoke(Device)
      End If
    Catch ex As Exception
      LogException(ex)
    End Try
  End Sub


  Public Delegate Sub DeviceNotification(ByVal Device As Data.DeviceInfo)

  Public Function RegisterDevice(DeviceInfo As MfpDeviceInfo) As MfpDevice
    Init(False)
    ' The network address comes from OSAHelper detection, the MAC address is left empty, and the
    ' port is the one the device reports.
    Dim dev = RegisterDevice("Sharp", DeviceInfo.ModelName, DeviceInfo.SerialNumber, OSAHelper.DetectMfpNetworkAddress(), "", DeviceInfo.WebServicePort)
    ' Settings are refreshed asynchronously for non-third-party devices only, and the two listed
    ' model names are always left out.
    If Not dev.IsThirdParty AndAlso Not Globals.ValueIsAnyOf(DeviceInfo.ModelName, {"DX-B351PL", "DX-B352P"}) Then GetDeviceSettings(dev, True)
    Return dev
  End Function

  ''' <summary>
  ''' DO NOT ECHO PARAMETERS
  ''' </summary>
  Public Function RegisterDevice(ModelName As String, SerialNumber As String) As MfpDevice
    Init(False)
    SerialNumber = MfpDevice.FixSharpSerialNumber("Sharp", ModelName, SerialNumber)
    ' The port is detected instead of taken from a device info object.
    Dim dev = RegisterDevice("Sharp", ModelName, SerialNumber, OSAHelper.DetectMfpNetworkAddress(), "", OSAHelper.DetectMfpWebServicePort())
    If Not dev.IsThirdParty AndAlso Not Globals.ValueIsAnyOf(ModelName, {"DX-B351PL", "DX-B352P"}) Then GetDeviceSettings(dev, True)
    Return dev
  End Function

  ''' <summary>
  ''' Entry point for discovered devices. Network devices go through the address-aware private
  ''' overload and USB devices are matched by location and name. The resolved record then takes the
  ''' discovered name and location, is stamped and saved, may be registered with the agent service,
  ''' and is reported when its identity is still "Unknown".
  ''' </summary>
  Public Function RegisterDevice(Device As DetectedDevice) As MfpDevice
    Init(False)
    Dim objDevice As MfpDevice
    If Device.ConnectionType = MfpDevice.MfpConnectionTypes.Network Then
      ' Third-party serials are kept exactly as reported. The port is -1, so CreateWebService
      ' later builds a URL with no port number.
      objDevice = RegisterDevice(Device.Manufacturer, Device.Model, IIf(Device.IsThirdParty, Device.Serial, MfpDevice.FixSharpSerialNumber(Device.Manufacturer, Device.Model, Device.Serial)).ToString(), Device.Address.ToString(), Device.MACAddress, -1, Device.IsThirdParty, Device.DeviceType)
    Else
      objDevice = RegisterDevice(Device.Manufacturer, Device.Model, Device.Serial, Device.Location, Device.Name)
    End If

    ' The private overload returns Nothing when the address belongs to another fully identified
    ' device and this discovery has an "Unknown" manufacturer or model.
    If objDevice Is Nothing Then Return Nothing

    objDevice.SetHostName()
    ' SNMP community and SNMPv3 keys are handed over in encrypted form together with their salt.
    objDevice.SetEncryptedSNMPV3Settings(Device.Salt, Device.EncryptedSNMPCommunity, Device.SNMPV3UserName, Device.EncryptedSNMPV3AuthenticationKey, Device.EncryptedSNMPV3PrivacyKey, Device.SNMPV3AuthenticationAlgorithm, Device.SNMPV3PrivacyAlgorithm, Device.SNMPV3ContextName)
    ' Both branches save the same fields. Only the first also starts an asynchronous settings
    ' refresh, so third-party devices and the listed models are never queried through the web
    ' service.
    If Not objDevice.IsThirdParty AndAlso Not Globals.ValueIsAnyOf(Device.Model, {"DX-B351PL", "DX-B352P"}) Then
      objDevice.Name = Device.Name
      objDevice.Location = Device.Location
      objDevice.LastNotification = Now()
      SaveDevice(objDevice)
      GetDeviceSettings(objDevice, True)
    Else
      objDevice.Name = Device.Name
      objDevice.Location = Device.Location
      objDevice.LastNotification = Now()
      SaveDevice(objDevice)
    End If

    Dim objMfpHelperSettings As MfpHelperSettings
    Dim oSQL As New SqlCeProvider
    objMfpHelperSettings = oSQL.GetMfpHelperSettings()
    oSQL = Nothing
    ' Automatic registration needs stored helper settings, the setting switched on and the device
    ' still in the Detected state. Registered or Disabled devices are left alone.
    If objMfpHelperSettings IsNot Nothing AndAlso objMfpHelperSettings.AgentAllowAutomaticRegistration AndAlso objDevice.RegistrationStatus = MfpDevice.RegistrationStates.Detected Then
      RegisterRenlaNiaDevice(objDevice, False)
    End If

    If objDevice.Manufacturer = "Unknown" OrElse objDevice.ModelName = "Unknown" Then
      ReportUnknownDevice(objDevice)
    End If
    Return objDevice
  End Function

  Public Function RegisterDevice(ModelName As String, deviceinfo As DEVICE_INFO_TYPE, Credentials As CREDENTIALS_TYPE) As MfpDevice
    Init(False)
    ' The lookup uses the ModelName argument, but the serial is normalised with
    ' deviceinfo.modelname, and the model saved below also comes from deviceinfo.
    Dim objMFPDevice As MfpDevice = RegisterDevice("Sharp", ModelName,
      MfpDevice.FixSharpSerialNumber("Sharp", deviceinfo.modelname, deviceinfo.serialnumber),
      deviceinfo.network_address, deviceinfo.mac_address, -1)
    ' An empty reported name keeps whatever name the record already had.
    If deviceinfo.name <> String.Empty Then objMFPDevice.Name = deviceinfo.name
    objMFPDevice.Location = deviceinfo.location
    objMFPDevice.ModelName = deviceinfo.modelname
    ' Credentials of Nothing leave the stored credentials as they are.
    If Credentials IsNot Nothing Then objMFPDevice.Credentials = Credentials
    Dim oSQL As New SqlCeProvider
    oSQL.SaveMfpDevice(objMFPDevice)
    oSQL = Nothing
    Return objMFPDevice
  End Function

  Public Function RegisterDevice(Manufacturer As String, ModelName As String, SerialNumber As String, NetworkAddress As String, MACAddress As String, WebServicePort As Integer) As MfpDevice
    ' Public network overload: treats the device as a non-third-party Printer, so the serial is
    ' always normalised.
    Return RegisterDevice(Manufacturer, ModelName, SerialNumber, NetworkAddress, MACAddress, WebServicePort, False, MfpDevice.DeviceTypes.Printer)
  End Function

  ''' <summary>
  ''' A USB device is matched only by location and name. A match is returned unchanged, even if the
  ''' manufacturer, model or serial differ. A new record has no address or MAC, port -1, the
  ''' third-party flag set and the USB connection type.
  ''' </summary>
  Public Function RegisterDevice(Manufacturer As String, ModelName As String, SerialNumber As String, Location As String, Name As String) As MfpDevice
    Dim objDevice As MfpDevice
    Dim oSQL As New SqlCeProvider
    objDevice = oSQL.GetMfpDeviceUSB(Location, Name)
    If objDevice Is Nothing Then
      objDevice = New MfpDevice(Manufacturer, ModelName, SerialNumber, "", "", -1, True, MfpDevice.MfpConnectionTypes.USB, MfpDevice.DeviceTypes.Printer)
      oSQL.SaveMfpDevice(objDevice)
    End If
    oSQL = Nothing
    Return objDevice
  End Function


  ''' <summary>
  ''' Core network match. It tries an exact manufacturer, model and serial lookup first. If that
  ''' misses, it looks at the record holding the same network address and either adjusts it or drops
  ''' it, then either inserts a new record or updates the network settings of the matched one.
  ''' </summary>
  Private Function RegisterDevice(Manufacturer As String, ModelName As String, SerialNumber As String, NetworkAddress As String, MACAddress As String, WebServicePort As Integer, IsThirdParty As Boolean, DeviceType As MfpDevice.DeviceTypes) As MfpDevice
    If Not IsThirdParty Then
      ' Normalising before the lookup keeps the key format the same as the one
      ' MfpDevice.FixSharpSerialNumber produced when records were saved.
      SerialNumber = MfpDevice.FixSharpSerialNumber(Manufacturer, ModelName, SerialNumber)
    End If

    Dim objDevice As MfpDevice
    Dim oSQL As New SqlCeProvider
    objDevice = oSQL.GetMfpDevice(Manufacturer, ModelName, SerialNumber)
    If objDevice Is Nothing Then
      ' Fallback by address: covers a known device whose model or serial string changed, and a
      ' placeholder record created before the device could be identified.
      objDevice = oSQL.GetMfpDeviceByNetworkAddress(NetworkAddress)
      If objDevice IsNot Nothing Then
        ' A non-empty MAC is copied onto the found record before any branch. In the branch that
        ' discards the record, the copy is lost with it.
        If MACAddress <> String.Empty Then objDevice.MACAddress = MACAddress
        ' Same manufacturer, serial and address means only the model differed from the exact
        ' lookup. The model is updated unless the new one is "Unknown", and a Disabled record is
        ' brought back as Detected.
        If objDevice.Manufacturer = Manufacturer AndAlso objDevice.SerialNumber = SerialNumber AndAlso objDevice.NetworkAddress = NetworkAddress Then
          If ModelName <> "Unknown" Then objDevice.ModelName = ModelName
          If objDevice.RegistrationStatus = MfpDevice.RegistrationStates.Disabled Then objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.Detected)
          oSQL.UpdateMfpDeviceModelByNetworkAddress(objDevice)
        ElseIf objDevice.Manufacturer = Manufacturer AndAlso objDevice.ModelName = ModelName AndAlso objDevice.NetworkAddress = NetworkAddress AndAlso objDevice.SerialNumber <> SerialNumber Then
          Dim originalSerialNumber As String = objDevice.SerialNumber
          objDevice.SerialNumber = SerialNumber
          oSQL.UpdateMfpDeviceSerial(objDevice, originalSerialNumber)

          Return objDevice
        ElseIf objDevice.Manufacturer <> "Unknown" AndAlso objDevice.ModelName <> "Unknown" Then
          objDevice = Nothing
          If Manufacturer = "Unknown" OrElse ModelName = "Unknown" Then Return Nothing
        ElseIf objDevice.Manufacturer = Manufacturer AndAlso objDevice.SerialNumber = SerialNumber AndAlso objDevice.NetworkAddress <> NetworkAddress Then
          If objDevice.HostName <> String.Empty Then
          End If
        Else
          objDevice.Manufacturer = Manufacturer
          objDevice.ModelName = ModelName
          objDevice.SerialNumber = SerialNumber
          objDevice.IsThirdParty = IsThirdParty
          objDevice.WebServicePort = WebServicePort
          objDevice.ConnectionType = MfpDevice.MfpConnectionTypes.Network
          objDevice.DeviceType = DeviceType
          If objDevice.RegistrationStatus = MfpDevice.RegistrationStates.Disabled Then objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.Detected)
          oSQL.UpdateMfpDeviceByNetworkAddress(objDevice)
        End If

      End If
    End If

    ' Nothing here means no usable match, so a new network record is inserted. Otherwise the
    ' matched record's address, MAC, type and port are refreshed.
    If objDevice Is Nothing Then
      objDevice = New MfpDevice(Manufacturer, ModelName, SerialNumber, NetworkAddress, MACAddress, WebServicePort, IsThirdParty, MfpDevice.MfpConnectionTypes.Network, DeviceType)
      oSQL.SaveMfpDevice(objDevice)
    Else
      oSQL.UpdateMfpDeviceNetworkSettings(objDevice, NetworkAddress, MACAddress, DeviceType, WebServicePort)
    End If
    oSQL = Nothing
    Return objDevice
  End Function

  ''' <summary>
  ''' Sends an unknown device to the agent service once. It exits when reporting is disabled or no
  ''' helper settings are stored. The record is marked as reported only after the proxy call
  ''' returns, and a failed call is swallowed, so the next discovery tries again.
  ''' </summary>
  Public Sub ReportUnknownDevice(objDevice As MfpDevice)
    If IsUnknownDeviceReportingDisabled() Then Exit Sub
    Dim objMFPHelperSettings As MfpHelperSettings
    Dim oSQL As New SqlCeProvider
    objMFPHelperSettings = oSQL.GetMfpHelperSettings()
    oSQL = Nothing
    If objMFPHelperSettings Is Nothing Then Exit Sub

    Dim objDeviceModel As New Models.Device
    objDeviceModel.Manufacturer = objDevice.Manufacturer
    objDeviceModel.Model = New Models.ProductModel
    objDeviceModel.Model.Name = objDevice.Name
    objDeviceModel.SerialNumber = objDevice.SerialNumber
    objDeviceModel.NetworkAddress = objDevice.NetworkAddress
    Try
      Dim objProxy As New Proxy.AgentServices
      objProxy.ReportUnknownDevice(objMFPHelperSettings.MFPHelperID, objDeviceModel)
      objProxy = Nothing
      oSQL = New SqlCeProvider
      oSQL.SetMfpDeviceHasReported(objDevice)
      oSQL = Nothing
    Catch ex As Exception

    End Try
  End Sub

  Public Sub ExportSNMPWalk(objCSVOutput As StringWriter, Address As String, SNMPCommunity As String)
    ' SNMP v1/v2 walk by community string. The rows are written by the dictionary overload.
    Dim objSNMPData = SNMP.SNMPHelper.SNMPWalk(Address, SNMPCommunity)
    ExportSNMPWalk(objCSVOutput, objSNMPData)
  End Sub

  Public Sub ExportSNMPWalk(objCSVOutput As StringWriter, Address As String, SNMPCommunity As String, SNMPV3Username As String,
                            SNMPV3AuthenticationKey As String, SNMPV3PrivacyKey As String, SNMPV3ContextName As String)
    ' Authentication and privacy algorithms are passed as Nothing, so SNMPHelper decides how the
    ' v3 keys are used.
    Dim objSNMPData = SNMP.SNMPHelper.SNMPWalk(Address, SNMPCommunity, SNMPV3Username, SNMPV3AuthenticationKey, SNMPV3PrivacyKey, Nothing, Nothing, SNMPV3ContextName)
    ExportSNMPWalk(objCSVOutput, objSNMPData)
  End Sub


  ''' <summary>
  ''' Writes one header row, then one CSV row per walked OID in the dictionary's key order. OIDs not
  ''' listed below get an empty Usage column, and every field is escaped through
  ''' Helpers.CSV.FormatCSV.
  ''' </summary>
  Public Sub ExportSNMPWalk(objCSVOutput As StringWriter, objData As SortedDictionary(Of String, SNMP.SNMPHelper.SNMPWalkResult))
    objCSVOutput.WriteLine("OID,Value,Usage")
    For Each objRecord In objData
      Dim strUsage As String = ""
      Select Case objRecord.Value.OID
        Case "1.3.6.1.2.1.1.5.0" 'Device Name
          strUsage = "Device Name"
        Case "1.3.6.1.2.1.25.3.2.1.3.1" 'Description
          strUsage = "Device Description"
        Case "1.3.6.1.2.1.43.8.2.1.14.1.1" 'MFG
          strUsage = "Manufacturer"
        Case "1.3.6.1.2.1.43.5.1.1.17.1" 'Serial 1
          strUsage = "Serial Number (1)"
        Case "1.3.6.1.4.1.1602.1.2.1.4.0" 'SN 2
          strUsage = "Serial Number (2)"
        Case "1.3.6.1.4.1.1248.1.2.2.1.1.1.5.1" 'Serial 3
          strUsage = "Serial Number (3)"
        Case "1.3.6.1.2.1.25.3.2.1.2.1" 'Type
          strUsage = "Device Type"
        Case "1.3.6.1.2.1.1.6.0" 'Location
          strUsage = "Device Location"
      End Select
      objCSVOutput.WriteLine(Helpers.CSV.FormatCSV(objRecord.Value.OID) & "," & Helpers.CSV.FormatCSV(objRecord.Value.Value) & "," & Helpers.CSV.FormatCSV(strUsage))
    Next
  End Sub

  ''' <summary>
  ''' With GetSettings True, it lists devices in the Registered or Detected state (the two flags are
  ''' combined with Or) and starts an asynchronous settings refresh for each eligible one. Every
  ''' call in this class passes False.
  ''' </summary>
  Private Sub Init(GetSettings As Boolean)
    Dim oSQL As New SqlCeProvider

    If GetSettings Then
      For Each objDevice In oSQL.ListMfpDevices(MfpDevice.RegistrationStates.Registered Or MfpDevice.RegistrationStates.Detected)
        If Not objDevice.IsThirdParty AndAlso Not Globals.ValueIsAnyOf(objDevice.ModelName, {"DX-B351PL", "DX-B352P"}) Then GetDeviceSettings(objDevice, True)
      Next
    End If

    oSQL = Nothing
  End Sub

  ''' <summary>
  ''' Builds a new client on each call, carrying the license header. An empty network address leaves
  ''' the client's default Url in place.
  ''' </summary>
  Private Shared Function CreateWebService(objDevice As MfpDevice) As MFPCoreWS
    Dim ws As New MFPCoreWS
    Dim securityHeader As New SECURITY_SOAPHEADER_TYPE

    securityHeader.licensekey = LICENSE_KEY
    ws.Security = securityHeader

    ' This sets a process-wide callback on ServicePointManager, so it applies to every HTTPS
    ' request made afterwards, not only to this client.
    System.Net.ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ServerCertificateValidationCallback)
    If objDevice.NetworkAddress <> String.Empty Then
      If objDevice.WebServicePort = 443 Then
        ws.Url = "https://" & objDevice.NetworkAddress & IIf(objDevice.WebServicePort = -1, "", ":" & objDevice.WebServicePort).ToString & "/MfpWebServices/MFPCoreWS.asmx"
      Else
        ws.Url = "http://" & objDevice.NetworkAddress & IIf(objDevice.WebServicePort = -1, "", ":" & objDevice.WebServicePort).ToString & "/MfpWebServices/MFPCoreWS.asmx"
      End If
    End If
    Return ws
  End Function

  ''' <summary>
  ''' Certificates without policy errors pass. With errors, it returns True only for an
  ''' HttpWebRequest whose path ends with the MFPCoreWS endpoint, compared without regard to case.
  ''' Any other sender, including one that is not an HttpWebRequest, is refused.
  ''' </summary>
  Public Shared Function ServerCertificateValidationCallback(sender As Object, e As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As [Boolean]
    If sslPolicyErrors = SslPolicyErrors.None Then Return True
    Dim objRequest = TryCast(sender, System.Net.HttpWebRequest)
    If objRequest Is Nothing OrElse objRequest.RequestUri Is Nothing Then Return False
    Return objRequest.RequestUri.AbsolutePath.EndsWith("/MfpWebServices/MFPCoreWS.asmx", StringComparison.OrdinalIgnoreCase)
  End Function

  Private Function GetServer() As String
    ' A non-empty "server" value on the current HTTP request wins over the stored server URL
    ' setting. Outside a request it always falls back to the setting.
    If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request IsNot Nothing AndAlso HttpContext.Current.Request("server") IsNot Nothing AndAlso HttpContext.Current.Request("server") <> String.Empty Then
      Return HttpContext.Current.Request("server")
    Else
      Return GetRenlaNiaServerUrlSetting()
    End If
  End Function

  Public Sub GetUsageCounts(Device As MfpDevice)
    Try
      ' Devices without a network address are skipped, because CreateWebService would leave the
      ' client without a device URL.
      If Device.NetworkAddress <> String.Empty Then
        Dim ws As MFPCoreWS = CreateWebService(Device)
        ws.GetTotalCounters(OSA_SDK_VER)
      End If
    Catch ex As Exception
      LogException(ex)
    End Try
  End Sub


  ''' <summary>
  ''' Subscribes one HTTP callback URL to eleven device events using the device's stored
  ''' credentials. There is no Try, so the first failing call throws and the events after it are not
  ''' subscribed.
  ''' </summary>
  Public Sub SubscribeEvents(Device As MfpDevice, Url As String)
    Dim accesspoint As New ACCESS_POINT_TYPE
    Dim ws As MFPCoreWS = CreateWebService(Device)

    accesspoint.URLType = E_ADDRESSPOINT_TYPE.HTTP
    accesspoint.Value = Url
    ws.Security.Credentials = Device.Credentials

    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.TONER_EMPTY, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.PAPER_EMPTY, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.PAPER_JAMMED, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.PRINTER_MALFUNCTION, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.COVER_OPEN, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.DEVICE_BUSY, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.DEVICE_ERROR, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.DEVICE_IDLE, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.DEVICE_OFFLINE, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.PAPER_PROBLEM, accesspoint, True, OSA_SDK_VER)
    ws.Subscribe(Nothing, E_EVENT_ID_TYPE.SCAN_JOB_COMPLETED, accesspoint, True, OSA_SDK_VER)
  End Sub

  Public Function OpenFTP(Url As String, objDevice As MfpDevice) As System.Net.FtpWebRequest
    Dim myWebRequest As System.Net.FtpWebRequest = DirectCast(System.Net.WebRequest.Create(New Uri("ftp://" & objDevice.NetworkAddress & "/" & Path.GetFileName(Url))), System.Net.FtpWebRequest)
    myWebRequest.UsePassive = True
    myWebRequest.UseBinary = True
    myWebRequest.KeepAlive = False
    myWebRequest.Method = System.Net.WebRequestMethods.Ftp.UploadFile
    ' 120000 ms is a two-minute limit on the FTP request.
    myWebRequest.Timeout = 120000
    Return myWebRequest
  End Function

  ''' <summary>
  ''' Uploads a document to the device over FTP. The remote name comes from filename, while the
  ''' bytes come from Url: an address starting with "http" is downloaded, and anything else is
  ''' opened as a local file. It returns True only when the FTP reply status is accepted.
  ''' </summary>
  Public Function PrintPDFByFTP(Url As String, filename As String, objDevice As MfpDevice) As Boolean
    Dim buffer As Byte() = New Byte(1024) {}
    Dim ftpStream As Stream
    Dim intBytesRead As Integer
    Dim fileSize As Integer = 0
    Dim objResponse As Net.WebResponse = Nothing
    Try
      Dim theRequest As System.Net.FtpWebRequest = OpenFTP(filename, objDevice)
      If Left(Url, 4) = "http" Then
        Dim objRequest = System.Net.WebRequest.Create(Url)
        ' 300000 ms gives the source download five minutes.
        objRequest.Timeout = 300000
        objResponse = objRequest.GetResponse()
        ftpStream = objResponse.GetResponseStream()
        ' Uses the Content-Length header, which is -1 when the server sends none, so such a
        ' download fails the size check below and is abandoned.
        theRequest.ContentLength = objResponse.ContentLength
        objRequest = Nothing
      Else
        ftpStream = File.OpenRead(Url)
        theRequest.ContentLength = ftpStream.Length
      End If
      ' A length of zero or below means nothing is sent and no FTP connection is opened for data.
      If theRequest.ContentLength > 0 Then
        Dim outStream As Stream = theRequest.GetRequestStream()
        intBytesRead = -1
        ' Copies in chunks of up to 1024 bytes until Read returns 0 at the end of the source
        ' stream.
        While (intBytesRead <> 0)
          intBytesRead = ftpStream.Read(buffer, 0, 1024)
          If intBytesRead > 0 Then
            outStream.Write(buffer, 0, intBytesRead)
          End If
          fileSize = fileSize + intBytesRead
        End While
        ' The upload stream must be closed before GetResponse, because closing it finishes the
        ' transfer whose reply status is checked next.
        ftpStream.Close()
        outStream.Close()
        Select Case DirectCast(theRequest.GetResponse(), System.Net.FtpWebResponse).StatusCode
          ' CommandOK, ClosingData and FileActionOK all count as a completed upload.
          Case System.Net.FtpStatusCode.CommandOK, System.Net.FtpStatusCode.ClosingData, System.Net.FtpStatusCode.FileActionOK
            Dim objResp As Net.WebResponse = theRequest.GetResponse()
            objResp.Close()
            objResp = Nothing
            If objResponse IsNot Nothing Then objResponse.Close()
            theRequest = Nothing
            Return True
          Case Else
            LogError("Unable to connect to the device [" & objDevice.Name & "].  FTP Status: " & DirectCast(theRequest.GetResponse(), System.Net.FtpWebResponse).StatusCode & " - " & DirectCast(theRequest.GetResponse(), System.Net.FtpWebResponse).StatusDescription)
            Return False
        End Select
      Else
        LogInformation("File '" & Path.GetFileName(Url) & "' has file size of 0. Print job abandoned.")
        ftpStream.Close()
        Return False
      End If
    Catch ex As Exception
      ' Any failure, including an unreachable device or a missing local file, is logged with the
      ' device address when a device is known, and the method returns False.
      If objDevice IsNot Nothing Then
        LogException(New ApplicationException(objDevice.NetworkAddress & ": " & ex.ToString, ex))
      Else
        LogException(ex)
      End If

    End Try
    Return False
  End Function

  ''' <summary>
  ''' Runs an OSA print job. It fetches the settable print elements, converts them into a settable
  ''' tree, creates a job under the current UI session, writes the requested values, then executes.
  ''' HttpContext.Current must be present. A failure at any step is logged and returns Nothing.
  ''' </summary>
  Public Function PrintPDF(Device As MfpDevice, Url As String, Color As String, Duplex As String, Staple As String, Punch As String, Copies As String) As OSA_JOB_ID_TYPE
    Dim ws As MFPCoreWS
    Dim jobSetting As XML_DOC_SET_TYPE
    Dim printJobId As OSA_JOB_ID_TYPE = New OSA_JOB_ID_TYPE()
    Dim argSettable As ARG_SETTABLE_TYPE = New ARG_SETTABLE_TYPE()

    Try
      ws = CreateWebService(Device)

      argSettable.Item = E_MFP_JOB_TYPE.PRINT
      jobSetting = ConvertDSCToSETType(ws.GetJobSettableElements(argSettable, OSA_SDK_VER))
      ' The job is created after the settable elements are read, so a failure while reading them
      ' creates no job on the device.
      printJobId = ws.CreateJob(E_MFP_JOB_TYPE.PRINT, OSAHelper.UISessionID(HttpContext.Current.Request), OSA_SDK_VER)

      ' If the device returned no settable elements, jobSetting is Nothing and the values are not
      ' written, yet the job is still set and executed.
      MfpSetPrintJobData(jobSetting, Color, Duplex, Staple, Punch, Copies, Url)
      ws.SetJobElements(printJobId, jobSetting, OSA_SDK_VER)
      ws.ExecuteJob(printJobId, OSA_SDK_VER)

      ' Only the "MobilePrintQueue" tracking type updates a queue entry. A trackingid that is not
      ' a Guid throws here, so the method returns Nothing even though the job was already
      ' executed.
      If HttpContext.Current.Request("trackingid") <> String.Empty AndAlso HttpContext.Current.Request("trackingtype") <> String.Empty Then
        If HttpContext.Current.Request("trackingtype") = "MobilePrintQueue" Then
          Dim guPrintQueueID As New Guid(HttpContext.Current.Request("trackingid").ToString)
          PrintQueueController.UpdatePrintStatus(guPrintQueueID, PrintQueueController.PrintStatus.Printed)
        End If
      End If
      Return printJobId
    Catch ex As Exception
      LogException(ex)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Returns the value of the first metadata field whose sysname is "username", ignoring case, or
  ''' "" when there is none. There is no Try, so web service errors reach the caller.
  ''' </summary>
  Public Function GetLoginUser(Device As MfpDevice) As String
    Dim ws As MFPCoreWS
    Dim userinfo As USERINFO_TYPE
    Dim getLoginUserArg As GETLOGINUSER_ARG_TYPE = New GETLOGINUSER_ARG_TYPE()
    ws = CreateWebService(Device)
    getLoginUserArg.UISessionId = OSAHelper.UISessionID(HttpContext.Current.Request)
    userinfo = ws.GetLoginUser(getLoginUserArg, OSA_SDK_VER, "", "", "")
    For Each fld In userinfo.metadata
      If fld.sysname.ToLower = "username" Then Return fld.Value
    Next
    Return ""
  End Function

  ''' <summary>
  ''' Synchronous read of the device information; Nothing signals a logged failure.
  ''' </summary>
  Public Function GetDeviceSettings(Device As MfpDevice) As DEVICE_INFO_TYPE
    Dim ws As MFPCoreWS
    Dim deviceInfo As DEVICE_INFO_TYPE = New DEVICE_INFO_TYPE()
    Dim deviceSetting As DEVICE_SETTING_TYPE = New DEVICE_SETTING_TYPE()

    Try
      ws = CreateWebService(Device)
      deviceInfo = ws.GetDeviceSettings(OSA_SDK_VER, deviceSetting)
      Return deviceInfo
    Catch ex As Exception
      LogException(ex)
      Return Nothing
    End Try

  End Function

  Public Function GetJobSettableElements(Device As MfpDevice) As XML_DOC_SET_TYPE
    Dim ws As MFPCoreWS
    Dim jobSetting As XML_DOC_SET_TYPE
    Dim argSettable As ARG_SETTABLE_TYPE = New ARG_SETTABLE_TYPE()

    Try
      ws = CreateWebService(Device)
      argSettable.Item = E_MFP_JOB_TYPE.PRINT
      ' Returns Nothing both on failure and when the device lists no settable elements.
      jobSetting = ConvertDSCToSETType(ws.GetJobSettableElements(argSettable, OSA_SDK_VER))
      Return jobSetting
    Catch ex As Exception
      LogException(ex)
      Return Nothing
    End Try
  End Function

  Public Function CheckJob(Device As MfpDevice, JobId As String) As String
    Dim strError As String = "Error printing '" & mstrUrl & "': "
    Dim ws As MFPCoreWS
    Dim objStatus As JOB_STATUS_TYPE
    Dim printJobId As OSA_JOB_ID_TYPE = New OSA_JOB_ID_TYPE()
    Try
      ws = CreateWebService(Device)
      printJobId.jobtype = E_MFP_JOB_TYPE.PRINT
      printJobId.uid = JobId
      printJobId.UISessionId = OSAHelper.UISessionID(HttpContext.Current.Request)
      objStatus = ws.GetJobStatus(printJobId, OSA_SDK_VER)
      ' The details are cast to the error type only on an Error status, because other statuses
      ' carry other detail types.
      If objStatus.status = E_JOB_STATUS_TYPE.Error Then
        Dim jobStatusDetailsError As JOB_STATUS_DETAILS_ERROR_TYPE = DirectCast(objStatus.details, JOB_STATUS_DETAILS_ERROR_TYPE)
        For Each objError As ERROR_TYPE In jobStatusDetailsError.errorList
          strError &= CType(objError.code, Integer) & " - " & objError.description & vbNewLine
          If objError.suberrorList IsNot Nothing Then
            For Each objSubError As SUB_ERROR_TYPE In objError.suberrorList
              strError &= CType(objSubError.code, Integer) & " - " & objError.description & vbNewLine
            Next
          End If
        Next
        LogError(strError)
      End If
      Return objStatus.status.ToString
    Catch ex As Exception
      LogError(strError)
      LogException(ex)
      Return "ERROR"
    End Try
  End Function

  Public Sub CheckJob(Device As MfpDevice)
    Dim ws As MFPCoreWS
    Dim objStatus As JOB_STATUS_TYPE
    Dim strError As String = "Error printing '" & mstrUrl & "': "
    Try
      ' Without a stored JobId no request is made and nothing is logged.
      If JobId IsNot Nothing Then
        ws = CreateWebService(Device)
        objStatus = ws.GetJobStatus(JobId, OSA_SDK_VER)
        If objStatus.status = E_JOB_STATUS_TYPE.Error Then
          Dim jobStatusDetailsError As JOB_STATUS_DETAILS_ERROR_TYPE = DirectCast(objStatus.details, JOB_STATUS_DETAILS_ERROR_TYPE)
          For Each objError As ERROR_TYPE In jobStatusDetailsError.errorList
            strError &= CType(objError.code, Integer) & " - " & objError.description & vbNewLine
            If objError.suberrorList IsNot Nothing Then
              For Each objSubError As SUB_ERROR_TYPE In objError.suberrorList
                strError &= CType(objSubError.code, Integer) & " - " & objError.description & vbNewLine
              Next
            End If
          Next
          LogError(strError)
        End If
      End If
    Catch ex As Exception
      LogError(strError)
      LogException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Refreshes a stored record from the device's own report. Only Printer devices that have an
  ''' address are queried, with a five-second timeout. In async mode the result arrives through
  ''' GetDeviceSettingsHandler. Errors in either mode are dropped without logging.
  ''' </summary>
  Public Sub GetDeviceSettings(objDevice As MfpDevice, Async As Boolean)
    Dim ws As MFPCoreWS
    Dim DeviceInfo As New Torvalix.WebServices.MFPService.DEVICE_INFO_TYPE
    Dim DeviceSetting As New Torvalix.WebServices.MFPService.DEVICE_SETTING_TYPE

    Try
      If objDevice.NetworkAddress <> String.Empty Then
        If objDevice.DeviceType = MfpDevice.DeviceTypes.Printer Then
          ws = CreateWebService(objDevice)
          ws.Timeout = 5000
          If Async Then
            ' The handler is attached to this client only, so each asynchronous call gets exactly
            ' one completion callback.
            AddHandler ws.GetDeviceSettingsCompleted, AddressOf GetDeviceSettingsHandler
            ws.GetDeviceSettingsAsync(OSA_SDK_VER)
          Else
            DeviceInfo = ws.GetDeviceSettings(OSA_SDK_VER, DeviceSetting)
            ProcessDeviceData(DeviceInfo, DeviceSetting)
          End If
        End If
      End If
    Catch ex As Exception
    End Try
  End Sub

  Public Sub GetDeviceSettingsHandler(sender As Object, e As GetDeviceSettingsCompletedEventArgs)
    ' A failed asynchronous call leaves the stored record unchanged and is not logged.
    If e.Error IsNot Nothing Then
      Exit Sub
    Else
      Try
        ProcessDeviceData(e.Result, e.devicesetting)
      Catch ex As Exception
        LogException(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Finds the record by the serial and address the device reports, and overwrites its location,
  ''' model, address and serial. The "SHARP " prefix is removed, so "SHARP MX-1234" is stored as
  ''' "MX-1234". An empty reported name keeps the current name. Devices with no matching record are
  ''' ignored.
  ''' </summary>
  Private Sub ProcessDeviceData(objInfo As Torvalix.WebServices.MFPService.DEVICE_INFO_TYPE, objSettings As Torvalix.WebServices.MFPService.DEVICE_SETTING_TYPE)
    Dim objDevice As MfpDevice = Nothing
    Try
      Dim oSQL As New SqlCeProvider
      objDevice = oSQL.GetMfpDeviceBySerialAndNetworkAddress(objInfo.serialnumber, objInfo.network_address)
      oSQL = Nothing
      If objDevice IsNot Nothing Then
        objDevice.Location = objInfo.location
        objDevice.ModelName = objInfo.modelname.Replace("SHARP ", "")
        If objInfo.name <> String.Empty Then objDevice.Name = objInfo.name
        objDevice.NetworkAddress = objInfo.network_address
        objDevice.SerialNumber = objInfo.serialnumber
        SaveDevice(objDevice)
      End If
    Catch ex As Exception
      LogException(objDevice, ex)
    End Try
  End Sub

  ''' <summary>
  ''' With no registration id, it registers the device remotely, stores the returned ID and marks
  ''' the record Registered. With an id, it pushes the current details only when ForceUpdate is
  ''' True. Helper settings must be stored, because MFPHelperID is read without a check.
  ''' </summary>
  Public Sub RegisterRenlaNiaDevice(objDevice As MfpDevice, ForceUpdate As Boolean)
    Dim objDeviceModel As New Models.Device
    Dim objMFPHelperSettings As MfpHelperSettings
    Dim oSQL As New SqlCeProvider
    objMFPHelperSettings = oSQL.GetMfpHelperSettings()
    oSQL = Nothing

    Dim objAgents As New Proxy.AgentServices
    If objDevice.RenlaNiaRegistrationId = Guid.Empty Then
      objDeviceModel.Manufacturer = objDevice.Manufacturer
      objDeviceModel.Model = New Models.ProductModel
      objDeviceModel.Model.Name = objDevice.ModelName
      objDeviceModel.Name = objDevice.Name
      objDeviceModel.Location = objDevice.Location
      objDeviceModel.SerialNumber = objDevice.SerialNumber
      objDeviceModel = objAgents.RegisterDevice(objMFPHelperSettings.MFPHelperID, objDeviceModel)
      objDevice.RenlaNiaRegistrationId = objDeviceModel.ID
      objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.Registered)
      oSQL = New SqlCeProvider
      oSQL.UpdateMfpDeviceRegistrationId(objDevice)
      oSQL.UpdateMfpDeviceState(objDevice)
      oSQL = Nothing
    Else
      If ForceUpdate Then
        objDeviceModel.ID = objDevice.RenlaNiaRegistrationId
        objDeviceModel.Name = objDevice.Name
        objDeviceModel.Location = objDevice.Location
        objDeviceModel.SerialNumber = objDevice.SerialNumber
        objDeviceModel.Manufacturer = objDevice.Manufacturer
        objDeviceModel.Model = New Models.ProductModel
        objDeviceModel.Model.Name = objDevice.ModelName
        objAgents.SaveDevice(objMFPHelperSettings.MFPHelperID, objDeviceModel)
        objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.Registered)
        oSQL = New SqlCeProvider
        oSQL.UpdateMfpDeviceRegistrationId(objDevice)
        oSQL.UpdateMfpDeviceState(objDevice)
        oSQL = Nothing
      End If
    End If
    objAgents = Nothing

  End Sub

  ''' <summary>
  ''' Reconciles a record with the agent service in three stages. First it confirms or adopts the
  ''' remote ID, then it shortens Lexmark serials, then it keeps one Registered record per network
  ''' address. Failures in the first two stages are logged and do not stop the later stages.
  ''' </summary>
  Public Shared Sub CheckRenlaNiaDeviceRegistration(objDevice As MfpDevice, objMfpHelperSettings As MfpHelperSettings)

    Dim objDeviceModel As Models.Device = Nothing

    Dim objAgents As New Proxy.AgentServices
    Try
      Try
        objDeviceModel = objAgents.FindDevice(objMfpHelperSettings.MFPHelperID, objDevice.Manufacturer, objDevice.ModelName, objDevice.SerialNumber)
      Catch ex As OData.ODataException
        ' An OData error disables the device locally and leaves objDeviceModel as Nothing, so the
        ' ID comparison below is skipped.
        objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.Disabled)
        Dim oSQL As New SqlCeProvider
        oSQL.UpdateMfpDeviceState(objDevice)
        oSQL = Nothing
      End Try
      If objDeviceModel IsNot Nothing AndAlso objDeviceModel.ID <> objDevice.RenlaNiaRegistrationId Then
        ' A remote record under the same customer gives its ID to the local one. A record owned by
        ' another customer disables the local device.
        If objDeviceModel.Customer IsNot Nothing AndAlso objDeviceModel.Customer.ID = objMfpHelperSettings.CustomerID Then
          objDevice.RenlaNiaRegistrationId = objDeviceModel.ID
          Dim oSQL As New SqlCeProvider
          oSQL.UpdateMfpDeviceRegistrationId(objDevice)
          oSQL = Nothing
        Else
          objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.Disabled)
          Dim oSQL As New SqlCeProvider
          oSQL.UpdateMfpDeviceState(objDevice)
          oSQL = Nothing
        End If
      End If
    Catch ex As Exception
      LogException(ex)
    End Try

    Try
      ' Serials are cut at the first hyphen. Example: "ABC123-01" becomes "ABC123". The local key
      ' is renamed using the old serial, and the remote copy is updated only for a Registered
      ' device with an ID.
      If objDevice.Manufacturer = "Lexmark" AndAlso objDevice.SerialNumber.IndexOf("-") >= 0 Then
        Dim oSQL As SqlCeProvider
        Dim strOldSerial As String = objDevice.SerialNumber
        objDevice.SerialNumber = Left(objDevice.SerialNumber, objDevice.SerialNumber.IndexOf("-"))
        oSQL = New SqlCeProvider
        oSQL.UpdateMfpDeviceSerial(objDevice, strOldSerial)
        oSQL = Nothing

        If objDevice.RegistrationStatus = MfpDevice.RegistrationStates.Registered AndAlso objDevice.RenlaNiaRegistrationId <> Guid.Empty Then
          Dim objProxy As New Proxy.AgentServices
          objDeviceModel = objProxy.GetDevice(objMfpHelperSettings.MFPHelperID, objDevice.RenlaNiaRegistrationId)
          If objDeviceModel IsNot Nothing Then
            objDeviceModel.SerialNumber = objDevice.SerialNumber
            objProxy.SaveDevice(objMfpHelperSettings.MFPHelperID, objDeviceModel)
          End If
          objProxy = Nothing
        End If
      End If
    Catch ex As Exception
      LogException(ex)
    End Try

    objAgents = Nothing

    ' For every other record at the same address, the one with the earlier DateAdded is disabled,
    ' so the most recently added record is the one that stays Registered.
    If objDevice.RegistrationStatus = MfpDevice.RegistrationStates.Registered Then
      Dim oSQL As New SqlCeProvider
      For Each obj In oSQL.ListMfpDevicesByNetworkAddress(objDevice.NetworkAddress)
        If obj.ID <> objDevice.ID Then
          Dim oSQL2 = New SqlCeProvider
          If obj.DateAdded < objDevice.DateAdded Then
            obj.SetRegistrationStatus(MfpDevice.RegistrationStates.Disabled)
            ' The NoCheck update is used for both records of the pair, in either branch.
            oSQL2.UpdateMfpDeviceStateNoCheck(obj)
          Else
            objDevice.SetRegistrationStatus(MfpDevice.RegistrationStates.Disabled)
            oSQL2.UpdateMfpDeviceStateNoCheck(objDevice)
          End If
          oSQL2 = Nothing
        End If
      Next
      oSQL = Nothing
    End If

  End Sub

  Public Shared Sub CheckLocalDeviceValues(objDevice As MfpDevice, objMfpHelperSettings As MfpHelperSettings)
    Try
      ' Only a manufacturer equal to "konica", ignoring case, is renamed. "minolta " is removed
      ' from the model through Globals.Replace, and the record is saved under its current serial
      ' and address.
      If objDevice.Manufacturer.ToLower = "konica" Then
        objDevice.Manufacturer = "Konica Minolta"
        objDevice.ModelName = Globals.Replace(objDevice.ModelName, "minolta ", "")
        Dim oSQL As SqlCeProvider
        oSQL = New SqlCeProvider
        oSQL.UpdateMfpDeviceBySerialAndNetworkAddress(objDevice, objDevice.SerialNumber, objDevice.NetworkAddress)
        oSQL = Nothing
      End If
    Catch ex As Exception
      LogException(ex)
    End Try
  End Sub

  Public Sub SaveDevice(Device As MfpDevice)
    Dim oSQL As New SqlCeProvider
    oSQL.SaveMfpDevice(Device)
    oSQL = Nothing
  End Sub

  ''' <summary>
  ''' Republishes the agent only when both the helper ID and the customer ID are set. Stored
  ''' settings are required, because objSettings is used without a check for Nothing.
  ''' </summary>
  Public Sub UpdateMFPHelper(Host As String, Port As Integer)
    Dim oSQL As New SqlCeProvider
    Dim objSettings As MfpHelperSettings = oSQL.GetMfpHelperSettings()
    If objSettings.MFPHelperID <> Guid.Empty AndAlso objSettings.CustomerID <> Guid.Empty Then SaveAgent(objSettings.MFPHelperID, objSettings.CustomerID, Host, Port)
    objSettings = Nothing
    oSQL = Nothing
  End Sub

  Public Sub SaveAgent(MfpHelperID As Guid, CustomerID As Guid, Host As String, Port As Integer)
    Dim objAgent As New Models.Agent
    objAgent.ID = MfpHelperID
    objAgent.Customer = New Models.Customer
    objAgent.Customer.ID = CustomerID
    ' The version reported is the running application's assembly version.
    objAgent.ApplicationVersion = My.Application.Info.Version.ToString
    objAgent.LANIPAddress = Host
    objAgent.LocalPort = Port
    ' The host name comes from a DNS lookup of the given address. A lookup failure throws to the
    ' caller, because there is no Try here.
    objAgent.HostName = System.Net.Dns.GetHostEntry(objAgent.LANIPAddress).HostName
    Dim [global] As System.Net.NetworkInformation.IPGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
    objAgent.DomainName = [global].DomainName
    [global] = Nothing
    objAgent.Description = ""

    Dim objAgents As New Proxy.AgentServices
    objAgents.SaveAgent(objAgent)
    objAgents = Nothing
  End Sub

  ''' <summary>
  ''' Writes the caller's values into the tree exactly as given, with no defaults. The tree is
  ''' changed in place, and the return value is the same object.
  ''' </summary>
  Private Function MfpSetPrintJobData(ByRef objPrintJobData As XML_DOC_SET_TYPE, Color As String, Duplex As String, Staple As String, Punch As String, Copies As String, Url As String) As XML_DOC_SET_TYPE
    SetThePropValueInXMLDOCSETType(objPrintJobData, "color-mode", Color)
    SetThePropValueInXMLDOCSETType(objPrintJobData, "duplex-mode", Duplex)
    SetThePropValueInXMLDOCSETType(objPrintJobData, "staple", Staple)
    SetThePropValueInXMLDOCSETType(objPrintJobData, "punch", Punch)
    SetThePropValueInXMLDOCSETType(objPrintJobData, "copies", Copies)

    ' The encoded form is the one both sent to the device and kept in mstrUrl.
    Url = UrlEncode(Url)
    SetThePropValueInXMLDOCSETType(objPrintJobData, "url", Url)
    mstrUrl = Url
    Return objPrintJobData
  End Function

  ''' <summary>
  ''' Only spaces are encoded. Example: "a b.pdf" becomes "a%20b.pdf", while other reserved
  ''' characters and existing %XX sequences pass through unchanged.
  ''' </summary>
  Public Function UrlEncode(url As String) As String
    Return url.Replace(" ", "%20")
  End Function

  ''' <summary>
  ''' Request-driven variant: each option comes from the current request in upper case, or else
  ''' takes its default (MONOCHROME, SIMPLEX, STAPLE_NONE, PUNCH_NONE, 1 copy).
  ''' </summary>
  Private Function MfpSetPrintJobData(ByRef objPrintJobData As XML_DOC_SET_TYPE) As XML_DOC_SET_TYPE

    If HttpContext.Current.Request("color-mode") <> String.Empty Then
      SetThePropValueInXMLDOCSETType(objPrintJobData, "color-mode", HttpContext.Current.Request("color-mode").ToString.ToUpper)
    Else
      SetThePropValueInXMLDOCSETType(objPrintJobData, "color-mode", "MONOCHROME")
    End If
    If HttpContext.Current.Request("duplex-mode") <> String.Empty Then
      SetThePropValueInXMLDOCSETType(objPrintJobData, "duplex-mode", HttpContext.Current.Request("duplex-mode").ToString.ToUpper)
    Else
      SetThePropValueInXMLDOCSETType(objPrintJobData, "duplex-mode", "SIMPLEX")
    End If
    If HttpContext.Current.Request("staple") <> String.Empty Then
      SetThePropValueInXMLDOCSETType(objPrintJobData, "staple", HttpContext.Current.Request("staple").ToString.ToUpper)
    Else
      SetThePropValueInXMLDOCSETType(objPrintJobData, "staple", "STAPLE_NONE")
    End If
    If HttpContext.Current.Request("punch") <> String.Empty Then
      SetThePropValueInXMLDOCSETType(objPrintJobData, "punch", HttpContext.Current.Request("punch").ToString.ToUpper)
    Else
      SetThePropValueInXMLDOCSETType(objPrintJobData, "punch", "PUNCH_NONE")
    End If
    If HttpContext.Current.Request("copies") <> String.Empty Then
      SetThePropValueInXMLDOCSETType(objPrintJobData, "copies", HttpContext.Current.Request("copies").ToString.ToUpper)
    Else
      SetThePropValueInXMLDOCSETType(objPrintJobData, "copies", "1")
    End If

    ' "url" has no default; when it is missing from the request, ToString on Nothing throws.
    Dim strUrl As String = HttpContext.Current.Request("url").ToString
    strUrl = UrlEncode(strUrl)
    SetThePropValueInXMLDOCSETType(objPrintJobData, "url", strUrl)
    mstrUrl = strUrl
    Return objPrintJobData
  End Function

  ' Convert DSC types to SET format
  Public Function ConvertDSCToSETType(DSCsettings As XML_DOC_DSC_TYPE) As XML_DOC_SET_TYPE
    Dim settings As New XML_DOC_SET_TYPE()

    ' Returns Nothing for a missing description or one with no top-level complex. Callers that
    ' then set values on it find nothing to change.
    If DSCsettings Is Nothing OrElse DSCsettings.complex.Length < 1 Then
      Return Nothing
    End If

    settings.complex = PopulateComplexSetType(DSCsettings.complex)
    Return settings
  End Function

  ' Convert DSC types to SET format
  Private Function PopulateComplexSetType(objSettings As COMPLEX_DSC_TYPE()) As COMPLEX_SET_TYPE()
    Dim complexArray As New ArrayList()

    If objSettings IsNot Nothing AndAlso objSettings.Length > 0 Then
      For Each complex As COMPLEX_DSC_TYPE In objSettings
        If complex IsNot Nothing AndAlso complex.sysname IsNot Nothing AndAlso complex.sysname.Length > 0 Then
          Dim complexSET As New COMPLEX_SET_TYPE()

          complexSET.sysname = complex.sysname
          complexSET.property = PopulatePropertySetType(complex.property)

          If complex.complex IsNot Nothing Then
            complexSET.complex = PopulateComplexSetType(complex.complex)
          End If

          complexArray.Add(complexSET)
        End If
      Next
    End If

    Return DirectCast(complexArray.ToArray(GetType(COMPLEX_SET_TYPE)), COMPLEX_SET_TYPE())
  End Function

  Private Function PopulatePropertySetType(propertyDSC As PROPERTY_DSC_TYPE()) As PROPERTY_SET_TYPE()
    Dim propArray As New ArrayList()

    ' Each output property keeps only the sysname and value of its source, in the same order.
    For Each prop As PROPERTY_DSC_TYPE In propertyDSC
      Dim propSET As New PROPERTY_SET_TYPE()
      propSET.sysname = prop.sysname
      propSET.Value = prop.value
      propArray.Add(propSET)
    Next

    Return DirectCast(propArray.ToArray(GetType(PROPERTY_SET_TYPE)), PROPERTY_SET_TYPE())
  End Function

  ''' <summary>
  ''' Searches depth-first, checking a complex's own properties before its children. A property
  ''' whose value is empty looks the same as no match, so the search goes on past it.
  ''' </summary>
  Private Function GetThePropValueRecursively(complexSET As COMPLEX_SET_TYPE, name As String) As String
    Dim prop As PROPERTY_SET_TYPE
    For Each prop In complexSET.property
      If prop Is Nothing Then
      End If

      If prop.sysname = name Then
        Return prop.Value
      End If
    Next

    Dim complex As COMPLEX_SET_TYPE
    For Each complex In complexSET.complex
      If complex Is Nothing Then
      End If

      Dim str As String = GetThePropValueRecursively(complex, name)
      If str <> String.Empty Then
        Return str
      End If
    Next

    Return String.Empty
  End Function

  ''' <summary>
  ''' Changes only the first matching property, in depth-first order with own properties before
  ''' children, and returns True at once. Properties are reference objects, so the change shows in
  ''' the tree passed in.
  ''' </summary>
  Private Function SetThePropValueRecursively(ByRef complexSET As COMPLEX_SET_TYPE, name As String, new_value As String) As Boolean
    If complexSET.property IsNot Nothing Then
      Dim prop As PROPERTY_SET_TYPE
      For Each prop In complexSET.property
        If prop Is Nothing Then
        End If

        If prop.sysname = name Then
          prop.Value = new_value
          Return True
        End If
      Next
    End If

    If complexSET.complex IsNot Nothing Then
      Dim complex As COMPLEX_SET_TYPE
      For Each complex In complexSET.complex
        If complex Is Nothing Then
        End If

        Dim isChanged As Boolean = SetThePropValueRecursively(complex, name, new_value)
        If isChanged Then
          Return True
        End If
      Next
    End If

    Return False
  End Function

  ''' <summary>
  ''' Applies the search to each named top-level complex in turn, so a name found under two
  ''' top-level complexes is set in both. A Nothing tree or an empty name changes nothing and
  ''' returns False.
  ''' </summary>
  Private Function SetThePropValueInXMLDOCSETType(ByRef xmlDocSET As XML_DOC_SET_TYPE, name As String, new_value As String) As Boolean
    Dim isChanged As Boolean = False

    If xmlDocSET IsNot Nothing AndAlso name.Length > 0 Then
      For idx As Integer = 0 To xmlDocSET.complex.Length - 1
        If xmlDocSET.complex(idx) IsNot Nothing AndAlso xmlDocSET.complex(idx).sysname IsNot Nothing AndAlso xmlDocSET.complex(idx).sysname.Length > 0 Then
          isChanged = SetThePropValueRecursively(xmlDocSET.complex(idx), name, new_value)
        End If
      Next
    End If

    Return isChanged
  End Function

  ''' <summary>
  ''' True only when helper settings exist and carry a non-empty CustomerID.
  ''' </summary>
  Public Shared Function IsAgentRegistered() As Boolean
    Dim objSettings As MfpHelperSettings
    Dim oSQL As New SqlCeProvider
    objSettings = oSQL.GetMfpHelperSettings()
    oSQL = Nothing
    If objSettings IsNot Nothing Then
      If objSettings.CustomerID <> Guid.Empty Then Return True
      Return False
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Lazily filled and Shared. A name found once stays cached for the life of the process. Without
  ''' settings or a customer ID the cache stays empty and the store is read again on each get. A
  ''' failed or empty remote lookup caches "[Unknown]".
  ''' </summary>
  Public Shared Property CustomerName As String
    Get
      If mstrCustomerName = String.Empty Then
        Dim objSettings As MfpHelperSettings
        Dim oSQL As New SqlCeProvider
        objSettings = oSQL.GetMfpHelperSettings()
        oSQL = Nothing
        If objSettings Is Nothing Then
          mstrCustomerName = ""
        Else
          If objSettings.CustomerID = Guid.Empty Then
            mstrCustomerName = ""
          Else
            Dim objAgent As Models.Agent
            Try
              Dim objAgents As New Proxy.AgentServices
              objAgent = objAgents.GetAgent(objSettings.MFPHelperID, False)
              If objAgent IsNot Nothing AndAlso objAgent.Customer IsNot Nothing Then
                mstrCustomerName = objAgent.Customer.Name
              End If
              objAgents = Nothing
            Catch ex As Exception
              mstrCustomerName = "[Unknown]"
            End Try
            If mstrCustomerName = "" Then
              mstrCustomerName = "[Unknown]"
            End If
          End If
        End If
      End If
      Return mstrCustomerName
    End Get
    Set(value As String)
      ' Assigning an empty string clears the cache, so the next get looks the name up again.
      mstrCustomerName = value
    End Set
  End Property
End Class
