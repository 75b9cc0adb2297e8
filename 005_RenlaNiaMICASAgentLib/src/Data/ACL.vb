' Holds one permission entry (a feature plus optional property, setting, sub-feature and detail
' codes, with an IsAllowed flag) and turns its integer codes into enum names and display
' descriptions. The IDataReader constructor fills the codes from a row. The Get…Name and
' Get…Description pairs then pick the nested enum that gives each code its meaning, because the
' same number means different things under different features and sub-features. The key property
' joins the five names into a lowercase, semicolon-separated string, and the shared CreateKey
' builds a string of that same shape from caller-supplied text. Every lookup goes through
' reflection on the nested enums and yields an empty or Nothing segment for the -1 marker, for
' unmapped combinations and for undefined values.
Imports System.Reflection
Imports System.ComponentModel

Namespace Data

    Public Class ACL

        ''' <summary>
        ''' Marker for an absent setting, sub-feature or detail code. The matching Get…Name and
        ''' Get…Description methods return "" for it, so the key keeps an empty slot between its
        ''' semicolons. Feature and property have no such check; property uses MFPProperties.None
        ''' instead.
        ''' </summary>
        Public Const NULL_VALUE As Integer = -1

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Reads one row through DataHelper, passing 0 as the extra argument for each integer
        ''' column. Only feature and property are converted to enums here; the other three stay
        ''' integers because their enum depends on MFPFeature and, for Detail, also on SubFeature.
        ''' </summary>
        Public Sub New(objReader As IDataReader)
            ' Enum.Parse on a numeric string accepts any integer, even one with no named member,
            ' so an unknown index such as 42 is stored as an unnamed MFPFeatures value. It later
            ' falls to Case Else in the lookups, or gives Nothing from GetEnumName.
            Me.MFPFeature = CType([Enum].Parse(GetType(MFPFeatures), DataHelper.GetInteger(objReader, "MFPFeatureIndex", 0).ToString()), MFPFeatures)
            Me.MFPProperty = CType([Enum].Parse(GetType(MFPProperties), DataHelper.GetInteger(objReader, "MFPPropertyIndex", 0).ToString()), MFPProperties)
            ' A setting of 0 matches no member of any MFPSettings_ enum (the lowest is 100), so
            ' GetSettingName returns Nothing for it rather than "" as with NULL_VALUE. Both end up
            ' as an empty key segment.
            Me.MFPSetting = DataHelper.GetInteger(objReader, "MFPSettingIndex", 0)
            Me.SubFeature = DataHelper.GetInteger(objReader, "SubFeatureIndex", 0)
            Me.Detail = DataHelper.GetInteger(objReader, "DetailIndex", 0)
            ' IsAllowed plays no part in key, so two entries for the same path but opposite
            ' permissions produce the same key.
            Me.IsAllowed = DataHelper.GetBoolean(objReader, "IsAllowed")

        End Sub

        Public Property MFPFeature As MFPFeatures
        Public Property MFPProperty As MFPProperties
        Public Property MFPSetting As Integer
        Public Property SubFeature As Integer
        Public Property Detail As Integer
        Public Property IsAllowed As Boolean

        ''' <summary>
        ''' Built from the five Get…Name results, so the segment order is fixed:
        ''' feature;property;setting;subfeature;detail. A Nothing name concatenates as empty in VB
        ''' string concatenation. Example: SHARP_OSA (7), property None, setting -1, sub-feature
        ''' 800, detail 802 gives "sharp_osa;;;standardapplication;application_03". Renaming any
        ''' enum member changes the keys built from it.
        ''' </summary>
        Public ReadOnly Property key As String
            Get
                Return (Me.GetFeatureName() + ";" + Me.GetPropertyName() + ";" + Me.GetSettingName() + ";" + Me.GetSubFeatureName() + ";" + Me.GetDetailName()).ToLower()
            End Get
        End Property

        ''' <summary>
        ''' Produces a string in the same layout as key, from plain text parts, with sub-feature and
        ''' detail defaulting to empty segments. The parts are used as given, apart from the detail
        ''' padding and the final lowercasing, so they must already be enum member names for the
        ''' result to equal an entry's key.
        ''' </summary>
        Public Shared Function CreateKey(MFPFeature As String, MFPProperty As String, MFPSetting As String, Optional SubFeature As String = "", Optional Detail As String = "") As String

            ' Pads single-digit application numbers to two digits to match the MFPDetail_OSA
            ' member names APPLICATION_01 to APPLICATION_09, which key lowercases to
            ' application_01 and so on. The comparison runs before ToLower, so only these exact
            ' spellings are rewritten. "application_10" and above need no padding.
            Select Case Detail.ToString()
                Case "application_1"
                    Detail = "application_01"
                Case "application_2"
                    Detail = "application_02"
                Case "application_3"
                    Detail = "application_03"
                Case "application_4"
                    Detail = "application_04"
                Case "application_5"
                    Detail = "application_05"
                Case "application_6"
                    Detail = "application_06"
                Case "application_7"
                    Detail = "application_07"
                Case "application_8"
                    Detail = "application_08"
                Case "application_9"
                    Detail = "application_09"

            End Select

            ' Example: CreateKey("SHARP_OSA", "", "", "StandardApplication", "application_3")
            ' returns "sharp_osa;;;standardapplication;application_03", the same string as key for
            ' feature 7, property None, setting -1, sub-feature 800 and detail 802.
            Return (MFPFeature + ";" + MFPProperty + ";" + MFPSetting + ";" + SubFeature + ";" + Detail).ToLower()

        End Function

