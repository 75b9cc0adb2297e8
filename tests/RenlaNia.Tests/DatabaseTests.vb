Imports System.Data.SqlServerCe
Imports System.Threading
Imports System.Web
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models

''' <summary>
''' The agent's database as the library keeps it: SqlCeProvider on the SQL Server Compact
''' replacement (SQLite), with the schema shipped in DataProvider\1.0.0.sql. The dialect
''' translations run where the library uses them: TOP in GetLatestAppUpdateHistoryByStatus,
''' @@IDENTITY in SaveUser and SaveAuthorizationRole, "+" in GetMfpDevice(ID),
''' INFORMATION_SCHEMA.TABLES in TableExists.
''' </summary>
Public Class DatabaseTests

    ''' <summary>Unique per test, so a test finds only the rows it wrote.</summary>
    Private ReadOnly mstrTag As String = Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' Runs before each test, since xUnit builds a new instance of the class for every test, which
    ''' also gives each test its own tag.
    ''' </summary>
    Public Sub New()
        TestDatabase.EnsureFresh()
    End Sub

    <Fact>
    Public Sub FirstStartCreatesTheDatabaseAndASecondStartChangesNothing()
        ' Resolved before the restart and reused after it.
        Dim folder As String = DatabaseUtilities.GetDataDirectory()
        ' Deleting the database makes the next provider create it from scratch.
        TestDatabase.Restart(deleteDatabase:=True)

        Dim first As New SqlCeProvider
        ' The first settings read creates the database at version 01.00.00.
        Assert.Equal("01.00.00", first.GetMfpHelperSettings().Version)
        Assert.True(File.Exists(Path.Combine(folder, "micas-agent.sdf")))
        Dim device As MfpDevice = NewDevice(1, "127.0.0.1")
        first.SaveMfpDevice(device)
        ' The version step leaves one copy named for the version, so the single file listed must
        ' carry that name.
        Dim copies As String() = VersionCopies(folder)
        Assert.StartsWith("micas-agent_01.00.00.sdf ", copies.Single())

        ' Restarts without deleting, so the second provider finds the existing file.
        TestDatabase.Restart(deleteDatabase:=False)
        Dim second As New SqlCeProvider
        Assert.Equal("01.00.00", second.GetMfpHelperSettings().Version)
        ' The row saved before the restart is still there.
        Assert.Equal(device.NetworkAddress, second.GetMfpDevice(device.Manufacturer, device.ModelName, device.SerialNumber).NetworkAddress)
        ' Same names and same write times, so the second start neither wrote a new copy nor
        ' rewrote the old one.
        Assert.Equal(copies, VersionCopies(folder))
    End Sub

    <Fact>
    Public Sub SettingsKeepTheirUrlsOnceTheDefaultsAreWrittenBack()
        Dim provider As New SqlCeProvider
        ' A legacy portal address is rewritten on reading; ServiceMain.CheckMfpHelperSettings
        ' then stores what it read.
        provider.UpdateServerUrlSettings("", "http://www.legacy-portal.example")
        ' UrlWasDefaulted marks that reading replaced a stored URL with a default.
        Dim settings As MfpHelperSettings = provider.GetMfpHelperSettings()
        Assert.True(settings.UrlWasDefaulted)
        ' Writing back what was read clears the flag on the next read.
        provider.UpdateServerUrlSettings(settings.AgentServicesURL, settings.RenlaNiaURL)
        settings = provider.GetMfpHelperSettings()
        Assert.False(settings.UrlWasDefaulted)
        Assert.Equal("https://portal.vendor.example", settings.RenlaNiaURL)
        Assert.Equal("https://agent.vendor.example", settings.AgentServicesURL)

        ' Points both URLs at tagged local addresses.
        provider.UpdateServerUrlSettings("http://127.0.0.1/agent/" & mstrTag, "http://127.0.0.1/portal/" & mstrTag)
        settings.DealershipID = Guid.NewGuid()
        settings.DealershipName = "Dealer " & mstrTag
        settings.AgentAllowAutomaticRegistration = True
        ' settings still holds the default URLs read above, so the URL asserts that follow show
        ' that SaveMfpHelperSettings leaves the stored URLs alone while it saves the dealership
        ' and registration fields.
        provider.SaveMfpHelperSettings(settings)
        Dim saved As MfpHelperSettings = provider.GetMfpHelperSettings()
        Assert.Equal("http://127.0.0.1/agent/" & mstrTag, saved.AgentServicesURL)
        Assert.Equal("http://127.0.0.1/portal/" & mstrTag, saved.RenlaNiaURL)
        Assert.Equal(settings.DealershipID, saved.DealershipID)
        Assert.Equal(settings.DealershipName, saved.DealershipName)
        Assert.True(saved.AgentAllowAutomaticRegistration)
        ' Saving keeps the database version.
        Assert.Equal("01.00.00", saved.Version)
    End Sub

    <Fact>
    Public Sub DevicesAreFoundByKeyAndListedByStateInEverySortOrder()
        Dim provider As New SqlCeProvider
        ' number, department, model, name, location, address, minutes before seen, e-mail to print
        Dim devices As MfpDevice() = {
            NewDevice(1, "127.0.0.11", "D2", "M-B", "N3", "L1", 2, True),
            NewDevice(2, "127.0.0.10", "D1", "M-C", "N1", "L3", 1, True),
            NewDevice(3, "127.0.0.9", "D3", "M-A", "N2", "L2", 3, False),
            NewDevice(4, "127.0.0.11", "D4", "M-D", "N4", "L4", 4, False)}
        ' Only device 1 gets a registration ID, so only it can be found by one.
        devices(0).RenlaNiaRegistrationId = Guid.NewGuid()
        ' SNMPv3 settings on device 3, checked after reading it back by its address.
        devices(2).SetSNMPV3Settings(Guid.Empty, "public", "mfpadmin", "authpassword", "privpassword", SnmpSharpNet.AuthenticationDigests.SHA1, SnmpSharpNet.PrivacyProtocols.AES128, "")
        For Each device As MfpDevice In devices
            provider.SaveMfpDevice(device)
        Next
        ' Registering device 1 disables device 4, which shares its address.
        devices(0).SetRegistrationStatus(MfpDevice.RegistrationStates.Registered)
        provider.UpdateMfpDeviceState(devices(0))

        ' Read back by the local ID the save assigned.
        Dim byId As MfpDevice = provider.GetMfpDevice(devices(0).ID)
        Assert.Equal(MfpDevice.RegistrationStates.Registered, byId.RegistrationStatus)
        ' Salt, port and name must survive the round trip.
        Assert.Equal(devices(0).Salt, byId.Salt)
        Assert.Equal(8080, byId.WebServicePort)
        Assert.Equal("N3", byId.Name)
        Assert.Equal(devices(0).ID, provider.GetMfpDeviceByRegistrationID(devices(0).RenlaNiaRegistrationId).ID)
        ' Device 3 is the only one at 127.0.0.9.
        Dim byAddress As MfpDevice = provider.GetMfpDeviceByNetworkAddress("127.0.0.9")
        Assert.Equal(devices(2).ID, byAddress.ID)
        Assert.Equal(SnmpSharpNet.PrivacyProtocols.AES128, byAddress.SNMPV3PrivacyAlgorithm)
        Assert.Equal(SnmpSharpNet.AuthenticationDigests.SHA1, byAddress.SNMPV3AuthenticationAlgorithm)

        ' Mine keeps only this test's devices and gives their numbers in listed order: device 1 is
        ' registered, 2 and 3 are detected, and 4 was disabled by device 1's registration.
        Assert.Equal("1", Mine(provider.ListMfpDevices(MfpDevice.RegistrationStates.Registered)))
        Assert.Equal("23", Mine(provider.ListMfpDevices(MfpDevice.RegistrationStates.Detected)))
        Assert.Equal("4", Mine(provider.ListMfpDevices(MfpDevice.RegistrationStates.Disabled)))
        Assert.Equal("2134", Mine(provider.ListMfpDevices(MfpDevice.RegistrationStates.All)))

        ' Expected ascending orders of devices 1 to 3: departments D2, D1, D3 give 213; addresses
        ' .11, .10, .9 give 321 because addresses compare as numbers, where text order would give
        ' 213; notifications at 8:58, 8:59, 8:57 give 312; e-mail to print False sorts before
        ' True.
        Dim expected As New Dictionary(Of MfpDevice.MfpDeviceSortOrders, String) From {
            {MfpDevice.MfpDeviceSortOrders.Department, "213"}, {MfpDevice.MfpDeviceSortOrders.ModelName, "312"},
            {MfpDevice.MfpDeviceSortOrders.Name, "231"}, {MfpDevice.MfpDeviceSortOrders.SerialNumber, "123"},
            {MfpDevice.MfpDeviceSortOrders.Location, "132"}, {MfpDevice.MfpDeviceSortOrders.NetworkAddress, "321"},
            {MfpDevice.MfpDeviceSortOrders.LastNotification, "312"}, {MfpDevice.MfpDeviceSortOrders.AllowEmailToPrint, "321"}}
        ' Every sort order is checked both ways over the detected and registered devices, which
        ' leaves device 4 out.
        For Each order As MfpDevice.MfpDeviceSortOrders In [Enum].GetValues(GetType(MfpDevice.MfpDeviceSortOrders))
            Dim ascending As String = order.ToString() & " " & Mine(provider.ListMfpDevices(MfpDevice.RegistrationStates.Detected Or MfpDevice.RegistrationStates.Registered, order, False))
            Dim descending As String = order.ToString() & " " & Mine(provider.ListMfpDevices(MfpDevice.RegistrationStates.Detected Or MfpDevice.RegistrationStates.Registered, order, True))
            If order = MfpDevice.MfpDeviceSortOrders.Registered Then
                ' Unregistered devices (2, 3) first, in no set order among themselves.
                Assert.EndsWith("1", ascending)
                ' Cuts off the last two numbers, the unregistered devices, so what remains must be
                ' "<order> 1": the registered device comes first.
                Assert.Equal(order.ToString() & " 1", descending.Substring(0, descending.Length - 2))
            Else
                Assert.Equal(order.ToString() & " " & expected(order), ascending)
                ' Descending must be the exact reverse of ascending, ties included.
                Assert.Equal(order.ToString() & " " & StrReverse(expected(order)), descending)
            End If
        Next
    End Sub

    <Fact>
    Public Sub AuthorityGroupKeepsItsAccessList()
        Dim provider As New SqlCeProvider
        Dim group As New AuthorityGroup With {.Name = "Group " & mstrTag}
        ' Full-colour copy, stored as not allowed.
        Dim colourCopy As ACL = group.ACLList.CreateCopyACL(ACL.MFPSettings_Copy.FullColor)
        group.ACLList.Add(colourCopy, False)
        provider.SaveAuthorityGroup(group)

        Dim saved As AuthorityGroup = provider.GetAuthorityGroup(group.ID, True)
        Assert.Equal(group.Name, saved.Name)
        ' Saving and loading keeps the same set of ACL keys.
        Assert.Equal(group.ACLList.Keys, saved.ACLList.Keys)
        Assert.False(saved.ACLList(colourCopy.key).IsAllowed)
        ' Monochrome copy was never set, yet it reads back as allowed.
        Assert.True(saved.ACLList(group.ACLList.CreateCopyACL(ACL.MFPSettings_Copy.Monochrome).key).IsAllowed)

        saved.Name = "Renamed " & mstrTag
        ' Adding the same ACL again with True changes the stored value on the next save.
        saved.ACLList.Add(colourCopy, True)
        provider.SaveAuthorityGroup(saved)
        saved = provider.GetAuthorityGroup(group.ID, True)
        Assert.Equal("Renamed " & mstrTag, saved.Name)
        Assert.True(saved.ACLList(colourCopy.key).IsAllowed)
    End Sub

    <Fact>
    Public Sub LimitGroupKeepsItsLimitsAndDecrementsOne()
        Dim provider As New SqlCeProvider
        Dim group As New LimitGroup With {.Name = "Limits " & mstrTag}
        ' A 500-page colour print limit and a 100-page monochrome copy limit.
        group.LimitList.Add(New Limit(Limit.LimitTypes.PRINT, Limit.ColorTypes.FullColor), 500)
        group.LimitList.Add(New Limit(Limit.LimitTypes.COPY, Limit.ColorTypes.Monochrome), 100)
        provider.SaveLimitGroup(group)
        ' Takes 30 off the colour print limit, so it reads back as 500 - 30 = 470.
        provider.DecrementLimit(group.ID, Limit.LimitTypes.PRINT, Limit.PropertyTypes.ColorMode, Limit.ColorTypes.FullColor, 30)

        ' Read by name, as the OSA event service reads a user's group.
        Dim saved As LimitGroup = provider.GetLimitGroup(group.Name, True)
        Assert.Equal(group.ID, saved.ID)
        Assert.Equal(470, saved.LimitList(Limit.CreateKey("PRINT", "ColorMode", "FullColor")).Value)
        Assert.Equal(100, saved.LimitList(Limit.CreateKey("COPY", "ColorMode", "Monochrome")).Value)
        ' A limit never set reads back as 99999999.
        Assert.Equal(99999999, saved.LimitList(Limit.CreateKey("SCANNER", "ColorMode", "Monochrome")).Value)
    End Sub

    <Fact>
    Public Sub UserPermissionsComeFromTheirRole()
        Dim provider As New SqlCeProvider
        ' A Windows user added as an administrator gets full control of the settings page.
        provider.AddWindowsUser("admin-" & mstrTag, True)
        Assert.Equal(AuthorizationRolePermission.PermissionTypes.FullControl, provider.GetUserPermission("admin-" & mstrTag, "Settings.aspx"))

        Dim username As String = "user-" & mstrTag
        ' A second domain with this domain's setup, so UserPages runs with the same configuration
        ' and base directory.
        Dim site As AppDomain = AppDomain.CreateDomain("web site", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' UserPages is a MarshalByRefObject, so this returns a proxy and each of its methods
            ' runs inside the other domain.
            Dim pages As UserPages = DirectCast(site.CreateInstanceAndUnwrap(GetType(UserPages).Assembly.FullName, GetType(UserPages).FullName), UserPages)
            Dim role As Integer = pages.SaveRole("Role " & mstrTag, "Reports.aspx", AuthorizationRolePermission.PermissionTypes.View)
            ' With -1 as ID a new user is saved; the returned ID reads back with the username.
            Dim id As Integer = pages.SaveUser(-1, username, role, False)
            Assert.Equal(username, provider.GetUser(id).Username)
            Assert.Equal(AuthorizationRolePermission.PermissionTypes.View, provider.GetUserPermission(username, "Reports.aspx"))
            ' The role grants only Reports.aspx, so the settings page gives None.
            Assert.Equal(AuthorizationRolePermission.PermissionTypes.None, provider.GetUserPermission(username, "Settings.aspx"))

            ' Saving the same user with a forced password change makes permission lookups throw
            ' ResetPasswordException.
            pages.SaveUser(id, username, role, True)
            Assert.Throws(Of ResetPasswordException)(Function() provider.GetUserPermission(username, "Reports.aspx"))
        Finally
            ' Unloading in Finally drops the domain even when an assert fails.
            AppDomain.Unload(site)
        End Try
    End Sub

    <Fact>
    Public Sub JobLogKeepsJobsAndMovesPropertiesToTheLogIdGivenLater()
        Dim provider As New SqlCeProvider
        ' Saved first with an empty log ID, as a job is before its log entry is known.
        Dim job As New JobLogItem With {.Manufacturer = "Contoso", .ModelName = "M-J", .SerialNumber = mstrTag, .JobID = "7", .JobLogID = "",
            .JobType = JobLogItem.JobTypes.Copy, .UserName = "alice", .MonoCount = 3, .JobStartDate = Date.Today.AddHours(8)}
        job.Properties.Add("Pages", "5")
        provider.SaveJobLog(job)
        ' A second save of job 7 under log ID L7, with a new count and a different property.
        job.JobLogID = "L7"
        job.MonoCount = 4
        job.Properties.Clear()
        job.Properties.Add("Duplex", "yes")
        provider.SaveJobLog(job)
        ' A second job, so the listing holds two entries.
        provider.SaveJobLog(New JobLogItem With {.Manufacturer = "Contoso", .ModelName = "M-J", .SerialNumber = mstrTag, .JobID = "8", .JobLogID = "L8"})

        Dim saved As JobLogItem = provider.GetJobLog("Contoso", "M-J", mstrTag, "7", "L7", True)
        ' The later save's count wins.
        Assert.Equal(4, saved.MonoCount)
        Assert.Equal("alice", saved.UserName)
        Assert.Equal(JobLogItem.JobTypes.Copy, saved.JobType)
        Assert.Equal(Date.Today.AddHours(8), saved.JobStartDate)
        ' Both saves' properties end up under 7/L7: the Pages entry saved with the empty log ID
        ' was moved, not lost.
        Assert.Equal({"Duplex", "Pages"}, saved.Properties.Keys)
        Dim log As JobLog = provider.ListJobLog("Contoso", "M-J", mstrTag, True)
        ' Only two keys, so no entry remains under the empty log ID.
        Assert.Equal({"7/L7", "8/L8"}, log.Keys)
        Assert.Equal("5", log("7", "L7").Properties("Pages").PropertyValue)
        Assert.Contains("Duplex", log.PropertyNames)
    End Sub

    <Fact>
    Public Sub DiscoveryRangesAndQueueAreKeptUntilRemoved()
        Dim provider As New SqlCeProvider
        Dim range As New DiscoveryRange("Office " & mstrTag, "127.0.1.1", "127.0.1.254")
        ' Saved twice; the second save updates the same range, so Single finds one row.
        provider.SaveDiscoveryRange(range)
        range.Name = "Floor " & mstrTag
        range.ScheduleIntervalType = DiscoveryRange.IntervalTypes.Weekly
        provider.SaveDiscoveryRange(range)
        Dim listed As DiscoveryRange = provider.ListDiscoveryRanges().Single(Function(r) r.RangeStart = "127.0.1.1")
        Assert.Equal("Floor " & mstrTag, listed.Name)
        Assert.Equal("127.0.1.254", listed.RangeEnd)
        Assert.Equal(DiscoveryRange.IntervalTypes.Weekly, listed.ScheduleIntervalType)
        ' Deleting removes the range from the list.
        provider.DeleteDiscoveryRange(range)
        Assert.DoesNotContain(provider.ListDiscoveryRanges(), Function(r) r.RangeStart = "127.0.1.1")

        provider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, System.Net.IPAddress.Parse("127.0.2.40"), "public"))
        provider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, System.Net.IPAddress.Parse("127.0.2.5"), "private"))
        ' A third item without a community.
        provider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, System.Net.IPAddress.Parse("127.0.2.6")))
        Assert.Equal("private", provider.GetDiscoveryQueue("127.0.2.5").SNMPCommunity)
        provider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Found, System.Net.IPAddress.Parse("127.0.2.6")))
        Assert.Equal(DiscoveryQueueItem.Status.Found, provider.GetDiscoveryQueue("127.0.2.6").State)
        ' Only queued addresses, in address order rather than text order.
        Assert.Equal({"127.0.2.5", "127.0.2.40"}, provider.ListDiscoveryQueue().Select(Function(q) q.IPAddress))
        ' Clearing empties the list and drops the found item too, so the lookup then returns
        ' Nothing.
        provider.ClearDiscoveryQueue()
        Assert.Empty(provider.ListDiscoveryQueue())
        Assert.Null(provider.GetDiscoveryQueue("127.0.2.6"))
    End Sub

    <Fact>
    Public Sub LatestAppUpdateHistoryFollowsStatusChanges()
        Dim provider As New SqlCeProvider
        Dim older As New AppUpdateHistory With {.ID = Guid.NewGuid(), .AppID = Guid.NewGuid(), .Name = "App " & mstrTag,
            .Status = AppUpdateHistory.AppUpdateHistoryStatus.InProgress, .UpdateMethod = AppUpdateHistory.AppUpdateHistoryMethods.ManualFileUpload, .FileName = mstrTag & ".zip"}
        ' Same name as the older entry, but no app ID, method or file name.
        Dim newer As New AppUpdateHistory With {.ID = Guid.NewGuid(), .Name = "App " & mstrTag, .Status = AppUpdateHistory.AppUpdateHistoryStatus.InProgress}
        provider.AddAppUpdateHistory(older)
        Thread.Sleep(20) ' DateAdded, which orders the entries, has millisecond precision
        provider.AddAppUpdateHistory(newer)
        ' Both are in progress, and the newer DateAdded wins.
        Assert.Equal(newer.ID, provider.GetLatestAppUpdateHistoryByStatus(AppUpdateHistory.AppUpdateHistoryStatus.InProgress).ID)

        ' Once the newer entry has failed, the latest in progress is the older one, with its app
        ' ID, file name and method intact.
        provider.UpdateAppUpdateHistory(newer.ID, AppUpdateHistory.AppUpdateHistoryStatus.Failed)
        Dim latest As AppUpdateHistory = provider.GetLatestAppUpdateHistoryByStatus(AppUpdateHistory.AppUpdateHistoryStatus.InProgress)
        Assert.Equal(older.ID, latest.ID)
        Assert.Equal(older.AppID, latest.AppID)
        Assert.Equal(older.FileName, latest.FileName)
        Assert.Equal(AppUpdateHistory.AppUpdateHistoryMethods.ManualFileUpload, latest.UpdateMethod)
        Assert.Equal(newer.ID, provider.GetLatestAppUpdateHistoryByStatus(AppUpdateHistory.AppUpdateHistoryStatus.Failed).ID)
        ' No install is left in progress: an agent a later test starts within three minutes would
        ' report it to the (unreachable) cloud in CheckUpgradeStatus and fail to start.
        provider.UpdateAppUpdateHistory(older.ID, AppUpdateHistory.AppUpdateHistoryStatus.Failed)
    End Sub

    <Fact>
    Public Sub SchemaLookupAndStatementErrorsComeFromSqlite()
        Dim provider As New SqlCeProvider
        provider.GetMfpHelperSettings() ' the database exists from here on
        Assert.True(SchemaProbe.Has("Devices"))
        ' The lower-case name must be found as well.
        Assert.True(SchemaProbe.Has("joblog"))
        Assert.False(SchemaProbe.Has("NoSuchTable"))

        Using connection As New SqlCeConnection(DatabaseUtilities.GetConnectionString())
            connection.Open()
            ' An UPDATE with an empty SET clause; SQLite's error comes back as SqlCeException with
            ' its message and result code.
            Dim ex As SqlCeException = Assert.Throws(Of SqlCeException)(Sub() SqlCeHelper.ExecuteNonQuery(connection, "UPDATE Devices SET WHERE Name = @Name", New SqlCeParameter("@Name", mstrTag)))
            Assert.Contains("syntax error", ex.Message)
            Assert.Equal(1, ex.NativeError)
        End Using
    End Sub

