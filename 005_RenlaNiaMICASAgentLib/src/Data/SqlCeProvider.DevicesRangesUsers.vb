' Persists devices, discovery ranges, users and job log entries in a SQL Server Compact database.
' Statements are run through SqlCeHelper on the provider's shared Connection with named
' SqlCeParameter values. The Save methods look up an existing row by a natural key (RangeStart,
' user ID or username, or the job's manufacturer, model, serial and job IDs) and then choose
' UPDATE or INSERT, so callers need not know whether the row exists. Sentinel values in the models
' become database NULL: -1 for ports, role IDs and acting-user IDs, Nothing for dates, and an
' empty string for usernames. Readers are drained into model objects and closed before each method
' returns, and audit columns are filled from the authenticated web user.
Option Explicit On
Option Strict On
Option Compare Binary 

Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models

Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.SqlServerCe
Imports System.Web
Imports Newtonsoft.Json
Imports System.Collections.Concurrent

Namespace Data


    Partial Public Class SqlCeProvider
        Implements IDisposable

#Region "Mfp Device"
        ''' <summary>
        ''' Inserts a new Devices row. The registration status is always written as Detected,
        ''' whatever the device object holds, so a device enters the table in that state and is
        ''' moved on later through UpdateMfpDeviceState. The SNMP community and SNMPv3 keys are
        ''' stored in their encrypted forms together with the device's Salt. DateAdded is stamped
        ''' with the local time of the insert.
        ''' </summary>
        Private Sub AddMfpDevice(MfpDevice As MfpDevice)
            Dim strSQL As String = "INSERT INTO Devices  " +
                " (Manufacturer, ModelName, SerialNumber, Department, Name, Location, IsThirdParty, NetworkAddress, MACAddress, WebServicePort, HostName, RenlaNiaRegistrationID,   " +
                " LastNotification, OSAPageID, OSAPortalID, OSAPageDateTime, AllowEmailToPrint, DataCollectionEnabled, RegistrationStatusIndex,   " +
                " Salt, SNMPCommunity, SNMPV3UserName, SNMPV3AuthenticationKey, SNMPV3PrivacyKey, SNMPV3AuthenticationAlgorithm, SNMPV3PrivacyAlgorithm, SNMPV3Enabled, SNMPV3ContextName, HasReportedError, ConnectionType, DeviceTypeIndex, DateAdded) VALUES  " +
                " (@Manufacturer, @ModelName, @SerialNumber, @Department, @Name, @Location, @IsThirdParty, @NetworkAddress, @MACAddress, @WebServicePort, @HostName, @RenlaNiaRegistrationID,   " +
                " @LastNotification, @OSAPageID, @OSAPortalID, @OSAPageDateTime, @AllowEmailToPrint, @DataCollectionEnabled, @RegistrationStatusIndex,   " +
                " @Salt, @SNMPCommunity, @SNMPV3UserName, @SNMPV3AuthenticationKey, @SNMPV3PrivacyKey, @SNMPV3AuthenticationAlgorithm, @SNMPV3PrivacyAlgorithm, @SNMPV3Enabled, @SNMPV3ContextName, @HasReportedError, @ConnectionType, @DeviceTypeIndex, @DateAdded) "

            ' IIf evaluates both branches and returns Object, which SqlCeParameter accepts. A
            ' WebServicePort of -1, or a date equal to Nothing, is sent as DBNull, so the column
            ' is left NULL instead of holding the sentinel.
            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                        strSQL,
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
                                        New SqlCeParameter("@LastNotification", IIf(MfpDevice.LastNotification = Nothing, DBNull.Value, MfpDevice.LastNotification)),
                                        New SqlCeParameter("@OSAPageID", MfpDevice.CurrentOSAPageId),
                                        New SqlCeParameter("@OSAPortalID", MfpDevice.CurrentOSAPortalId),
                                        New SqlCeParameter("@OSAPageDateTime", IIf(MfpDevice.CurrentOSAPageDateTime = Nothing, DBNull.Value, MfpDevice.CurrentOSAPageDateTime)),
                                        New SqlCeParameter("@AllowEmailToPrint", MfpDevice.AllowEmailToPrint),
                                        New SqlCeParameter("@DataCollectionEnabled", MfpDevice.DataCollectionEnabled),
                                        New SqlCeParameter("@RegistrationStatusIndex", MfpDevice.RegistrationStates.Detected),
                                        New SqlCeParameter("@Salt", MfpDevice.Salt),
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
                                        New SqlCeParameter("@DateAdded", Now))

        End Sub

        ''' <summary>
        ''' Rewrites the descriptive and connection fields of an existing device. The row is found
        ''' by OriginalSerial, so the serial number itself can change in this call: a row saved with
        ''' serial A is found by OriginalSerial A and rewritten with the device's new serial B.
        ''' Registration status, SNMP settings, salt, error flag, connection type, device type and
        ''' DateAdded are left untouched.
        ''' </summary>
        Public Sub UpdateMfpDeviceBySerialAndNetworkAddress(MfpDevice As MfpDevice, OriginalSerial As String, NetworkAddress As String)

            ' The same @NetworkAddress parameter, bound from MfpDevice.NetworkAddress, is both
            ' written and used in the WHERE clause. The match therefore requires the stored
            ' address to equal the device's current one; when the two differ, no row is updated.
            Dim strSQL As String = "UPDATE Devices SET Manufacturer = @Manufacturer, ModelName = @ModelName," +
                "SerialNumber = @SerialNumber,Department = @Department, Name = @Name, Location = @Location, IsThirdParty = @IsThirdParty, NetworkAddress = @NetworkAddress, MACAddress = @MACAddress, WebServicePort = @WebServicePort, HostName = @HostName, RenlaNiaRegistrationID = @RenlaNiaRegistrationId, LastNotification = @LastNotification, " +
                "OSAPageID = @OSAPageID, OSAPortalID = @OSAPortalID, OSAPageDateTime = @OSAPageDateTime, AllowEmailToPrint = @AllowEmailToPrint, DataCollectionEnabled = @DataCollectionEnabled, " +
                "DateLastUpdated = @DateLastUpdated WHERE NetworkAddress = @NetworkAddress AND SerialNumber = @OriginalSerial"

            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                    strSQL,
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
                                    New SqlCeParameter("@OSAPageDateTime", IIf(MfpDevice.CurrentOSAPageDateTime = Nothing, DBNull.Value, MfpDevice.CurrentOSAPageDateTime)),
                                    New SqlCeParameter("@AllowEmailToPrint", MfpDevice.AllowEmailToPrint),
                                    New SqlCeParameter("@DataCollectionEnabled", MfpDevice.DataCollectionEnabled),
                                     New SqlCeParameter("@OriginalSerial", OriginalSerial),
                                    New SqlCeParameter("@DateLastUpdated", Now))


        End Sub

        ''' <summary>
        ''' Writes the device's registration status and refreshes DateLastUpdated. The row is keyed
        ''' on manufacturer, model and serial rather than ID. When the new status is Registered, the
        ''' device claims its network address, and the other devices listed at that address are
        ''' moved to Disabled.
        ''' </summary>
        Public Sub UpdateMfpDeviceState(MfpDevice As MfpDevice)
            Dim strSQL As String = "UPDATE Devices SET RegistrationStatusIndex = @RegistrationStatusIndex, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                        strSQL,
                                        New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                        New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                        New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                        New SqlCeParameter("@RegistrationStatusIndex", MfpDevice.RegistrationStatus),
                                        New SqlCeParameter("@DateLastUpdated", Now))

            If (MfpDevice.RegistrationStatus = MfpDevice.RegistrationStates.Registered) Then

                'remove any devices with the same network address who are registered
                For Each deviceOld In ListMfpDevicesByNetworkAddress(MfpDevice.NetworkAddress)

                    ' Devices are told apart by ID here, so the device just registered keeps its
                    ' status. Every other entry at the address is disabled whatever status it held
                    ' before.
                    If deviceOld.ID <> MfpDevice.ID Then
                        ' Each neighbour's write goes through a separate provider instance rather
                        ' than through Me.
                        Dim provider As SqlCeProvider = New SqlCeProvider()
                        deviceOld.SetRegistrationStatus(MfpDevice.RegistrationStates.Disabled)
                        ' The NoCheck variant writes only the status, without the Registered
                        ' follow-up, so disabling a neighbour cannot start another pass over the
                        ' address list.
                        provider.UpdateMfpDeviceStateNoCheck(deviceOld)
                        provider = Nothing
                    End If
                Next

            End If


        End Sub

        ''' <summary>
        ''' Same status write as UpdateMfpDeviceState, keyed on manufacturer, model and serial, but
        ''' with no disabling of other devices at the address. This is the form used inside that
        ''' cascade, so each neighbour is written exactly once.
        ''' </summary>
        Public Sub UpdateMfpDeviceStateNoCheck(MfpDevice As MfpDevice)
            Dim strSQL As String = "UPDATE Devices SET RegistrationStatusIndex = @RegistrationStatusIndex, DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                        strSQL,
                                        New SqlCeParameter("@Manufacturer", MfpDevice.Manufacturer),
                                        New SqlCeParameter("@ModelName", MfpDevice.ModelName),
                                        New SqlCeParameter("@SerialNumber", MfpDevice.SerialNumber),
                                        New SqlCeParameter("@RegistrationStatusIndex", MfpDevice.RegistrationStatus),
                                        New SqlCeParameter("@DateLastUpdated", Now))


        End Sub

        ''' <summary>
        ''' Stamps DateLastUpdated with the current time for the device identified by manufacturer,
        ''' model and serial, changing nothing else. If the triple matches no row, nothing changes.
        ''' </summary>
        Public Sub UpdateMfpDeviceLastUpdated(Manufacturer As String, ModelName As String, SerialNumber As String)
            Dim strSQL As String = "UPDATE Devices SET DateLastUpdated = @DateLastUpdated WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"
            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                        strSQL,
                                        New SqlCeParameter("@Manufacturer", Manufacturer),
                                        New SqlCeParameter("@ModelName", ModelName),
                                        New SqlCeParameter("@SerialNumber", SerialNumber),
                                        New SqlCeParameter("@DateLastUpdated", Now))

        End Sub


#End Region

#Region "Discovery Range"

        ''' <summary>
        ''' Looks up a discovery range by RangeStart, which serves as the row key throughout this
        ''' region. Only the first row read is used, and Nothing is returned when none matches.
        ''' </summary>
        Public Function GetDiscoveryRange(RangeStart As String) As DiscoveryRange
            Dim dataReader As IDataReader
            Dim range As DiscoveryRange = Nothing

            Dim strSQL As String = "SELECT * FROM DiscoveryRange WHERE RangeStart = @RangeStart"
            dataReader = SqlCeHelper.ExecuteReader(Me.Connection,
                                                   strSQL,
                                                   New SqlCeParameter("@RangeStart", RangeStart))

            If dataReader.Read() Then
                range = New DiscoveryRange(dataReader)
            End If

            dataReader.Close()
            Return range
        End Function

        Public Sub SaveDiscoveryRange(DiscoveryRange As DiscoveryRange)
            Dim discoveryRangeCheck As DiscoveryRange = Nothing

            discoveryRangeCheck = GetDiscoveryRange(DiscoveryRange.RangeStart)

            If (discoveryRangeCheck IsNot Nothing) Then
                UpdateDiscoveryRange(DiscoveryRange)
            Else
                AddDiscoveryRange(DiscoveryRange)
            End If

            ' IsSaved is set only after the write returns; if either statement throws, the flag
            ' keeps its previous value.
            DiscoveryRange.IsSaved = True

        End Sub

        ''' <summary>
        ''' Rewrites every column except RangeStart and DateAdded. DateLastExecuted is written as
        ''' NULL when the range holds no execution date.
        ''' </summary>
        Private Sub UpdateDiscoveryRange(DiscoveryRange As DiscoveryRange)
            Dim strSQL As String = "UPDATE DiscoveryRange SET RangeEnd = @RangeEnd, Name = @Name, ScheduleIntervalType = @ScheduleIntervalType, ScheduleIntervalValue = @ScheduleIntervalValue, ScheduleIntervalData = @ScheduleIntervalData, DateLastExecuted = @DateLastExecuted, DateLastUpdated = @DateLastUpdated WHERE RangeStart = @RangeStart "

            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                        strSQL,
                                        New SqlCeParameter("@RangeStart", DiscoveryRange.RangeStart),
                                        New SqlCeParameter("@RangeEnd", DiscoveryRange.RangeEnd),
                                        New SqlCeParameter("@Name", DiscoveryRange.Name),
                                        New SqlCeParameter("@ScheduleIntervalType", DiscoveryRange.ScheduleIntervalType),
                                        New SqlCeParameter("@ScheduleIntervalValue", DiscoveryRange.ScheduleIntervalValue),
                                        New SqlCeParameter("@ScheduleIntervalData", DiscoveryRange.ScheduleIntervalData),
                                        New SqlCeParameter("@DateLastExecuted", IIf(DiscoveryRange.DateLastExecuted = Nothing, DBNull.Value, DiscoveryRange.DateLastExecuted)),
                                        New SqlCeParameter("@DateLastUpdated", Now))
        End Sub

        ''' <summary>
        ''' Inserts a new range with DateAdded set to now. DateLastExecuted follows the same
        ''' Nothing-to-NULL rule as the update.
        ''' </summary>
        Private Sub AddDiscoveryRange(DiscoveryRange As DiscoveryRange)
            Dim strSQL As String = "INSERT INTO DiscoveryRange  " +
                " (RangeStart, RangeEnd, Name, ScheduleIntervalType, ScheduleIntervalValue, ScheduleIntervalData, DateLastExecuted, DateAdded) VALUES  " +
                " (@RangeStart, @RangeEnd, @Name, @ScheduleIntervalType, @ScheduleIntervalValue, @ScheduleIntervalData, @DateLastExecuted, @DateAdded) "

            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                        strSQL,
                                        New SqlCeParameter("@RangeStart", DiscoveryRange.RangeStart),
                                        New SqlCeParameter("@RangeEnd", DiscoveryRange.RangeEnd),
                                        New SqlCeParameter("@Name", DiscoveryRange.Name),
                                        New SqlCeParameter("@ScheduleIntervalType", DiscoveryRange.ScheduleIntervalType),
                                        New SqlCeParameter("@ScheduleIntervalValue", DiscoveryRange.ScheduleIntervalValue),
                                        New SqlCeParameter("@ScheduleIntervalData", DiscoveryRange.ScheduleIntervalData),
                                        New SqlCeParameter("@DateLastExecuted", IIf(DiscoveryRange.DateLastExecuted = Nothing, DBNull.Value, DiscoveryRange.DateLastExecuted)),
                                        New SqlCeParameter("@DateAdded", Now))
        End Sub

        ''' <summary>
        ''' Records a run of the range without touching its name, end or schedule, so a caller can
        ''' note execution without overwriting other edits saved in the meantime.
        ''' </summary>
        Public Sub UpdateLastExecutionDate(DiscoveryRange As DiscoveryRange)
            Dim strSQL As String = "UPDATE DiscoveryRange SET DateLastExecuted = @DateLastExecuted, DateLastUpdated = @DateLastUpdated WHERE RangeStart = @RangeStart "

            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                        strSQL,
                                        New SqlCeParameter("@RangeStart", DiscoveryRange.RangeStart),
                                        New SqlCeParameter("@DateLastExecuted", IIf(DiscoveryRange.DateLastExecuted = Nothing, DBNull.Value, DiscoveryRange.DateLastExecuted)),
                                        New SqlCeParameter("@DateLastUpdated", Now))

        End Sub

        ''' <summary>
        ''' Deletes by RangeStart alone; the other fields of the passed object play no part.
        ''' </summary>
        Public Sub DeleteDiscoveryRange(DiscoveryRange As DiscoveryRange)
            Dim strSQL As String = "DELETE FROM DiscoveryRange WHERE RangeStart = @RangeStart"
            SqlCeHelper.ExecuteNonQuery(Me.Connection,
                                        strSQL,
                                        New SqlCeParameter("@RangeStart", DiscoveryRange.RangeStart))
        End Sub

        ''' <summary>
        ''' Reads every range, ordered by RangeStart, into a new list. An empty table yields an
        ''' empty list rather than Nothing.
        ''' </summary>
        Public Function ListDiscoveryRanges() As List(Of DiscoveryRange)
            Dim DiscoveryRanges As New List(Of DiscoveryRange)

            Dim rangeItem As DiscoveryRange
            Dim dataReader As IDataReader

            Dim strSQL = "SELECT * FROM DiscoveryRange ORDER BY RangeStart "
            dataReader = SqlCeHelper.ExecuteReader(Me.Connection, strSQL)

            Do While dataReader.Read
                rangeItem = New DiscoveryRange(dataReader)
                DiscoveryRanges.Add(rangeItem)
            Loop

            dataReader.Close()

            Return DiscoveryRanges

        End Function