#Region " GetFeature "
        ''' <summary>
        ''' No marker check here. An undefined feature value makes GetEnumDescription return
        ''' Nothing, and any defined one returns its DescriptionAttribute text.
        ''' </summary>
        Public Function GetFeatureDescription() As String
            Return GetEnumDescription(Me.MFPFeature, GetType(MFPFeatures))
        End Function
        ''' <summary>
        ''' Supplies the first key segment, such as "SHARP_OSA", before lowercasing. An undefined
        ''' feature value yields Nothing, which becomes an empty first segment.
        ''' </summary>
        Public Function GetFeatureName() As String
            Return GetEnumName(Me.MFPFeature, GetType(MFPFeatures))
        End Function
#End Region
#Region " GetProperty "
        ''' <summary>
        ''' None is tested explicitly even though its DescriptionAttribute is already "". The early
        ''' return keeps the two property methods consistent.
        ''' </summary>
        Public Function GetPropertyDescription() As String
            If MFPProperty = MFPProperties.None Then
                Return ""
            End If
            Return GetEnumDescription(Me.MFPProperty, GetType(MFPProperties))
        End Function
        ''' <summary>
        ''' Without this check the key would carry "none" in the property slot. Returning "" gives
        ''' the empty segment that CreateKey produces when an empty property string is passed.
        ''' </summary>
        Public Function GetPropertyName() As String
            If MFPProperty = MFPProperties.None Then
                Return ""
            End If
            Return GetEnumName(Me.MFPProperty, GetType(MFPProperties))
        End Function
#End Region
#Region " GetSetting "
        ''' <summary>
        ''' The setting code is only meaningful with the feature: each feature owns a numeric block
        ''' of roughly (feature + 1) × 100, so PRINT (1) uses 200–211 and SCAN_TO_HDD (4) uses
        ''' 500–504. The same integer is resolved against that feature's enum.
        ''' </summary>
        Public Function GetSettingDescription() As String
            If MFPSetting = NULL_VALUE Then
                Return ""
            End If

            ' Example: feature COPY with setting 303 resolves in MFPSettings_Copy to FullColor,
            ' described as "Full Color". Under PRINT the same 303 would be TripleColor.
            Select Case Me.MFPFeature
                Case ACL.MFPFeatures.COMMON
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_Common))
                Case ACL.MFPFeatures.COPY
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_Copy))
                Case ACL.MFPFeatures.DOC_FILING_PRINT
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_DocFilingPrint))
                Case ACL.MFPFeatures.IMAGE_SEND
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_ImageSend))
                ' SHARP_OSA and SETTINGS have no setting enum, so their setting slot is always
                ' empty, even when the stored code is not NULL_VALUE.
                Case ACL.MFPFeatures.SHARP_OSA
                    Return ""
                Case ACL.MFPFeatures.PRINT
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_Print))
                Case ACL.MFPFeatures.SCAN_TO_EXTERNAL_MEMORY
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_ScanToExternalMemory))
                Case ACL.MFPFeatures.SCAN_TO_HDD
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_ScanToHDD))
                Case ACL.MFPFeatures.SECURITY
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_Security))
                Case ACL.MFPFeatures.SETTINGS
                    Return ""
                Case ACL.MFPFeatures.WEB_BROWSE
                    Return GetEnumDescription(Me.MFPSetting, GetType(MFPSettings_WebBrowse))
                Case Else
                    Return ""
            End Select

        End Function
        ''' <summary>
        ''' Mirrors GetSettingDescription case for case but returns the member name, which key uses.
        ''' Adding a feature means extending both Select blocks identically, or the description and
        ''' the key disagree.
        ''' </summary>
        Public Function GetSettingName() As String
            If MFPSetting = NULL_VALUE Then
                Return ""
            End If

            Select Case Me.MFPFeature
                Case ACL.MFPFeatures.COMMON
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_Common))
                Case ACL.MFPFeatures.COPY
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_Copy))
                Case ACL.MFPFeatures.DOC_FILING_PRINT
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_DocFilingPrint))
                Case ACL.MFPFeatures.IMAGE_SEND
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_ImageSend))
                Case ACL.MFPFeatures.SHARP_OSA
                    Return ""
                Case ACL.MFPFeatures.PRINT
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_Print))
                Case ACL.MFPFeatures.SCAN_TO_EXTERNAL_MEMORY
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_ScanToExternalMemory))
                Case ACL.MFPFeatures.SCAN_TO_HDD
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_ScanToHDD))
                Case ACL.MFPFeatures.SECURITY
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_Security))
                Case ACL.MFPFeatures.SETTINGS
                    Return ""
                Case ACL.MFPFeatures.WEB_BROWSE
                    Return GetEnumName(Me.MFPSetting, GetType(MFPSettings_WebBrowse))
                Case Else
                    Return ""
            End Select

        End Function
