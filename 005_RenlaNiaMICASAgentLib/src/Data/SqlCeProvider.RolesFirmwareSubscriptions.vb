' Stores authorization roles with their per-resource permissions, firmware update queue entries,
' device subscriptions and per-device job settings in a SQL Server Compact database, using
' SqlCeHelper calls on the shared Me.Connection. Most save methods read before they write: they
' look up an existing row by a key (role ID, role and resource pair, product registration ID or
' host name) and then branch to an UPDATE or an INSERT. Each reader is drained into model objects
' built from the reader and closed before the next query opens. That order is why the job-settings
' loaders run only after the device reader closes. Saving a role cascades into saving its
' permissions, and loading a device cascades into its four job-settings loaders.
Namespace Data
Partial Public Class SqlCeProvider
    Implements IDisposable

#Region "AuthorizationRoles"

    ''' <summary>
    ''' Removes a role in dependency order. Its permission rows go first, then every user pointing
    ''' at it has its role set to NULL, and only then is the role row deleted, so no permission or
    ''' user row is left referencing a missing role. The three statements are separate
    ''' ExecuteNonQuery calls with no transaction in this method, so a failure partway leaves the
    ''' earlier steps applied.
    ''' </summary>
    Public Sub DeleteAuthorizationRole(ID As Integer)
        Dim sql As String
        sql = "DELETE FROM AuthorizationRolePermissions WHERE AuthorizationRoleID = @AuthorizationRoleID"
        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql, New System.Data.SqlServerCe.SqlCeParameter("@AuthorizationRoleID", ID))

        sql = "UPDATE Users SET AuthorizationRoleID = NULL WHERE AuthorizationRoleID = @ID"
        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql, New System.Data.SqlServerCe.SqlCeParameter("@ID", ID))

        sql = "DELETE FROM AuthorizationRoles WHERE ID = @ID"
        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql, New System.Data.SqlServerCe.SqlCeParameter("@ID", ID))
    End Sub

    ''' <summary>
    ''' Inserts or updates a role and then all its permissions, and returns the role's database ID.
    ''' An ID of -1 marks a new role and skips the lookup. Any other ID is updated only if that row
    ''' still exists; otherwise a new row is inserted. For example, a role with ID 7 that was
    ''' deleted elsewhere is added again and may come back as ID 12, and each permission is then
    ''' stamped with 12 before it is saved.
    ''' </summary>
    Public Function SaveAuthorizationRole(AuthorizationRole As AuthorizationRole) As Integer
        Dim ar As AuthorizationRole = Nothing
        If AuthorizationRole.ID <> -1 Then
            ar = GetAuthorizationRole(AuthorizationRole.ID)
        End If
        Dim result As Integer
        If ar IsNot Nothing Then
            UpdateAuthorizationRole(AuthorizationRole, GetCurrentUserId)
            result = AuthorizationRole.ID
        Else
            ' A new role's ID is the identity returned from the insert. The ID field on the passed
            ' object is not changed; only the returned value carries the new ID.
            result = AddAuthorizationRole(AuthorizationRole, GetCurrentUserId)
        End If
        ' Each permission is given the resolved role ID before saving, which matters for new roles
        ' whose permissions still carry the old or placeholder ID. Permissions missing from the
        ' dictionary are not deleted here; only the ones present are updated or inserted.
        For Each arp In AuthorizationRole.Permissions.Values
            arp.AuthorizationRoleID = result
            SaveAuthorizationRolePermission(arp)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Overwrites the name and stamps the change-audit columns with the given user and the current
    ''' local time. AddedById and DateAdded are left untouched.
    ''' </summary>
    Private Sub UpdateAuthorizationRole(AuthorizationRole As AuthorizationRole, CurrentUserID As Integer)
        Dim sql As String
        sql = "UPDATE AuthorizationRoles " &
              "SET Name = @Name, " &
              "ChangedByID = @ChangedByID, " &
              "DateLastChanged = @DateLastChanged " &
              "WHERE ID = @ID "

        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                                   New System.Data.SqlServerCe.SqlCeParameter("@ID", AuthorizationRole.ID),
                                   New System.Data.SqlServerCe.SqlCeParameter("@Name", IIf(AuthorizationRole.Name = String.Empty, DBNull.Value, AuthorizationRole.Name)),
                                   New System.Data.SqlServerCe.SqlCeParameter("@ChangedByID", CurrentUserID),
                                   New System.Data.SqlServerCe.SqlCeParameter("@DateLastChanged", Now))
    End Sub

    ''' <summary>
    ''' Inserts a new role with creation audit data and returns the identity value generated for it.
    ''' ChangedByID and DateLastChanged are not written on insert.
    ''' </summary>
    Private Function AddAuthorizationRole(AuthorizationRole As AuthorizationRole, CurrentUserID As Integer) As Integer
        Dim sql As String
        sql = "INSERT INTO AuthorizationRoles  " &
              " (Name, AddedById, DateAdded) " &
              "VALUES  " &
              " (@Name, @AddedById, @DateAdded) "

        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                                    New System.Data.SqlServerCe.SqlCeParameter("@ID", AuthorizationRole.ID),
                                    New System.Data.SqlServerCe.SqlCeParameter("@Name", IIf(AuthorizationRole.Name = String.Empty, DBNull.Value, AuthorizationRole.Name)),
                                    New System.Data.SqlServerCe.SqlCeParameter("@AddedByID", CurrentUserID),
                                    New System.Data.SqlServerCe.SqlCeParameter("@DateAdded", Now))

        Dim newID As Integer
        ' @@IDENTITY is read by a second command on the same connection, so this must follow the
        ' INSERT directly with no other insert in between. The scalar result is converted to
        ' Integer on assignment.
        newID = SqlCeHelper.ExecuteScalar(Me.Connection, "SELECT @@IDENTITY")
        Return newID
    End Function

    ''' <summary>
    ''' Loads all roles sorted by name into a dictionary keyed by ID, and optionally attaches every
    ''' permission row. The dictionary lets the permissions, read in a second pass, be matched to
    ''' their role by ID.
    ''' </summary>
    Public Function ListAuthorizationRoles(IncludePermissions As Boolean) As AuthorizationRole()
        Dim ar As New Dictionary(Of Integer, AuthorizationRole)

        Dim sql As String
        sql = "SELECT * FROM AuthorizationRoles ORDER BY Name ASC"
        Dim rdr As System.Data.IDataReader = SqlCeHelper.ExecuteReader(Me.Connection, sql)
        While rdr.Read()
            ' A missing ID reads as 0, and two rows with the same key would make Add throw.
            ar.Add(DataHelper.GetInteger(rdr, "ID", 0), New AuthorizationRole(rdr))
        End While
        ' The first reader must be closed before the permission query opens a second one on the
        ' same connection.
        rdr.Close()

        If IncludePermissions = True Then
            sql = "SELECT * FROM AuthorizationRolePermissions ORDER BY AuthorizationRoleID"
            rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql)
            While rdr.Read
                ' Permission rows whose role was not in the first result are skipped. Within a
                ' role, permissions are keyed by ResourceIdentifier, so two rows for the same
                ' resource under one role would make Add throw.
                If ar.ContainsKey(DataHelper.GetInteger(rdr, "AuthorizationRoleId", 0)) = True Then
                    ar.Item(DataHelper.GetInteger(rdr, "AuthorizationRoleId", 0)).Permissions.Add(DataHelper.GetString(rdr, "ResourceIdentifier"), New AuthorizationRolePermission(rdr))
                End If
            End While
            rdr.Close()
        End If


        Return ar.Values.ToArray
    End Function

    ''' <summary>
    ''' Builds a role list for reports that includes the user names of whoever added and last
    ''' changed each role. The LEFT JOINs keep roles whose audit user IDs are NULL or match no user,
    ''' and those name columns come back NULL. Permissions are not loaded here.
    ''' </summary>
    Public Function ReportAuthorizationRoles() As List(Of AuthorizationRole)
        Dim result As New List(Of AuthorizationRole)

        Dim sql As String
        sql = "SELECT AuthorizationRoles.*, AddedBy.UserName AS AddedByUser, ChangedBy.UserName AS ChangedByUser  FROM AuthorizationRoles LEFT JOIN Users AS AddedBy ON AddedBy.ID = AuthorizationRoles.AddedById LEFT JOIN Users AS ChangedBy ON ChangedBy.ID = AuthorizationRoles.ChangedById ORDER BY Name ASC"
        Dim rdr As System.Data.IDataReader = SqlCeHelper.ExecuteReader(Me.Connection, sql)
        While rdr.Read()
            result.Add(New AuthorizationRole(rdr))
        End While
        rdr.Close()

        Return result
    End Function

    ''' <summary>
    ''' Looks up the single permission for a role and resource pair. It returns Nothing when no row
    ''' matches, which SaveAuthorizationRolePermission uses to choose between insert and update. If
    ''' several rows match, only the first is read.
    ''' </summary>
    Public Function GetAuthorizationRolePermission(AuthorizationRoleID As Integer, ResourceIdentifier As String) As AuthorizationRolePermission
        Dim result As AuthorizationRolePermission = Nothing

        Dim sql As String
        sql = "SELECT * FROM AuthorizationRolePermissions " &
              "WHERE AuthorizationRoleID = @AuthorizationRoleID " &
              "AND ResourceIdentifier = @ResourceIdentifier"

        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                    New System.Data.SqlServerCe.SqlCeParameter("@AuthorizationRoleID", AuthorizationRoleID),
                                    New System.Data.SqlServerCe.SqlCeParameter("@ResourceIdentifier", ResourceIdentifier))
        If rdr.Read() Then
            result = New AuthorizationRolePermission(rdr)
        End If
        rdr.Close()

        Return result
    End Function

    ''' <summary>
    ''' Inserts or updates on the pair of role ID and resource identifier. An existing row only has
    ''' its permission level changed; otherwise a new row is inserted.
    ''' </summary>
    Public Sub SaveAuthorizationRolePermission(AuthorizationRolePermission As AuthorizationRolePermission)
        Dim update As AuthorizationRolePermission = Nothing
        update = GetAuthorizationRolePermission(AuthorizationRolePermission.AuthorizationRoleID, AuthorizationRolePermission.ResourceIdentifier)
        If update IsNot Nothing Then
            UpdateAuthorizationRolePermission(AuthorizationRolePermission)
        Else
            AddAuthorizationRolePermission(AuthorizationRolePermission)
        End If
    End Sub

    ''' <summary>
    ''' Works out the permission a user has on a resource. The user record is read first: a pending
    ''' forced password change raises ResetPasswordException, and a role named exactly
    ''' "Administrators" returns FullControl without any permission query. Otherwise the user's role
    ''' is joined to its permission row for the resource, and no match yields None.
    ''' </summary>
    Public Function GetUserPermission(Username As String, ResourceIdentifier As String) As AuthorizationRolePermission.PermissionTypes
        Dim result As AuthorizationRolePermission.PermissionTypes = AuthorizationRolePermission.PermissionTypes.None
        Dim sql As String

        Dim foundUser As Models.User = GetUser(Username)
        ' Implicit join of Users to AuthorizationRolePermissions through the user's role ID, so a
        ' user whose role is NULL matches nothing and gets None.
        sql = "SELECT PermissionTypeIndex FROM Users, AuthorizationRolePermissions " &
            "WHERE Username = @Username " &
            "AND ResourceIdentifier = @ResourceIdentifier " &
            "AND AuthorizationRolePermissions.AuthorizationRoleID = Users.AuthorizationRoleID "

        Dim rdr As System.Data.IDataReader
        ' The password-change check comes before the administrator shortcut, so an administrator
        ' with a pending reset also gets the exception.
        If foundUser.ForcePasswordChange = True Then
            Throw New ResetPasswordException
        ElseIf foundUser.AuthorizationRoleName = "Administrators" Then
            Return AuthorizationRolePermission.PermissionTypes.FullControl
        End If

        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                    New System.Data.SqlServerCe.SqlCeParameter("@Username", Username),
                                    New System.Data.SqlServerCe.SqlCeParameter("@ResourceIdentifier", ResourceIdentifier))
        If rdr.Read() Then
            ' The stored integer becomes the enum by parsing its string form. For example, a
            ' PermissionTypeIndex of 2 becomes "2" and parses to the member whose value is 2, and
            ' a NULL column reads as 0. Only the first matching row is used.
            result = [Enum].Parse(GetType(AuthorizationRolePermission.PermissionTypes), DataHelper.GetInteger(rdr, "PermissionTypeIndex", 0).ToString)
        End If
        rdr.Close()
        Return result
    End Function

    ''' <summary>
    ''' Only the permission level can change. Role ID and resource identifier are used solely to
    ''' find the row.
    ''' </summary>
    Private Sub UpdateAuthorizationRolePermission(AuthorizationRolePermission As AuthorizationRolePermission)
        Dim sql As String
        sql = "UPDATE AuthorizationRolePermissions " &
              "SET PermissionTypeIndex = @PermissionTypeIndex " &
              "WHERE AuthorizationRoleID = @AuthorizationRoleID " &
              "AND ResourceIdentifier = @ResourceIdentifier"

        ' The Permissions property is written into the PermissionTypeIndex column, the same column
        ' GetUserPermission parses back into the enum.
        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                               New System.Data.SqlServerCe.SqlCeParameter("@PermissionTypeIndex", AuthorizationRolePermission.Permissions),
                               New System.Data.SqlServerCe.SqlCeParameter("@AuthorizationRoleID", AuthorizationRolePermission.AuthorizationRoleID),
                               New System.Data.SqlServerCe.SqlCeParameter("@ResourceIdentifier", AuthorizationRolePermission.ResourceIdentifier))
    End Sub

    Private Sub AddAuthorizationRolePermission(AuthorizationRolePermission As AuthorizationRolePermission)
        Dim sql As String
        sql = "INSERT INTO AuthorizationRolePermissions  " &
              " (AuthorizationRoleID, ResourceIdentifier, PermissionTypeIndex) " &
              "VALUES  " &
              " (@AuthorizationRoleID, @ResourceIdentifier, @PermissionTypeIndex) "

        ' Parameters are bound by name, so their order here differs from the column list without
        ' effect.
        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                                    New System.Data.SqlServerCe.SqlCeParameter("@PermissionTypeIndex", AuthorizationRolePermission.Permissions),
                                    New System.Data.SqlServerCe.SqlCeParameter("@AuthorizationRoleID", AuthorizationRolePermission.AuthorizationRoleID),
                                    New System.Data.SqlServerCe.SqlCeParameter("@ResourceIdentifier", AuthorizationRolePermission.ResourceIdentifier))
    End Sub

#End Region '"AuthorizationRoles"

#Region "FirmwareUpdate"

    ''' <summary>
    ''' Uses ProductRegistrationID as the queue key. An existing entry is overwritten with the new
    ''' schedule, status and firmware details; otherwise a new entry is added.
    ''' </summary>
    Public Sub SaveFirmwareUpdate(FirmwareUpdate As FirmwareUpdate)
        Dim update As FirmwareUpdate = Nothing
        ' The full entry is read only to test whether it exists.
        update = GetFirmwareUpdate(FirmwareUpdate.ProductRegistrationID)
        If update IsNot Nothing Then
            UpdateFirmwareUpdate(FirmwareUpdate)
        Else
            AddFirmwareUpdate(FirmwareUpdate)
        End If
    End Sub

    ''' <summary>
    ''' Returns the queue entry for a product registration, or Nothing when none exists. If several
    ''' rows share the ID, only the first one read is returned.
    ''' </summary>
    Public Function GetFirmwareUpdate(ProductRegistrationID As Guid) As FirmwareUpdate
        Dim result As FirmwareUpdate = Nothing
        Dim sql As String
        sql = "SELECT * FROM FirmwareUpdateQueue WHERE ProductRegistrationID = @ProductRegistrationID "

        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@ProductRegistrationID", ProductRegistrationID))

        If rdr.Read() Then
            result = New FirmwareUpdate(rdr)
        End If
        rdr.Close()
        Return result
    End Function

    Private Sub AddFirmwareUpdate(FirmwareUpdate As FirmwareUpdate)
        Dim sql As String
        sql = "INSERT INTO FirmwareUpdateQueue (ProductRegistrationID, ScheduledDateTime, StatusIndex, StatusDescription, NewVersion, FirmwareID, FirmwareFilename) VALUES (@ProductRegistrationID, @ScheduledDateTime, @StatusIndex, @StatusDescription, @NewVersion, @FirmwareID, @FirmwareFilename) "

        ' A ScheduledDateTime equal to the Date default value is stored as NULL. Status is written
        ' into the StatusIndex column.
        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                                    New System.Data.SqlServerCe.SqlCeParameter("@ProductRegistrationID", FirmwareUpdate.ProductRegistrationID),
                                    New System.Data.SqlServerCe.SqlCeParameter("@ScheduledDateTime", IIf(FirmwareUpdate.ScheduledDateTime = Nothing, DBNull.Value, FirmwareUpdate.ScheduledDateTime)),
                                    New System.Data.SqlServerCe.SqlCeParameter("@StatusIndex", FirmwareUpdate.Status),
                                    New System.Data.SqlServerCe.SqlCeParameter("@StatusDescription", FirmwareUpdate.StatusDescription),
                                    New System.Data.SqlServerCe.SqlCeParameter("@NewVersion", FirmwareUpdate.NewVersion),
                                    New System.Data.SqlServerCe.SqlCeParameter("@FirmwareID", FirmwareUpdate.FirmwareID),
                                    New System.Data.SqlServerCe.SqlCeParameter("@FirmwareFilename", FirmwareUpdate.FirmwareFilename))
    End Sub

    ''' <summary>
    ''' Rewrites every column except the key, so the caller must supply the complete entry, not only
    ''' the changed fields.
    ''' </summary>
    Private Sub UpdateFirmwareUpdate(FirmwareUpdate As FirmwareUpdate)
        Dim sql As String
        sql = "UPDATE FirmwareUpdateQueue " &
              "SET ScheduledDateTime=@ScheduledDateTime, " &
              "    StatusIndex=@StatusIndex, " &
              "    StatusDescription=@StatusDescription, " &
              "    NewVersion=@NewVersion, " &
              "    FirmwareID=@FirmwareID, " &
              "    FirmwareFilename=@FirmwareFilename " &
              "WHERE ProductRegistrationID=@ProductRegistrationID "
        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                                      New System.Data.SqlServerCe.SqlCeParameter("@ProductRegistrationID", FirmwareUpdate.ProductRegistrationID),
                                      New System.Data.SqlServerCe.SqlCeParameter("@ScheduledDateTime", IIf(FirmwareUpdate.ScheduledDateTime = Nothing, DBNull.Value, FirmwareUpdate.ScheduledDateTime)),
                                      New System.Data.SqlServerCe.SqlCeParameter("@StatusIndex", FirmwareUpdate.Status),
                                      New System.Data.SqlServerCe.SqlCeParameter("@StatusDescription", FirmwareUpdate.StatusDescription),
                                      New System.Data.SqlServerCe.SqlCeParameter("@NewVersion", FirmwareUpdate.NewVersion),
                                      New System.Data.SqlServerCe.SqlCeParameter("@FirmwareID", FirmwareUpdate.FirmwareID),
                                      New System.Data.SqlServerCe.SqlCeParameter("@FirmwareFilename", FirmwareUpdate.FirmwareFilename))
    End Sub


    ''' <summary>
    ''' Returns the whole queue grouped by FirmwareID and, within each firmware, ordered by
    ''' scheduled time.
    ''' </summary>
    Public Function ListFirmWareUpdateQueue() As List(Of FirmwareUpdate)

        Dim result As New List(Of FirmwareUpdate)

        Dim sql As String
        sql = "SELECT * FROM FirmwareUpdateQueue ORDER BY FirmwareID, ScheduledDateTime ASC"
        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql)

        While rdr.Read()
            Dim i As FirmwareUpdate = New FirmwareUpdate(rdr)
            result.Add(i)
        End While
        rdr.Close()
        Return result
    End Function

#End Region

#Region "Device Subscriptions"
    ''' <summary>
    ''' Loads every subscription with no filter or ORDER BY, so the list order is whatever the
    ''' database returns.
    ''' </summary>
    Public Function ListDeviceSubscriptions() As List(Of Data.DeviceSubscription)
        Dim list = New List(Of Data.DeviceSubscription)
        Dim sql As String
        sql = "SELECT * FROM DeviceSubscription "
        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql)
        Dim ds As Data.DeviceSubscription
        While rdr.Read
            ds = New Data.DeviceSubscription(rdr)
            list.Add(ds)
        End While
        rdr.Close()
        Return list
    End Function

    ''' <summary>
    ''' Finds a subscription by endpoint. It returns Nothing if none matches and only the first row
    ''' if several do.
    ''' </summary>
    Public Function GetDeviceSubscription(EndPoint As String) As Data.DeviceSubscription
        Dim result As Data.DeviceSubscription = Nothing

        Dim sql As String
        sql = "SELECT * FROM DeviceSubscription " &
              "WHERE EndPoint = @EndPoint "

        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@EndPoint", EndPoint))

        If rdr.Read Then
            result = New Data.DeviceSubscription(rdr)
        End If
        rdr.Close()
        Return result
    End Function

    ''' <summary>
    ''' Finds a subscription by host name, the key SaveDeviceSubscription uses to decide between
    ''' insert and update.
    ''' </summary>
    Public Function GetDeviceSubscriptionByHostName(HostName As String) As Data.DeviceSubscription
        Dim result As Data.DeviceSubscription = Nothing
        Dim sql As String
        sql = "SELECT * FROM DeviceSubscription " &
              "WHERE HostName = @HostName"

        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@HostName", HostName))

        If rdr.Read Then
            result = New Data.DeviceSubscription(rdr)
        End If
        rdr.Close()
        Return result
    End Function

    ''' <summary>
    ''' Inserts or updates a subscription by host name. The return value is the record as it stood
    ''' before the save: Nothing when a new row was inserted, otherwise the previously stored
    ''' subscription. Callers can use it to tell the two cases apart and to see the old values.
    ''' </summary>
    Public Function SaveDeviceSubscription(DeviceSubscription As Data.DeviceSubscription) As Data.DeviceSubscription
        Dim ds As Data.DeviceSubscription = Nothing
        ds = GetDeviceSubscriptionByHostName(DeviceSubscription.HostName)

        If ds Is Nothing Then
            Dim sql As String
            ' The insert writes only the host, endpoint and subscriber columns; LastChecked and
            ' Retry are not written on insert.
            sql = "INSERT INTO DeviceSubscription " &
                  "  (HostName, EndPoint, SubscribeInfoType, SubscriberName) " &
                  "VALUES " &
                  "  (@HostName, @EndPoint, @SubscribeInfoType, @SubscriberName) "

            SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@HostName", DeviceSubscription.HostName),
                                        New System.Data.SqlServerCe.SqlCeParameter("@EndPoint", DeviceSubscription.EndPoint),
                                        New System.Data.SqlServerCe.SqlCeParameter("@SubscribeInfoType", DeviceSubscription.SubscribeInfoType),
                                        New System.Data.SqlServerCe.SqlCeParameter("@SubscriberName", DeviceSubscription.SubscriberName))
        Else
            Dim sql As String
            ' Only the update path writes LastChecked and Retry, so saving an existing
            ' subscription is how the check time and retry count are stored. The host name cannot
            ' change here because it is the match key.
            sql = "UPDATE DeviceSubscription " &
                  "SET EndPoint = @EndPoint, " &
                  "SubscribeInfoType = @SubscribeInfoType, " &
                  "SubscriberName = @SubscriberName, " &
                  "LastChecked = @LastChecked, " &
                  "Retry = @Retry " &
                  "WHERE HostName = @HostName"
            ' A LastChecked equal to the Date default value is stored as NULL.
            SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@HostName", DeviceSubscription.HostName),
                                        New System.Data.SqlServerCe.SqlCeParameter("@EndPoint", DeviceSubscription.EndPoint),
                                        New System.Data.SqlServerCe.SqlCeParameter("@SubscribeInfoType", DeviceSubscription.SubscribeInfoType),
                                        New System.Data.SqlServerCe.SqlCeParameter("@SubscriberName", DeviceSubscription.SubscriberName),
                                        New System.Data.SqlServerCe.SqlCeParameter("@LastChecked", IIf(DeviceSubscription.LastChecked = Nothing, DBNull.Value, DeviceSubscription.LastChecked)),
                                        New System.Data.SqlServerCe.SqlCeParameter("@Retry", DeviceSubscription.Retry))
        End If
        Return ds
    End Function

    ''' <summary>
    ''' Deletes by endpoint, so every subscription row with that endpoint is removed whatever its
    ''' host name.
    ''' </summary>
    Public Sub DeleteDeviceSubscription(EndPoint As String)
        Dim sql As String
        sql = "DELETE FROM DeviceSubscription " &
              "WHERE EndPoint = @EndPoint"

        SqlCeHelper.ExecuteNonQuery(Me.Connection, sql,
                                    New System.Data.SqlServerCe.SqlCeParameter("@EndPoint", EndPoint))
    End Sub