#End Region

#Region "Users"

        ''' <summary>
        ''' Resolves the signed-in web user to a Users.ID for the AddedById and ChangedById columns.
        ''' It reads HttpContext.Current, so it expects to be called while a web request is being
        ''' served. It returns -1 when no user is authenticated or the name has no row in Users, and
        ''' the callers then store that -1 as NULL.
        ''' </summary>
        Private Function GetCurrentUserId() As Integer

            If (System.Web.HttpContext.Current.User IsNot Nothing) AndAlso
                (System.Web.HttpContext.Current.User.Identity IsNot Nothing) AndAlso
                (System.Web.HttpContext.Current.User.Identity.IsAuthenticated = True) Then

                Dim renlaNiaUser As User = GetUser(System.Web.HttpContext.Current.User.Identity.Name)
                If (renlaNiaUser Is Nothing) Then Return -1
                Return renlaNiaUser.ID

            Else
                Return -1
            End If
        End Function
        ''' <summary>
        ''' Fetches a user by ID from Users alone. Unlike the username overload, it does not join
        ''' AuthorizationRoles, so the role name is not part of the row handed to User.
        ''' </summary>
        Public Function GetUser(ID As Integer) As User

            Dim dataReader As IDataReader
            Dim foundUser As User = Nothing

            Dim strSQL As String = "SELECT * FROM Users WHERE ID = @ID "
            dataReader = SqlCeHelper.ExecuteReader(Me.Connection,
                                                   strSQL,
                                                   New SqlCeParameter("@ID", ID))

            If dataReader.Read() Then
                foundUser = New User(dataReader)
            End If

            dataReader.Close()
            Return foundUser

        End Function
        ''' <summary>
        ''' Fetches a user by username and adds the role's Name as AuthorizationRoleName through a
        ''' LEFT JOIN, so a user with no role or an unknown role ID is still returned.
        ''' GetCurrentUserId and AddWindowsUser both use this overload, and the latter checks the
        ''' role name.
        ''' </summary>
        Public Function GetUser(Username As String) As User

            Dim dataReader As IDataReader
            Dim foundUser As User = Nothing

            Dim strSQL As String = "SELECT Users.*, AuthorizationRoles.Name AS AuthorizationRoleName FROM Users LEFT JOIN AuthorizationRoles ON AuthorizationRoles.ID = Users.AuthorizationRoleID WHERE Username = @Username "
            dataReader = SqlCeHelper.ExecuteReader(Me.Connection,
                                                   strSQL,
                                                   New SqlCeParameter("@Username", Username))

            If dataReader.Read() Then
                foundUser = New User(dataReader)
            End If

            dataReader.Close()
            Return foundUser

        End Function

        ''' <summary>
        ''' Lists every user ordered by UserName, with no role or audit joins.
        ''' </summary>
        Public Function ListUsers() As List(Of User)
            Dim users As New List(Of User)
            Dim userItem As User
            Dim dataReader As IDataReader

            Dim strSQL = "SELECT * FROM Users ORDER BY UserName"
            dataReader = SqlCeHelper.ExecuteReader(Me.Connection, strSQL)

            Do While dataReader.Read()
                userItem = New User(dataReader)
                users.Add(userItem)
            Loop

            dataReader.Close()

            Return users
        End Function

        ''' <summary>
        ''' Works like ListUsers but joins Users to itself twice, turning AddedById and ChangedById
        ''' into the user names AddedByUser and ChangedByUser. The LEFT JOINs keep rows whose audit
        ''' IDs are NULL or match no user, giving NULL names for them.
        ''' </summary>
        Public Function ReportUsers() As List(Of User)

            Dim users As New List(Of User)
            Dim userItem As User
            Dim dataReader As IDataReader

            Dim strSQL As String = "SELECT Users.*, AddedBy.UserName AS AddedByUser, ChangedBy.UserName AS ChangedByUser " +
                 " FROM Users LEFT JOIN Users AS AddedBy ON AddedBy.ID = Users.AddedById " +
                 "LEFT JOIN Users AS ChangedBy ON ChangedBy.ID = Users.ChangedById ORDER BY Users.UserName "
            dataReader = SqlCeHelper.ExecuteReader(Me.Connection, strSQL)

            Do While dataReader.Read
                userItem = New User(dataReader)
                users.Add(userItem)
            Loop

            dataReader.Close()

            Return users

        End Function

        ''' <summary>
        ''' Saves a user and returns its database ID. When User.ID is set, the existing row is
        ''' chosen by ID. When User.ID is -1, it is looked up by username only if ReplaceExisting is
        ''' True; otherwise an insert is attempted. Example: ID -1, username operator1,
        ''' ReplaceExisting True and an existing row with ID 7 gives User.ID = 7, an update and a
        ''' return of 7. With ReplaceExisting False, the same call goes straight to AddUser.
        ''' </summary>
        Public Function SaveUser(User As User, ReplaceExisting As Boolean) As Integer

            Dim userCheck As User = Nothing

            If (User.ID = -1) Then
                If (ReplaceExisting = True) Then
                    userCheck = GetUser(User.Username)
                Else
                    userCheck = Nothing
                End If
            Else
                userCheck = GetUser(User.ID)
            End If


            If (userCheck IsNot Nothing) Then
                ' The found ID is copied into the object because UpdateUser keys its WHERE clause
                ' on User.ID.
                User.ID = userCheck.ID
                UpdateUser(User, GetCurrentUserId())
                Return userCheck.ID
            Else
                ' An ID other than -1 that matches no row also ends here, so the user is inserted
                ' under a new identity and the returned ID differs from the one passed in.
                Return AddUser(User, GetCurrentUserId())
            End If


        End Function
        ''' <summary>
        ''' Stamps LastLoginDate for the named user; no other column, DateLastChanged included, is
        ''' touched.
        ''' </summary>
        Public Sub UpdateUserLoginDate(UserName As String)

            Dim strSQL As String = "UPDATE Users SET LastLoginDate = @LastLoginDate WHERE Username = @Username "
            SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
                                        New SqlCeParameter("@Username", UserName),
                                        New SqlCeParameter("@LastLoginDate", Now))

        End Sub
        ''' <summary>
        ''' Overwrites the editable user columns for the row with User.ID and records CurrentUserID
        ''' as ChangedById, or NULL when it is -1. An empty username and an AuthorizationRoleID of
        ''' -1 are stored as NULL. AddedById and DateAdded keep their insert-time values.
        ''' PasswordHash is written exactly as given, so callers must pass the existing hash to keep
        ''' a password unchanged.
        ''' </summary>
        Private Sub UpdateUser(User As User, CurrentUserID As Integer)
            Dim strSQL As String = "UPDATE Users SET Username = @Username, LimitGroup = @LimitGroup, " +
                "AuthorityGroup = @AuthorityGroup, AuthorizationRoleID = @AuthorizationRoleID, PasswordHash = @PasswordHash, UserTypeIndex = @UserTypeIndex, " +
                "ChangedById = @ChangedById,DateLastChanged = @DateLastChanged, ForcePasswordChange = @ForcePasswordChange WHERE ID = @ID "

            SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
                                        New SqlCeParameter("@ID", User.ID),
                                        New SqlCeParameter("@Username", IIf(User.Username = String.Empty, DBNull.Value, User.Username)),
                                        New SqlCeParameter("@LimitGroup", User.LimitGroup),
                                        New SqlCeParameter("@AuthorityGroup", User.AuthorityGroup),
                                        New SqlCeParameter("@AuthorizationRoleID", IIf(User.AuthorizationRoleID = -1, DBNull.Value, User.AuthorizationRoleID)),
                                        New SqlCeParameter("@PasswordHash", User.PasswordHash),
                                        New SqlCeParameter("@UserTypeIndex", User.UserType),
                                        New SqlCeParameter("@ChangedById", IIf(CurrentUserID = -1, DBNull.Value, CurrentUserID)),
                                        New SqlCeParameter("@ForcePasswordChange", User.ForcePasswordChange),
                                        New SqlCeParameter("@DateLastChanged", Now))
        End Sub

        ''' <summary>
        ''' Ensures a Windows-integrated login has a Users row. A new user is inserted with no
        ''' acting user and takes the role with ID 1 when IsAdministrator is set. An existing user
        ''' is only ever moved to role ID 1, never away from it: this happens when the flag is set
        ''' and the joined role name is not administrators.
        ''' </summary>
        Public Function AddWindowsUser(UserName As String, IsAdministrator As Boolean) As Integer

            Dim renlaNiaUser As User = GetUser(UserName)

            If (renlaNiaUser Is Nothing) Then

                renlaNiaUser = New User()
                renlaNiaUser.UserType = User.UserTypes.WindowsIntegrated
                renlaNiaUser.Username = UserName
                If (IsAdministrator = True) Then renlaNiaUser.AuthorizationRoleID = 1

                AddUser(renlaNiaUser, -1)


            Else
                'update if administrator
                If (IsAdministrator = True) Then
                    ' Option Compare Binary makes this string comparison case-sensitive, so a role
                    ' name in any other casing also goes on to the update.
                    If (renlaNiaUser.AuthorizationRoleName <> "administrators") Then
                        'update the user to the correct authorization role
                        renlaNiaUser.AuthorizationRoleID = 1
                        ' The user is recorded as the one who changed its own row, because
                        ' ChangedById is set from its own ID.
                        UpdateUser(renlaNiaUser, renlaNiaUser.ID)

                    End If
                End If


            End If


        End Function

        Private Function AddUser(User As User, CurrentUserID As Integer) As Integer

            Dim strSQL As String = "INSERT INTO Users  " +
                " (Username, LimitGroup, AuthorityGroup, AuthorizationRoleID, UserTypeIndex, PasswordHash, ForcePasswordChange, AddedById, DateAdded) VALUES  " +
                " (@Username, @LimitGroup, @AuthorityGroup, @AuthorizationRoleID, @UserTypeIndex, @PasswordHash, @ForcePasswordChange, @AddedById, @DateAdded) "

            SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
                                        New SqlCeParameter("@Username", IIf(User.Username = String.Empty, DBNull.Value, User.Username)),
                                          New SqlCeParameter("@LimitGroup", User.LimitGroup),
                                        New SqlCeParameter("@AuthorityGroup", User.AuthorityGroup),
                                        New SqlCeParameter("@AuthorizationRoleID", IIf(User.AuthorizationRoleID = -1, DBNull.Value, User.AuthorizationRoleID)),
                                        New SqlCeParameter("@PasswordHash", User.PasswordHash),
                                        New SqlCeParameter("@UserTypeIndex", User.UserType),
                                        New SqlCeParameter("@DateAdded", Now),
                                        New SqlCeParameter("@ForcePasswordChange", User.ForcePasswordChange),
                                        New SqlCeParameter("@AddedByID", IIf(CurrentUserID = -1, DBNull.Value, CurrentUserID)))

            Return CInt(SqlCeHelper.ExecuteScalar(Connection, "SELECT @@IDENTITY"))

        End Function
        ''' <summary>
        ''' Deletes by ID with no lookup first. Rows whose AddedById or ChangedById point at the
        ''' deleted user then show NULL names in ReportUsers through its LEFT JOINs.
        ''' </summary>
        Public Sub DeleteUser(ID As Integer)
            Dim strSQL As String = "DELETE FROM Users WHERE ID = @ID"

            SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
                                             New SqlCeParameter("@ID", ID))

        End Sub