#End Region
#Region " GetSubFeature "
        ''' <summary>
        ''' Unlike settings, all eleven features have a sub-feature enum, so only an undefined
        ''' feature value reaches Case Else. Example: IMAGE_SEND with sub-feature 409 gives "Network
        ''' Folder".
        ''' </summary>
        Public Function GetSubFeatureDescription() As String
            If SubFeature = NULL_VALUE Then
                Return ""
            End If

            Select Case Me.MFPFeature
                Case ACL.MFPFeatures.COMMON
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_Common))
                Case ACL.MFPFeatures.PRINT
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_Print))
                Case ACL.MFPFeatures.COPY
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_Copy))
                Case ACL.MFPFeatures.IMAGE_SEND
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_ImageSend))
                Case ACL.MFPFeatures.SCAN_TO_HDD
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_ScanToHDD))
                Case ACL.MFPFeatures.SCAN_TO_EXTERNAL_MEMORY
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_ScanToExternalMemory))
                Case ACL.MFPFeatures.DOC_FILING_PRINT
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_DocFilingPrint))
                Case ACL.MFPFeatures.SHARP_OSA
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_OSA))
                Case ACL.MFPFeatures.WEB_BROWSE
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_WebBrowse))
                Case ACL.MFPFeatures.SECURITY
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_Security))
                Case ACL.MFPFeatures.SETTINGS
                    Return GetEnumDescription(Me.SubFeature, GetType(MFPSubFeatures_Settings))
                Case Else
                    Return ""
            End Select
        End Function
        ''' <summary>
        ''' Supplies the fourth key segment. A sub-feature code outside the chosen enum, such as 150
        ''' under PRINT, yields Nothing and therefore an empty segment.
        ''' </summary>
        Public Function GetSubFeatureName() As String
            If SubFeature = NULL_VALUE Then
                Return ""
            End If

            Select Case Me.MFPFeature
                Case ACL.MFPFeatures.COMMON
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_Common))
                Case ACL.MFPFeatures.PRINT
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_Print))
                Case ACL.MFPFeatures.COPY
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_Copy))
                Case ACL.MFPFeatures.IMAGE_SEND
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_ImageSend))
                Case ACL.MFPFeatures.SCAN_TO_HDD
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_ScanToHDD))
                Case ACL.MFPFeatures.SCAN_TO_EXTERNAL_MEMORY
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_ScanToExternalMemory))
                Case ACL.MFPFeatures.DOC_FILING_PRINT
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_DocFilingPrint))
                Case ACL.MFPFeatures.SHARP_OSA
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_OSA))
                Case ACL.MFPFeatures.WEB_BROWSE
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_WebBrowse))
                Case ACL.MFPFeatures.SECURITY
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_Security))
                Case ACL.MFPFeatures.SETTINGS
                    Return GetEnumName(Me.SubFeature, GetType(MFPSubFeatures_Settings))
                Case Else
                    Return ""
            End Select
        End Function
#End Region
#Region " GetDetail "
        ''' <summary>
        ''' Detail is resolved in two levels: the feature selects a group and, for IMAGE_SEND and
        ''' SETTINGS, the sub-feature selects the enum. Only SHARP_OSA maps detail directly from the
        ''' feature.
        ''' </summary>
        Public Function GetDetailDescription() As String
            If Detail = NULL_VALUE Then
                Return ""
            End If

            Select Case Me.MFPFeature
                Case ACL.MFPFeatures.IMAGE_SEND
                    ' When the sub-feature matches none of these cases, the inner Select ends,
                    ' control leaves the outer Select and the method returns "". For example,
                    ' IMAGE_SEND with sub-feature EMailSend (403) has no detail description.
                    Select Case Me.SubFeature
                        Case ACL.MFPSubFeatures_ImageSend.DirectAddressEntry
                            Return GetEnumDescription(Me.Detail, GetType(MFPDetail_ImageSend_DirectAddressEntry))
                        Case ACL.MFPSubFeatures_ImageSend.GlobalAddressBook
                            Return GetEnumDescription(Me.Detail, GetType(MFPDetail_ImageSend_GlobalAddressBook))
                        Case ACL.MFPSubFeatures_ImageSend.LocalAddressBook
                            Return GetEnumDescription(Me.Detail, GetType(MFPDetail_ImageSend_LocalAddressBook))
                    End Select
                Case ACL.MFPFeatures.SHARP_OSA
                    Return GetEnumDescription(Me.Detail, GetType(MFPDetail_OSA))
                Case ACL.MFPFeatures.SETTINGS
                    Select Case Me.SubFeature
                        Case ACL.MFPSubFeatures_Settings.SystemSettings
                            Return GetEnumDescription(Me.Detail, GetType(MFPDetail_SystemSettings))
                        Case ACL.MFPSubFeatures_Settings.WebSettings
                            Return GetEnumDescription(Me.Detail, GetType(MFPDetail_WebSettings))
                    End Select
            End Select
            ' Reached for every feature other than IMAGE_SEND, SHARP_OSA and SETTINGS, and for
            ' unmatched sub-features under those two.
            Return ""
        End Function
        ''' <summary>
        ''' Same two-level dispatch as GetDetailDescription. Example: SETTINGS, sub-feature 1101
        ''' (WebSettings), detail 1156 resolves in MFPDetail_WebSettings to job_log, the last key
        ''' segment.
        ''' </summary>
        Public Function GetDetailName() As String
            If Detail = NULL_VALUE Then
                Return ""
            End If

            Select Case Me.MFPFeature
                Case ACL.MFPFeatures.IMAGE_SEND
                    Select Case Me.SubFeature
                        Case ACL.MFPSubFeatures_ImageSend.DirectAddressEntry
                            Return GetEnumName(Me.Detail, GetType(MFPDetail_ImageSend_DirectAddressEntry))
                        Case ACL.MFPSubFeatures_ImageSend.GlobalAddressBook
                            Return GetEnumName(Me.Detail, GetType(MFPDetail_ImageSend_GlobalAddressBook))
                        Case ACL.MFPSubFeatures_ImageSend.LocalAddressBook
                            Return GetEnumName(Me.Detail, GetType(MFPDetail_ImageSend_LocalAddressBook))
                    End Select
                Case ACL.MFPFeatures.SHARP_OSA
                    Return GetEnumName(Me.Detail, GetType(MFPDetail_OSA))
                Case ACL.MFPFeatures.SETTINGS
                    Select Case Me.SubFeature
                        Case ACL.MFPSubFeatures_Settings.SystemSettings
                            Return GetEnumName(Me.Detail, GetType(MFPDetail_SystemSettings))
                        Case ACL.MFPSubFeatures_Settings.WebSettings
                            Return GetEnumName(Me.Detail, GetType(MFPDetail_WebSettings))
                    End Select
            End Select
            Return ""
        End Function
#End Region

#Region " GetEnumProperty "
        ''' <summary>
        ''' Type.GetEnumName returns Nothing when no member has the value, so the FieldInfo guard
        ''' leaves Nothing for undefined codes and the member name otherwise. The Type passed must
        ''' be an enum, which every caller here supplies.
        ''' </summary>
        Private Function GetEnumName(value As Integer, Type As Type) As String
            ' Short-circuit If avoids calling GetField with Nothing. The name is looked up again
            ' below instead of being kept in a variable.
            Dim fi As FieldInfo = If(Type.GetEnumName(value) Is Nothing, Nothing, Type.GetField(Type.GetEnumName(value)))

            If fi Is Nothing Then
                Return Nothing
            End If
            Return Type.GetEnumName(value)

        End Function
        ''' <summary>
        ''' Same undefined-value guard as GetEnumName, then hands the member's FieldInfo to the
        ''' overload below to read its attribute.
        ''' </summary>
        Private Function GetEnumDescription(value As Integer, Type As Type) As String
            Dim fi As FieldInfo = If(Type.GetEnumName(value) Is Nothing, Nothing, Type.GetField(Type.GetEnumName(value)))

            If fi Is Nothing Then
                Return Nothing
            End If
            Return GetEnumDescription(Type.GetField(Type.GetEnumName(value)))
        End Function
        ''' <summary>
        ''' Returns the first DescriptionAttribute text, or the field name when the member has none.
        ''' An empty attribute text is returned as "", not replaced by the name.
        ''' </summary>
        Private Function GetEnumDescription([field] As FieldInfo) As String
            Dim attributes As Object() = [field].GetCustomAttributes(GetType(DescriptionAttribute), False)
            ' Only attributes declared directly on the field are read (inherit is False). If
            ' several were present, the first one returned would win.
            If attributes.Length > 0 Then
                Return CType(attributes(0), DescriptionAttribute).Description
            End If
            Return [field].Name
        End Function

