' Holds a sorted, keyed collection of ACL entries and the factory methods that build them for each
' MFP feature group: Common, Print, Copy, Image Send, Scan to HDD, Scan to External Memory,
' document filing print, OSA, Web Browse, Security and Settings. Each factory fills MFPFeature and
' some mix of MFPSetting, MFPProperty, SubFeature and Detail. Fields the entry kind does not use
' are set to ACL.NULL_VALUE. The Boolean constructor runs these factories to build a default list
' and passes each result through Add(ACL, Boolean) with Allow set to True. Add replaces an entry
' whose key is already present, so the last ACL added for a key is the one kept.
Namespace Data
''' <summary>
''' Entries are keyed by each ACL's key string, so SortedList keeps them ordered by that key, not by
''' the order they were added.
''' </summary>
Public Class ACLList
    Inherits SortedList(Of String, ACL)

    ''' <summary>
    ''' Creates an empty list with no default entries; callers fill it through Add or the factory
    ''' methods.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' When CreateDefaultList is False, the result is the same empty list as the parameterless
    ''' constructor. When it is True, every entry added below is marked allowed.
    ''' </summary>
    Public Sub New(CreateDefaultList As Boolean)
        ' Each setting value passed below is one that its factory's Select Case maps, so building
        ' the defaults does not reach any of the ArgumentException branches. A new setting must be
        ' added to the matching factory's cases before it is listed here, or construction will
        ' throw.
        If CreateDefaultList Then
            'Common -------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreateCommonACL(ACL.MFPSettings_Common.Simplex), True)
            Me.Add(Me.CreateCommonACL(ACL.MFPSettings_Common.Duplex), True)
            Me.Add(Me.CreateCommonACL(ACL.MFPSettings_Common.fold), True)
            Me.Add(Me.CreateCommonACL(ACL.MFPSettings_Common.gbc_punch), True)
            Me.Add(Me.CreateCommonACL(ACL.MFPSettings_Common.punch), True)
            Me.Add(Me.CreateCommonACL(ACL.MFPSettings_Common.saddle_stitch), True)
            Me.Add(Me.CreateCommonACL(ACL.MFPSettings_Common.staple), True)
            Me.Add(Me.CreateCommonACL(ACL.MFPSettings_Common.trimming), True)
            ' This entry is built through the sub-feature overload, so MFPSetting and Detail are
            ' NULL_VALUE and MFPProperty is not assigned by this class.
            Me.Add(Me.CreateCommonACL(ACL.MFPSubFeatures_Common.BillingCodeChange), True)
            'Print ---------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.Monochrome), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.FullColor), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.SingleColor), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.DualColor), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.TripleColor), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.Quick_file), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.Sharing), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.Confidental), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.None), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.Mode1), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.Mode2), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSettings_Print.Mode3), True)
            ' Print sub-features carry no setting or detail. Only MFPFeature and SubFeature
            ' identify these entries.
            Me.Add(Me.CreatePrintACL(ACL.MFPSubFeatures_Print.FtpPullPrint), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSubFeatures_Print.NotHoldJobPrint), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSubFeatures_Print.UsbDirectPrint), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSubFeatures_Print.SmbPullPrint), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSubFeatures_Print.SendWhilePrint), True)
            Me.Add(Me.CreatePrintACL(ACL.MFPSubFeatures_Print.CreatePcBrowsePdf), True)
            'Copy------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.Monochrome), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.SingleColor), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.DualColor), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.FullColor), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.Quick_file), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.Sharing), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.Confidental), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.None), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.Mode1), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.Mode2), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSettings_Copy.Mode3), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSubFeatures_Copy.SpecialModes), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSubFeatures_Copy.SendWhileCopy), True)
            Me.Add(Me.CreateCopyACL(ACL.MFPSubFeatures_Copy.CreatePcBrowsePdf), True)
            'Image Send------------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreateImageSendACL(ACL.MFPSettings_ImageSend.FullColor), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSettings_ImageSend.Quick_file), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSettings_ImageSend.Sharing), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSettings_ImageSend.Confidental), True)
            ' The direct-entry and local address book enums share member names such as email_send.
            ' Because the argument's enum type selects the overload, these entries get SubFeature
            ' DirectAddressEntry, while the ones below get LocalAddressBook.
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_DirectAddressEntry.email_send), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_DirectAddressEntry.ifax_send), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_DirectAddressEntry.fax_send), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_DirectAddressEntry.network_folder), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_LocalAddressBook.email_send), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_LocalAddressBook.ifax_send), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_LocalAddressBook.fax_send), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_LocalAddressBook.network_folder), True)
            ' Global address book details all receive SubFeature GlobalAddressBook from the
            ' factory, so only the Detail value distinguishes the seven entries.
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_GlobalAddressBook.address_book_1), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_GlobalAddressBook.address_book_2), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_GlobalAddressBook.address_book_3), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_GlobalAddressBook.address_book_4), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_GlobalAddressBook.address_book_5), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_GlobalAddressBook.address_book_6), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPDetail_ImageSend_GlobalAddressBook.address_book_7), True)
            ' Image Send sub-features carry no setting or detail. Only MFPFeature and SubFeature
            ' identify these entries.
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.EMailSend), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.FaxSend), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.Fax2Send), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.Fax3Send), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.IFaxSend), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.FtpSend), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.NetworkFolder), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.PcFaxSend), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.PcIFaxSend), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.RemotePcScan), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.Desktop), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.SpecialModes), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.ProgramRegistration), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.CreatePcBrowsePdf), True)
            Me.Add(Me.CreateImageSendACL(ACL.MFPSubFeatures_ImageSend.USB), True)
            'Scan to HDD-----------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreateScanToHDDACL(ACL.MFPSettings_ScanToHDD.Monochrome), True)
            Me.Add(Me.CreateScanToHDDACL(ACL.MFPSettings_ScanToHDD.DualColor), True)
            Me.Add(Me.CreateScanToHDDACL(ACL.MFPSettings_ScanToHDD.FullColor), True)
            Me.Add(Me.CreateScanToHDDACL(ACL.MFPSettings_ScanToHDD.Sharing), True)
            Me.Add(Me.CreateScanToHDDACL(ACL.MFPSettings_ScanToHDD.Confidental), True)
            Me.Add(Me.CreateScanToHDDACL(ACL.MFPSubFeatures_ScanToHDD.SpecialModes), True)
            Me.Add(Me.CreateScanToHDDACL(ACL.MFPSubFeatures_ScanToHDD.CreatePcBrowsePdf), True)
            'Scan to External Memory ----------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreateScanToExternalMemoryACL(ACL.MFPSettings_ScanToExternalMemory.Monochrome), True)
            Me.Add(Me.CreateScanToExternalMemoryACL(ACL.MFPSettings_ScanToExternalMemory.FullColor), True)
            Me.Add(Me.CreateScanToExternalMemoryACL(ACL.MFPSubFeatures_ScanToExternalMemory.SpecialModes), True)
            'docfilingprint --------------------------------------------------------------------------------- -----------------------------------------------------------------------
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSettings_DocFilingPrint.Monochrome), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSettings_DocFilingPrint.SingleColor), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSettings_DocFilingPrint.DualColor), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSettings_DocFilingPrint.FullColor), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSettings_DocFilingPrint.None), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSettings_DocFilingPrint.Mode1), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSettings_DocFilingPrint.Mode2), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSettings_DocFilingPrint.Mode3), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSubFeatures_DocFilingPrint.SpecialModes), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSubFeatures_DocFilingPrint.Preview), True)
            Me.Add(Me.CreateDocFilingPrintACL(ACL.MFPSubFeatures_DocFilingPrint.DisplayLoginUserFilesOnly), True)
            'OSA-----------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_01), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_02), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_03), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_04), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_05), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_06), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_07), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_08), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_09), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_10), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_11), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_12), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_13), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_14), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_15), True)
            Me.Add(Me.CreateOSAACL(ACL.MFPDetail_OSA.APPLICATION_16), True)
            'Web Browse-----------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreateWebBrowseACL(ACL.MFPSubFeatures_WebBrowse.WebBrowse), True)
            'Security -----------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.Add(Me.CreateSecurityACL(ACL.MFPSubFeatures_Security.HiddenPatternDirectEntry), True)

            'Settings-----------------------
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.Job_Program_Store), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.Total_Count), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.Display_Contrast), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.Clock), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.keyboard_select), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.list_print_user), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.bypass_tray_excluded), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.bypass_tray), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.address_control), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.fax_data_receive), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.printer_default_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.pcl_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.ps_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.doc_filing_control), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.usb_device_check), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.user_control), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.energy_save), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.operation_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.device_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.copy_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.network_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.printer_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.imagesend_operation_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.imagesend_scanner_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.imagesend_ifax_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.imagesend_fax_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.doc_filing_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.list_print_admin), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.security_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.product_key), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.escp_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.enable_disable_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.field_support_system), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.change_admin_password), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.retention_calling), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.SystemSettings, ACL.MFPDetail_SystemSettings.osa_settings), True)

            ' These entries use the MFPDetail_WebSettings overload and pair each detail with the
            ' WebSettings sub-feature.
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.display_device), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.power_reset), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.machine_id), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.application_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.register_pre_set_text), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.email_alert), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.job_log), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.port_settings), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.storage_backup), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.custom_links), True)
            Me.Add(Me.CreateSettingsACL(ACL.MFPSubFeatures_Settings.WebSettings, ACL.MFPDetail_WebSettings.operation_manual_download), True)
        End If
    End Sub


    ''' <summary>
    ''' Sets IsAllowed on the given ACL and then stores it through the single-argument Add, so
    ''' duplicate-key handling is the same in both. For example, adding an ACL with Allow False
    ''' after the default True entry with the same key leaves the False entry in the list.
    ''' </summary>
    Public Overloads Sub Add(ACL As ACL, Allow As Boolean)
        ' A null ACL fails here with a NullReferenceException before anything is stored.
        ACL.IsAllowed = Allow
        Me.Add(ACL)
    End Sub

    ''' <summary>
    ''' Stores the ACL under its own key, replacing any existing entry with that key instead of
    ''' throwing. The inherited SortedList Add(key, value) is still callable and keeps the base
    ''' behaviour of throwing on a duplicate key.
    ''' </summary>
    Public Overloads Sub Add(ACL As ACL)
        ' The check is needed because SortedList.Add throws ArgumentException when the key is
        ' already present. A null key makes ContainsKey throw ArgumentNullException.
        If Me.ContainsKey(ACL.key) Then
            ' Replacing through the indexer keeps the entry's sorted position, since the key is
            ' unchanged, and drops the previous ACL object for that key.
            MyBase.Item(ACL.key) = ACL
        Else
            MyBase.Add(ACL.key, ACL)
        End If
    End Sub

    ''' <summary>
    ''' Builds a COMMON entry for a setting, deriving MFPProperty from which group the setting
    ''' belongs to. For example, Duplex gives MFPFeature COMMON, MFPProperty DuplexMode, MFPSetting
    ''' Duplex, and NULL_VALUE for SubFeature and Detail, while staple gives MFPProperty Finishing.
    ''' </summary>
    Public Function CreateCommonACL(ByVal Setting As ACL.MFPSettings_Common) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.COMMON
        Select Case Setting
            Case ACL.MFPSettings_Common.Simplex, ACL.MFPSettings_Common.Duplex
                _acl.MFPProperty = ACL.MFPProperties.DuplexMode
            Case ACL.MFPSettings_Common.fold, ACL.MFPSettings_Common.gbc_punch, ACL.MFPSettings_Common.punch, ACL.MFPSettings_Common.staple, ACL.MFPSettings_Common.saddle_stitch, ACL.MFPSettings_Common.trimming
                _acl.MFPProperty = ACL.MFPProperties.Finishing
            ' Any setting not listed above, including an integer cast to the enum, throws
            ' ArgumentException with the parameter name as its message. No ACL is returned in that
            ' case.
            Case Else
                Throw New ArgumentException("Setting")
        End Select
        ' The setting and unused fields are filled only after the property is chosen, so a
        ' rejected setting never produces a partly filled entry.
        _acl.MFPSetting = Setting
        _acl.SubFeature = ACL.NULL_VALUE
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a COMMON entry identified by sub-feature alone. MFPProperty is not assigned here, so
    ''' it keeps whatever value a new ACL starts with.
    ''' </summary>
    Public Function CreateCommonACL(ByVal SubFeature As ACL.MFPSubFeatures_Common) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.COMMON
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function


    ''' <summary>
    ''' Builds a PRINT entry for a setting, placing it in one of three property groups. For example,
    ''' Mode2 gives MFPProperty ProhibitTonerSave and MFPSetting Mode2, Sharing gives StoreMode, and
    ''' TripleColor gives ColorMode.
    ''' </summary>
    Public Function CreatePrintACL(ByVal Setting As ACL.MFPSettings_Print) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.PRINT
        Select Case Setting
            Case ACL.MFPSettings_Print.Monochrome, ACL.MFPSettings_Print.SingleColor, ACL.MFPSettings_Print.DualColor, ACL.MFPSettings_Print.TripleColor, ACL.MFPSettings_Print.FullColor
                _acl.MFPProperty = ACL.MFPProperties.ColorMode
            Case ACL.MFPSettings_Print.None, ACL.MFPSettings_Print.Mode1, ACL.MFPSettings_Print.Mode2, ACL.MFPSettings_Print.Mode3
                _acl.MFPProperty = ACL.MFPProperties.ProhibitTonerSave
            Case ACL.MFPSettings_Print.Quick_file, ACL.MFPSettings_Print.Sharing, ACL.MFPSettings_Print.Confidental
                _acl.MFPProperty = ACL.MFPProperties.StoreMode
            ' Values outside the three groups are rejected with ArgumentException, as in every
            ' setting factory.
            Case Else
                Throw New ArgumentException("Setting")
        End Select
        _acl.MFPSetting = Setting
        _acl.SubFeature = ACL.NULL_VALUE
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a PRINT entry from a sub-feature only. MFPSetting and Detail are NULL_VALUE, and
    ''' MFPProperty is left unassigned.
    ''' </summary>
    Public Function CreatePrintACL(ByVal SubFeature As ACL.MFPSubFeatures_Print) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.PRINT
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a COPY entry for a setting with the same three property groups as Print, except that
    ''' the colour group lists four values. For example, Confidental gives MFPProperty StoreMode and
    ''' MFPSetting Confidental.
    ''' </summary>
    Public Function CreateCopyACL(ByVal Setting As ACL.MFPSettings_Copy) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.COPY
        Select Case Setting
            Case ACL.MFPSettings_Copy.Monochrome, ACL.MFPSettings_Copy.SingleColor, ACL.MFPSettings_Copy.DualColor, ACL.MFPSettings_Copy.FullColor
                _acl.MFPProperty = ACL.MFPProperties.ColorMode
            Case ACL.MFPSettings_Copy.None, ACL.MFPSettings_Copy.Mode1, ACL.MFPSettings_Copy.Mode2, ACL.MFPSettings_Copy.Mode3
                _acl.MFPProperty = ACL.MFPProperties.ProhibitTonerSave
            Case ACL.MFPSettings_Copy.Quick_file, ACL.MFPSettings_Copy.Sharing, ACL.MFPSettings_Copy.Confidental
                _acl.MFPProperty = ACL.MFPProperties.StoreMode
            Case Else
                Throw New ArgumentException("Setting")
        End Select
        _acl.MFPSetting = Setting
        _acl.SubFeature = ACL.NULL_VALUE
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a COPY entry from a sub-feature only, with MFPSetting and Detail set to NULL_VALUE
    ''' and MFPProperty unassigned.
    ''' </summary>
    Public Function CreateCopyACL(ByVal SubFeature As ACL.MFPSubFeatures_Copy) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.COPY
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds an IMAGE_SEND entry for a setting. FullColor is the only value mapped to ColorMode,
    ''' and Quick_file, Sharing and Confidental map to StoreMode.
    ''' </summary>
    Public Function CreateImageSendACL(ByVal Setting As ACL.MFPSettings_ImageSend) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.IMAGE_SEND
        Select Case Setting
            Case ACL.MFPSettings_ImageSend.FullColor
                _acl.MFPProperty = ACL.MFPProperties.ColorMode
            Case ACL.MFPSettings_ImageSend.Quick_file, ACL.MFPSettings_ImageSend.Sharing, ACL.MFPSettings_ImageSend.Confidental
                _acl.MFPProperty = ACL.MFPProperties.StoreMode
            Case Else
                Throw New ArgumentException("Setting")
        End Select
        _acl.MFPSetting = Setting
        _acl.SubFeature = ACL.NULL_VALUE
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds an IMAGE_SEND entry from a sub-feature only. This overload is also reachable with
    ''' DirectAddressEntry, LocalAddressBook or GlobalAddressBook, which would give an entry without
    ''' a Detail.
    ''' </summary>
    Public Function CreateImageSendACL(ByVal SubFeature As ACL.MFPSubFeatures_ImageSend) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.IMAGE_SEND
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds an IMAGE_SEND entry for a direct-entry destination. The caller supplies only the
    ''' detail, and SubFeature is fixed to DirectAddressEntry with MFPProperty set explicitly to
    ''' None. For example, fax_send gives SubFeature DirectAddressEntry and Detail fax_send.
    ''' </summary>
    Public Function CreateImageSendACL(ByVal Detail As ACL.MFPDetail_ImageSend_DirectAddressEntry) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.IMAGE_SEND
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.MFPProperty = ACL.MFPProperties.None
        _acl.SubFeature = ACL.MFPSubFeatures_ImageSend.DirectAddressEntry
        _acl.Detail = Detail
        Return _acl
    End Function

    ''' <summary>
    ''' Same shape as the direct-entry overload, but SubFeature is fixed to LocalAddressBook. The
    ''' detail enum type alone decides which of the two is used.
    ''' </summary>
    Public Function CreateImageSendACL(ByVal Detail As ACL.MFPDetail_ImageSend_LocalAddressBook) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.IMAGE_SEND
        _acl.MFPProperty = ACL.MFPProperties.None
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = ACL.MFPSubFeatures_ImageSend.LocalAddressBook
        _acl.Detail = Detail
        Return _acl
    End Function

    ''' <summary>
    ''' Builds an IMAGE_SEND entry for one of the global address books, fixing SubFeature to
    ''' GlobalAddressBook and MFPProperty to None. For example, address_book_3 gives Detail
    ''' address_book_3.
    ''' </summary>
    Public Function CreateImageSendACL(ByVal Detail As ACL.MFPDetail_ImageSend_GlobalAddressBook) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.IMAGE_SEND
        _acl.MFPProperty = ACL.MFPProperties.None
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = ACL.MFPSubFeatures_ImageSend.GlobalAddressBook
        _acl.Detail = Detail
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a SCAN_TO_HDD entry for a setting. Monochrome, DualColor and FullColor map to
    ''' ColorMode, and Sharing and Confidental map to StoreMode. Other values throw.
    ''' </summary>
    Public Function CreateScanToHDDACL(ByVal Setting As ACL.MFPSettings_ScanToHDD) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.SCAN_TO_HDD

        Select Case Setting
            Case ACL.MFPSettings_ScanToHDD.Monochrome, ACL.MFPSettings_ScanToHDD.DualColor, ACL.MFPSettings_ScanToHDD.FullColor
                _acl.MFPProperty = ACL.MFPProperties.ColorMode
            Case ACL.MFPSettings_ScanToHDD.Sharing, ACL.MFPSettings_ScanToHDD.Confidental
                _acl.MFPProperty = ACL.MFPProperties.StoreMode
            Case Else
                Throw New ArgumentException("Setting")
        End Select
        _acl.MFPSetting = Setting
        _acl.SubFeature = ACL.NULL_VALUE
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a SCAN_TO_HDD entry from a sub-feature only, with MFPSetting and Detail set to
    ''' NULL_VALUE.
    ''' </summary>
    Public Function CreateScanToHDDACL(ByVal SubFeature As ACL.MFPSubFeatures_ScanToHDD) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.SCAN_TO_HDD
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a SCAN_TO_EXTERNAL_MEMORY entry. Only Monochrome and FullColor are accepted, both as
    ''' ColorMode, and anything else throws ArgumentException.
    ''' </summary>
    Public Function CreateScanToExternalMemoryACL(ByVal Setting As ACL.MFPSettings_ScanToExternalMemory) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.SCAN_TO_EXTERNAL_MEMORY

        Select Case Setting
            Case ACL.MFPSettings_ScanToExternalMemory.Monochrome, ACL.MFPSettings_ScanToExternalMemory.FullColor
                _acl.MFPProperty = ACL.MFPProperties.ColorMode
            Case Else
                Throw New ArgumentException("Setting")
        End Select
        _acl.MFPSetting = Setting
        _acl.SubFeature = ACL.NULL_VALUE
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a SCAN_TO_EXTERNAL_MEMORY entry from a sub-feature only, with MFPSetting and Detail
    ''' set to NULL_VALUE.
    ''' </summary>
    Public Function CreateScanToExternalMemoryACL(ByVal SubFeature As ACL.MFPSubFeatures_ScanToExternalMemory) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.SCAN_TO_EXTERNAL_MEMORY
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a DOC_FILING_PRINT entry. Colour values map to ColorMode and None and Mode1 to Mode3
    ''' map to ProhibitTonerSave. There is no StoreMode branch, so a store-mode value would throw.
    ''' </summary>
    Public Function CreateDocFilingPrintACL(ByVal Setting As ACL.MFPSettings_DocFilingPrint) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.DOC_FILING_PRINT
        Select Case Setting
            Case ACL.MFPSettings_DocFilingPrint.Monochrome, ACL.MFPSettings_DocFilingPrint.SingleColor, ACL.MFPSettings_DocFilingPrint.DualColor, ACL.MFPSettings_DocFilingPrint.FullColor
                _acl.MFPProperty = ACL.MFPProperties.ColorMode
            Case ACL.MFPSettings_DocFilingPrint.None, ACL.MFPSettings_DocFilingPrint.Mode1, ACL.MFPSettings_DocFilingPrint.Mode2, ACL.MFPSettings_DocFilingPrint.Mode3
                _acl.MFPProperty = ACL.MFPProperties.ProhibitTonerSave
            Case Else
                Throw New ArgumentException("Setting")
        End Select
        _acl.MFPSetting = Setting
        _acl.SubFeature = ACL.NULL_VALUE
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a DOC_FILING_PRINT entry from a sub-feature only, with MFPSetting and Detail set to
    ''' NULL_VALUE.
    ''' </summary>
    Public Function CreateDocFilingPrintACL(ByVal SubFeature As ACL.MFPSubFeatures_DocFilingPrint) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.DOC_FILING_PRINT
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function


    ''' <summary>
    ''' Builds an OSA entry whose SubFeature is always StandardApplication and whose Detail is the
    ''' given application slot. MFPProperty is not assigned.
    ''' </summary>
    Public Function CreateOSAACL(ByVal Detail As ACL.MFPDetail_OSA) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.SHARP_OSA
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = ACL.MFPSubFeatures_OSA.StandardApplication
        _acl.Detail = Detail
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a WEB_BROWSE entry from a sub-feature only, with MFPSetting and Detail set to
    ''' NULL_VALUE.
    ''' </summary>
    Public Function CreateWebBrowseACL(ByVal SubFeature As ACL.MFPSubFeatures_WebBrowse) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.WEB_BROWSE
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a SECURITY entry from a sub-feature only, with MFPSetting and Detail set to
    ''' NULL_VALUE.
    ''' </summary>
    Public Function CreateSecurityACL(ByVal SubFeature As ACL.MFPSubFeatures_Security) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.SECURITY
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = ACL.NULL_VALUE
        Return _acl
    End Function

    ''' <summary>
    ''' Builds a SETTINGS entry from a sub-feature and a system-settings detail, storing both as
    ''' given without checking that they belong together. MFPProperty is not assigned.
    ''' </summary>
    Overloads Function CreateSettingsACL(ByVal SubFeature As ACL.MFPSubFeatures_Settings, ByVal Detail As ACL.MFPDetail_SystemSettings) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.SETTINGS
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = Detail
        Return _acl
    End Function

    ''' <summary>
    ''' Differs from the system-settings overload only in its detail enum type, which lets callers
    ''' pass web-settings details. The sub-feature is still taken from the caller unchecked.
    ''' </summary>
    Overloads Function CreateSettingsACL(ByVal SubFeature As ACL.MFPSubFeatures_Settings, ByVal Detail As ACL.MFPDetail_WebSettings) As ACL
        Dim _acl As New ACL
        _acl.MFPFeature = ACL.MFPFeatures.SETTINGS
        _acl.MFPSetting = ACL.NULL_VALUE
        _acl.SubFeature = SubFeature
        _acl.Detail = Detail
        Return _acl
    End Function

End Class
End Namespace
