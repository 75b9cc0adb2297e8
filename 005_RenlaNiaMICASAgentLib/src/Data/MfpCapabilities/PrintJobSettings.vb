' Holds print-job settings; the device constructor loads the device's print capabilities and fills
' Copies plus one Setting for each supported print option.
Imports System.Net
Imports System.Xml.XPath

Namespace Data.MfpCapabilities
Public Class PrintJobSettings
  Inherits JobSettingsBase

  ''' <summary>
  ''' Builds an instance without contacting a device, and every Setting property stays Nothing until
  ''' it is set, for example through SetProperty.
  ''' </summary>
  Public Sub New()
    Me.Copies = 1
  End Sub

  Public Sub New(Mfp As DeviceInfo)
    Me.Copies = 1
    ' Load must run first because every query below reads the document it fills; IPAddress.Parse
    ' throws on a malformed address.
    Me.Load(Mfp.ID, IPAddress.Parse(Mfp.NetworkAddress), JobTypes.Print)

    ' Falls back to '1' when the device reports no Copies value. A reported value such as '3'
    ' yields 3, and non-numeric text makes Convert.ToInt32 throw.
    Me.Copies = Convert.ToInt32(Me.GetValue(CapabilityDataItems.Copies, "1"))
    Me.ColorMode = CreateSetting(CapabilityDataItems.ColorMode)
    Me.PaperSize = CreateSetting(CapabilityDataItems.PaperSize)
    Me.DuplexMode = CreateSetting(CapabilityDataItems.DuplexMode)
    Me.DuplexDir = CreateSetting(CapabilityDataItems.DuplexDir)
    Me.Orientation = CreateSetting(CapabilityDataItems.Orientation)
    Me.Offset = CreateSetting(CapabilityDataItems.Offset)
    Me.FitToPage = CreateSetting(CapabilityDataItems.FitToPage)
    Me.InputTray = CreateSetting(CapabilityDataItems.InputTray)
    Me.OutputTray = CreateSetting(CapabilityDataItems.OutputTray)
    Me.Collate = CreateSetting(CapabilityDataItems.Collate)
    Me.Staple = CreateSetting(CapabilityDataItems.Staple)
    Me.Gloss = CreateSetting(CapabilityDataItems.Gloss)
    Me.Punch = CreateSetting(CapabilityDataItems.Punch)
  End Sub

  ''' <summary>
  ''' An Integer rather than a Setting, so it carries no allowed-value list and is handled by name
  ''' in GetAsDeviceSettingList and SetProperty.
  ''' </summary>
  Public Property Copies As Integer
  Public Property ColorMode As Setting
  Public Property PaperSize As Setting
  Public Property DuplexMode As Setting
  Public Property DuplexDir As Setting
  Public Property Orientation As Setting
  Public Property Offset As Setting
  Public Property FitToPage As Setting
  Public Property InputTray As Setting
  Public Property OutputTray As Setting
  Public Property Collate As Setting
  Public Property Staple As Setting
  Public Property Gloss As Setting
  Public Property Punch As Setting

End Class
End Namespace