#Region " Helpers "

    ''' <summary>
    ''' What the web site's user pages call. ASP.NET runs the site in an AppDomain of its own, and
    ''' SaveUser and SaveAuthorizationRole need a request (they read the signed-in user), so this
    ''' runs in another domain, inside a request with no one signed in. Under Mono a request
    ''' context turns its domain's configuration over to web.config for good, so what reads the
    ''' configuration goes first: the provider opens its connection, and the trace settings that
    ''' Debug.Print (DataHelper.FieldExists) reads are loaded.
    ''' </summary>
    Public NotInheritable Class UserPages
        Inherits MarshalByRefObject

        ''' <summary>
        ''' One provider per instance, created inside the other domain.
        ''' </summary>
        Private ReadOnly mobjProvider As New SqlCeProvider

        Public Sub New()
            mobjProvider.GetMfpHelperSettings()
            Dim listeners As Integer = Trace.Listeners.Count ' loads the trace settings
        End Sub

        Public Function SaveRole(name As String, resource As String, permission As AuthorizationRolePermission.PermissionTypes) As Integer
            BeginRequest()
            Dim role As New AuthorizationRole With {.Name = name}
            ' A single permission, on the given page.
            role.Permissions.Add(resource, New AuthorizationRolePermission(-1, resource, permission))
            ' Returns the new role's ID, which SaveUser takes.
            Return mobjProvider.SaveAuthorizationRole(role)
        End Function

        Public Function SaveUser(id As Integer, username As String, role As Integer, forcePasswordChange As Boolean) As Integer
            BeginRequest()
            Dim user As New User With {.ID = id, .Username = username, .UserType = User.UserTypes.Standard, .AuthorizationRoleID = role}
            ' A fixed password; the test checks only permissions.
            user.SetPassword("secret")
            user.ForcePasswordChange = forcePasswordChange
            ' Returns the saved user's ID.
            Return mobjProvider.SaveUser(user, False)
        End Function

        Private Shared Sub BeginRequest()
            HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(TextWriter.Null))
        End Sub
    End Class

    ''' <summary>The provider's own table lookup, which is open to its subclasses only.</summary>
    Private NotInheritable Class SchemaProbe
        Inherits SqlCeProvider

        Public Shared Function Has(table As String) As Boolean
            ' TableExists is shared, so the derived class calls it without a provider instance.
            Return TableExists(DatabaseUtilities.GetConnectionString(), table)
        End Function
    End Class

    Private Function NewDevice(number As Integer, address As String, Optional department As String = "", Optional model As String = "M-1",
                               Optional name As String = "", Optional location As String = "", Optional minutesBefore As Integer = 0,
                               Optional emailToPrint As Boolean = False) As MfpDevice
        ' The address is set after construction: the constructor looks an IP address up in DNS
        ' (and reading the row looks the host name up again), and only 127.0.0.1 is in /etc/hosts.
        Dim device As New MfpDevice("Contoso", model, mstrTag & "-" & number, "", "00:11:22:33:44:0" & number, 8080, False,
                                    MfpDevice.MfpConnectionTypes.Network, MfpDevice.DeviceTypes.Printer)
        device.NetworkAddress = address
        device.Department = department
        device.Name = name
        device.Location = location
        ' 9:00 today minus the given minutes, so larger values mean earlier notifications.
        device.LastNotification = Date.Today.AddHours(9).AddMinutes(-minutesBefore)
        device.AllowEmailToPrint = emailToPrint
        Return device
    End Function

    ''' <summary>The numbers of this test's devices, in the order listed.</summary>
    Private Function Mine(devices As MfpDeviceList) As String
        ' The number is the serial's last character, which holds for device numbers 0 to 9;
        ' devices 2, 1 and 3 listed in that order give "213".
        Return String.Concat(devices.Where(Function(d) d.SerialNumber.StartsWith(mstrTag)).Select(Function(d) d.SerialNumber.Last()))
    End Function

    ''' <summary>The copies the version upgrade leaves beside the database, with their write times.</summary>
    Private Shared Function VersionCopies(folder As String) As String()
        ' Sorted by name, with each copy's last write time in UTC ticks, so a rewritten copy
        ' changes the list even under the same name.
        Return Directory.GetFiles(folder, "micas-agent_*.sdf").OrderBy(Function(f) f).
            Select(Function(f) Path.GetFileName(f) & " " & File.GetLastWriteTimeUtc(f).Ticks).ToArray()
    End Function

#End Region

End Class