#End Region

#Region " Enums "

        ''' <summary>
        ''' Detail codes 400–403 for the DirectAddressEntry sub-feature. The member names repeat in
        ''' MFPDetail_ImageSend_LocalAddressBook with other numbers, so the key tells them apart
        ''' only through the sub-feature segment.
        ''' </summary>
        Enum MFPDetail_ImageSend_DirectAddressEntry
            <DescriptionAttribute("E-Mail Send")> email_send = 400
            <DescriptionAttribute("I-FAX Send")> ifax_send = 401
            <DescriptionAttribute("Fax Send")> fax_send = 402
            <DescriptionAttribute("Network Folder")> network_folder = 403
        End Enum

        ''' <summary>
        ''' Detail codes 470–476 for the GlobalAddressBook sub-feature. The values sit outside the
        ''' 400s and 420s blocks used by the other two address detail enums.
        ''' </summary>
        Enum MFPDetail_ImageSend_GlobalAddressBook
            <DescriptionAttribute("Address Book 1")> address_book_1 = 470
            <DescriptionAttribute("Address Book 2")> address_book_2 = 471
            <DescriptionAttribute("Address Book 3")> address_book_3 = 472
            <DescriptionAttribute("Address Book 4")> address_book_4 = 473
            <DescriptionAttribute("Address Book 5")> address_book_5 = 474
            <DescriptionAttribute("Address Book 6")> address_book_6 = 475
            <DescriptionAttribute("Address Book 7")> address_book_7 = 476
        End Enum

        ''' <summary>
        ''' Detail codes 420–423 for LocalAddressBook. Their names match the direct-entry enum, so a
        ''' detail of 420 here and 400 there both become "email_send" in the key.
        ''' </summary>
        Enum MFPDetail_ImageSend_LocalAddressBook
            <DescriptionAttribute("E-Mail Send")> email_send = 420
            <DescriptionAttribute("I-FAX Send")> ifax_send = 421
            <DescriptionAttribute("Fax Send")> fax_send = 422
            <DescriptionAttribute("Network Folder")> network_folder = 423
        End Enum

        ''' <summary>
        ''' Sixteen consecutive values, 800 to 815, each named with two digits. This naming is what
        ''' the padding in CreateKey matches.
        ''' </summary>
        Enum MFPDetail_OSA
            <DescriptionAttribute("Application 1")> APPLICATION_01 = 800
            <DescriptionAttribute("Application 2")> APPLICATION_02
            <DescriptionAttribute("Application 3")> APPLICATION_03
            <DescriptionAttribute("Application 4")> APPLICATION_04
            <DescriptionAttribute("Application 5")> APPLICATION_05
            <DescriptionAttribute("Application 6")> APPLICATION_06
            <DescriptionAttribute("Application 7")> APPLICATION_07
            <DescriptionAttribute("Application 8")> APPLICATION_08
            <DescriptionAttribute("Application 9")> APPLICATION_09
            <DescriptionAttribute("Application 10")> APPLICATION_10
            <DescriptionAttribute("Application 11")> APPLICATION_11
            <DescriptionAttribute("Application 12")> APPLICATION_12
            <DescriptionAttribute("Application 13")> APPLICATION_13
            <DescriptionAttribute("Application 14")> APPLICATION_14
            <DescriptionAttribute("Application 15")> APPLICATION_15
            <DescriptionAttribute("Application 16")> APPLICATION_16
        End Enum

        ''' <summary>
        ''' Thirty-six consecutive values, 1100 to 1135, used only when the feature is SETTINGS and
        ''' the sub-feature is SystemSettings (1100). Inserting a member in the middle shifts every
        ''' later value.
        ''' </summary>
        Enum MFPDetail_SystemSettings
            <DescriptionAttribute("Job Program Store")> Job_Program_Store = 1100
            <DescriptionAttribute("Total Count")> Total_Count
            <DescriptionAttribute("Display Contrast")> Display_Contrast
            <DescriptionAttribute("Clock")> Clock
            <DescriptionAttribute("keyboard Select")> keyboard_select
            <DescriptionAttribute("List Print User")> list_print_user
            <DescriptionAttribute("Bypass Tray Excluded")> bypass_tray_excluded
            <DescriptionAttribute("Bypass Tray")> bypass_tray
            <DescriptionAttribute("Address Control")> address_control
            <DescriptionAttribute("Fax Data Receive")> fax_data_receive
            <DescriptionAttribute("Printer Default Settings")> printer_default_settings
            <DescriptionAttribute("PCL Settings")> pcl_settings
            <DescriptionAttribute("Postscript Settings")> ps_settings
            <DescriptionAttribute("Doc Filing Control")> doc_filing_control
            <DescriptionAttribute("USB Device Check")> usb_device_check
            <DescriptionAttribute("User Control")> user_control
            <DescriptionAttribute("Energy Save")> energy_save
            <DescriptionAttribute("Operation Settings")> operation_settings
            <DescriptionAttribute("Device Settings")> device_settings
            <DescriptionAttribute("Copy Settings")> copy_settings
            <DescriptionAttribute("Network Settings")> network_settings
            <DescriptionAttribute("Printer Settings")> printer_settings
            <DescriptionAttribute("Image Send Operation Settings")> imagesend_operation_settings
            <DescriptionAttribute("Image Send Scanner Settings")> imagesend_scanner_settings
            <DescriptionAttribute("Image Send IFax Settings")> imagesend_ifax_settings
            <DescriptionAttribute("Image Send Fax Settings")> imagesend_fax_settings
            <DescriptionAttribute("Doc Filing Settings")> doc_filing_settings
            <DescriptionAttribute("List Print Admin")> list_print_admin
            <DescriptionAttribute("Security Settings")> security_settings
            <DescriptionAttribute("Product Key")> product_key
            <DescriptionAttribute("ESCP Settings")> escp_settings
            <DescriptionAttribute("Enable Disable Settings")> enable_disable_settings
            <DescriptionAttribute("Field Support System")> field_support_system
            <DescriptionAttribute("Change Admin Password")> change_admin_password
            <DescriptionAttribute("Retention Calling")> retention_calling
            <DescriptionAttribute("OSA Settings")> osa_settings
        End Enum

        ''' <summary>
        ''' Eleven consecutive values, 1150 to 1160, used under SETTINGS with the WebSettings
        ''' sub-feature. They do not overlap the 1100–1135 system block.
        ''' </summary>
        Enum MFPDetail_WebSettings
            <DescriptionAttribute("Display Device")> display_device = 1150
            <DescriptionAttribute("Power Reset")> power_reset
            <DescriptionAttribute("Machine Id")> machine_id
            <DescriptionAttribute("Application Settings")> application_settings
            <DescriptionAttribute("Register Pre-set text")> register_pre_set_text
            <DescriptionAttribute("Email Alert")> email_alert
            <DescriptionAttribute("Job Log")> job_log
            <DescriptionAttribute("Port Settings")> port_settings
            <DescriptionAttribute("Storage Backup")> storage_backup
            <DescriptionAttribute("Custom Links")> custom_links
            <DescriptionAttribute("Operation Manual Download")> operation_manual_download
        End Enum

        ''' <summary>
        ''' The only enum read straight from the feature column. Its value selects every other enum,
        ''' so the numbers must stay in step with stored rows.
        ''' </summary>
        Enum MFPFeatures
            <DescriptionAttribute("Common")> COMMON = 0
            <DescriptionAttribute("Print")> PRINT = 1
            <DescriptionAttribute("Copy")> COPY = 2
            <DescriptionAttribute("Image Send")> IMAGE_SEND = 3
            <DescriptionAttribute("Scan to HDD")> SCAN_TO_HDD = 4
            <DescriptionAttribute("Scan to External Memory")> SCAN_TO_EXTERNAL_MEMORY = 5
            <DescriptionAttribute("Doc Filing Print")> DOC_FILING_PRINT = 6
            <DescriptionAttribute("OSA")> SHARP_OSA = 7
            <DescriptionAttribute("Web Browse")> WEB_BROWSE = 8
            <DescriptionAttribute("Security")> [SECURITY] = 9
            <DescriptionAttribute("Settings")> SETTINGS = 10
        End Enum

        ''' <summary>
        ''' Any other stored index parses to an unnamed value, for which GetPropertyName and
        ''' GetPropertyDescription return Nothing.
        ''' </summary>
        Enum MFPProperties
            <DescriptionAttribute("")> None = 0
            <DescriptionAttribute("Duplex")> DuplexMode = 1
            ''' <summary>
            ''' Has no DescriptionAttribute, so GetPropertyDescription falls back to the field name
            ''' "Finishing".
            ''' </summary>
            Finishing = 2
            <DescriptionAttribute("Color Mode")> ColorMode = 3
            <DescriptionAttribute("Store Mode")> StoreMode = 4
            <DescriptionAttribute("Prohibit Toner Save")> ProhibitTonerSave = 5
        End Enum

        ' COMMON
        Enum MFPSettings_Common
            ''' <summary>
            ''' Setting block for COMMON, 100–107. A key carries the member name as written, for
            ''' example "simplex" or "saddle_stitch", never the description text.
            ''' </summary>
            <DescriptionAttribute("Single-Sided")> Simplex = 100
            <DescriptionAttribute("Double-Sided")> Duplex
            <DescriptionAttribute("Staple")> staple
            <DescriptionAttribute("Punch")> punch
            <DescriptionAttribute("GBC Punch")> gbc_punch
            <DescriptionAttribute("Fold")> fold
            <DescriptionAttribute("Saddle Stitch")> saddle_stitch
            <DescriptionAttribute("Trimming")> trimming
        End Enum

        ' COPY
        Enum MFPSettings_Copy
            ''' <summary>
            ''' Setting block for COPY, 300–310. Member names, not descriptions, go into keys, so
            ''' "Confidental" appears as "confidental" while the description reads "Confidential".
            ''' </summary>
            <DescriptionAttribute("Monochrome")> Monochrome = 300
            <DescriptionAttribute("Single Color")> SingleColor
            <DescriptionAttribute("Dual Color")> DualColor
            <DescriptionAttribute("Full Color")> FullColor
            <DescriptionAttribute("Quick File")> Quick_file
            <DescriptionAttribute("Sharing")> Sharing
            <DescriptionAttribute("Confidential")> Confidental
            <DescriptionAttribute("None")> None
            <DescriptionAttribute("Mode 1")> Mode1
            <DescriptionAttribute("Mode 2")> Mode2
            <DescriptionAttribute("Mode 3")> Mode3
        End Enum

        ' DOC_FILING_PRINT
        Enum MFPSettings_DocFilingPrint
            <DescriptionAttribute("Monochrome")> Monochrome = 700
            <DescriptionAttribute("Single Color")> SingleColor
            <DescriptionAttribute("Dual Color")> DualColor
            <DescriptionAttribute("Full Color")> FullColor
            <DescriptionAttribute("None")> None
            <DescriptionAttribute("Mode 1")> Mode1
            <DescriptionAttribute("Mode 2")> Mode2
            <DescriptionAttribute("Mode 3")> Mode3
        End Enum

        ' IMAGE_SEND
        Enum MFPSettings_ImageSend
            <DescriptionAttribute("Full Color")> FullColor = 400
            <DescriptionAttribute("Quick File")> Quick_file
            <DescriptionAttribute("Sharing")> Sharing
            <DescriptionAttribute("Confidential")> Confidental
        End Enum

        ' PRINT
        Enum MFPSettings_Print
            <DescriptionAttribute("Monochrome")> Monochrome = 200
            <DescriptionAttribute("Single Color")> SingleColor
            <DescriptionAttribute("Dual Color")> DualColor
            <DescriptionAttribute("Triple Color")> TripleColor
            <DescriptionAttribute("Full Color")> FullColor
            <DescriptionAttribute("Quick File")> Quick_file
            <DescriptionAttribute("Sharing")> Sharing
            <DescriptionAttribute("Confidential")> Confidental
            <DescriptionAttribute("None")> None
            <DescriptionAttribute("Mode 1")> Mode1
            <DescriptionAttribute("Mode 2")> Mode2
            <DescriptionAttribute("Mode 3")> Mode3
        End Enum

        ' SCAN_TO_EXTERNAL_MEMORY
        Enum MFPSettings_ScanToExternalMemory
            <DescriptionAttribute("Monochrome")> Monochrome = 600
            <DescriptionAttribute("Full Color")> FullColor
        End Enum

        ' SCAN_TO_HDD
        Enum MFPSettings_ScanToHDD
            <DescriptionAttribute("Monochrome")> Monochrome = 500
            <DescriptionAttribute("Dual Color")> DualColor
            <DescriptionAttribute("Full Color")> FullColor
            <DescriptionAttribute("Sharing")> Sharing
            <DescriptionAttribute("Confidential")> Confidental
        End Enum

        ' SECURITY
        Enum MFPSettings_Security
            ''' <summary>
            ''' Single member at 1000 with an empty description. GetSettingDescription returns ""
            ''' for it, but GetSettingName returns "None", so its key slot reads "none" rather than
            ''' being empty.
            ''' </summary>
            <DescriptionAttribute("")> None = 1000
        End Enum

        ' WEB_BROWSE
        Enum MFPSettings_WebBrowse
            <DescriptionAttribute("")> None = 900
        End Enum


        ' COMMON
        Enum MFPSubFeatures_Common
            ''' <summary>
            ''' The one sub-feature block that does not start at its feature's hundred (150 rather
            ''' than 100), so it does not overlap MFPSettings_Common.
            ''' </summary>
            <DescriptionAttribute("Billing Code Change")> BillingCodeChange = 150
        End Enum

        ' COPY
        Enum MFPSubFeatures_Copy
            <DescriptionAttribute("Special Modes")> SpecialModes = 300
            <DescriptionAttribute("Send While Copy")> SendWhileCopy
            <DescriptionAttribute("Create PC Browse PDF")> CreatePcBrowsePdf
        End Enum

        ' DOC_FILING_PRINT
        Enum MFPSubFeatures_DocFilingPrint
            <DescriptionAttribute("Special Modes")> SpecialModes = 700
            <DescriptionAttribute("Preview")> Preview
            <DescriptionAttribute("Display Login User-Friendly")> DisplayLoginUserFilesOnly
        End Enum

        ' IMAGE_SEND
        Enum MFPSubFeatures_ImageSend
            ''' <summary>
            ''' Eighteen sub-features, 400 to 417. Only the first three (400–402) have detail enums
            ''' in GetDetailName and GetDetailDescription.
            ''' </summary>
            <DescriptionAttribute("Direct Address Entry")> DirectAddressEntry = 400
            <DescriptionAttribute("Local Address Book")> LocalAddressBook
            <DescriptionAttribute("Global Address Book")> GlobalAddressBook
            <DescriptionAttribute("E-Mail Send")> EMailSend
            <DescriptionAttribute("Fax Send")> FaxSend
            <DescriptionAttribute("Fax 2 Send")> Fax2Send
            <DescriptionAttribute("Fax 3 Send")> Fax3Send
            <DescriptionAttribute("I-FAX Send")> IFaxSend
            <DescriptionAttribute("FTP Send")> FtpSend
            <DescriptionAttribute("Network Folder")> NetworkFolder
            <DescriptionAttribute("PC FAX Send")> PcFaxSend
            <DescriptionAttribute("PC I-FAX Send")> PcIFaxSend
            <DescriptionAttribute("Remote PC Scan")> RemotePcScan
            <DescriptionAttribute("Desktop")> Desktop
            <DescriptionAttribute("Special Modes")> SpecialModes
            <DescriptionAttribute("Program Registration")> ProgramRegistration
            <DescriptionAttribute("Create PC Browse PDF")> CreatePcBrowsePdf
            <DescriptionAttribute("USB")> USB
        End Enum

        ' ACL.MFPFeatures.SHARP_OSA
        Enum MFPSubFeatures_OSA
            <DescriptionAttribute("Standard Application")> StandardApplication = 800
        End Enum

        ' PRINT
        Enum MFPSubFeatures_Print
            <DescriptionAttribute("Ftp Pull Print")> FtpPullPrint = 200
            <DescriptionAttribute("Not Hold Job Print")> NotHoldJobPrint
            <DescriptionAttribute("USB Direct Print")> UsbDirectPrint
            <DescriptionAttribute("SMB Pull Print")> SmbPullPrint
            <DescriptionAttribute("Send While Print")> SendWhilePrint
            <DescriptionAttribute("Create PC Browse PDF")> CreatePcBrowsePdf
        End Enum

        ' SCAN_TO_EXTERNAL_MEMORY
        Enum MFPSubFeatures_ScanToExternalMemory
            <DescriptionAttribute("Special Modes")> SpecialModes = 600
        End Enum

        ' SCAN_TO_HDD
        Enum MFPSubFeatures_ScanToHDD
            <DescriptionAttribute("Special Modes")> SpecialModes = 500
            <DescriptionAttribute("Create PC Browse PDF")> CreatePcBrowsePdf
        End Enum

        ''' <summary>
        ''' One member at 1000, sharing its value with MFPSettings_Security.None. The enum chosen by
        ''' the calling method, not the number alone, decides the meaning.
        ''' </summary>
        Enum MFPSubFeatures_Security
            <DescriptionAttribute("Hidden Pattern Direct Entry")> HiddenPatternDirectEntry = 1000
        End Enum

        ' SETTINGS
        Enum MFPSubFeatures_Settings
            ''' <summary>
            ''' These two values, 1100 and 1101, are what GetDetailName tests to choose between the
            ''' system and web detail enums.
            ''' </summary>
            <DescriptionAttribute("System Settings")> SystemSettings = 1100
            <DescriptionAttribute("Web Settings")> WebSettings
        End Enum

        Enum MFPSubFeatures_WebBrowse
            <DescriptionAttribute("Web Browse")> WebBrowse = 900
        End Enum

#End Region

    End Class

End Namespace
