' Holds scan-job settings; the device constructor loads the device's scan capabilities, builds a
' Setting for each supported option, and then appends fixed exposure levels.
Imports System.Net
Imports System.Xml.XPath

Namespace Data.MfpCapabilities
Public Class ScanJobSettings
  Inherits JobSettingsBase

  Public Sub New()
  End Sub

  Public Sub New(Mfp As DeviceInfo)
    Me.Load(Mfp.ID, IPAddress.Parse(Mfp.NetworkAddress), JobTypes.Scan)

    Me.ColorMode = CreateSetting(CapabilityDataItems.ColorMode)
    Me.DuplexMode = CreateSetting(CapabilityDataItems.DuplexMode)
    Me.DuplexDir = CreateSetting(CapabilityDataItems.DuplexDir)
    Me.OriginalSource = CreateSetting(CapabilityDataItems.OriginalSource)
    Me.OriginalSize = CreateSetting(CapabilityDataItems.OriginalSize)
    Me.ExposureMode = CreateSetting(CapabilityDataItems.ExposureMode)
    Me.ExposureLevel = CreateSetting(CapabilityDataItems.ExposureLevel)
    ' Must come after the ExposureLevel assignment, since it adds to that Setting and does nothing
    ' when the device reported no exposure level.
    SetupExposureLevels()
    Me.SpecialMode = CreateSetting(CapabilityDataItems.SpecialMode)
    Me.Resolution = CreateSetting(CapabilityDataItems.Resolution)
    Me.Rotation = CreateSetting(CapabilityDataItems.Rotation)
    Me.SendSize = CreateSetting(CapabilityDataItems.SendSize)
  End Sub

  ''' <summary>
  ''' SaveTo, OriginalFilename and EmailTo are neither Setting properties nor Copies, so
  ''' GetAsDeviceSettingList leaves them out and SetProperty never writes them.
  ''' </summary>
  Public Property SaveTo As Guid
  Public Property OriginalFilename As String
  Public Property EmailTo As String
  Public Property ColorMode As Setting
  Public Property OriginalSource As Setting
  Public Property OriginalSize As Setting
  Public Property ExposureMode As Setting
  Public Property ExposureLevel As Setting
  Public Property SpecialMode As Setting
  Public Property DuplexMode As Setting
  Public Property DuplexDir As Setting
  Public Property Resolution As Setting
  Public Property Rotation As Setting
  Public Property SendSize As Setting

  ''' <summary>
  ''' Appends six items, '0' through '5', after any allowed values reported by the device. Each call
  ''' appends them again, so a second call produces duplicates.
  ''' </summary>
  Public Sub SetupExposureLevels()
    If (Me.ExposureLevel IsNot Nothing) Then
      For a As Integer = 0 To 5
        Me.ExposureLevel.ListItems.Add(New SettingListItem(a.ToString))
      Next a
    End If
  End Sub

End Class
End Namespace