#End Region

#Region "Job Log"

        ''' <summary>
        ''' Saves a job log entry and then its properties. The entry is looked up by manufacturer,
        ''' model, serial, job ID and JobLogID; a found entry is updated, otherwise the entry is
        ''' inserted. Properties are written only after the parent entry, each through
        ''' SaveJobLogProperty with the same five key values.
        ''' </summary>
        Public Sub SaveJobLog(JobLogItem As JobLogItem)

            Dim jobLogItemCheck As JobLogItem = Nothing
            jobLogItemCheck = GetJobLog(JobLogItem.Manufacturer, JobLogItem.ModelName, JobLogItem.SerialNumber, JobLogItem.JobID, JobLogItem.JobLogID, False)

            If (jobLogItemCheck IsNot Nothing) Then
                UpdateJobLog(JobLogItem)
                ' When the stored entry has an empty JobLogID and the incoming one carries a
                ' value, UpdateJobLogProperties is called with the key fields and the new
                ' JobLogID. This happens before the loop below saves the current properties.
                If (jobLogItemCheck.JobLogID = "") AndAlso (JobLogItem.JobLogID <> "") Then
                    UpdateJobLogProperties(JobLogItem.Manufacturer, JobLogItem.ModelName, JobLogItem.SerialNumber, JobLogItem.JobID, JobLogItem.JobLogID)
                End If
            Else
                AddJobLog(JobLogItem)

            End If

            'add log properties, prevent duplicates

            For Each jobLogProperty As JobLogProperty In JobLogItem.Properties.Values
                ' Each property is saved with the entry's key fields, including the JobLogID just
                ' written, so it is tied to the same entry as the record above.
                SaveJobLogProperty(JobLogItem.Manufacturer, JobLogItem.ModelName, JobLogItem.SerialNumber, JobLogItem.JobID, JobLogItem.JobLogID, jobLogProperty)
            Next

        End Sub

#End Region




    End Class

End Namespace