#End Region

#Region "Device Collection"
    ''' <summary>
    ''' Lists network-connected devices that are printers or have no recorded device type, ordered
    ''' by name. When GetCapabilities is True, each device also gets its four default job-settings
    ''' groups, which adds at least four more queries per device.
    ''' </summary>
    Public Function ListDevicesForPrintQueue(GetCapabilities As Boolean) As List(Of DeviceInfo)
        Dim list As New List(Of DeviceInfo)

        Dim sql As String
        ' The enum values are joined into the SQL text as numeric literals, and
        ' OrderDirection(False) supplies the sort suffix. The IS NULL test keeps devices whose
        ' type index was never set.
        sql = "SELECT * FROM Devices WHERE " &
                " (ConnectionType = " & MfpDevice.MfpConnectionTypes.Network & ") " &
                " AND (DeviceTypeIndex = " & MfpDevice.DeviceTypes.Printer & " OR DeviceTypeIndex IS NULL) " &
                " ORDER BY Name" & OrderDirection(False)
        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql)

        While rdr.Read()
            Dim i As DeviceInfo = New DeviceInfo(rdr)
            list.Add(i)
        End While
        rdr.Close()

        ' Settings are loaded only after the device reader is closed, because each loader opens
        ' its own reader on the shared connection.
        If GetCapabilities = True Then
            For Each d In list
                d.DefaultPrintSettings = GetPrintJobSettingsByDeviceKey(d.ID)
                d.DefaultCopySettings = GetCopyJobSettingsByDeviceKey(d.ID)
                d.DefaultScanSettings = GetScanJobSettingsByDeviceKey(d.ID)
                d.DefaultInstantPrintSettings = GetInstantPrintJobSettingsByDeviceKey(d.ID)
            Next
        End If

        Return list
    End Function

    ''' <summary>
    ''' Finds a device by a string made of manufacturer, model and serial number joined by single
    ''' spaces. For example, manufacturer "Maker", model "M7" and serial "S1" match the ID "Maker M7
    ''' S1". If any of the three columns is NULL, the joined value is NULL and the row never
    ''' matches. A found device then gets all four default settings groups.
    ''' </summary>
    Public Function GetDeviceInfo(ID As String) As DeviceInfo
        Dim result As DeviceInfo = Nothing

        Dim sql As String
        sql = "SELECT * FROM Devices " &
              "WHERE Manufacturer + ' ' + ModelName + ' ' + SerialNumber = @ID "

        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@ID", ID))

        If rdr.Read() Then
            result = New DeviceInfo(rdr)
        End If
        rdr.Close()

        If result IsNot Nothing Then
            result.DefaultPrintSettings = GetPrintJobSettingsByDeviceKey(result.ID)
            result.DefaultCopySettings = GetCopyJobSettingsByDeviceKey(result.ID)
            result.DefaultScanSettings = GetScanJobSettingsByDeviceKey(result.ID)
            result.DefaultInstantPrintSettings = GetInstantPrintJobSettingsByDeviceKey(result.ID)
        End If

        Return result
    End Function

#Region "JobSettings"


    ''' <summary>
    ''' Builds print settings from every DeviceSetting row for this device and the print job type,
    ''' applying each row through SetProperty in name order. The object returned by
    ''' GetJobSettingListItems then replaces the result. A device with no rows still gets a
    ''' default-constructed settings object that passes through GetJobSettingListItems.
    ''' </summary>
    Public Function GetPrintJobSettingsByDeviceKey(DeviceKey As String) As MfpCapabilities.PrintJobSettings
        Dim result As New MfpCapabilities.PrintJobSettings
        Dim sql As String
        sql = "SELECT * FROM DeviceSetting WHERE " &
                " DeviceKey = @DeviceKey " &
                " AND JobType = " & MfpCapabilities.JobSettingsBase.JobTypes.Print & " ORDER BY Name" & OrderDirection(False)
        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@DeviceKey", DeviceKey))

        While rdr.Read()
            Dim i As DeviceSetting = New DeviceSetting(rdr)
            result.SetProperty(i)
        End While
        rdr.Close()
        result = GetJobSettingListItems(DeviceKey, result)
        Return result
    End Function

    ''' <summary>
    ''' Same steps as the print loader, filtered on the copy job type.
    ''' </summary>
    Public Function GetCopyJobSettingsByDeviceKey(DeviceKey As String) As MfpCapabilities.CopyJobSettings
        Dim result As New MfpCapabilities.CopyJobSettings
        Dim sql As String
        sql = "SELECT * FROM DeviceSetting WHERE " &
                " DeviceKey = @DeviceKey " &
                " AND JobType = " & MfpCapabilities.JobSettingsBase.JobTypes.Copy & " ORDER BY Name" & OrderDirection(False)
        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@DeviceKey", DeviceKey))

        While rdr.Read()
            Dim i As DeviceSetting = New DeviceSetting(rdr)
            result.SetProperty(i)
        End While
        rdr.Close()
        result = GetJobSettingListItems(DeviceKey, result)
        Return result
    End Function
    ''' <summary>
    ''' Same steps as the print loader, filtered on the scan job type.
    ''' </summary>
    Public Function GetScanJobSettingsByDeviceKey(DeviceKey As String) As MfpCapabilities.ScanJobSettings
        Dim result As New MfpCapabilities.ScanJobSettings
        Dim sql As String
        sql = "SELECT * FROM DeviceSetting WHERE " &
                " DeviceKey = @DeviceKey " &
                " AND JobType = " & MfpCapabilities.JobSettingsBase.JobTypes.Scan & " ORDER BY Name" & OrderDirection(False)
        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@DeviceKey", DeviceKey))

        While rdr.Read()
            Dim i As DeviceSetting = New DeviceSetting(rdr)
            result.SetProperty(i)
        End While
        rdr.Close()
        result = GetJobSettingListItems(DeviceKey, result)
        Return result
    End Function

    ''' <summary>
    ''' Same steps as the print loader, filtered on the instant-print job type.
    ''' </summary>
    Public Function GetInstantPrintJobSettingsByDeviceKey(DeviceKey As String) As MfpCapabilities.InstantPrintJobSettings
        Dim result As New MfpCapabilities.InstantPrintJobSettings
        Dim sql As String
        sql = "SELECT * FROM DeviceSetting WHERE " &
                " DeviceKey = @DeviceKey " &
                " AND JobType = " & MfpCapabilities.JobSettingsBase.JobTypes.InstantPrint & " ORDER BY Name" & OrderDirection(False)
        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@DeviceKey", DeviceKey))

        While rdr.Read()
            Dim i As DeviceSetting = New DeviceSetting(rdr)
            result.SetProperty(i)
        End While
        rdr.Close()
        result = GetJobSettingListItems(DeviceKey, result)
        Return result
    End Function

    ''' <summary>
    ''' Looks up one setting by its Guid key, returning Nothing when it is absent.
    ''' </summary>
    Public Function GetDeviceSetting(ID As Guid) As DeviceSetting
        Dim result As DeviceSetting = Nothing
        Dim sql As String
        sql = "SELECT * FROM DeviceSetting " &
              "WHERE ID = @ID "

        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@ID", ID))
        If rdr.Read() Then
            result = New DeviceSetting(rdr)
        End If
        rdr.Close()
        Return result
    End Function

    ''' <summary>
    ''' Looks up a setting by device, name and job type, the same filters the per-job loaders use.
    ''' It returns Nothing when absent and only the first row if several match.
    ''' </summary>
    Public Function GetDeviceSettingByName(DeviceKey As String, Name As String, JobType As MfpCapabilities.JobSettingsBase.JobTypes) As DeviceSetting
        Dim result As DeviceSetting = Nothing

        Dim sql As String
        sql = "SELECT * FROM DeviceSetting " &
              "WHERE DeviceKey = @DeviceKey " &
              " AND Name = @Name " &
              " AND JobType = @JobType "

        Dim rdr As System.Data.IDataReader
        rdr = SqlCeHelper.ExecuteReader(Me.Connection, sql,
                                        New System.Data.SqlServerCe.SqlCeParameter("@DeviceKey", DeviceKey),
                                        New System.Data.SqlServerCe.SqlCeParameter("@Name", Name),
                                        New System.Data.SqlServerCe.SqlCeParameter("@JobType", JobType))
        If rdr.Read() Then
            result = New DeviceSetting(rdr)
        End If
        rdr.Close()
        Return result
    End Function
#End Region '"JobSettings"

    ''' <summary>
    ''' Flattens the device's four settings groups into DeviceSetting rows and saves each one, but
    ''' only when GetMfpDevice finds a device under the same ID. Unknown devices are skipped without
    ''' error, and groups that are Nothing are skipped too.
    ''' </summary>
    Public Sub SaveDeviceSettings(Device As DeviceInfo)
        Dim settings As New List(Of DeviceSetting)
        Dim d As MfpDevice
        d = GetMfpDevice(Device.ID)
        If d IsNot Nothing Then
            If Device.DefaultPrintSettings IsNot Nothing Then
                settings.AddRange(Device.DefaultPrintSettings.GetAsDeviceSettingList(Device.ID))
            End If

            If Device.DefaultCopySettings IsNot Nothing Then
                settings.AddRange(Device.DefaultCopySettings.GetAsDeviceSettingList(Device.ID))
            End If

            If Device.DefaultScanSettings IsNot Nothing Then
                settings.AddRange(Device.DefaultScanSettings.GetAsDeviceSettingList(Device.ID))
            End If

            If Device.DefaultInstantPrintSettings IsNot Nothing Then
                settings.AddRange(Device.DefaultInstantPrintSettings.GetAsDeviceSettingList(Device.ID))
            End If

            ' The last-updated stamp, located by manufacturer, model and serial number, is touched
            ' only when at least one setting was gathered. With none, nothing is written.
            If settings.Count > 0 Then
                For Each s In settings
                    SaveDeviceSetting(s)
                Next
                UpdateMfpDeviceLastUpdated(Device.Manufacturer, Device.ModelName, Device.SerialNumber)
            End If
        End If


    End Sub

#End Region '"Device Collection"

End Class
End Namespace
