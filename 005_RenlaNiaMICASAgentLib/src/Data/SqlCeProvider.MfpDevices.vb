' Reads and writes MFP device rows in the Devices table, going through SqlCeHelper on the class's
' shared Connection. The read methods build MfpDevice objects from data readers. When a built
' device reports NetworkAddressUpdated, its address is written straight back with
' UpdateMfpDeviceNetworkAddress, so reading can change the database. Most writes find their row by
' the Manufacturer, ModelName and SerialNumber triple and stamp DateLastUpdated with the local
' Now. UpdateMfpDeviceByNetworkAddress and UpdateMfpDeviceModelByNetworkAddress select rows by
' network address instead, and they can rewrite parts of that identifying triple.
Imports System.Data.SqlServerCe

Namespace Data
  ' Provides the MICASAgent with a Data Access Layer to SqlCe.
  Partial Public Class SqlCeProvider
    Implements IDisposable

#Region " MfpDevices "

    ''' <summary>
    ''' Returns a single, specific MfpDevice. 
    ''' </summary>
    ''' <param name="SerialNumber">The MFP serial number to find.</param>
    ''' <param name="NetworkAddress">The MFP network address to find.</param>
    ''' <returns>A MFP with the provided serial and network address properties.</returns>
    Public Function GetMfpDeviceBySerialAndNetworkAddress(SerialNumber As String, NetworkAddress As String) As MfpDevice
      Dim oReader As IDataReader
      Dim oMfpDevice As MfpDevice = Nothing

      ' Both columns must match, and both values go in as parameters, so the caller's strings
      ' never become part of the SQL text.
      Dim sql As String = "SELECT * FROM Devices WHERE NetworkAddress = @NetworkAddress AND SerialNumber = @SerialNumber"

      oReader = SqlCeHelper.ExecuteReader(Connection, sql,
                                          New SqlCeParameter("@NetworkAddress", NetworkAddress),
                                          New SqlCeParameter("@SerialNumber", SerialNumber))
      ' Only the first matching row is used; any further rows with the same address and serial are
      ' ignored. With no match the result stays Nothing.
      If oReader.Read Then
        oMfpDevice = New MfpDevice(oReader)
      End If
      ' The reader is closed before any write-back, so the update below runs only after reading
      ' has finished.
      oReader.Close()

      ' The write-back finds its row by the device's manufacturer, model and serial and stores its
      ' current NetworkAddress, so the caller gets an object that agrees with the updated row.
      If oMfpDevice IsNot Nothing AndAlso oMfpDevice.NetworkAddressUpdated Then
        UpdateMfpDeviceNetworkAddress(oMfpDevice)
      End If

      ' Nothing means no row matched both values; callers must check for it before use.
      Return (oMfpDevice)

    End Function

    ''' <summary>
    ''' Returns a list of registered MfpDevices.
    ''' </summary>
    ''' <returns>A list of registered MfpDevices.</returns>
    Public Function ListMfpDevices(Flags As MfpDevice.RegistrationStates) As MfpDeviceList
      ' With the default order the list is sorted by Department, then Manufacturer, ModelName and
      ' Name, all ascending.
      Return (ListMfpDevices(Flags, MfpDevice.MfpDeviceSortOrders.Department, False))
    End Function

    ''' <summary>
    ''' Returns a list of registered MfpDevices sorted by the provided sort order and direction.
    ''' </summary>
    ''' <returns>A sorted list of registered MfpDevices.</returns>
    Public Function ListMfpDevices(Flags As MfpDevice.RegistrationStates, SortOrder As MfpDevice.MfpDeviceSortOrders, Descending As Boolean) As MfpDeviceList
      Dim oReader As IDataReader
      Dim oMfpDevices As New MfpDeviceList
      Dim oMfpDevice As MfpDevice
      ' The filter stays empty unless at least one of the four registration flags is set, and an
      ' empty filter returns every row.
      Dim where As String = ""
      Dim sql As String = "SELECT * FROM Devices "

      ' Only an exact match with All skips filtering; a combination of individual flags is handled
      ' by the OR clauses below.
      If Flags = MfpDevice.RegistrationStates.All Then
        where = ""
      Else
        ' Each flag test takes the bitwise And result as a Boolean, so any nonzero overlap counts.
        ' Each flag that is set adds its own bit test on RegistrationStatusIndex. For example,
        ' Detected Or Disabled gives "WHERE (…Detected… <> 0) OR (…Disabled… <> 0)".
        If Flags And MfpDevice.RegistrationStates.Detected Then
          where &= "WHERE (RegistrationStatusIndex & " & MfpDevice.RegistrationStates.Detected & " <> 0) "
        End If
        If Flags And MfpDevice.RegistrationStates.Disabled Then
          ' The first clause added opens with WHERE and each later one with OR, so a row matching
          ' any requested state is returned.
          If where = String.Empty Then where &= "WHERE " Else where &= "OR "
          where &= "(RegistrationStatusIndex & " & MfpDevice.RegistrationStates.Disabled & " <> 0) "
        End If
        ' Rows whose RegistrationStatusIndex is NULL count as Registered, so a request for
        ' registered devices also returns rows that have no status stored.
        If Flags And MfpDevice.RegistrationStates.Registered Then
          If where = String.Empty Then where &= "WHERE " Else where &= "OR "
          where &= "(RegistrationStatusIndex & " & MfpDevice.RegistrationStates.Registered & " <> 0 OR RegistrationStatusIndex IS NULL) "
        End If
        If Flags And MfpDevice.RegistrationStates.HandledByOtherAgent Then
          If where = String.Empty Then where &= "WHERE " Else where &= "OR "
          where &= "(RegistrationStatusIndex & " & MfpDevice.RegistrationStates.HandledByOtherAgent & " <> 0) "
        End If
      End If
      ' Only enum values and fixed text go into this SQL, which is why it can be put together by
      ' concatenation instead of parameters.
      sql &= where

      Select Case SortOrder
        ' Each branch repeats the chosen direction on every tie-breaker column, so Descending
        ' reverses the whole key and not just its first column. A SortOrder value not listed here
        ' adds no ORDER BY, and rows come back in whatever order the engine returns.
        Case MfpDevice.MfpDeviceSortOrders.AllowEmailToPrint
          sql &= "ORDER BY AllowEmailToPrint" & OrderDirection(Descending) & ", Department" & OrderDirection(Descending) & ", Manufacturer" & OrderDirection(Descending) & ", Name" & OrderDirection(Descending)
        Case MfpDevice.MfpDeviceSortOrders.Department
          sql &= "ORDER BY Department" & OrderDirection(Descending) & ", Manufacturer" & OrderDirection(Descending) & ", ModelName" & OrderDirection(Descending) & ", Name" & OrderDirection(Descending)
        Case MfpDevice.MfpDeviceSortOrders.LastNotification
          sql &= "ORDER BY LastNotification" & OrderDirection(Descending)
        Case MfpDevice.MfpDeviceSortOrders.Location
          sql &= "ORDER BY Location" & OrderDirection(Descending) & ", Department" & OrderDirection(Descending) & ", Manufacturer" & OrderDirection(Descending) & ", Name" & OrderDirection(Descending)
        Case MfpDevice.MfpDeviceSortOrders.ModelName
          sql &= "ORDER BY ModelName" & OrderDirection(Descending) & ", Manufacturer" & OrderDirection(Descending)
        Case MfpDevice.MfpDeviceSortOrders.Name
          sql &= "ORDER BY Name" & OrderDirection(Descending)
        Case MfpDevice.MfpDeviceSortOrders.NetworkAddress
          sql &= "ORDER BY NetworkAddress" & OrderDirection(Descending)
        Case MfpDevice.MfpDeviceSortOrders.Registered
          ' Rows are ranked 0 when RenlaNiaRegistrationId is NULL or equal to Guid.Empty, and 1
          ' otherwise. Ascending therefore lists unregistered devices first and Descending lists
          ' registered ones first. COALESCE maps NULL to the empty-Guid text so both cases share
          ' the 0 branch.
          sql &= "ORDER BY CASE COALESCE(RenlaNiaRegistrationId, '" & Guid.Empty.ToString & "') " &
                "  WHEN '" & Guid.Empty.ToString & "' THEN 0 " &
                "  ELSE 1 END" & OrderDirection(Descending)
        Case MfpDevice.MfpDeviceSortOrders.SerialNumber
          sql &= "ORDER BY SerialNumber" & OrderDirection(Descending)
      End Select

      ' The reader runs without parameters because the statement above holds no caller-supplied
      ' text.
      oReader = SqlCeHelper.ExecuteReader(Connection, sql)
      While oReader.Read
        oMfpDevice = New MfpDevice(oReader)

        ' Unlike the single-device lookup, this write-back runs while the reader is still open,
        ' once for each row that reports a changed address.
        If oMfpDevice IsNot Nothing AndAlso oMfpDevice.NetworkAddressUpdated Then
          UpdateMfpDeviceNetworkAddress(oMfpDevice)
        End If

        oMfpDevices.Add(oMfpDevice)
      End While
      oReader.Close()

      ' The database orders NetworkAddress as text. The list is then sorted again in memory with
      ' MfpDeviceComparer, so for this order the caller sees the comparer's result.
      If SortOrder = MfpDevice.MfpDeviceSortOrders.NetworkAddress Then
        oMfpDevices.Sort(New MfpDeviceComparer(MfpDevice.MfpDeviceSortOrders.NetworkAddress, Descending))
      End If

      Return (oMfpDevices)
    End Function

    ''' <summary>
    ''' Returns the direction with a leading space, so it can be appended straight after a column
    ''' name in the ORDER BY text built above.
    ''' </summary>
    Private Function OrderDirection(Descending As Boolean) As String
      Select Case Descending
        Case False
          Return (" ASC")
        Case True
          Return (" DESC")
      End Select
      Return (" ASC")
    End Function

    ''' <summary>
    ''' Returns a list of MfpDevices by NetworkAddress.
    ''' </summary>
    ''' <returns>A list of MfpDevices by NetworkAddress.</returns>
    Public Function ListMfpDevicesByNetworkAddress(NetworkAddress As String) As MfpDeviceList
      Dim oReader As IDataReader
      Dim oMfpDevices As New MfpDeviceList
      Dim oMfpDevice As MfpDevice

      ' The address must match exactly, and several devices can share one address, so the result
      ' may hold more than one entry. With no match the result is an empty list, not Nothing.
      Dim sql As String = "SELECT * FROM Devices WHERE NetworkAddress = @NetworkAddress"

      oReader = SqlCeHelper.ExecuteReader(Connection, sql, New SqlCeParameter("@NetworkAddress", NetworkAddress))
      While oReader.Read
        oMfpDevice = New MfpDevice(oReader)

        If oMfpDevice IsNot Nothing AndAlso oMfpDevice.NetworkAddressUpdated Then
          ' Each returned device that reports a changed address has that address written back
          ' before it is added, just as the other read paths do.
          UpdateMfpDeviceNetworkAddress(oMfpDevice)
        End If

        oMfpDevices.Add(oMfpDevice)
      End While
      oReader.Close()

      Return (oMfpDevices)
    End Function

    ''' <summary>
    ''' Saves as an upsert. If a row with the same manufacturer, model and serial exists it is
    ''' overwritten in full; otherwise AddMfpDevice is called.
    ''' </summary>
    Public Sub SaveMfpDevice(MfpDevice As Data.MfpDevice)
      Dim originalMfp As Data.MfpDevice = Nothing
      ' The lookup uses the same identifying triple that UpdateMfpDevice uses, so the update
      ' branch always targets the row that was just found.
      originalMfp = GetMfpDevice(MfpDevice.Manufacturer, MfpDevice.ModelName, MfpDevice.SerialNumber)

      If originalMfp IsNot Nothing Then
        UpdateMfpDevice(MfpDevice)
      Else
        AddMfpDevice(MfpDevice)
      End If

    End Sub

    ''' <summary>
    ''' Writes only LastNotification, matched on the identifying triple. If no row matches, nothing
    ''' changes.
    ''' </summary>
    Public Sub UpdateMfpDeviceLastNotification(MfpDevice As Data.MfpDevice)
      Dim sql As String

      sql = "UPDATE Devices SET LastNotification = @LastNotification, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@LastNotification", MfpDevice.LastNotification),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    ''' <summary>
    ''' Writes only the registration id, which ListMfpDevices' Registered order and
    ''' UpdateMfpDeviceModelByNetworkAddress' filter both depend on.
    ''' </summary>
    Public Sub UpdateMfpDeviceRegistrationId(MfpDevice As Data.MfpDevice)
      Dim sql As String

      sql = "UPDATE Devices SET RenlaNiaRegistrationID = @RenlaNiaRegistrationId, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@RenlaNiaRegistrationID", MfpDevice.RenlaNiaRegistrationId),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    ''' <summary>
    ''' Updates the passed object in memory first and writes to the database only if something
    ''' changed. A port of -1, an empty address or MAC, and a DeviceType of 0 each mean "leave as
    ''' is".
    ''' </summary>
    Public Sub UpdateMfpDeviceNetworkSettings(MfpDevice As Data.MfpDevice, NetworkAddress As String, MACAddress As String, DeviceType As Data.MfpDevice.DeviceTypes, WebServicePort As Integer)
      Dim changed As Boolean = False
      Dim sql As String

      ' Any port other than -1 marks a change, even one equal to the stored port, which forces the
      ' write below.
      If Not WebServicePort = -1 Then
        MfpDevice.WebServicePort = WebServicePort
        changed = True
      End If

      If Not NetworkAddress = String.Empty Then
        ' The address counts as changed only if it differs. SetHostName then runs so that the
        ' HostName written below matches the new address.
        If Not MfpDevice.NetworkAddress = NetworkAddress Then
          MfpDevice.NetworkAddress = NetworkAddress
          MfpDevice.SetHostName()
          changed = True
        End If
      End If

      ' Any non-empty MAC is taken as a change without comparing it to the current value.
      If Not MACAddress = String.Empty Then
        MfpDevice.MACAddress = MACAddress
        changed = True
      End If

      ' A device type is filled in only when none is known yet (0), so an existing type is never
      ' replaced here.
      If MfpDevice.DeviceType = 0 Then
        If Not DeviceType = 0 Then
          MfpDevice.DeviceType = DeviceType
          changed = True
        End If
      End If

      ' For example, ("", "", 0, -1) on a device with a known type changes nothing and runs no
      ' SQL. A port of 8080 with the other arguments left at their sentinels writes the row.
      If changed Then
        sql = "UPDATE Devices SET NetworkAddress = @NetworkAddress, MACAddress = @MACAddress, WebServicePort = @WebServicePort, HostName = @HostName, DeviceTypeIndex = @DeviceTypeIndex, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
          ' Every one of the five columns is written from the object, so fields that were not
          ' passed are rewritten with their current values. A port of -1 is stored as NULL.
          SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                      New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                      New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                      New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                      New SqlCeParameter("@NetworkAddress", MfpDevice.NetworkAddress),
                                      New SqlCeParameter("@MACAddress", MfpDevice.MACAddress),
                                      New SqlCeParameter("@HostName", MfpDevice.HostName),
                                      New SqlCeParameter("@DeviceTypeIndex", MfpDevice.DeviceType),
                                      New SqlCeParameter("@WebServicePort", IIf(MfpDevice.WebServicePort = -1, DBNull.Value, MfpDevice.WebServicePort)),
                                      New SqlCeParameter("@DateLastUpdated", Now))
      End If

    End Sub

    ''' <summary>
    ''' Stores the object's NetworkAddress on the row found by the identifying triple. The read
    ''' methods above call it when a device reports NetworkAddressUpdated.
    ''' </summary>
    Public Sub UpdateMfpDeviceNetworkAddress(MfpDevice As Data.MfpDevice)
      Dim sql As String

      sql = "UPDATE Devices SET NetworkAddress = @NetworkAddress, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@NetworkAddress", MfpDevice.NetworkAddress),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    Public Sub ClearMfpDeviceNetworkAddress(MfpDevice As Data.MfpDevice)
      Dim sql As String

      ' The object is changed as well as the row, so the caller's copy stays consistent with what
      ' is stored.
      MfpDevice.NetworkAddress = ""
      sql = "UPDATE Devices SET NetworkAddress = @NetworkAddress, MACAddress = @MACAddress, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
      ' Both the NetworkAddress and MACAddress parameters take the now-empty NetworkAddress, so
      ' the row receives an empty string in both columns.
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@NetworkAddress", MfpDevice.NetworkAddress),
                                  New SqlCeParameter("@MACAddress", MfpDevice.NetworkAddress),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    Public Sub SetMfpDeviceHasReported(MfpDevice As Data.MfpDevice)
      Dim sql As String

      sql = "UPDATE Devices SET HasReportedError = @HasReportedError, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
      ' The flag is set on the object before the write, so the object and the row both end up
      ' True.
      MfpDevice.HasReportedError = True
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@HasReportedError", MfpDevice.HasReportedError),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    ''' <summary>
    ''' Rewrites every non-key column from the object, matched on the identifying triple. It is
    ''' reached only through SaveMfpDevice, after that method has confirmed the row exists.
    ''' </summary>
    Private Sub UpdateMfpDevice(MfpDevice As Data.MfpDevice)
      Dim sql As String

      sql = "UPDATE Devices SET Department = @Department, Name = @Name, Location = @Location, IsThirdParty = @IsThirdParty, NetworkAddress = @NetworkAddress, MACAddress = @MACAddress, WebServicePort = @WebServicePort, HostName = @HostName, RenlaNiaRegistrationID = @RenlaNiaRegistrationId, LastNotification = @LastNotification, OSAPageID = @OSAPageID, OSAPortalID = @OSAPortalID, OSAPageDateTime = @OSAPageDateTime, AllowEmailToPrint = @AllowEmailToPrint, DataCollectionEnabled = @DataCollectionEnabled, Salt = @Salt, SNMPCommunity = @SNMPCommunity, SNMPV3UserName = @SNMPV3UserName, SNMPV3AuthenticationKey = @SNMPV3AuthenticationKey, SNMPV3PrivacyKey = @SNMPV3PrivacyKey, SNMPV3AuthenticationAlgorithm = @SNMPV3AuthenticationAlgorithm, SNMPV3PrivacyAlgorithm = @SNMPV3PrivacyAlgorithm, SNMPV3Enabled = @SNMPV3Enabled, SNMPV3ContextName = @SNMPV3ContextName, HasReportedError = @HasReportedError, ConnectionType = @ConnectionType, DeviceTypeIndex = @DeviceTypeIndex, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
      ' Sentinel values are stored as NULL: a WebServicePort of -1, a CurrentOSAPageDateTime of
      ' DateTime.MinValue, and a Salt of Guid.Empty. The SNMP community and keys are stored from
      ' the object's Encrypted properties.
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@Department", MfpDevice.Department),
                                  New SqlCeParameter("@Name", MfpDevice.Name),
                                  New SqlCeParameter("@Location", MfpDevice.Location),
                                  New SqlCeParameter("@IsThirdParty", MfpDevice.IsThirdParty),
                                  New SqlCeParameter("@NetworkAddress", MfpDevice.NetworkAddress),
                                  New SqlCeParameter("@MACAddress", MfpDevice.MACAddress),
                                  New SqlCeParameter("@WebServicePort", IIf(MfpDevice.WebServicePort = -1, DBNull.Value, MfpDevice.WebServicePort)),
                                  New SqlCeParameter("@HostName", MfpDevice.HostName),
                                  New SqlCeParameter("@RenlaNiaRegistrationID", MfpDevice.RenlaNiaRegistrationId),
                                  New SqlCeParameter("@LastNotification", MfpDevice.LastNotification),
                                  New SqlCeParameter("@OSAPageID", MfpDevice.CurrentOSAPageId),
                                  New SqlCeParameter("@OSAPortalID", MfpDevice.CurrentOSAPortalId),
                                  New SqlCeParameter("@OSAPageDateTime", IIf(MfpDevice.CurrentOSAPageDateTime = DateTime.MinValue, DBNull.Value, MfpDevice.CurrentOSAPageDateTime)),
                                  New SqlCeParameter("@AllowEmailToPrint", MfpDevice.AllowEmailToPrint),
                                  New SqlCeParameter("@DataCollectionEnabled", MfpDevice.DataCollectionEnabled),
                                  New SqlCeParameter("@Salt", IIf(MfpDevice.Salt = Guid.Empty, DBNull.Value, MfpDevice.Salt)),
                                  New SqlCeParameter("@SNMPCommunity", MfpDevice.EncryptedSNMPCommunity),
                                  New SqlCeParameter("@SNMPV3UserName", MfpDevice.SNMPV3UserName),
                                  New SqlCeParameter("@SNMPV3AuthenticationKey", MfpDevice.EncryptedSNMPV3AuthenticationKey),
                                  New SqlCeParameter("@SNMPV3PrivacyKey", MfpDevice.EncryptedSNMPV3PrivacyKey),
                                  New SqlCeParameter("@SNMPV3AuthenticationAlgorithm", MfpDevice.SNMPV3AuthenticationAlgorithm),
                                  New SqlCeParameter("@SNMPV3PrivacyAlgorithm", MfpDevice.SNMPV3PrivacyAlgorithm),
                                  New SqlCeParameter("@SNMPV3Enabled", MfpDevice.SNMPV3Enabled),
                                  New SqlCeParameter("@SNMPV3ContextName", MfpDevice.SNMPV3ContextName),
                                  New SqlCeParameter("@HasReportedError", MfpDevice.HasReportedError),
                                  New SqlCeParameter("@ConnectionType", MfpDevice.ConnectionType),
                                  New SqlCeParameter("@DeviceTypeIndex", MfpDevice.DeviceType),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    ''' <summary>
    ''' Fills in rows found at a network address whose Manufacturer or ModelName is still the
    ''' literal 'Unknown'. It overwrites the identifying triple with the object's values as well.
    ''' </summary>
    Public Sub UpdateMfpDeviceByNetworkAddress(MfpDevice As Data.MfpDevice)
      Dim sql As String

      ' Every row at that address with an 'Unknown' manufacturer or model is updated, so
      ' duplicates at one address all receive the same identity. Rows whose identity is already
      ' known are left untouched.
      sql = "UPDATE Devices SET Manufacturer = @Manufacturer, ModelName = @ModelName, SerialNumber = @SerialNumber, Department = @Department, Name = @Name, Location = @Location, IsThirdParty = @IsThirdParty, NetworkAddress = @NetworkAddress, MACAddress = @MACAddress, WebServicePort = @WebServicePort, HostName = @HostName, RenlaNiaRegistrationID = @RenlaNiaRegistrationId, LastNotification = @LastNotification, OSAPageID = @OSAPageID, OSAPortalID = @OSAPortalID, OSAPageDateTime = @OSAPageDateTime, AllowEmailToPrint = @AllowEmailToPrint, DataCollectionEnabled = @DataCollectionEnabled, Salt = @Salt, SNMPCommunity = @SNMPCommunity, SNMPV3UserName = @SNMPV3UserName, SNMPV3AuthenticationKey = @SNMPV3AuthenticationKey, SNMPV3PrivacyKey = @SNMPV3PrivacyKey, SNMPV3AuthenticationAlgorithm = @SNMPV3AuthenticationAlgorithm, SNMPV3PrivacyAlgorithm = @SNMPV3PrivacyAlgorithm, SNMPV3Enabled = @SNMPV3Enabled, SNMPV3ContextName = @SNMPV3ContextName, HasReportedError = @HasReportedError, DateLastUpdated = @DateLastUpdated WHERE (Manufacturer = 'Unknown' OR ModelName = 'Unknown') AND NetworkAddress = @NetworkAddress"
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@Department", MfpDevice.Department),
                                  New SqlCeParameter("@Name", MfpDevice.Name),
                                  New SqlCeParameter("@Location", MfpDevice.Location),
                                  New SqlCeParameter("@IsThirdParty", MfpDevice.IsThirdParty),
                                  New SqlCeParameter("@NetworkAddress", MfpDevice.NetworkAddress),
                                  New SqlCeParameter("@MACAddress", MfpDevice.MACAddress),
                                  New SqlCeParameter("@WebServicePort", IIf(MfpDevice.WebServicePort = -1, DBNull.Value, MfpDevice.WebServicePort)),
                                  New SqlCeParameter("@HostName", MfpDevice.HostName),
                                  New SqlCeParameter("@RenlaNiaRegistrationID", MfpDevice.RenlaNiaRegistrationId),
                                  New SqlCeParameter("@LastNotification", MfpDevice.LastNotification),
                                  New SqlCeParameter("@OSAPageID", MfpDevice.CurrentOSAPageId),
                                  New SqlCeParameter("@OSAPortalID", MfpDevice.CurrentOSAPortalId),
                                  New SqlCeParameter("@OSAPageDateTime", IIf(MfpDevice.CurrentOSAPageDateTime = DateTime.MinValue, DBNull.Value, MfpDevice.CurrentOSAPageDateTime)),
                                  New SqlCeParameter("@AllowEmailToPrint", MfpDevice.AllowEmailToPrint),
                                  New SqlCeParameter("@DataCollectionEnabled", MfpDevice.DataCollectionEnabled),
                                  New SqlCeParameter("@Salt", IIf(MfpDevice.Salt = Guid.Empty, DBNull.Value, MfpDevice.Salt)),
                                  New SqlCeParameter("@SNMPCommunity", MfpDevice.EncryptedSNMPCommunity),
                                  New SqlCeParameter("@SNMPV3UserName", MfpDevice.SNMPV3UserName),
                                  New SqlCeParameter("@SNMPV3AuthenticationKey", MfpDevice.EncryptedSNMPV3AuthenticationKey),
                                  New SqlCeParameter("@SNMPV3PrivacyKey", MfpDevice.EncryptedSNMPV3PrivacyKey),
                                  New SqlCeParameter("@SNMPV3AuthenticationAlgorithm", MfpDevice.SNMPV3AuthenticationAlgorithm),
                                  New SqlCeParameter("@SNMPV3PrivacyAlgorithm", MfpDevice.SNMPV3PrivacyAlgorithm),
                                  New SqlCeParameter("@SNMPV3Enabled", MfpDevice.SNMPV3Enabled),
                                  New SqlCeParameter("@SNMPV3ContextName", MfpDevice.SNMPV3ContextName),
                                  New SqlCeParameter("@HasReportedError", MfpDevice.HasReportedError),
                                  New SqlCeParameter("@ConnectionType", MfpDevice.ConnectionType),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    ''' <summary>
    ''' Changes only ModelName, on a row that matches manufacturer, serial and address and has no
    ''' registration id (NULL or Guid.Empty). Registered devices keep their stored model.
    ''' </summary>
    Public Sub UpdateMfpDeviceModelByNetworkAddress(MfpDevice As Data.MfpDevice)
      Dim sql As String

      ' Once the model changes, the row's identifying triple changes too, so any later
      ' triple-keyed update must use the new ModelName.
      sql = "UPDATE Devices SET ModelName = @ModelName, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND SerialNumber = @SerialNumber AND NetworkAddress = @NetworkAddress AND (RenlaNiaRegistrationID IS NULL OR RenlaNiaRegistrationID = @NullRegistrationID)"
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@NetworkAddress", MfpDevice.NetworkAddress),
                                  New SqlCeParameter("@NullRegistrationID", Guid.Empty),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

    ''' <summary>
    ''' The object must already hold the new serial. The row is found with OldSerial, and the other
    ''' methods find it by the new serial afterwards.
    ''' </summary>
    Public Sub UpdateMfpDeviceSerial(MfpDevice As Data.MfpDevice, OldSerial As String)
      Dim sql As String

      ' Manufacturer and ModelName must still match the stored row. If either has changed on the
      ' object, no row matches and the serial stays as it was.
      sql = "UPDATE Devices SET SerialNumber = @SerialNumber, DateLastUpdated = @DateLastUpdated " &
          "WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @OldSerialNumber "
      SqlCeHelper.ExecuteNonQuery(Connection, sql,
                                  New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                  New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                  New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                  New SqlCeParameter("@OldSerialNumber", OldSerial),
                                  New SqlCeParameter("@DateLastUpdated", Now))
    End Sub

#End Region 'MfpDevices

  End Class
End Namespace
