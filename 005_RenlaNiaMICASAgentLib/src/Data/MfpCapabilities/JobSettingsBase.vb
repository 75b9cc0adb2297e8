' Fetches a device's settable job elements as XML over HTTP and turns them into Setting objects
' for the print, copy, scan and instant-print subclasses. A derived constructor calls Load first,
' which fills the shared XmlDocument, and then calls CreateSetting for each capability. GetValue
' and GetValues query that document by job type and capability name. GetAsDeviceSettingList and
' SetProperty use reflection over the concrete class's public properties to flatten these settings
' into DeviceSetting records and to write stored values back.
Imports System.Net
Imports System.Xml
Imports System.Xml.XPath

Namespace Data.MfpCapabilities
Public MustInherit Class JobSettingsBase
  ''' <summary>
  ''' Holds the last loaded response and stays empty if Load never succeeds, so every query then
  ''' finds no nodes.
  ''' </summary>
  Private mobjJobSettableElementsData As New XmlDocument
  Private mobjNamespaceMgr As New XmlNamespaceManager(mobjJobSettableElementsData.NameTable)
  ''' <summary>
  ''' Every query in GetValue and GetValues is appended to this prefix, so it must end with a slash.
  ''' </summary>
  Private Const BASE_XPATH As String = "/osa:result/osa:GetJobSettableElementsResponse/osa:xml-doc-out/"

  ''' <summary>
  ''' Registers the osa prefix so that queries made before or without a successful Load still parse
  ''' and simply match nothing.
  ''' </summary>
  Public Sub New()
    mobjNamespaceMgr.AddNamespace("osa", "urn:schemas-sc-jp:mfp:osa-1-1")
  End Sub

  ''' <summary>
  ''' Member names, not the Description text, go into the XPath sys-name filter; for example
  ''' DuplexDir is matched as 'DuplexDir', not 'Duplex Direction'.
  ''' </summary>
  Enum CapabilityDataItems
    <ComponentModel.Description("Complex Job Type")> ComplexJobType
    <ComponentModel.Description("Copies")> Copies
    <ComponentModel.Description("Color Mode")> ColorMode
    <ComponentModel.Description("Paper Size")> PaperSize
    <ComponentModel.Description("Duplex Mode")> DuplexMode
    <ComponentModel.Description("Duplex Direction")> DuplexDir
    <ComponentModel.Description("Orientation")> Orientation
    <ComponentModel.Description("Offset")> Offset
    <ComponentModel.Description("Fit To Page")> FitToPage
    <ComponentModel.Description("Input Tray")> InputTray
    <ComponentModel.Description("Output Tray")> OutputTray
    <ComponentModel.Description("Collate")> Collate
    <ComponentModel.Description("Staple")> Staple
    <ComponentModel.Description("Gloss")> Gloss
    <ComponentModel.Description("Hole Punch")> Punch
    <ComponentModel.Description("Color Select")> ColorSelect
    <ComponentModel.Description("Copy Ratio")> CopyRatio
    <ComponentModel.Description("Original Source")> OriginalSource
    <ComponentModel.Description("Original Size")> OriginalSize
    <ComponentModel.Description("Exposure Mode")> ExposureMode
    <ComponentModel.Description("Exposure Accent")> ExposureAccent
    <ComponentModel.Description("Exposure Level")> ExposureLevel
    <ComponentModel.Description("Platen Resolution")> PlatenResolution
    <ComponentModel.Description("Special Mode")> SpecialMode
    <ComponentModel.Description("Toner Save")> TonerSave
    <ComponentModel.Description("Enlargement Mode")> EnlargementMode
    <ComponentModel.Description("Resolution")> Resolution
    <ComponentModel.Description("Rotation")> Rotation
    <ComponentModel.Description("SendSize")> SendSize
  End Enum

  Public Enum JobTypes
    Print
    Copy
    Scan
    InstantPrint
  End Enum

  ''' <summary>
  ''' Derived from the runtime type of the instance, so it follows the concrete subclass rather than
  ''' the JobType argument passed to Load.
  ''' </summary>
  Public ReadOnly Property JobType As JobTypes
    Get
      Select Case True
        Case TypeOf Me Is PrintJobSettings : Return JobTypes.Print
        Case TypeOf Me Is CopyJobSettings : Return JobTypes.Copy
        Case TypeOf Me Is ScanJobSettings : Return JobTypes.Scan
        Case TypeOf Me Is InstantPrintJobSettings : Return JobTypes.InstantPrint
        Case Else
      End Select
    End Get
  End Property

  <System.Diagnostics.DebuggerStepThrough()>
  Protected Sub Load(DeviceKey As String, Address As Net.IPAddress, JobType As JobTypes)
    ' The lowercased enum name forms the URL segment; for example Copy gives
    ' '/mfpcopy/GetJobSettableElements/v1'.
    Dim strJobType As String = JobType.ToString.ToLower
    ' Makes up to three attempts, each with a 20 second timeout. Any exception moves on to the
    ' next attempt, and after three failures the document keeps whatever it held before.
    For a As Integer = 1 To 3
      Try
        Dim objRequest As WebRequest = HttpWebRequest.Create("http://" & Address.ToString & ":10080/mfp" & strJobType & "/GetJobSettableElements/v1")
        objRequest.Timeout = 20000
        Dim objResponse As WebResponse = objRequest.GetResponse
        Try
          mobjJobSettableElementsData.Load(objResponse.GetResponseStream)
          ' The manager is rebuilt over the loaded document's name table with the same osa mapping
          ' that every query uses.
          mobjNamespaceMgr = New XmlNamespaceManager(mobjJobSettableElementsData.NameTable)
          mobjNamespaceMgr.AddNamespace("osa", "urn:schemas-sc-jp:mfp:osa-1-1")
        Finally
          ' Closing in Finally releases the response even when the XML fails to parse, and that
          ' failure then leads to a retry.
          objResponse.Close()
        End Try
        objResponse = Nothing
        objRequest = Nothing
        Exit For
      Catch ex As Exception
        Continue For
      End Try
    Next a
  End Sub

  ''' <summary>
  ''' InstantPrint reads the PRINT section of the response, so it maps to 'PRINT'; other types use
  ''' their uppercased name, for example Scan gives 'SCAN'.
  ''' </summary>
  Protected Function GetOSAJobType() As String
    Select Case JobType
      Case JobTypes.InstantPrint
        Return JobTypes.Print.ToString.ToUpper
      Case Else
        Return JobType.ToString.ToUpper
    End Select
  End Function

  Protected Function GetValue(Capability As CapabilityDataItems, DefaultValue As String) As String
    ' For example, Print and ColorMode select
    ' .../osa:complex[@sys-name='PRINT']/osa:property[@sys-name='ColorMode']/osa:value. The first
    ' match's text is returned, otherwise DefaultValue.
    Dim strTemp As String = "osa:complex[@sys-name='" & GetOSAJobType() & "']/osa:property[@sys-name='" & Capability.ToString & "']/osa:value"
    Dim objNode = mobjJobSettableElementsData.SelectSingleNode( _
      BASE_XPATH & strTemp, mobjNamespaceMgr)
    If (objNode Is Nothing) Then
      Return DefaultValue
    Else
      Return objNode.InnerText
    End If
  End Function

  ''' <summary>
  ''' Returns Nothing when the capability is absent, and CreateSetting treats that as the sign that
  ''' the option is not supported.
  ''' </summary>
  Protected Function GetValue(Capability As CapabilityDataItems) As String
    Return GetValue(Capability, Nothing)
  End Function

  ''' <summary>
  ''' Collects every allowed entry under the capability's allowedValueList in document order, and
  ''' returns an empty array, not Nothing, when there are none.
  ''' </summary>
  Protected Function GetValues(Capability As CapabilityDataItems) As String()
    Dim lst As New ArrayList()
    Dim strTemp As String = "osa:complex[@sys-name='" & GetOSAJobType() & "']/osa:property[@sys-name='" & Capability.ToString & "']/osa:allowedValueList/osa:allowed"
    For Each objElement As XmlElement In mobjJobSettableElementsData.SelectNodes( _
      BASE_XPATH & strTemp, mobjNamespaceMgr)
      lst.Add(objElement.InnerText)
    Next objElement
    Return CType(lst.ToArray(GetType(String)), String())
  End Function

  ''' <summary>
  ''' Each non-null Setting property becomes a DeviceSetting with a fresh Guid, and its list items
  ''' are tied to it through SettingID. Null Settings and properties of other types are skipped,
  ''' except an Integer named Copies, which is stored as its string form with no list items.
  ''' </summary>
  Public Function GetAsDeviceSettingList(DeviceKey As String) As List(Of DeviceSetting)
    Dim objType As Type = Me.GetType
    Dim objProperties = objType.GetProperties
    Dim objSettingProp As Setting
    Dim objSettingItem As SettingListItem
    Dim objDeviceSetting As DeviceSetting
    Dim objDeviceSettingItem As DeviceSettingListItem
    Dim strTemp As String
    Dim lstSettings As New List(Of DeviceSetting)
    For Each objProp In objProperties
      If objProp.PropertyType Is GetType(Setting) Then
        objSettingProp = CType(objProp.GetValue(Me, Nothing), Setting)
        If (objSettingProp IsNot Nothing) Then
          objDeviceSetting = New DeviceSetting With {
            .ID = Guid.NewGuid,
            .DeviceKey = DeviceKey,
            .JobType = Me.JobType,
            .Name = objProp.Name,
            .Value = objSettingProp.Value
          }
          For Each objSettingItem In objSettingProp.ListItems
            objDeviceSettingItem = New DeviceSettingListItem With {
              .SettingID = objDeviceSetting.ID,
              .Value = objSettingItem.Value
            }
            objDeviceSetting.ListItems.Add(objDeviceSettingItem)
          Next objSettingItem
          lstSettings.Add(objDeviceSetting)
        End If
      ElseIf (objProp.PropertyType Is GetType(Integer)) AndAlso (objProp.Name = "Copies") Then
        strTemp = Convert.ToString(objProp.GetValue(Me, Nothing))
        objDeviceSetting = New DeviceSetting With {
          .ID = Guid.NewGuid,
          .DeviceKey = DeviceKey,
          .JobType = Me.JobType,
          .Name = objProp.Name,
          .Value = strTemp
        }
        lstSettings.Add(objDeviceSetting)
      End If
    Next objProp
    Return lstSettings
  End Function

  ''' <summary>
  ''' Reverses GetAsDeviceSettingList for one record, and a name with no matching public property is
  ''' ignored. Copies is parsed with Convert.ToInt32, which throws on non-numeric text. For a
  ''' Setting only Value is replaced, so existing list items stay, and a new Setting without list
  ''' items is made when the property was Nothing.
  ''' </summary>
  Public Sub SetProperty(DeviceSetting As DeviceSetting)
    Dim objProperty As Reflection.PropertyInfo = Me.GetType.GetProperty(DeviceSetting.Name)
    If (objProperty IsNot Nothing) Then
      If (objProperty.PropertyType Is GetType(Integer)) AndAlso (objProperty.Name = "Copies") Then
        objProperty.SetValue(Me, Convert.ToInt32(DeviceSetting.Value))
      ElseIf (objProperty.PropertyType Is GetType(Setting)) Then
        Dim objSetting As Setting = CType(objProperty.GetValue(Me, Nothing), Setting)
        If (objSetting IsNot Nothing) Then
          objSetting.Value = DeviceSetting.Value
        Else
          objSetting = New Setting(DeviceSetting.Value)
        End If
        objProperty.SetValue(Me, objSetting)
      End If
    End If
  End Sub

  ''' <summary>
  ''' A Setting is created only when the device reports a current value. Otherwise Nothing is
  ''' returned and the property stays unset, so GetAsDeviceSettingList later skips it.
  ''' </summary>
  Protected Function CreateSetting(Type As CapabilityDataItems) As Setting
    Dim strTemp As String
    strTemp = GetValue(Type)
    If (strTemp Is Nothing) Then Return Nothing
    Return New Setting(strTemp, GetValues(Type))
  End Function

End Class

End Namespace
