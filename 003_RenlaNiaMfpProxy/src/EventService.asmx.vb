Imports RenlaNia.MICASAgent.Lib.OSA45
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.DirectoryServices.Protocols
Imports System.Net
Imports Newtonsoft.Json
Imports System.Configuration
Imports System.Net.Http

''' <summary>
''' SOAP service for a multifunction device. It registers each calling device and keeps the ACL and
''' LCL sent with ActHello per device, in memory and on disk. It resolves users through LDAP or the
''' Jumpcloud web API, using either one to fetch authority and limit groups. From these it returns
''' per-group ACL and LCL customizations, stores job logs and reduces page limits. Whether most
''' endpoints do anything depends on the "ExternalAuthority" and "JobCounter" app flags checked
''' through IsAppEnabled.
''' </summary>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1), _
 ToolboxItem(False)>
Public Class OsaEventManager
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' String constants for GetUserInfo and the returned user metadata: the device's authType
    ''' values and the property sysnames it reads and writes.
    ''' </summary>
    Private Class SettingsConstant
        ''' <summary>
        ''' Each value selects one branch of the Select Case on AuthType in GetUserInfo: remote
        ''' login, walk-up login with a password, or card login.
        ''' </summary>
        Public Class AuthMethodType
            Public Const REMOTE As String = "remote"
            Public Const WALK_UP As String = "walk_up"
            Public Const HID As String = "card_hid"
        End Class
        ''' <summary>
        ''' These sysnames are used both to read login name, password and card value from the
        ''' incoming metadata and to name the three properties placed in
        ''' USER_INFO_CACHE_TYPE.metadata.
        ''' </summary>
        Public Class UserInfo
            Public Const LOGIN_NAME As String = "LoginName"
            Public Const DISPLAY_NAME As String = "DisplayName"
            Public Const PASSWORD As String = "Password"
            Public Const EMAIL_ADDRESS As String = "EMailAddress"
            Public Const CARD As String = "CardValue"
        End Class
        ''' <summary>
        ''' GetScreenInfoType writes the same SYSTEM_DEFAULT text as a literal rather than reading
        ''' this constant.
        ''' </summary>
        Public Class Screen
            Public Class MainMode
                Public Const SYSTEM_DEFAULT As String = "SYSTEM_DEFAULT"
            End Class
        End Class
    End Class

    ''' <summary>
    ''' Filled from the incoming SOAP header on ActHello only, since that is the only method
    ''' carrying the SoapHeader attribute for it. The vkey property reads its sessionId, so vkey is
    ''' usable only while ActHello runs.
    ''' </summary>
    Public HeaderActHello As HEADER_ACTHELLO_TYPE
    ''' <summary>
    ''' Outgoing header for ActHello; ActHello creates a fresh instance on every call before setting
    ''' its vkey.
    ''' </summary>
    Public HeaderActHelloRes As HEADER_ACTHELLORES_TYPE

    ''' <summary>
    ''' Shared by every request in the application domain and keyed by device ID. It holds the last
    ''' ACL each device sent in ActHello. It is read and written only through ACLCache, which locks
    ''' it, and it starts empty after a restart, when the copy on disk is used instead.
    ''' </summary>
    Private Shared mobjACL As New SortedList(Of String, ACL_TYPE)
    ''' <summary>
    ''' Counterpart of mobjACL for the LCL of each device, reached only through LCLCache and locked
    ''' separately, so ACL and LCL lookups do not wait on each other.
    ''' </summary>
    Private Shared mobjLCL As New SortedList(Of String, LCL_TYPE)


    ''' <summary>
    ''' Result of GetUserInfo. UserInfo is returned to the device as is; LoginName and the two group
    ''' names are also written to the user table. An empty AuthorityGroup or LimitGroup makes the
    ''' auth methods fall back to the default ACL or LCL.
    ''' </summary>
    Public Class ExtendedUserInfo
        Public Property LoginName As String = ""
        Public Property UserInfo As New USER_INFO_CACHE_TYPE
        Public Property AuthorityGroup As String = ""
        Public Property LimitGroup As String = ""
        Public Property DisplayName As String = ""
        Public Property Email As String = ""
    End Class

    ''' <summary>
    ''' Encrypts a fixed text with AES, keyed by the last 16 characters of the current ActHello
    ''' session ID. URLEncode is True when the result goes into a query string and False when it
    ''' goes into the response header, so the device gets the same value in both places.
    ''' </summary>
    Private ReadOnly Property vkey(ByVal URLEncode As Boolean) As String
        Get
            ' Example: for a 40-character sessionId this takes characters 24 to 39. A sessionId
            ' shorter than 16 characters gives a negative start index, and Substring then throws.
            Dim strKey As String = HeaderActHello.sessionId.Substring(HeaderActHello.sessionId.Length - 16)
            Dim objCodec As New AESUtil.AESCodec(strKey)
            If URLEncode Then
                Return HttpContext.Current.Server.UrlEncode(objCodec.EncryptString_AES("VKEY_SECRET_PLACEHOLDER"))
            Else
                Return objCodec.EncryptString_AES("VKEY_SECRET_PLACEHOLDER")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Handshake call. It echoes the requested auth extensions back. When either app flag is on, it
    ''' registers the device, stores its ACL and LCL (ExternalAuthority) and asks the device's web
    ''' API for undelivered job results (JobCounter). The operations reply comes from SetResult. Any
    ''' exception is logged and the method returns Nothing.
    ''' </summary>
    <WebMethod()>
    <SoapHeader("HeaderActHello")>
    <SoapHeader("HeaderActHelloRes", Direction:=SoapHeaderDirection.Out)>
    <SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-2-1/ActHello", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function ActHello(<XmlElement("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, _
                                ByVal acl As ACL_TYPE, _
                                ByVal lcl As LCL_TYPE, _
                                <XmlArrayItem("counter", IsNullable:=False)> ByVal counters() As COUNTER_TYPE, _
                                <XmlArrayItem("complex", IsNullable:=False)> ByVal operation() As COMPLEX_DSC_TYPE, _
                                <XmlArrayItem("authExtension", IsNullable:=False)> ByVal extensions() As AUTH_EXTENSION_TYPE, _
                                <XmlAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, _
                                <XmlAttribute("product-version")> ByVal productversion As String, _
                                <XmlAttribute("operation-version")> ByVal operationversion As String, _
                                <XmlArrayItem("authExtension", IsNullable:=False)> ByRef setExtensions() As AUTH_EXTENSION_TYPE) _
                                As <XmlArray("operation"), XmlArrayItem("complex", IsNullable:=False)> COMPLEX_TYPE()

        Dim objDevice As MfpDevice
        Dim objExtensions As New List(Of AUTH_EXTENSION_TYPE)

        Try
            WriteDebug("ActHello")

            HeaderActHelloRes = New HEADER_ACTHELLORES_TYPE
            ' The header carries the un-encoded vkey; only the query-string use in the JobCounter
            ' request is URL-encoded.
            HeaderActHelloRes.vkey = vkey(False)
            ' setExtensions receives the same extension objects the device sent, in the same
            ' order, or Nothing when the request had none.
            If extensions IsNot Nothing Then
                WriteDebug(String.Format("extensions {0}", extensions.Count), 1)
                For Each ext In extensions
                    objExtensions.Add(ext)
                Next
                setExtensions = objExtensions.ToArray()
            Else
                WriteDebug("extensions not set", 1)
                setExtensions = Nothing
            End If

            ' When neither flag is set, the device is not registered and no cache is touched; an
            ' empty operation array is returned below.
            If IsAppEnabled("ExternalAuthority") OrElse IsAppEnabled("JobCounter") Then

                ' The registered device's ID becomes the key for the memory caches and the names
                ' of the cache files, so it must be obtained before either is written.
                objDevice = RegisterDevice(deviceinfo)

                If IsAppEnabled("ExternalAuthority") Then
                    WriteDebug("EA plugin is enabled", 1)
                    ' The memory cache is filled first for immediate use. PersistCache then writes
                    ' the files that GetCustomGroupACL, GetCustomGroupLCL and GetDefaultFeatureACL
                    ' load after a restart, when the shared lists are empty again.
                    ACLCache(objDevice.ID) = acl
                    LCLCache(objDevice.ID) = lcl
                    PersistCache(objDevice, acl, lcl)
                End If

                If IsAppEnabled("JobCounter") Then
                    WriteDebug("Job Counters plugin is enabled", 1)
                    Dim objClient As New Net.WebClient
                    ' The URL is the device's base address from MfpWebApiUrl plus fixed query
                    ' values: reqType undelivered, interval 0, num 99999 and xml output. It also
                    ' passes this request's own absolute URI as url and the vkey URL-encoded for
                    ' the query string. The response text is only written to the debug log.
                    Dim strResult As String = objClient.DownloadString(MfpWebApiUrl(deviceinfo) & "mfpaccounting/ReqJobResults/v1?vkey=" & vkey(True) & "&reqType=undelivered&url=" & HttpContext.Current.Request.Url.AbsoluteUri & "&interval=0&num=99999&res=xml")
                    WriteDebug("Job Counters ReqJobResults" & strResult, 2)
                    objClient = Nothing
                End If

                ' The reply lists the EVENT and JOBRESULTS operations that SetResult builds from
                ' what the device requested.
                Return SetResult(operation).ToArray()

            Else
                WriteDebug("EA and Job Counter plugins are NOT enabled", 1)

                Dim objResult As New List(Of COMPLEX_TYPE)
                ' An empty array rather than Nothing, so the reply carries an empty operation
                ' list.
                Return objResult.ToArray()
            End If

        Catch ex As Exception
            ' Failures are written to the debug log and the exception log; the caller only
            ' receives Nothing.
            WriteDebug("EXCEPTION" & ex.ToString())
            LogException(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Both PersistCache and the two Retrieve methods build their paths from this folder, so files
    ''' written by one are found by the others. The folder is created on first use.
    ''' </summary>
    Public Function GetCacheFolder() As String
        Dim strFolder As String = IO.Path.Combine(DatabaseUtilities.GetDataDirectory(), "EACache")
        If Not IO.Directory.Exists(strFolder) Then
            IO.Directory.CreateDirectory(strFolder)
        End If
        Return strFolder
    End Function

    ''' <summary>
    ''' Writes the device's ACL and LCL as XML to "&lt;ID&gt; ACL.xml" and "&lt;ID&gt; LCL.xml".
    ''' File.Create truncates existing files, so each ActHello replaces the previous snapshot.
    ''' </summary>
    Public Sub PersistCache(ByVal Device As MfpDevice, ByVal acl As ACL_TYPE, ByVal lcl As LCL_TYPE)
        Dim strFolder As String = GetCacheFolder()

        ' Both files are opened before either is written, so a failure while serializing the ACL
        ' leaves the LCL file already truncated.
        Dim aclStream As Stream = IO.File.Create(Path.Combine(strFolder, Device.ID & " ACL.xml"))
        Dim lclStream As Stream = IO.File.Create(Path.Combine(strFolder, Device.ID & " LCL.xml"))

        Dim aclSerializer As XmlSerializer = New XmlSerializer(GetType(ACL_TYPE))
        aclSerializer.Serialize(aclStream, acl)
        aclSerializer = Nothing
        aclStream.Close()

        Dim lclSerializer As XmlSerializer = New XmlSerializer(GetType(LCL_TYPE))
        lclSerializer.Serialize(lclStream, lcl)
        lclSerializer = Nothing
        lclStream.Close()

    End Sub

    ''' <summary>
    ''' Loads the LCL snapshot written by PersistCache for this device. It returns Nothing when no
    ''' file exists; a file that cannot be deserialized throws to the caller.
    ''' </summary>
    Public Function RetrieveLCLCache(ByVal Device As MfpDevice) As LCL_TYPE
        Dim strFolder As String = GetCacheFolder()
        Dim objLCL As LCL_TYPE = Nothing
        If File.Exists(Path.Combine(strFolder, Device.ID & " LCL.xml")) Then
            Dim lclStream As Stream = File.OpenRead(Path.Combine(strFolder, Device.ID & " LCL.xml"))
            Dim serial As New XmlSerializer(GetType(LCL_TYPE))
            objLCL = CType(serial.Deserialize(lclStream), LCL_TYPE)
            serial = Nothing
            lclStream.Close()
        End If
        Return objLCL
    End Function


    ''' <summary>
    ''' ACL counterpart of RetrieveLCLCache: Nothing when the device has no "&lt;ID&gt; ACL.xml"
    ''' yet, and an exception when the file cannot be deserialized.
    ''' </summary>
    Public Function RetrieveACLCache(ByVal Device As MfpDevice) As ACL_TYPE

        Dim strFolder As String = GetCacheFolder()

        Dim objACL As ACL_TYPE = Nothing

        If File.Exists(Path.Combine(strFolder, Device.ID & " ACL.xml")) Then
            Dim aclStream As Stream = File.OpenRead(Path.Combine(strFolder, Device.ID & " ACL.xml"))
            Dim serial As New XmlSerializer(GetType(ACL_TYPE))
            objACL = CType(serial.Deserialize(aclStream), ACL_TYPE)
            serial = Nothing
            aclStream.Close()
        End If
        Return objACL
    End Function

    Public Shared Function MfpWebApiUrl(ByVal deviceinfo As DEVICE_INFO_TYPE) As String
        ' explictly declare port string
        Dim strPort As String = ""
        ' look for a non-standard port in the request query
        If HttpContext.Current.Request.Headers("X-WA-Port") IsNot Nothing AndAlso HttpContext.Current.Request.Headers("X-WA-Port") <> String.Empty Then
            Dim strXWAPort As String = HttpContext.Current.Request.Headers("X-WA-Port").ToString
            ' Only the text before the first semicolon is used; a header without one is ignored
            ' entirely.
            If strXWAPort.IndexOf(";"c) >= 0 Then
                strPort = ":" & strXWAPort.Split(";"c)(0)
            End If

        End If
        ' compose the mfp webapi url based on devce info and port
        Return "http://" & deviceinfo.network_address & strPort & "/"
    End Function

    ''' <summary>
    ''' The caches are shared by every request thread, so each access holds the list's lock. A get
    ''' returns a copy, as each login sets the copy's permissions for its own group.
    ''' </summary>
    Private Shared Property ACLCache(ByVal DeviceID As String) As ACL_TYPE
        Get
            ' The lookup and the copy both run under the lock, so no writer can replace the entry
            ' while it is being serialized.
            SyncLock mobjACL
                If mobjACL.ContainsKey(DeviceID) Then
                    Return CopyOf(mobjACL(DeviceID))
                End If
                Return Nothing
            End SyncLock
        End Get
        Set(ByVal value As ACL_TYPE)
            ' The setter stores the object it is given, not a copy, and replaces any earlier entry
            ' for the device. The ContainsKey check avoids the exception Add raises on a duplicate
            ' key.
            SyncLock mobjACL
                If mobjACL.ContainsKey(DeviceID) Then
                    mobjACL(DeviceID) = value
                Else
                    mobjACL.Add(DeviceID, value)
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as ACLCache for LCLs: locked access, a copy on get, and insert-or-replace on
    ''' set.
    ''' </summary>
    Private Shared Property LCLCache(ByVal DeviceID As String) As LCL_TYPE
        Get
            SyncLock mobjLCL
                If mobjLCL.ContainsKey(DeviceID) Then
                    Return CopyOf(mobjLCL(DeviceID))
                End If
                Return Nothing
            End SyncLock
        End Get
        Set(ByVal value As LCL_TYPE)
            SyncLock mobjLCL
                If mobjLCL.ContainsKey(DeviceID) Then
                    mobjLCL(DeviceID) = value
                Else
                    mobjLCL.Add(DeviceID, value)
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Deep copy by an XmlSerializer round trip through a memory stream. Only members XmlSerializer
    ''' writes survive, and T must be a type XmlSerializer can handle, or the serializer constructor
    ''' throws.
    ''' </summary>
    Private Shared Function CopyOf(Of T)(ByVal Value As T) As T
        Dim objSerializer As New XmlSerializer(GetType(T))
        Using objStream As New MemoryStream()
            objSerializer.Serialize(objStream, Value)
            ' The stream must be rewound after writing, or Deserialize would start reading at the
            ' end and fail.
            objStream.Position = 0
            Return CType(objSerializer.Deserialize(objStream), T)
        End Using
    End Function

    ''' <summary>
    ''' Builds the EVENT reply for one requested operation. Each requested property name gets this
    ''' service's own URL as its value. If the request carries no properties, the returned complex
    ''' has no sysname and no properties.
    ''' </summary>
    Private Function CreateEventOperations(ByVal objOperation As COMPLEX_DSC_TYPE) As COMPLEX_TYPE
        Dim objComplex As New COMPLEX_TYPE
        Dim objProperties As New List(Of PROPERTY_TYPE)

        If objOperation IsNot Nothing Then
            If objOperation.property IsNot Nothing AndAlso objOperation.property.Length > 0 Then
                objComplex.sysname = "EVENT"
                For Each objProperty In objOperation.property
                    ' All properties share one URL, the absolute URI of the current request.
                    objProperties.Add(CreateEventOperationProperty(objProperty.sysname, HttpContext.Current.Request.Url.AbsoluteUri))
                Next
                objComplex.property = objProperties.ToArray()
            End If
        End If
        Return objComplex
    End Function

    Private Function CreateEventOperationProperty(ByVal Name As String, ByVal URL As String) As PROPERTY_TYPE
        Dim objProperty As New PROPERTY_TYPE
        objProperty.sysname = Name
        objProperty.Value = URL
        Return objProperty
    End Function

    ''' <summary>
    ''' Wraps a single name and value in its own JOBRESULTS complex. SetResult calls this once per
    ''' recognised property, so three properties give three complexes of one property each.
    ''' </summary>
    Private Function CreateJobResultOperation(ByVal Name As String, ByVal Value As String) As COMPLEX_TYPE
        Dim objComplex As New COMPLEX_TYPE
        Dim objProperties As New List(Of PROPERTY_TYPE)
        Dim objProperty As New PROPERTY_TYPE
        objComplex.sysname = "JOBRESULTS"
        objProperty.sysname = Name
        objProperty.Value = Value
        objProperties.Add(objProperty)
        objComplex.property = objProperties.ToArray()
        Return objComplex
    End Function

    ''' <summary>
    ''' Receives job events. A completed event is turned into a job log, saved, and its page counts
    ''' are charged against the user's limits; a started event is only saved. Other details types
    ''' are ignored. Exceptions are logged and not rethrown.
    ''' </summary>
    <WebMethod()>
    <SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-2-1/ActEvent", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Sub ActEvent(<XmlElement("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, _
                          ByVal details As DETAILS_ABSTRACT_BASE_TYPE, _
                          <XmlAttribute("product-family", DataType:="positiveInteger")> _
                          ByVal productfamily As String, _
                          <XmlAttribute("product-version")> _
                          ByVal productversion As String, _
                          <XmlAttribute("operation-version")> _
                          ByVal operationversion As String)

        Try
            WriteDebug("ActEvent")
            If TypeOf (details) Is DETAILS_ON_JOB_COMPLETED_TYPE Then
                WriteDebug("DETAILS_ON_JOB_COMPLETED_TYPE", 1)
                ' CreateJobLogItem returns Nothing when the results are not of the type it
                ' handles, and then nothing is saved or charged.
                Dim objJobLogItem As Data.JobLogItem = CreateJobLogItem(deviceinfo, DirectCast(details, DETAILS_ON_JOB_COMPLETED_TYPE).jobResults)
                If objJobLogItem IsNot Nothing Then
                    Dim objDB As New SqlCeProvider()
                    objDB.SaveJobLog(objJobLogItem)
                    ' Limits are charged only after the log was built and saved, so an event whose
                    ' results give no log item reduces no limit.
                    RecordPageCounts(DirectCast(details, DETAILS_ON_JOB_COMPLETED_TYPE))
                    objDB = Nothing
                End If
            ElseIf TypeOf (details) Is DETAILS_ON_JOB_STARTED_TYPE Then
                ' A started job carries no final page counts, so only the log entry is saved here.
                WriteDebug("DETAILS_ON_JOB_STARTED_TYPE", 1)
                Dim objJobLogItem As Data.JobLogItem = CreateJobLogItem(deviceinfo, DirectCast(details, DETAILS_ON_JOB_STARTED_TYPE).jobResults)
                If objJobLogItem IsNot Nothing Then
                    Dim objDB As New SqlCeProvider()
                    objDB.SaveJobLog(objJobLogItem)
                    objDB = Nothing
                End If
            End If
        Catch ex As Exception
            WriteDebug("EXCEPTION " & ex.ToString())
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Charges print and scan page counts against the job user's limit group. Each page count entry
    ''' leads to one limit reduction, with the category taken from the job's LimitCategory property
    ''' and the colour mode from the entry. Other completed results record nothing.
    ''' </summary>
    Private Sub RecordPageCounts(ByVal details As DETAILS_ON_JOB_COMPLETED_TYPE)
        ' Record pages copied or printed
        If TypeOf (details.jobResults) Is JOB_RESULTS_PRINT_COMPLETED_TYPE Then
            Dim objJobResult As JOB_RESULTS_PRINT_COMPLETED_TYPE = DirectCast(details.jobResults, JOB_RESULTS_PRINT_COMPLETED_TYPE)
            ' Example: a print job with entries for monochrome 10 and fullcolor 2 makes two calls
            ' to the overload below, one for each colour mode.
            For Each objPageCount In objJobResult.resources.pageCounts
                RecordPageCounts(objJobResult.userInfo.accountId, GetPropertyValue(objJobResult.properties, "LimitCategory"), GetPropertyValue(objPageCount.property, "ColorMode"), objPageCount.count)
            Next
            objJobResult = Nothing
        ElseIf TypeOf (details.jobResults) Is JOB_RESULTS_SCAN_COMPLETED_TYPE Then
            Dim objJobResult As JOB_RESULTS_SCAN_COMPLETED_TYPE = DirectCast(details.jobResults, JOB_RESULTS_SCAN_COMPLETED_TYPE)
            For Each objPageCount In objJobResult.resources.pageCounts
                RecordPageCounts(objJobResult.userInfo.accountId, GetPropertyValue(objJobResult.properties, "LimitCategory"), GetPropertyValue(objPageCount.property, "ColorMode"), objPageCount.count)
            Next
            objJobResult = Nothing
        ElseIf TypeOf (details.jobResults) Is JOB_RESULTS_COMPLETED_BASE_TYPE Then
            Dim objJobResult As JOB_RESULTS_COMPLETED_BASE_TYPE = DirectCast(details.jobResults, JOB_RESULTS_COMPLETED_BASE_TYPE)
            ' Not a copy or a scan, don't need to record page counts
            objJobResult = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reduces one limit of the user's limit group by Count pages. The account ID must parse as an
    ''' integer, and the user and limit group must exist; otherwise the method ends with no change.
    ''' Example: "12", "COPY", "grayscale", "3" calls DecrementLimit(group ID, Copy, ColorMode,
    ''' Monochrome, 3).
    ''' </summary>
    Private Sub RecordPageCounts(ByVal AccountId As String, ByVal LimitCategory As String, ByVal ColorMode As String, ByVal Count As String)
        Dim enumLimitType As Data.Limit.LimitTypes
        Dim enumColorType As Data.Limit.ColorTypes

        Dim objUser As Models.User
        Dim objLimitGroup As LimitGroup
        Dim intAccountId As Integer

        ' Account IDs come from GetUserInfo, which stores the numeric user ID as accountId, so a
        ' non-numeric value means the job did not come through that lookup.
        If Integer.TryParse(AccountId, intAccountId) Then
            Dim objDb As New SqlCeProvider()
            objUser = objDb.GetUser(intAccountId)

            ' user not found, could be a new user not in db
            If objUser Is Nothing Then
                Exit Sub
            End If

            ' get limit group of user
            objLimitGroup = objDb.GetLimitGroup(objUser.LimitGroup, False)

            ' limit group not found, so terminate the sub
            If objLimitGroup Is Nothing Then
                Exit Sub
            End If

            objDb = Nothing

            ' translate color mode to enum
            Select Case ColorMode
                ' "auto" is charged as full colour, and "grayscale" is charged as monochrome
                ' further down.
                Case "auto"
                    enumColorType = Data.Limit.ColorTypes.FullColor
                Case "fullcolor"
                    enumColorType = Data.Limit.ColorTypes.FullColor
                Case "triplecolor"
                    enumColorType = Data.Limit.ColorTypes.TripleColor
                Case "dualcolor"
                    enumColorType = Data.Limit.ColorTypes.DualColor
                Case "singlecolor"
                    enumColorType = Data.Limit.ColorTypes.SingleColor
                Case "monochrome"
                    enumColorType = Data.Limit.ColorTypes.Monochrome
                Case "grayscale"
                    enumColorType = Data.Limit.ColorTypes.Monochrome
            End Select

            ' translate LimitCategory to enum
            Select Case LimitCategory.ToLower
                ' The category is lower-cased before matching, so "COPY" and "copy" select the
                ' same limit type.
                Case "copy"
                    enumLimitType = Data.Limit.LimitTypes.Copy
                Case "print"
                    enumLimitType = Data.Limit.LimitTypes.Print
                Case "list_print"
                    enumLimitType = Data.Limit.LimitTypes.LIST_PRINT
                Case "fax_send"
                    enumLimitType = Data.Limit.LimitTypes.FAX_SEND
                Case "fax2_send"
                    enumLimitType = Data.Limit.LimitTypes.FAX2_SEND
                Case "fax3_send"
                    enumLimitType = Data.Limit.LimitTypes.FAX3_SEND
                Case "i_fax_send"
                    enumLimitType = Data.Limit.LimitTypes.I_FAX_SEND
                Case "scanner"
                    enumLimitType = Data.Limit.LimitTypes.SCANNER
                Case "doc_filing_print"
                    enumLimitType = Data.Limit.LimitTypes.DOC_FILING_PRINT
                Case "scan_to_hdd"
                    enumLimitType = Data.Limit.LimitTypes.SCAN_TO_HDD
                ' A job whose category is "none" is not metered, so nothing is reduced.
                Case "none"
                    Exit Sub
            End Select

            ' subtract count from user limit
            objDb = New SqlCeProvider()
            ' Count arrives as text; a non-numeric value makes Convert.ToInt32 throw, and
            ' ActEvent's handler logs it.
            objDb.DecrementLimit(objLimitGroup.ID, enumLimitType, Data.Limit.PropertyTypes.ColorMode, enumColorType, Convert.ToInt32(Count))
            objDb = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Adds a print job's page counts to the log item's ColorCount and MonoCount, adding to the
    ''' values already there. Results other than print leave both counts untouched. Example:
    ''' fullcolor 4, dualcolor 2 and monochrome 10 add 6 to ColorCount and 10 to MonoCount.
    ''' </summary>
    Private Sub SetPageCounts(ByVal JobLog As Data.JobLogItem, ByVal jobresults As JOB_RESULTS_ABSTRACT_COMPLETED_TYPE)

        Dim jobColorType As Models.JobCounter.JobColorTypes = -1
        Dim strColorMode As String = ""
        Dim intCount As Integer = 0

        ' Print job
        If TypeOf (jobresults) Is JOB_RESULTS_PRINT_COMPLETED_TYPE Then
            Dim objJobResult As JOB_RESULTS_PRINT_COMPLETED_TYPE = DirectCast(jobresults, JOB_RESULTS_PRINT_COMPLETED_TYPE)
            ' Each page count adds to the colour or the mono total of the job.
            For Each objPageCount In objJobResult.resources.pageCounts
                ' Every colour mode except monochrome and grayscale counts toward ColorCount;
                ' modes not listed below count toward neither.
                strColorMode = GetPropertyValue(objPageCount.property, "ColorMode")
                ' Integer.Parse throws on a count that is not numeric, and the exception reaches
                ' CreateJobLogItem's caller.
                intCount = Integer.Parse(objPageCount.count)
                ' Reset on every entry so an unlisted colour mode cannot inherit the type chosen
                ' for the previous entry.
                jobColorType = -1

                Select Case strColorMode
                    Case "auto"
                        jobColorType = Models.JobCounter.JobColorTypes.FullColor
                    Case "fullcolor"
                        jobColorType = Models.JobCounter.JobColorTypes.FullColor
                    Case "triplecolor"
                        jobColorType = Models.JobCounter.JobColorTypes.FullColor
                    Case "dualcolor"
                        jobColorType = Models.JobCounter.JobColorTypes.FullColor
                    Case "singlecolor"
                        jobColorType = Models.JobCounter.JobColorTypes.FullColor
                    Case "monochrome"
                        jobColorType = Models.JobCounter.JobColorTypes.Monochrome
                    Case "grayscale"
                        jobColorType = Models.JobCounter.JobColorTypes.Monochrome
                End Select

                ' Zero or negative counts add nothing.
                If intCount > 0 Then
                    Select Case jobColorType
                        Case Models.JobCounter.JobColorTypes.FullColor
                            JobLog.ColorCount += intCount
                        Case Models.JobCounter.JobColorTypes.Monochrome
                            JobLog.MonoCount += intCount
                    End Select
                End If
            Next
            objJobResult = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Authenticates a user at the device. With ExternalAuthority on, it registers the device,
    ''' resolves the user and fills the ByRef outputs: user cache, ACL, LCL and screen. It then
    ''' returns True. A SecurityException from the lookup gives False; any other exception is logged
    ''' and rethrown. With the flag off it returns False and sets no outputs.
    ''' </summary>
    <WebMethod()>
    <SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-2-1/ActAuthenticate", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function ActAuthenticate(<XmlElement("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, _
                                        ByVal authUserInfo As AUTH_USER_INFO_TYPE, _
                                        <XmlAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, _
                                        <XmlAttribute("product-version")> ByVal productversion As String, _
                                        <XmlAttribute("operation-version")> ByVal operationversion As String, _
                                        ByRef userInfo As USER_INFO_CACHE_TYPE, _
                                        ByRef acl As ACL_ABSTRACT_TYPE, _
                                        ByRef lcl As LCL_ABSTRACT_TYPE, _
                                        ByRef screen As SCREEN_ABSTRACT_TYPE) As <XmlElement("result")> Boolean

        WriteDebug("ActAuthenticate")

        If IsAppEnabled("ExternalAuthority") Then
            WriteDebug("EA Plugin is enabled", 1)

            Try
                Dim objDevice As MfpDevice
                ' Registration supplies the device ID under which the ACL and LCL caches are
                ' looked up below.
                objDevice = RegisterDevice(deviceinfo)

                ' get the ldap user info
                Dim objUserInfo As ExtendedUserInfo

                WriteDebug("GetUserInfo", 1)
                Try
                    ' This overload does not check authResult. Rejections come from the LDAP bind
                    ' or search, or from a card that matches no user, all of which raise
                    ' SecurityException.
                    objUserInfo = GetUserInfo(authUserInfo)
                    WriteDebug("GetUserInfo OK", 2)
                Catch ex As System.Security.SecurityException
                    WriteDebug("GetUserInfo failed", 2)
                    Return False
                End Try

                ' From here the lookup has succeeded, so objUserInfo is assigned.
                WriteDebug(String.Format("User: {0}", objUserInfo.LoginName), 2)

                ' save the user cache info
                userInfo = objUserInfo.UserInfo

                ' With no authority group, GetDefaultFeatureACL allows every setting and
                ' sub-feature in the cached ACL; otherwise the group's own permissions are
                ' applied. Both need an ACL cached from ActHello and throw if none exists.
                If objUserInfo.AuthorityGroup = String.Empty Then
                    WriteDebug("Authority Group not specified, using default.", 3)
                    ' use default if role is not defined
                    acl = GetDefaultFeatureACL(objDevice)
                Else
                    WriteDebug(String.Format("Authority Group: {0}", objUserInfo.AuthorityGroup), 3)
                    acl = GetCustomGroupACL(objDevice, objUserInfo.AuthorityGroup)
                    If acl Is Nothing Then
                        WriteDebug(String.Format("Authority Group: {0} not found.", objUserInfo.AuthorityGroup), 3)
                    End If
                End If

                If objUserInfo.LimitGroup = String.Empty Then
                    WriteDebug("Limit Group not specified, using default", 3)
                    ' With no limit group the LCL defaults to "no_limit" and carries no per-limit
                    ' values.
                    lcl = GetDefaultLCL(objDevice)
                Else
                    WriteDebug(String.Format("Limit Group: {0}", objUserInfo.LimitGroup), 3)
                    ' An unknown limit group name also falls back to the default LCL inside
                    ' GetCustomGroupLCL.
                    lcl = GetCustomGroupLCL(objDevice, objUserInfo.LimitGroup)
                    If lcl Is Nothing Then
                        WriteDebug(String.Format("Limit Group: {0} not found.", objUserInfo.LimitGroup), 3)
                    End If
                End If

                WriteDebug("ActAuthentication succeeded.", 2)

                ' Every successful login gets the same screen, the system default main mode with
                ' an empty sub mode.
                screen = GetScreenInfoType()

                Return True

            Catch ex As Exception
                ' Logged before being rethrown, so the device receives a fault while the log keeps
                ' the details.
                WriteDebug("EXCEPTION: " & ex.ToString())
                LogException(ex)
                Throw ex
            End Try

        Else

            WriteDebug("EA Plugin is NOT enabled", 1)

        End If


        Return False

    End Function


    ''' <summary>
    ''' Registers or updates the device through OsaController. The fixed model prefix is removed
    ''' from the model name and the serial number is passed through MfpDevice.FixSharpSerialNumber.
    ''' CreateJobLogItem normalises both values the same way. Location is copied onto the returned
    ''' object after registration.
    ''' </summary>
    Private Function RegisterDevice(ByVal deviceinfo As DEVICE_INFO_TYPE) As MfpDevice
        Dim objDevice As MfpDevice
        Dim objMfp As New OsaController()
        objDevice = objMfp.RegisterDevice("Sharp", deviceinfo.modelname.Replace("SHARP ", ""), MfpDevice.FixSharpSerialNumber("Sharp", deviceinfo.modelname, deviceinfo.serialnumber), deviceinfo.network_address, deviceinfo.mac_address, -1)
        objMfp = Nothing
        objDevice.Location = deviceinfo.location
        Return objDevice
    End Function

    ''' <summary>
    ''' Same flow as ActAuthenticate for a device that has already checked the user against LDAP.
    ''' The overload of GetUserInfo used here rejects any authResult other than "1". Unlike
    ''' ActAuthenticate, every other exception is logged and swallowed, so the method returns False
    ''' instead of a fault.
    ''' </summary>
    <WebMethod()>
    <SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-2-1/ActLDAPAuthResult", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function ActLDAPAuthResult(<XmlElement("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, _
                                        ByVal authUserInfo As AUTH_USER_INFO_LDAP_TYPE, _
                                        <XmlAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, _
                                        <XmlAttribute("product-version")> ByVal productversion As String, _
                                        <XmlAttribute("operation-version")> ByVal operationversion As String, _
                                        ByRef userInfo As USER_INFO_CACHE_TYPE, _
                                        ByRef acl As ACL_ABSTRACT_TYPE, _
                                        ByRef lcl As LCL_ABSTRACT_TYPE, _
                                        ByRef screen As SCREEN_ABSTRACT_TYPE) As <XmlElement("result")> Boolean

        WriteDebug("ActLDAPAuthResult")

        ' return true if ext auth is enabled
        ' return false if ext auth is not enabled
        If IsAppEnabled("ExternalAuthority") Then

            WriteDebug("EA is enabled", 1)

            ' The outer Try handles all failures except a rejected login, which the inner Try
            ' turns into an immediate False.
            Try
                Dim objDevice As MfpDevice
                ' get the authority and limit group of the user
                Dim objLdapUser As ExtendedUserInfo

                objDevice = RegisterDevice(deviceinfo)

                Try
                    ' Raises SecurityException before any lookup when the device reports a failed
                    ' LDAP result.
                    objLdapUser = GetUserInfo(authUserInfo)
                    WriteDebug("GetUserInfo succeeded", 1)
                Catch ex As System.Security.SecurityException
                    WriteDebug("GetUserInfo failed", 1)
                    Return False
                End Try

                ' save the user cache info
                userInfo = objLdapUser.UserInfo

                WriteDebug(String.Format("User: {0}", objLdapUser.LoginName), 2)

                ' read customizations
                If objLdapUser.AuthorityGroup = String.Empty Then
                    WriteDebug("Authority group not specified, using default", 3)
                    acl = GetDefaultFeatureACL(objDevice)
                Else
                    WriteDebug(String.Format("Authority group: {0}", objLdapUser.AuthorityGroup), 3)
                    acl = GetCustomGroupACL(objDevice, objLdapUser.AuthorityGroup)
                    If acl Is Nothing Then
                        WriteDebug(String.Format("Authority group: {0} not found", objLdapUser.AuthorityGroup), 3)
                    End If
                End If

                If objLdapUser.LimitGroup = String.Empty Then
                    WriteDebug("Limit group not specified, using default", 3)
                    lcl = GetDefaultLCL(objDevice)
                Else
                    WriteDebug(String.Format("Limit group: {0}", objLdapUser.LimitGroup), 3)
                    lcl = GetCustomGroupLCL(objDevice, objLdapUser.LimitGroup)
                    If lcl Is Nothing Then
                        WriteDebug(String.Format("Limit group: {0} not found", objLdapUser.LimitGroup), 3)
                    End If
                End If


                ' Outputs are assigned in the same order as in ActAuthenticate: user cache, ACL,
                ' LCL, then screen.
                screen = GetScreenInfoType()

                WriteDebug("ActLDAPAuthResult succeeded", 0)

                Return True
            Catch ex As Exception
                WriteDebug("EXCEPTION: " & ex.ToString())
                LogException(ex)
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the LCL for a job about to run. With ExternalAuthority on, the user is found by the
    ''' numeric accountId from GetUserInfo, and the LCL comes from the user's stored limit group or
    ''' the default. With the flag off it returns GetNullLCL. On error it logs and returns Nothing.
    ''' </summary>
    <WebMethod()>
    <SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-2-1/ActAuthorize", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function ActAuthorize(<XmlElement("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, _
                                    ByVal jobId As String, _
                                    ByVal jobMode As String, _
                                    ByVal userInfo As USER_INFO_TYPE, _
                                    <XmlAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, _
                                    <XmlAttribute("product-version")> ByVal productversion As String, _
                                    <XmlAttribute("operation-version")> ByVal operationversion As String) _
                                    As <XmlElement("lcl")> LCL_ABSTRACT_TYPE

        WriteDebug("ActAuthorize")

        If IsAppEnabled("ExternalAuthority") Then
            WriteDebug("EA Plugin is enabled", 1)
            Try
                Dim objDevice As MfpDevice
                Dim objDb As SqlCeProvider
                Dim objUser As Models.User

                ' The device must be registered because the cached LCL is looked up by its ID.
                objDevice = RegisterDevice(deviceinfo)
                Dim objUserInfo As New USER_INFO_CACHE_TYPE

                objUser = New Models.User()
                objDb = New SqlCeProvider()
                ' A non-numeric accountId makes Convert.ToInt32 throw, and a user that is not
                ' found leaves objUser Nothing so the next line throws. Both end in the catch
                ' below.
                objUser = objDb.GetUser(Convert.ToInt32(userInfo.accountId))
                objUserInfo.accountId = objUser.ID.ToString()

                objDb = Nothing

                ' limit group not specified? 
                If objUser.LimitGroup = String.Empty Then

                    ' The limit group comes from the user row saved at login, not from a new
                    ' directory lookup.
                    WriteDebug("Limit group not specified, using default", 2)
                    ' use default if lc role is not defined
                    Return GetDefaultLCL(objDevice)

                Else
                    ' get limit group customization
                    WriteDebug(String.Format("Limit Group {0}", objUser.LimitGroup), 2)
                    Return GetCustomGroupLCL(objDevice, objUser.LimitGroup)

                End If

            Catch ex As Exception
                WriteDebug("EXCEPTION: " & ex.ToString())
                LogException(ex)
            End Try
        Else
            WriteDebug("EA Plugin is NOT enabled", 1)
            ' With the flag off the LCL default is "limit", whereas the LCLs built with the flag
            ' on use "no_limit".
            Return GetNullLCL()
        End If
        ' Reached only after an exception, since both branches of the Try return.
        Return Nothing
    End Function

    ''' <summary>
    ''' Receives batches of completed jobs. With JobCounter off it returns an empty list and ignores
    ''' the jobs. Otherwise each job becomes a saved log entry, without the limit reductions
    ''' ActEvent makes. The operations reply comes from SetResult.
    ''' </summary>
    <WebMethod()>
    <SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-2-1/ActNotifyJobResults", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function ActNotifyJobResults(<XmlElement("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, _
                                             <XmlArrayItem("complex", IsNullable:=False)> ByVal operation() As COMPLEX_DSC_TYPE, _
                                             <XmlArrayItem("jobResults", IsNullable:=False)> ByVal executedJobs() As JOB_RESULTS_ABSTRACT_COMPLETED_TYPE, _
                                             ByVal moreResults As Boolean, _
                                             <XmlAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, _
                                             <XmlAttribute("product-version")> ByVal productversion As String, _
                                             <XmlAttribute("operation-version")> ByVal operationversion As String, _
                                             ByRef screen As SCREEN_APP_TYPE) _
                                             As <XmlArray("operation"), XmlArrayItem("complex", IsNullable:=False)> COMPLEX_TYPE()

        Dim objJobLogItem As Data.JobLogItem

        ' Not enabled? Return empty collection
        If Not IsAppEnabled("JobCounter") Then
            ' No job is read or saved when the flag is off.
            Return New List(Of COMPLEX_TYPE)().ToArray()
        End If

        Try
            ' Jobs are saved one at a time, so when a later job fails, the earlier ones stay saved
            ' and the method returns Nothing.
            For Each JobInfo In executedJobs
                objJobLogItem = CreateJobLogItem(deviceinfo, JobInfo)
                If objJobLogItem IsNot Nothing Then
                    Dim objDB As New SqlCeProvider()
                    objDB.SaveJobLog(objJobLogItem)
                    objDB = Nothing
                End If
            Next

            ' The screen output is always cleared.
            screen = Nothing

            Return SetResult(operation).ToArray()

        Catch ex As Exception
            LogException(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Turns the operations the device requested into the reply list. EVENT gives one event
    ''' complex. Under JOBRESULTS, each recognised property gives its own complex with a fixed
    ''' value: url = this service, interval 1, reqtype undelivered, num 1000, direction new.
    ''' Example: url, num and foo give two complexes.
    ''' </summary>
    Private Function SetResult(ByVal operation() As COMPLEX_DSC_TYPE) As List(Of COMPLEX_TYPE)
        ' return SUCCESS (we are not actually checking right now)
        Dim objOperations As New List(Of COMPLEX_TYPE)

        ' An omitted operation list gives an empty reply rather than an error.
        If operation Is Nothing Then
            Return objOperations
        End If

        For Each objOperation In operation
            ' The operation sysname must match exactly, while property names below are compared in
            ' lower case, so "reqType" and "REQTYPE" both match "reqtype".
            If objOperation.sysname = "EVENT" Then
                ' External authority requires event service 
                objOperations.Add(CreateEventOperations(objOperation))

            End If

            ' Job Counter requires JOBRESULTS
            If objOperation.sysname = "JOBRESULTS" Then
                ' Property names not listed below produce no reply entry.
                For Each objProperty In objOperation.property
                    Select Case objProperty.sysname.ToLower
                        Case "url"
                            objOperations.Add(CreateJobResultOperation(objProperty.sysname, HttpContext.Current.Request.Url.AbsoluteUri))
                        Case "interval"
                            objOperations.Add(CreateJobResultOperation(objProperty.sysname, "1"))
                        Case "reqtype"
                            objOperations.Add(CreateJobResultOperation(objProperty.sysname, "undelivered"))
                        Case "num"
                            objOperations.Add(CreateJobResultOperation(objProperty.sysname, "1000"))
                        Case "direction"
                            objOperations.Add(CreateJobResultOperation(objProperty.sysname, "new"))
                    End Select
                Next
            End If
        Next
        Return objOperations
    End Function

    ''' <summary>
    ''' Keep-alive call. It returns the same operation reply as ActHello when either app flag is on,
    ''' but registers no device, refreshes no cache and always clears the extensions output.
    ''' </summary>
    <WebMethod()>
    <SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-2-1/ActAlive", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function ActAlive(<XmlElement("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, _
                              <XmlArrayItem("complex", IsNullable:=False)> ByVal operation() As COMPLEX_DSC_TYPE, _
                              <XmlAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, _
                              <XmlAttribute("product-version")> ByVal productversion As String, _
                              <XmlAttribute("operation-version")> ByVal operationversion As String, _
                              <XmlArrayItem("authExtension", IsNullable:=False)> ByRef setExtensions() As AUTH_EXTENSION_TYPE) _
                              As <XmlArray("operation"), XmlArrayItem("complex", IsNullable:=False)> COMPLEX_TYPE()

        setExtensions = Nothing

        If IsAppEnabled("ExternalAuthority") OrElse IsAppEnabled("JobCounter") Then
            Return SetResult(operation).ToArray()
        Else
            Dim objResult As New List(Of COMPLEX_TYPE)
            Return objResult.ToArray()
        End If

    End Function
    ''' <summary>
    ''' Settings looked up through GetConfigItem; each member has its own appSettings key and
    ''' default value there.
    ''' </summary>
    Public Enum ConfigItems
        LDAP_SERVER
        LDAP_SEARCH_ROOT
        LDAP_BINDING_USER
        LDAP_BINDING_PASSWORD
        ACCOUNT_NAME_ATTRIBUTE
        DISPLAY_NAME_ATTRIBUTE
        EMAIL_ATTRIBUTE
        CARD_ID_ATTRIBUTE
        AUTHORITY_GROUP_ATTRIBUTE
        LIMIT_GROUP_ATTRIBUTE
        USE_JUMPCLOUD_ATTRIBUTE
        JUMPCLOUD_API_KEY
        JUMPCLOUD_URL
        EA_DEBUG
    End Enum

    ''' <summary>
    ''' Reads the appSettings value for an item, falling back to a built-in default when the key is
    ''' missing or empty. Example: with no "attribute-email" key, EMAIL_ATTRIBUTE gives "mail".
    ''' Shared so that the Shared GetJumpcloudResult can call it.
    ''' </summary>
    Public Shared Function GetConfigItem(ByVal Item As ConfigItems) As String
        Dim strDefaultValue As String = ""
        Dim strConfigKey As String = ""

        Select Case Item
            Case ConfigItems.EMAIL_ATTRIBUTE
                strDefaultValue = "mail"
                strConfigKey = "attribute-email"
            Case ConfigItems.DISPLAY_NAME_ATTRIBUTE
                strDefaultValue = "displayName"
                strConfigKey = "attribute-displayname"
            Case ConfigItems.ACCOUNT_NAME_ATTRIBUTE
                strDefaultValue = "sAMAccountName"
                strConfigKey = "attribute-accountname"
            Case ConfigItems.AUTHORITY_GROUP_ATTRIBUTE
                strDefaultValue = "physicalDeliveryOfficeName"
                strConfigKey = "attribute-authoritygroup"
            Case ConfigItems.CARD_ID_ATTRIBUTE
                strDefaultValue = "pager"
                strConfigKey = "attribute-cardid"
            Case ConfigItems.LIMIT_GROUP_ATTRIBUTE
                strDefaultValue = "wWWHomePage"
                strConfigKey = "attribute-limitgroup"
            Case ConfigItems.LDAP_SEARCH_ROOT
                strDefaultValue = ""
                strConfigKey = "ldap-search-root"
            Case ConfigItems.LDAP_SERVER
                strDefaultValue = ""
                strConfigKey = "ldap-server"
            Case ConfigItems.LDAP_BINDING_USER
                strDefaultValue = ""
                strConfigKey = "ldap-binding-user"
            Case ConfigItems.LDAP_BINDING_PASSWORD
                strDefaultValue = ""
                strConfigKey = "ldap-binding-password"
            Case ConfigItems.USE_JUMPCLOUD_ATTRIBUTE
                strDefaultValue = "False"
                strConfigKey = "use-jumpcloud"
            Case ConfigItems.JUMPCLOUD_API_KEY
                strDefaultValue = ""
                strConfigKey = "jumpcloud-api-key"
            Case ConfigItems.JUMPCLOUD_URL
                strDefaultValue = "https://console.jumpcloud.com"
                strConfigKey = "jumpcloud-url"
            Case ConfigItems.EA_DEBUG
                strDefaultValue = "False"
                strConfigKey = "ea-debug"
        End Select

        Dim strValue As String

        ' An item with no key in the Select above keeps an empty key, and the config lookup is
        ' skipped.
        If strConfigKey = String.Empty Then
            strValue = ""
        Else
            strValue = ConfigurationManager.AppSettings.Item(strConfigKey)
        End If

        ' In Visual Basic a Nothing string compares equal to String.Empty, so a missing key and an
        ' empty value both take the default.
        If strValue = String.Empty Then
            strValue = strDefaultValue
        End If

        Return strValue

    End Function


    ''' <summary>
    ''' Accepts the user only when the device reports authResult "1"; any other value raises
    ''' SecurityException, which ActLDAPAuthResult turns into False.
    ''' </summary>
    Public Function GetUserInfo(ByVal AuthUserInfo As AUTH_USER_INFO_LDAP_TYPE) As ExtendedUserInfo
        If AuthUserInfo.authResult = "1" Then
            Return GetUserInfo(AuthUserInfo.authType, AuthUserInfo.metadata)
        End If
        Throw New System.Security.SecurityException()
    End Function

    ''' <summary>
    ''' Passes through without an authResult check, since ActAuthenticate's input has to be verified
    ''' by the lookup itself.
    ''' </summary>
    Public Function GetUserInfo(ByVal AuthUserInfo As AUTH_USER_INFO_TYPE) As ExtendedUserInfo
        Return GetUserInfo(AuthUserInfo.authType, AuthUserInfo.metadata)
    End Function

    ''' <summary>
    ''' Resolves a login to names, email and groups according to AuthType: remote, walk_up or
    ''' card_hid. Then every resolved login, reserved names included, is saved to the user table.
    ''' The saved row's numeric ID becomes accountId, the value ActAuthorize and RecordPageCounts
    ''' later parse. A rejected login raises SecurityException before anything is saved.
    ''' </summary>
    Public Function GetUserInfo(ByVal AuthType As String, ByVal metadata() As PROPERTY_TYPE) As ExtendedUserInfo
        Dim objLogin As New ExtendedUserInfo
        Dim objSearchResult As SearchResponse

        WriteDebug("GetUserInfo", 4)

        ' Setting cacheSpecified follows the XmlSerializer convention for optional value fields;
        ' without it the cache flag would be left out of the response.
        objLogin.UserInfo.cache = True
        objLogin.UserInfo.cacheSpecified = True

        Dim blnUseJumpcloud As Boolean

        ' Only "true" or "false", in any case, parse; any other text or an empty value counts as
        ' False.
        If Not Boolean.TryParse(GetConfigItem(ConfigItems.USE_JUMPCLOUD_ATTRIBUTE), blnUseJumpcloud) Then
            blnUseJumpcloud = False
        End If

        WriteDebug(String.Format("Use Jumpcloud: {0}", blnUseJumpcloud), 5)
        WriteDebug(String.Format("Auth Type: {0}", AuthType), 5)

        Select Case AuthType
            ' Remote logins get no password from the device. The login name alone is looked up
            ' under the configured binding account, and an empty name is treated as "remote".
            Case SettingsConstant.AuthMethodType.REMOTE

                ' do not care about the authentication result
                ' remote logins
                objLogin.LoginName = GetPropertyValue(metadata, SettingsConstant.UserInfo.LOGIN_NAME)
                If String.IsNullOrEmpty(objLogin.LoginName) Then
                    objLogin.LoginName = "remote"
                End If
                WriteDebug(String.Format("Login name: {0}", objLogin.LoginName), 5)
                ' Compared in lower case, so "Admin" is reserved too. Reserved names skip the
                ' directory and get empty groups, which leads to the default ACL and LCL.
                Select Case objLogin.LoginName.ToLower
                    Case "user unknown", "blankuser", "other", "service", "invalid", _
                         "system", "admin", "users", "vendor", "vendor2", "servicefss", _
                         "other2", "remote"
                        objLogin.DisplayName = objLogin.LoginName
                        objLogin.Email = ""
                        objLogin.AuthorityGroup = ""
                        objLogin.LimitGroup = ""
                    Case Else
                        objSearchResult = Nothing

                        WriteDebug("Get User Attributes (LDAP)", 5)
                        ' The filter is the account-name attribute equal to the escaped login
                        ' name. Example: default attribute and login "ab(c" give
                        ' "sAMAccountName=ab\28c".
                        objSearchResult = GetUserAttributesByLDAP(GetConfigItem(ConfigItems.LDAP_BINDING_USER), GetConfigItem(ConfigItems.LDAP_BINDING_PASSWORD), GetConfigItem(ConfigItems.ACCOUNT_NAME_ATTRIBUTE) & "=" & EscapeLdapFilterValue(objLogin.LoginName))
                        If objSearchResult Is Nothing Then
                            WriteDebug("GetUserAttributesByLDAP: No result", 6)
                        Else
                            WriteDebug("GetUserAttributesByLDAP: Got result", 6)
                        End If
                        ' GetUserAttributesByLDAP throws unless it found at least one entry, so
                        ' Entries(0) exists; when several entries match, only the first is used.
                        objLogin.DisplayName = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.DISPLAY_NAME_ATTRIBUTE))
                        objLogin.Email = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.EMAIL_ATTRIBUTE))
                        ' With use-jumpcloud on, the groups come from the web API. Display name
                        ' and email are read from LDAP first and are overwritten when the API
                        ' returns a user.
                        If blnUseJumpcloud Then
                            WriteDebug("GetJumpcloudAttributes", 6)
                            GetJumpcloudAttributes(objLogin.LoginName, objLogin)
                        Else
                            WriteDebug("GetLDAPPropertyValue", 6)
                            objLogin.AuthorityGroup = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.AUTHORITY_GROUP_ATTRIBUTE))
                            objLogin.LimitGroup = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.LIMIT_GROUP_ATTRIBUTE))
                        End If
                        ' Falls back to the account name when the directory has no display name.
                        If objLogin.DisplayName = String.Empty Then objLogin.DisplayName = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.ACCOUNT_NAME_ATTRIBUTE))
                        WriteDebug(String.Format("Display Name {0}, Email {1}, Authority Group {2}, Limit Group {3}", objLogin.DisplayName, objLogin.Email, objLogin.AuthorityGroup, objLogin.LimitGroup), 6)
                End Select

            ' Walk-up logins bind to LDAP with the user's own name and password, so the bind
            ' checks the password. A failed bind or an empty result becomes SecurityException.
            Case SettingsConstant.AuthMethodType.WALK_UP
                objLogin.LoginName = GetPropertyValue(metadata, SettingsConstant.UserInfo.LOGIN_NAME)
                Dim strPassword As String = GetPropertyValue(metadata, SettingsConstant.UserInfo.PASSWORD)
                WriteDebug(String.Format("Login name: {0}", objLogin.LoginName), 5)

                ' The reserved list here omits "remote", so a walk-up login named "remote" goes to
                ' the directory.
                Select Case objLogin.LoginName.ToLower
                    Case "user unknown", "blankuser", "other", "service", "invalid", _
                         "system", "admin", "users", "vendor", "vendor2", "servicefss", _
                         "other2"
                        objLogin.DisplayName = objLogin.LoginName
                        objLogin.Email = ""
                        objLogin.AuthorityGroup = ""
                        objLogin.LimitGroup = ""
                    Case Else
                        objSearchResult = Nothing
                        WriteDebug("Get User Attributes (LDAP)", 5)
                        objSearchResult = GetUserAttributesByLDAP(objLogin.LoginName, strPassword, GetConfigItem(ConfigItems.ACCOUNT_NAME_ATTRIBUTE) & "=" & EscapeLdapFilterValue(objLogin.LoginName))
                        If objSearchResult Is Nothing Then
                            WriteDebug("GetUserAttributesByLDAP: No result", 6)
                        Else
                            WriteDebug("GetUserAttributesByLDAP: Got result", 6)
                        End If
                        objLogin.DisplayName = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.DISPLAY_NAME_ATTRIBUTE))
                        objLogin.Email = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.EMAIL_ATTRIBUTE))
                        If blnUseJumpcloud Then
                            WriteDebug("GetJumpcloudAttributes", 6)
                            GetJumpcloudAttributes(objLogin.LoginName, objLogin)
                        Else
                            WriteDebug("GetLDAPPropertyValue", 6)
                            objLogin.AuthorityGroup = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.AUTHORITY_GROUP_ATTRIBUTE))
                            objLogin.LimitGroup = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.LIMIT_GROUP_ATTRIBUTE))
                        End If
                        If objLogin.DisplayName = String.Empty Then objLogin.DisplayName = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.ACCOUNT_NAME_ATTRIBUTE))
                        WriteDebug(String.Format("Display Name {0}, Email {1}, Authority Group {2}, Limit Group {3}", objLogin.DisplayName, objLogin.Email, objLogin.AuthorityGroup, objLogin.LimitGroup), 6)
                End Select

            ' Card logins carry the card value base64-encoded. Example: "MTIzNDU=" decodes to the
            ' card text "12345". Text that is not valid base64 makes Convert.FromBase64String
            ' throw.
            Case SettingsConstant.AuthMethodType.HID
                Dim strCardId As String = GetPropertyValue(metadata, SettingsConstant.UserInfo.CARD)

                ' decode the base64 card id
                strCardId = Encoding.UTF8.GetString(Convert.FromBase64String(strCardId))

                WriteDebug(String.Format("Card value: {0}", strCardId), 5)

                ' The Jumpcloud path takes every field, including both groups, from the user whose
                ' cardid attribute matches; no match raises SecurityException.
                If blnUseJumpcloud Then
                    WriteDebug("Using Jumpcloud", 5)
                    Dim objJumpcloudUser As JumpcloudUser = GetJumpcloudUserByCardId(strCardId)

                    If objJumpcloudUser Is Nothing Then
                        WriteDebug("User for card not found", 5)
                        Throw New System.Security.SecurityException()
                    Else
                        WriteDebug(String.Format("User for card found: {0}", objJumpcloudUser.username), 5)
                    End If

                    objLogin.LoginName = objJumpcloudUser.username
                    ' The display name is first name, a space, then last name.
                    objLogin.DisplayName = String.Format("{0} {1}", objJumpcloudUser.firstname, objJumpcloudUser.lastname)
                    objLogin.Email = objJumpcloudUser.email

                    objLogin.AuthorityGroup = objJumpcloudUser.GetAttribute("AuthorityGroup")
                    objLogin.LimitGroup = objJumpcloudUser.GetAttribute("LimitGroup")

                Else
                    ' The LDAP path searches the configured card-ID attribute, "pager" by default,
                    ' under the binding account and takes the login name from the account-name
                    ' attribute of the first entry.
                    objSearchResult = Nothing
                    WriteDebug("Using LDAP", 5)
                    objSearchResult = GetUserAttributesByLDAP(GetConfigItem(ConfigItems.LDAP_BINDING_USER), GetConfigItem(ConfigItems.LDAP_BINDING_PASSWORD), GetConfigItem(ConfigItems.CARD_ID_ATTRIBUTE) & "=" & EscapeLdapFilterValue(strCardId))
                    If objSearchResult Is Nothing Then
                        WriteDebug("GetUserAttributesByLDAP: no response", 6)
                    End If
                    objLogin.LoginName = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.ACCOUNT_NAME_ATTRIBUTE))
                    objLogin.DisplayName = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.DISPLAY_NAME_ATTRIBUTE))
                    objLogin.Email = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.EMAIL_ATTRIBUTE))
                    objLogin.AuthorityGroup = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.AUTHORITY_GROUP_ATTRIBUTE))
                    objLogin.LimitGroup = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.LIMIT_GROUP_ATTRIBUTE))
                    If objLogin.DisplayName = String.Empty Then objLogin.DisplayName = GetLDAPPropertyValue(objSearchResult.Entries(0), GetConfigItem(ConfigItems.ACCOUNT_NAME_ATTRIBUTE))
                End If
                WriteDebug(String.Format("Display Name {0}, Email {1}, Authority Group {2}, Limit Group {3}", objLogin.DisplayName, objLogin.Email, objLogin.AuthorityGroup, objLogin.LimitGroup), 6)
        End Select
        ' These three properties are returned to the device in UserInfo; ActEvent and
        ' CreateJobLogItem later read LoginName and DisplayName from job metadata under the same
        ' sysnames.
        objLogin.UserInfo.metadata = New PROPERTY_TYPE() {CreateProperty(SettingsConstant.UserInfo.LOGIN_NAME, objLogin.LoginName), _
                                                          CreateProperty(SettingsConstant.UserInfo.DISPLAY_NAME, objLogin.DisplayName), _
                                                          CreateProperty(SettingsConstant.UserInfo.EMAIL_ADDRESS, objLogin.Email)}

        Dim objDb As SqlCeProvider
        Dim objUser As Models.User
        objDb = New SqlCeProvider()

        objUser = New Models.User()
        objUser.Username = objLogin.LoginName
        objUser.LimitGroup = objLogin.LimitGroup
        objUser.AuthorityGroup = objLogin.AuthorityGroup

        ' SaveUser returns the row's ID, which becomes the accountId sent to the device and is
        ' later parsed back into an integer by ActAuthorize and RecordPageCounts.
        objUser.ID = objDb.SaveUser(objUser, True)
        objDb.UpdateUserLoginDate(objLogin.LoginName)
        objLogin.UserInfo.accountId = objUser.ID.ToString()
        objDb = Nothing

        Return objLogin
    End Function

    ''' <summary>
    ''' Escapes a value for use inside an LDAP search filter. Backslash, asterisk, both parentheses
    ''' and NUL become a backslash plus two hex digits, and all other characters pass unchanged.
    ''' Example: "a*b" becomes "a\2ab". Nothing gives an empty string.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal Value As String) As String
        If Value Is Nothing Then
            Return ""
        End If
        Dim objBuilder As New StringBuilder()
        ' Characters are handled one at a time, so an escape added for one character is never
        ' escaped again.
        For Each chrValue As Char In Value
            Select Case chrValue
                Case "\"c
                    objBuilder.Append("\5c")
                Case "*"c
                    objBuilder.Append("\2a")
                Case "("c
                    objBuilder.Append("\28")
                Case ")"c
                    objBuilder.Append("\29")
                Case ChrW(0)
                    objBuilder.Append("\00")
                Case Else
                    objBuilder.Append(chrValue)
            End Select
        Next
        Return objBuilder.ToString()
    End Function

    ''' <summary>
    ''' Binds to the configured LDAP server with the given credentials and runs a subtree search
    ''' from the configured root. A failed bind, an error response, an empty result or a swallowed
    ''' exception all end as SecurityException. The caller therefore gets either at least one entry
    ''' or that exception.
    ''' </summary>
    Private Function GetUserAttributesByLDAP(ByVal BindingUserName As String, ByVal BindingPassword As String, ByVal LdapFilter As String) As SearchResponse
        Dim connection As LdapConnection
        Dim objResponse As SearchResponse = Nothing

        ' Port 389 with a fully qualified host name and connection-oriented transport, the last
        ' two flags of LdapDirectoryIdentifier.
        connection = New LdapConnection(New LdapDirectoryIdentifier(GetConfigItem(ConfigItems.LDAP_SERVER), 389, True, False), New Net.NetworkCredential(BindingUserName, BindingPassword))

        connection.AuthType = AuthType.Basic
        ' With AutoBind the connection binds on the first SendRequest, so bind failures surface
        ' from the search call below.
        connection.AutoBind = True
        connection.SessionOptions.ProtocolVersion = 3

        Try
            objResponse = DirectCast(connection.SendRequest(New SearchRequest(GetConfigItem(ConfigItems.LDAP_SEARCH_ROOT), LdapFilter, SearchScope.Subtree)), SearchResponse)
        Catch ex As Exception
            ' Only this credential message is rethrown at once; any other exception leaves
            ' objResponse Nothing, which the next check also turns into SecurityException.
            If ex.Message.StartsWith("Logon failure: unknown user name or bad password") Then
                Throw New System.Security.SecurityException
            End If
        End Try

        ' A result code of 0 is success; any other code, or no entries, is treated like a rejected
        ' login.
        If objResponse Is Nothing OrElse objResponse.Entries.Count = 0 OrElse CInt(objResponse.ResultCode) <> 0 Then
            Throw New System.Security.SecurityException
        End If

        Return objResponse

    End Function

    ''' <summary>
    ''' Returns the value of the first property whose sysname matches exactly, case included. A
    ''' Nothing array gives "", but an array without the name gives Nothing from FirstOrDefault;
    ''' both compare equal to String.Empty in Visual Basic.
    ''' </summary>
    Private Function GetPropertyValue(ByVal metadata() As PROPERTY_TYPE, ByVal Name As String) As String
        If metadata Is Nothing Then
            Return ""
        Else
            Return (From Prop In metadata Where Prop.sysname = Name Select Prop.Value).FirstOrDefault()
        End If
    End Function


    ''' <summary>
    ''' Returns the first value of the named attribute as text, or "" when the entry lacks the
    ''' attribute or it has no values.
    ''' </summary>
    Private Function GetLDAPPropertyValue(ByVal objSearchResult As SearchResultEntry, ByVal PropertyName As String) As String
        If objSearchResult.Attributes(PropertyName) Is Nothing OrElse objSearchResult.Attributes(PropertyName).Count = 0 Then
            Return ""
        End If
        Return objSearchResult.Attributes(PropertyName).Item(0).ToString()
    End Function

    Private Function CreateProperty(ByVal Name As String, ByVal value As String) As PROPERTY_TYPE
        Dim objProperty As New PROPERTY_TYPE
        objProperty.sysname = Name
        objProperty.Value = value
        Return objProperty
    End Function


    ''' <summary>
    ''' LCL used when a user has no limit group or an unknown one. The default is "no_limit",
    ''' suspended jobs continue, and no per-limit values are sent.
    ''' </summary>
    Private Function GetDefaultLCL(ByVal Device As MfpDevice) As LCL_CUSTOM_SET_TYPE
        Dim objSet As New LCL_CUSTOM_SET_TYPE
        objSet.custom = New LCL_CUSTOM_TYPE
        objSet.actionForSuspendedJob = "continue"
        objSet.custom.default = "no_limit"
        Return objSet
    End Function
    ''' <summary>
    ''' Same shape as GetDefaultLCL but with the default "limit"; ActAuthorize returns it when
    ''' ExternalAuthority is off.
    ''' </summary>
    Private Function GetNullLCL() As LCL_CUSTOM_SET_TYPE
        Dim objSet As New LCL_CUSTOM_SET_TYPE
        objSet.custom = New LCL_CUSTOM_TYPE
        objSet.actionForSuspendedJob = "continue"
        objSet.custom.default = "limit"
        Return objSet
    End Function
    ''' <summary>
    ''' Builds a group's ACL by copying its per-key IsAllowed values onto the device's cached ACL.
    ''' Keys the group does not list are allowed. An unknown group gives the default ACL. Any
    ''' failure is rethrown as ApplicationException with the stage code, so "[5.2.2]" means it
    ''' failed while walking sub-feature details.
    ''' </summary>
    Private Function GetCustomGroupACL(ByVal Device As MfpDevice, ByVal Group As String) As ACL_CUSTOM_SET_TYPE
        Dim objSet As New ACL_CUSTOM_SET_TYPE()
        Dim strKey As String
        Dim objACL As ACL_TYPE

        Dim strCode As String = "1"
        Try
            Dim objAuthGroup As Data.AuthorityGroup
            Dim objDb As New SqlCeProvider()

            ' The group is read from the database on each call; only the device ACL is cached.
            objAuthGroup = objDb.GetAuthorityGroup(Group, True)
            objDb = Nothing

            If objAuthGroup Is Nothing Then
                ' use default if role is not defined

                Return GetDefaultFeatureACL(Device)
            End If

            strCode = "2"
            ' Lookup order: memory cache, then the file written by PersistCache, then an error. A
            ' device that has never completed ActHello has neither.
            objACL = ACLCache(Device.ID)

            strCode = "3"

            If objACL Is Nothing Then
                objACL = RetrieveACLCache(Device)
                If objACL IsNot Nothing Then
                    ' The loaded copy is put back into memory so later calls skip the file.
                    ACLCache(Device.ID) = objACL
                End If
            End If

            strCode = "4"

            If objACL Is Nothing Then
                ' acl not initialized yet
                Throw New ApplicationException("No ACL Cache")
            End If

            strCode = "5"

            If objACL.custom.mfpFeature IsNot Nothing Then
                For Each objFeature In objACL.custom.mfpFeature
                    strCode = "5.1"
                    If objFeature.settingConstraints IsNot Nothing Then
                        For Each objProperty In objFeature.settingConstraints
                            For Each objSetting In objProperty.setting
                                ' Setting constraints are keyed by feature, property and setting;
                                ' sub-features below use empty property and setting positions plus
                                ' the sub-feature name, and details add the detail name.
                                strKey = Data.ACL.CreateKey(objFeature.sysname, objProperty.sysname, objSetting.sysname)
                                If objAuthGroup.ACLList.ContainsKey(strKey) Then
                                    objSetting.Value = objAuthGroup.ACLList(strKey).IsAllowed
                                Else
                                    objSetting.Value = True
                                End If
                            Next
                        Next
                    End If

                    strCode = "5.2"
                    If objFeature.subFeature IsNot Nothing Then
                        For Each objSubFeature In objFeature.subFeature
                            strCode = "5.2.1"
                            ' A sub-feature without details gets one allow flag; one with details
                            ' gets a value on each detail, and its allow flag is left as the
                            ' device sent it.
                            If objSubFeature.details Is Nothing Then
                                strKey = Data.ACL.CreateKey(objFeature.sysname, "", "", objSubFeature.sysname)
                                If objAuthGroup.ACLList.ContainsKey(strKey) Then
                                    objSubFeature.allow = objAuthGroup.ACLList(strKey).IsAllowed
                                Else
                                    objSubFeature.allow = True
                                End If

                            Else
                                strCode = "5.2.2"
                                For Each objDetail In objSubFeature.details
                                    strKey = Data.ACL.CreateKey(objFeature.sysname, "", "", objSubFeature.sysname, objDetail.sysname)
                                    If objAuthGroup.ACLList.ContainsKey(strKey) Then
                                        objDetail.Value = objAuthGroup.ACLList(strKey).IsAllowed
                                    Else
                                        objDetail.Value = True
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If
            strCode = "6"
            ' The edited feature tree is returned with default "enabled".
            objSet.custom = objACL.custom

            objSet.custom.default = "enabled"

            Return objSet
        Catch ex As Exception
            Throw New ApplicationException("GetCustomGroupACL: [" & strCode & "]: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds a group's LCL from the device's cached LCL with the limit group's values filled in.
    ''' Negative group values are sent as "0", and keys the group lacks get "99999999". Example: -5
    ''' gives "0" and 250 gives "250". An unknown group gives the default LCL; no cached LCL throws.
    ''' </summary>
    Private Function GetCustomGroupLCL(ByVal Device As MfpDevice, ByVal Group As String) As LCL_CUSTOM_SET_TYPE
        Dim objSet As New LCL_CUSTOM_SET_TYPE
        Dim strKey As String
        Dim objLCL As LCL_TYPE
        Dim objDb As New SqlCeProvider()

        Dim objLimitGroup As LimitGroup = objDb.GetLimitGroup(Group, True)
        objDb = Nothing

        If objLimitGroup Is Nothing Then
            Return GetDefaultLCL(Device)
        End If

        ' Set up before the cache lookup, so a cached LCL without a custom section still returns
        ' "no_limit" and no limits.
        objSet.custom = New LCL_CUSTOM_TYPE
        objSet.actionForSuspendedJob = "continue"
        objSet.custom.default = "no_limit"

        ' Same lookup order as the ACL: memory, then the file written by PersistCache, then an
        ' error.
        objLCL = LCLCache(Device.ID)

        If objLCL Is Nothing Then
            objLCL = RetrieveLCLCache(Device)
            If objLCL IsNot Nothing Then
                LCLCache(Device.ID) = objLCL
            End If
        End If


        If objLCL Is Nothing Then
            ' lcl not initialized yet
            Throw New ApplicationException("No ACL Cache")
        End If

        If objLCL.custom IsNot Nothing Then
            If objLCL.custom.limits IsNot Nothing Then
                For Each objLimits In objLCL.custom.limits
                    If objLimits.property IsNot Nothing Then
                        For Each objProperty In objLimits.property
                            If objProperty.limit IsNot Nothing Then
                                For Each objLimit In objProperty.limit
                                    ' The key combines the limit section, the property and the
                                    ' limit name, matching the keys of LimitGroup.LimitList.
                                    strKey = Data.Limit.CreateKey(objLimits.sysname, objProperty.sysname, objLimit.sysname)
                                    If objLimitGroup.LimitList.ContainsKey(strKey) Then
                                        objLimit.Value = IIf(objLimitGroup.LimitList(strKey).Value < 0, 0, objLimitGroup.LimitList(strKey).Value.ToString()).ToString()
                                    Else
                                        objLimit.Value = "99999999"
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If
            ' Only the limits array is taken from the cached LCL; actionForSuspendedJob and the
            ' default are those set above.
            objSet.custom.limits = objLCL.custom.limits
        End If

        Return objSet

    End Function


    ''' <summary>
    ''' Allow-all ACL built from the device's cached ACL. Every setting constraint becomes True and
    ''' every sub-feature is allowed, while detail values keep what the device sent. It needs an ACL
    ''' cached from ActHello, or it throws.
    ''' </summary>
    Private Function GetDefaultFeatureACL(ByVal Device As MfpDevice) As ACL_CUSTOM_SET_TYPE

        Dim objACL As ACL_TYPE
        Dim objSet As New ACL_CUSTOM_SET_TYPE()

        ' Same memory-then-file lookup as GetCustomGroupACL, so both fail the same way for a
        ' device that never completed ActHello.
        objACL = ACLCache(Device.ID)

        If objACL Is Nothing Then
            objACL = RetrieveACLCache(Device)
            If objACL IsNot Nothing Then
                ACLCache(Device.ID) = objACL
            End If
        End If

        If objACL Is Nothing Then
            ' acl not initialized yet
            Throw New ApplicationException("No ACL Cache")
        End If

        If objACL.custom.mfpFeature IsNot Nothing Then

            For Each objFeature In objACL.custom.mfpFeature
                If objFeature.settingConstraints IsNot Nothing Then
                    For Each objProperty In objFeature.settingConstraints
                        For Each objSetting In objProperty.setting
                            objSetting.Value = True
                        Next
                    Next
                End If

                If objFeature.subFeature IsNot Nothing Then
                    For Each objSubFeature In objFeature.subFeature
                        objSubFeature.allow = True
                    Next
                End If
            Next
        End If

        ' The returned set carries the edited feature tree with default "enabled", the same
        ' default the group ACL uses.
        objSet.custom = objACL.custom
        objSet.custom.default = "enabled"
        Return objSet

    End Function

    ''' <summary>
    ''' ACL with an empty custom section and default "enabled", listing no features.
    ''' </summary>
    Private Function GetNullACL() As ACL_CUSTOM_SET_TYPE
        Dim objSet As New ACL_CUSTOM_SET_TYPE
        objSet.custom = New ACL_CUSTOM_TYPE
        objSet.custom.default = "enabled"

        Return objSet
    End Function

    ''' <summary>
    ''' The screen returned on every successful login: main mode SYSTEM_DEFAULT and an empty sub
    ''' mode.
    ''' </summary>
    Private Function GetScreenInfoType() As SCREEN_MFP_TYPE
        Dim objScreen As New SCREEN_MFP_TYPE
        objScreen.mainmode = "SYSTEM_DEFAULT"
        objScreen.submode = ""

        Return objScreen
    End Function

    ''' <summary>
    ''' Wraps the single property built by AddPropertyToGroup in a one-element array.
    ''' </summary>
    Private Function GetProperty(ByVal LimitGroupName As String, ByVal PropertyName As String, ByVal Enabled As Boolean) As LIMITS_PROPERTY_TYPE()
        Dim objProperties As New List(Of LIMITS_PROPERTY_TYPE)()
        objProperties.Add(AddPropertyToGroup(LimitGroupName, PropertyName, Enabled))
        Return objProperties.ToArray()
    End Function

    ''' <summary>
    ''' Names the property and takes its limits from GetLimit, chosen by the group name.
    ''' </summary>
    Private Function AddPropertyToGroup(ByVal LimitGroupName As String, ByVal PropertyName As String, ByVal Enabled As Boolean) As LIMITS_PROPERTY_TYPE
        Dim objProperty As New LIMITS_PROPERTY_TYPE
        objProperty.sysname = PropertyName
        objProperty.limit = GetLimit(LimitGroupName, PropertyName, Enabled)

        Return objProperty
    End Function

    ''' <summary>
    ''' Fixed limit values per group name, matched exactly and in upper case. Example: "PRINT" gives
    ''' monochrome 100, singlecolor 80, dualcolor 60, fullcolor 40; "LIST_PRINT" gives two entries;
    ''' any other name gives an empty array.
    ''' </summary>
    Private Function GetLimit(ByVal LimitGroupName As String, ByVal PropertyName As String, ByVal Enabled As Boolean) As LIMIT_TYPE()
        Dim objLimit As New List(Of LIMIT_TYPE)()

        Select Case LimitGroupName
            Case "COPY", _
                 "PRINT"
                objLimit.Add(AddLimit("monochrome", "100"))
                objLimit.Add(AddLimit("singlecolor", "80"))
                objLimit.Add(AddLimit("dualcolor", "60"))
                objLimit.Add(AddLimit("fullcolor", "40"))

            Case "DOC_FILING_PRINT", _
                "SCAN_TO_HDD"
                objLimit.Add(AddLimit("monochrome", "75"))
                objLimit.Add(AddLimit("singlecolor", "65"))
                objLimit.Add(AddLimit("dualcolor", "55"))
                objLimit.Add(AddLimit("fullcolor", "45"))

            Case "LIST_PRINT"
                objLimit.Add(AddLimit("monochrome", "70"))
                objLimit.Add(AddLimit("fullcolor", "50"))

        End Select

        Return objLimit.ToArray()
    End Function

    ''' <summary>
    ''' Builds one named limit with its value as text.
    ''' </summary>
    Private Function AddLimit(ByVal LimitName As String, ByVal Value As String) As LIMIT_TYPE
        Dim objLimit As New LIMIT_TYPE
        objLimit.sysname = LimitName
        objLimit.Value = Value
        Return objLimit
    End Function


    ''' <summary>
    ''' Builds a log entry from a started job: job ID, mode, log ID, job type, login and display
    ''' names, start time and error code, plus the remaining properties. Device model and serial are
    ''' normalised as in RegisterDevice. A Nothing job fails the TypeOf test and gives Nothing.
    ''' </summary>
    Public Function CreateJobLogItem(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal jobinfo As JOB_RESULTS_STARTED_TYPE) As Data.JobLogItem
        ' create job log item
        Dim objJobLogItem As New JobLogItem()
        objJobLogItem.Manufacturer = "Sharp"
        objJobLogItem.ModelName = deviceinfo.modelname.Replace("SHARP ", "")
        objJobLogItem.SerialNumber = MfpDevice.FixSharpSerialNumber("Sharp", deviceinfo.modelname, deviceinfo.serialnumber)

        If TypeOf (jobinfo) Is JOB_RESULTS_STARTED_TYPE Then
            Dim objJobResult As JOB_RESULTS_STARTED_TYPE = DirectCast(jobinfo, JOB_RESULTS_STARTED_TYPE)

            ' The job ID is the text after "JB"; see ExtractJobID.
            objJobLogItem.JobID = ExtractJobID(objJobResult.jobId)
            objJobLogItem.JobMode = objJobResult.jobMode
            objJobLogItem.JobLogID = GetPropertyValue(objJobResult.properties, "JobLogId")
            objJobLogItem.JobType = ResolveJobType(objJobResult.jobMode)
            objJobLogItem.LoginName = GetPropertyValue(objJobResult.userInfo.metadata, "LoginName")
            objJobLogItem.UserName = GetPropertyValue(objJobResult.userInfo.metadata, "DisplayName")

            ' job start date
            objJobLogItem.JobStartDate = objJobResult.timestamp.Value

            ' ErrorCause is read from the user metadata and parsed as hexadecimal. Example: "1A"
            ' gives 26; an empty value gives 0; non-hex text throws.
            If GetPropertyValue(objJobResult.userInfo.metadata, "ErrorCause") = String.Empty Then
                objJobLogItem.ErrorCode = 0
            Else
                objJobLogItem.ErrorCode = Convert.ToInt32(GetPropertyValue(objJobResult.userInfo.metadata, "ErrorCause"), 16)
            End If

            ' Properties the entry already holds in dedicated fields are skipped by
            ' ExtractProperties.
            ExtractProperties(objJobLogItem, objJobResult.properties)

            objJobResult = Nothing
        Else
            Return Nothing
        End If

        Return objJobLogItem

    End Function

    ''' <summary>
    ''' Builds a log entry from a completed job: the same fields as the started overload plus an end
    ''' time and print page counts. A Nothing job gives Nothing.
    ''' </summary>
    Public Function CreateJobLogItem(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal jobinfo As JOB_RESULTS_ABSTRACT_COMPLETED_TYPE) As Data.JobLogItem
        ' create job log item
        Dim objJobLogItem As New JobLogItem()
        objJobLogItem.Manufacturer = "Sharp"
        objJobLogItem.ModelName = deviceinfo.modelname.Replace("SHARP ", "")
        objJobLogItem.SerialNumber = MfpDevice.FixSharpSerialNumber("Sharp", deviceinfo.modelname, deviceinfo.serialnumber)

        If TypeOf (jobinfo) Is JOB_RESULTS_COMPLETED_BASE_TYPE Then
            Dim objJobResult As JOB_RESULTS_COMPLETED_BASE_TYPE = DirectCast(jobinfo, JOB_RESULTS_COMPLETED_BASE_TYPE)

            objJobLogItem.JobID = ExtractJobID(objJobResult.jobId)
            objJobLogItem.JobMode = objJobResult.jobMode
            objJobLogItem.JobLogID = GetPropertyValue(objJobResult.properties, "JobLogId")
            objJobLogItem.JobType = ResolveJobType(objJobResult.jobMode)
            objJobLogItem.LoginName = GetPropertyValue(objJobResult.userInfo.metadata, "LoginName")
            objJobLogItem.UserName = GetPropertyValue(objJobResult.userInfo.metadata, "DisplayName")

            ' job start and end date
            For Each objTimeStamp In objJobResult.timestamp
                ' Any mark other than JobStart is taken as the end time; when several marks of one
                ' kind appear, the last one wins. Page counts are added by SetPageCounts below, so
                ' only print results get them.
                If objTimeStamp.mark = E_TDSTAMP_MARK_TYPE.JobStart Then
                    objJobLogItem.JobStartDate = objTimeStamp.Value
                Else
                    objJobLogItem.JobEndDate = objTimeStamp.Value
                End If
            Next

            ' Get page count from the result
            SetPageCounts(objJobLogItem, jobinfo)

            ' ErrorCause is parsed as hexadecimal in the same way as for started jobs.
            If GetPropertyValue(objJobResult.userInfo.metadata, "ErrorCause") = String.Empty Then
                objJobLogItem.ErrorCode = 0
            Else
                objJobLogItem.ErrorCode = Convert.ToInt32(GetPropertyValue(objJobResult.userInfo.metadata, "ErrorCause"), 16)
            End If

            ExtractProperties(objJobLogItem, objJobResult.properties)

            objJobResult = Nothing
        Else
            Return Nothing
        End If

        Return objJobLogItem

    End Function


    ''' <summary>
    ''' Copies each job property into the entry's Properties under its own sysname, except
    ''' ErrorCause, LoginName, DisplayName and JobLogId, compared case-insensitively.
    ''' </summary>
    Private Sub ExtractProperties(ByVal objNewItem As Data.JobLogItem, ByVal properties() As PROPERTY_TYPE)
        ' export properties
        If properties IsNot Nothing Then
            For Each objProperty In properties
                ' Upper-cased before matching, so "JobLogId" and "JOBLOGID" are both skipped.
                Select Case objProperty.sysname.ToUpper
                    Case "ERRORCAUSE", _
                         "LOGINNAME", _
                         "DISPLAYNAME", _
                         "JOBLOGID"
                        Continue For
                End Select

                objNewItem.Properties.Add(objProperty.sysname, objProperty.Value)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Maps a job mode, compared in upper case, to one of the log's job types. Modes not listed are
    ''' Other. Example: "job_mode_scan_to_smb" gives Scan.
    ''' </summary>
    Private Function ResolveJobType(ByVal JobMode As String) As Data.JobLogItem.JobTypes
        Select Case JobMode.ToUpper
            Case "JOB_MODE_COPIER"
                Return Data.JobLogItem.JobTypes.Copy
            Case "JOB_MODE_PRINT", _
                 "JOB_MODE_DIRECT_PRINT_EMAIL", _
                 "JOB_MODE_DIRECT_PRINT_WEB", _
                 "JOB_MODE_DIRECT_PRINT_FTP", _
                 "JOB_MODE_LIST_PRINT", _
                 "JOB_MODE_DIRECT_PRINT_USB", _
                 "JOB_MODE_DIRECT_PRINT_SMB"
                Return Data.JobLogItem.JobTypes.Print
            ' A reprint is logged as DocFilePrint, not Print.
            Case "JOB_MODE_REPRINT"
                Return Data.JobLogItem.JobTypes.DocFilePrint
            ' All fax and internet-fax receive, print, store and send modes, PC fax sends and
            ' direct SMTP send from a PC are logged as Fax.
            Case "JOB_MODE_INTERNET_FAX_RECEIVE", _
                "JOB_MODE_INTERNET_FAX_PRINT", _
                "JOB_MODE_INTERNET_FAX_STORE", _
                "JOB_MODE_FAX_RECEIVE", _
                "JOB_MODE_FAX_RECEIVE2", _
                "JOB_MODE_FAX_RECEIVE3", _
                "JOB_MODE_FAX_PRINT", _
                "JOB_MODE_FAX_PRINT2", _
                "JOB_MODE_FAX_PRINT3", _
                "JOB_MODE_FAX_STORE", _
                "JOB_MODE_FAX_SEND", _
                "JOB_MODE_FAX_SEND2", _
                "JOB_MODE_FAX_SEND3", _
                "JOB_MODE_PC_DIRECT_SMTP_SEND", _
                "JOB_MODE_PC_FAX_SEND", _
                "JOB_MODE_PC_FAX_SEND2", _
                "JOB_MODE_PC_FAX_SEND3"
                Return Data.JobLogItem.JobTypes.Fax
            Case "JOB_MODE_E_MAIL_SEND", _
                "JOB_MODE_FTP_SEND", _
                "JOB_MODE_SCAN_TO_DESKTOP", _
                 "JOB_MODE_SCAN_TO_SMB", _
                "JOB_MODE_SCAN_TO_HTTP", _
                "JOB_MODE_TWAIN", _
                "JOB_MODE_SCAN_TO_USB", _
                "JOB_MODE_SCAN_TO_HDD"
                Return Data.JobLogItem.JobTypes.Scan
            Case Else
                Return Data.JobLogItem.JobTypes.Other
        End Select
    End Function

    ''' <summary>
    ''' Returns the text after the first "JB" in the job ID. Example: "ABC-JB0123" gives "0123", and
    ''' an ID without "JB" gives "".
    ''' </summary>
    Public Function ExtractJobID(ByVal value As String) As String
        If value.IndexOf("JB") >= 0 Then
            Return value.Substring(value.IndexOf("JB") + 2)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Thin wrapper so the service methods can test the "ExternalAuthority" and "JobCounter" flags
    ''' through PageBase.
    ''' </summary>
    Private Function IsAppEnabled(ByVal AppName As String) As Boolean
        Return PageBase.IsAppEnabled(AppName)
    End Function

    ''' <summary>
    ''' Finds the user whose "cardid" attribute equals the card value, with both the attribute name
    ''' and value compared case-insensitively; the first match wins. Only the users returned by one
    ''' plain list request are scanned. A failed request is logged and treated like no match, which
    ''' GetUserInfo turns into SecurityException.
    ''' </summary>
    Public Function GetJumpcloudUserByCardId(ByVal CardId As String) As JumpcloudUser

        Dim objQuery As New JumpcloudQuery()

        Dim objResult As JumpcloudResult = Nothing

        Try
            ' Passing Nothing makes GetJumpcloudResult send a plain GET for the user list instead
            ' of a search.
            objResult = GetJumpcloudResult(Nothing)
        Catch ex As Exception
            LogException(ex)
        End Try

        If objResult IsNot Nothing Then
            WriteDebug(String.Format("GetJumpcloudUserByCardId", objResult.results.Count), 6)
            For Each objUser In objResult.results
                WriteDebug(String.Format("User {0}", objUser.username), 7)
                If objUser.attributes IsNot Nothing Then
                    WriteDebug(String.Format("{0} attributes", objUser.attributes.Count), 7)
                    For Each objAttribute In objUser.attributes
                        WriteDebug(String.Format("Attribute: [{0}] [{1}]", objAttribute.name, objAttribute.value), 8)
                        ' The lower-case comparison lets card values differ in letter case and
                        ' still match.
                        If objAttribute.name.ToLower = "cardid" AndAlso objAttribute.value.ToLower = CardId.ToLower Then
                            Return objUser
                        End If
                        WriteDebug(String.Format("Comparison: [{0}] <> [{1}]", objAttribute.value.ToLower, CardId.ToLower), 9)
                    Next
                Else
                    WriteDebug("No attributes", 7)
                End If
            Next
        Else
            WriteDebug("GetJumpcloudUserByCardId, no results", 6)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Calls the Jumpcloud API with the configured base URL and API key. With no query it sends a
    ''' GET to /api/systemusers; otherwise it POSTs the query as JSON to /api/search/systemusers.
    ''' The JSON response is deserialized into JumpcloudResult. An HTTP error status makes
    ''' GetResponse throw, and callers log it.
    ''' </summary>
    Public Shared Function GetJumpcloudResult(ByVal Query As JumpcloudQuery) As JumpcloudResult

        Dim objRequest As HttpWebRequest

        ' Null Query means simple Get
        If Query Is Nothing Then
            objRequest = DirectCast(WebRequest.Create(GetConfigItem(ConfigItems.JUMPCLOUD_URL) & "/api/systemusers"), HttpWebRequest)
            objRequest.Method = "GET"
        Else
            objRequest = DirectCast(WebRequest.Create(GetConfigItem(ConfigItems.JUMPCLOUD_URL) & "/api/search/systemusers"), HttpWebRequest)
            objRequest.Method = "POST"
            objRequest.ContentType = "application/json"
        End If

        objRequest.Accept = "application/json"
        objRequest.Headers.Add("x-api-key", GetConfigItem(ConfigItems.JUMPCLOUD_API_KEY))

        If Query IsNot Nothing Then
            ' serialize request to send to webapi
            Using objStreamWriter = New StreamWriter(objRequest.GetRequestStream)
                ' The request body is written and its stream closed by the Using block before
                ' GetResponse is called, as HttpWebRequest requires.
                Dim serializer As New JsonSerializer
                serializer.Serialize(objStreamWriter, Query)
                serializer = Nothing
            End Using
        End If

        Dim objResult As JumpcloudResult

        ' The reader is closed inside the Using; disposing it again at End Using has no further
        ' effect.
        Using objStreamReader As New JsonTextReader(New StreamReader(objRequest.GetResponse().GetResponseStream()))
            Dim serializer As New JsonSerializer
            objResult = serializer.Deserialize(Of JumpcloudResult)(objStreamReader)
            serializer = Nothing
            objStreamReader.Close()
        End Using

        Return objResult

    End Function


    ''' <summary>
    ''' Looks up one user by exact username and copies that user's AuthorityGroup and LimitGroup
    ''' attributes, display name and email into UserInfo. If the request fails, UserInfo keeps its
    ''' earlier values, so groups left empty lead to the default ACL and LCL.
    ''' </summary>
    Public Sub GetJumpcloudAttributes(ByVal UserName As String, ByVal UserInfo As ExtendedUserInfo)
        Dim objQuery As New JumpcloudQuery()
        Dim objResult As JumpcloudResult = Nothing

        ' The posted body has the form {"filter":{"and":{"username":{"$eq":"<name>"}}}}; cardid is
        ' left out because it is Nothing and marked to be ignored.
        objQuery.filter.AndOperation.username = New JumpcloudQuery.JumpcloudEqComparison(UserName)

        Try
            objResult = GetJumpcloudResult(objQuery)
        Catch ex As Exception
            LogException(ex)
        End Try

        ' The groups come from the first result only; an empty result list sets both to "".
        If objResult IsNot Nothing Then
            UserInfo.AuthorityGroup = objResult.GetAttribute("AuthorityGroup")
            UserInfo.LimitGroup = objResult.GetAttribute("LimitGroup")
            ' Display name and email are overwritten only when a user was found, so the LDAP
            ' values survive an empty result.
            If objResult.results.Count > 0 Then
                With objResult.results(0)
                    UserInfo.DisplayName = String.Format("{0} {1}", .firstname, .lastname)
                    UserInfo.Email = .email
                End With
            End If
        End If

    End Sub


    ''' <summary>
    ''' Request body for the search endpoint: filter, then an "and" object, then one comparison per
    ''' field that is set.
    ''' </summary>
    Public Class JumpcloudQuery
        Public Class JumpcloudQueryFilter
            <JsonProperty("and")>
            Public Property AndOperation As New JumpcloudQueryFilterOperation
        End Class
        Public Class JumpcloudQueryFilterOperation
            ''' <summary>
            ''' Fields left Nothing are omitted from the JSON, so one query class serves both
            ''' username and card searches.
            ''' </summary>
            <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
            Public Property cardid As JumpcloudComparison
            <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
            Public Property username As JumpcloudComparison
        End Class
        ''' <summary>
        ''' A comparison is written as one JSON member whose key is the operator: "$eq" for exact
        ''' match and "$regex" for a pattern.
        ''' </summary>
        Public MustInherit Class JumpcloudComparison
            Public MustOverride Property Value As String
        End Class
        Public Class JumpcloudEqComparison
            Inherits JumpcloudComparison
            Sub New(ByVal Value As String)
                Me.Value = Value
            End Sub
            <JsonProperty("$eq")>
            Public Overrides Property Value As String
        End Class
        Public Class JumpcloudRegExComparison
            Inherits JumpcloudComparison
            Sub New(ByVal Value As String)
                Me.Value = Value
            End Sub
            <JsonProperty("$regex")>
            Public Overrides Property Value As String
        End Class

        Public Property filter As New JumpcloudQueryFilter

    End Class

    ''' <summary>
    ''' JSON result of a user list or search; GetAttribute reads from the first user only and gives
    ''' "" when there are no users.
    ''' </summary>
    Public Class JumpcloudResult
        <JsonProperty()>
        Public Property totalCount As Integer
        <JsonProperty()>
        Public Property results As List(Of JumpcloudUser)
        Public Function GetAttribute(ByVal Name As String) As String
            If results.Count > 0 Then
                Return results(0).GetAttribute(Name)
            End If
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' One user from the JSON result; GetAttribute returns the value of the first attribute whose
    ''' name matches case-insensitively, or "".
    ''' </summary>
    Public Class JumpcloudUser
        <JsonProperty()>
        Public Property email As String
        <JsonProperty()>
        Public Property username As String
        <JsonProperty()>
        Public Property firstname As String
        <JsonProperty()>
        Public Property lastname As String
        <JsonProperty()>
        Public Property attributes As New List(Of JumpcloudAttribute)
        Public Function GetAttribute(ByVal Name As String) As String
            For Each objAttrb In attributes
                If objAttrb.name.ToLower = Name.ToLower Then
                    Return objAttrb.value
                End If
            Next
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Name and value pair from a user's custom attribute list; GetJumpcloudUserByCardId matches
    ''' the card on it.
    ''' </summary>
    Public Class JumpcloudAttribute
        <JsonProperty()>
        Public Property name As String
        <JsonProperty()>
        Public Property value As String
    End Class

    ''' <summary>
    ''' Folder for the debug logs, created on first use next to the cache folder.
    ''' </summary>
    Public Function GetDebugFolder() As String
        Dim strFolder As String = IO.Path.Combine(DatabaseUtilities.GetDataDirectory(), "EADebug")
        If Not IO.Directory.Exists(strFolder) Then
            IO.Directory.CreateDirectory(strFolder)
        End If
        Return strFolder
    End Function

    ''' <summary>
    ''' Appends one line to that day's debug log, only when ea-debug is true. Each indent level adds
    ''' two spaces, so level 3 indents by 6. Each line starts with the current time, and the file
    ''' name carries the date in "dd MMM yyyy" form.
    ''' </summary>
    Private Sub WriteDebug(ByVal Value As String, Optional IndentLevel As Integer = 0)
        ' Write debug data

        Dim strIndent As String = ""

        If DebugMode Then
            If IndentLevel > 0 Then
                strIndent = StrDup(IndentLevel * 2, " "c)
            End If
            ' The file is opened and closed for each line, so a new day's log starts at the first
            ' line written after midnight.
            File.AppendAllText(IO.Path.Combine(GetDebugFolder(), "External Authority Debug Log " & Now.ToString("dd MMM yyyy") & ".log"), Now.ToString() & ": " & strIndent & Value & vbCrLf)
        End If

    End Sub

    ''' <summary>
    ''' Read from configuration on every WriteDebug call; a missing or unparsable ea-debug value
    ''' counts as False.
    ''' </summary>
    Private ReadOnly Property DebugMode As Boolean
        Get
            Dim blnValue As Boolean

            If Boolean.TryParse(GetConfigItem(ConfigItems.EA_DEBUG), blnValue) Then
                Return blnValue
            End If

            Return False

        End Get
    End Property
End Class
