' Builds job-specific capability settings for a device. Each constructor that takes a DeviceInfo
' first calls the base Load with the device ID, its parsed IP address and a job type. It then
' fills each property through the base GetValue and CreateSetting. Print settings skip Load for
' third-party devices, while copy settings always load. The copy settings also append fixed
' choices to the ratio and exposure-level settings after creating them. Importing JobSettingsBase
' lets JobTypes be written unqualified.
Imports RenlaNia.MICASAgent.Lib.Data.MfpCapabilities.JobSettingsBase

Namespace Data.MfpCapabilities

  Public Class InstantPrintJobSettings
    Inherits JobSettingsBase

#Region " Constructors "

    ''' <summary>
    ''' Copies starts at 1 before any device data is read.
    ''' </summary>
    Public Sub New()
      MyBase.New()

      Copies = 1
    End Sub

    Public Sub New(ByVal Mfp As DeviceInfo)
      ' Me.New runs first, so Copies is already 1 when the device values are read.
      Me.New()

      ' IPAddress.Parse accepts only a literal address and throws FormatException on anything
      ' else. Load runs before the reads below, and it is the only step here that passes the
      ' device identity.
      If Not Mfp.IsThirdParty Then Load(Mfp.ID, System.Net.IPAddress.Parse(Mfp.NetworkAddress), JobTypes.Print)

      ' "1" is the fallback passed to GetValue, and Convert.ToInt32 throws if the text is not
      ' numeric.
      Copies = Convert.ToInt32(GetValue(CapabilityDataItems.Copies, "1"))
      ColorMode = CreateSetting(CapabilityDataItems.ColorMode)
      DuplexMode = CreateSetting(CapabilityDataItems.DuplexMode)
      Orientation = CreateSetting(CapabilityDataItems.Orientation)
      Staple = CreateSetting(CapabilityDataItems.Staple)
      Punch = CreateSetting(CapabilityDataItems.Punch)
    End Sub

#End Region

#Region " Properties "

#Region " Copy Panel "

    Public Property Copies As Integer

    Public Property ColorMode As Setting

#End Region

#Region " Paper Output Panel "

    Public Property DuplexMode As Setting

    Public Property Orientation As Setting

#End Region

#Region " Out Finisher "

    Public Property Staple As Setting

    Public Property Punch As Setting

#End Region

#End Region

  End Class

  Public Class CopyJobSettings
    Inherits JobSettingsBase

#Region " Constructors "

    Public Sub New()
      MyBase.New()

      Copies = 1
    End Sub

    Public Sub New(ByVal Mfp As DeviceInfo)
      Me.New()

      ' There is no third-party check here, so every device is loaded and its NetworkAddress must
      ' parse as an IP address.
      Load(Mfp.ID, System.Net.IPAddress.Parse(Mfp.NetworkAddress), JobTypes.Copy)

      Copies = Convert.ToInt32(GetValue(CapabilityDataItems.Copies, "1"))
      ColorMode = CreateSetting(CapabilityDataItems.ColorMode)
      DuplexMode = CreateSetting(CapabilityDataItems.DuplexMode)
      Offset = CreateSetting(CapabilityDataItems.Offset)
      InputTray = CreateSetting(CapabilityDataItems.InputTray)
      OutputTray = CreateSetting(CapabilityDataItems.OutputTray)
      Collate = CreateSetting(CapabilityDataItems.Collate)
      Staple = CreateSetting(CapabilityDataItems.Staple)
      Punch = CreateSetting(CapabilityDataItems.Punch)
      ColorSelect = CreateSetting(CapabilityDataItems.ColorSelect)
      CopyRatio = CreateSetting(CapabilityDataItems.CopyRatio)
      ' This must follow the CreateSetting call for CopyRatio, because it appends to that object.
      ' If the setting is Nothing, nothing is added.
      SetupCopyRatios()

      OriginalSource = CreateSetting(CapabilityDataItems.OriginalSource)
      OriginalSize = CreateSetting(CapabilityDataItems.OriginalSize)
      ExposureMode = CreateSetting(CapabilityDataItems.ExposureMode)
      ExposureAccent = CreateSetting(CapabilityDataItems.ExposureAccent)
      ExposureLevel = CreateSetting(CapabilityDataItems.ExposureLevel)
      ' This must follow the CreateSetting call for ExposureLevel for the same reason.
      SetupExposureLevels()
      PlatenResolution = CreateSetting(CapabilityDataItems.PlatenResolution)
      SpecialMode = CreateSetting(CapabilityDataItems.SpecialMode)
      TonerSave = CreateSetting(CapabilityDataItems.TonerSave)
      EnlargementMode = CreateSetting(CapabilityDataItems.EnlargementMode)
    End Sub

#End Region

#Region " Properties "

#Region " Copy Panel "

    Public Property Copies As Integer

    Public Property ColorMode As Setting

#End Region

#Region " Acuracy Panel "

    Public Property ColorSelect As Setting

    Public Property CopyRatio As Setting

    Public Property OriginalSource As Setting

    Public Property OriginalSize As Setting

    Public Property ExposureMode As Setting

    Public Property ExposureLevel As Setting

    Public Property PlatenResolution As Setting

    Public Property ExposureAccent As Setting

#End Region

#Region " Apply Effect Panel "

    Public Property SpecialMode As Setting

    Public Property TonerSave As Setting

#End Region

#Region " Paper Output Panel "

    Public Property DuplexMode As Setting

    Public Property Offset As Setting


#End Region

#Region " Paper Input Panel "

    Public Property InputTray As Setting

#End Region

#Region " Out Finisher "

    Public Property OutputTray As Setting

    Public Property Collate As Setting

    Public Property Staple As Setting

    Public Property Punch As Setting

#End Region

#Region " Page Adjust Panel "

    Public Property EnlargementMode As Setting

#End Region

#End Region

#Region " Functions "

    ''' <summary>
    ''' Appends nine fixed ratio entries in the order shown, with 100 first. The entries are
    ''' appended rather than replaced, so a second call duplicates them.
    ''' </summary>
    Public Sub SetupCopyRatios()
      If CopyRatio IsNot Nothing Then
        CopyRatio.ListItems.Add(New SettingListItem("100"))
        CopyRatio.ListItems.Add(New SettingListItem("0"))
        CopyRatio.ListItems.Add(New SettingListItem("25"))
        CopyRatio.ListItems.Add(New SettingListItem("50"))
        CopyRatio.ListItems.Add(New SettingListItem("75"))
        CopyRatio.ListItems.Add(New SettingListItem("150"))
        CopyRatio.ListItems.Add(New SettingListItem("200"))
        CopyRatio.ListItems.Add(New SettingListItem("300"))
        CopyRatio.ListItems.Add(New SettingListItem("400"))
      End If
    End Sub

    Public Sub SetupExposureLevels()
      If ExposureLevel IsNot Nothing Then
        ' Adds ten entries, "0" through "9".
        For i As Integer = 0 To 9
          ExposureLevel.ListItems.Add(New SettingListItem(i.ToString))
        Next i
      End If
    End Sub

#End Region

  End Class

End Namespace
