' Stores and reads the agent's local SQL Server Compact data: the System settings row,
' automatic-update settings, app schema versions, app update history and device records. Instance
' methods run their commands through the Connection property. On first use, that property copies
' master.sdf into place if the database file is missing, runs the database version check, and then
' opens one connection that the instance keeps. Shared methods take a connection or a connection
' string instead, so they can work on a database without the instance connection. Several saves
' read first and then choose INSERT or UPDATE. Readers are always closed before a follow-up
' command runs on the same connection.
Imports System.Data.SqlServerCe
Imports System.IO

Namespace Data

  Partial Public Class SqlCeProvider
    Implements IDisposable

#Region " Public Class Constants "

    Private Const CONNECTION_STRING As String = "MICASAgent"

#End Region

#Region " Private Member Variables "

    ''' <summary>
    ''' Opened lazily by the Connection property and kept for the life of the instance. Every
    ''' instance method runs its commands on this one connection.
    ''' </summary>
    Private mobjConnection As SqlCeConnection

    Private disposedValue As Boolean

#End Region

#Region " Public Constructors "

    ''' <summary>
    ''' Does no work. The database file is not touched until the Connection property is first read.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region " Protected Shared Methods "

    ''' <summary>
    ''' Opens a short-lived connection of its own, reads the System row through GetMfpHelperSettings
    ''' (which turns read errors into Nothing) and then closes it. "00.00.00" comes back when there
    ''' is no row, when the read failed, or when Version is empty or Nothing, since Nothing equals
    ''' String.Empty in a VB comparison. An error from Open itself still propagates.
    ''' </summary>
    Protected Shared Function GetVersion(ByVal ConnectionString As String) As String

      Dim objConnection As SqlCeConnection
      Dim objMfpHelperSettings As MfpHelperSettings

      objConnection = New SqlCeConnection(ConnectionString)
      objConnection.Open()
      objMfpHelperSettings = GetMfpHelperSettings(objConnection)
      objConnection.Close()

      If objMfpHelperSettings IsNot Nothing AndAlso objMfpHelperSettings.Version <> String.Empty Then
        Return objMfpHelperSettings.Version
      Else
        Return "00.00.00"
      End If

    End Function

    ''' <summary>
    ''' Works on the caller's connection, which must already be open, and stores the version in the
    ''' text form produced by Globals.ToLongString.
    ''' </summary>
    Protected Shared Sub SaveVersion(ByVal Connection As SqlCeConnection, ByVal Version As Version)

      Dim strSQL As String
      Dim objMfpHelperSettings As MfpHelperSettings

      objMfpHelperSettings = ReadMfpHelperSettings(Connection)

      ' Updates when a System row exists; otherwise a row is inserted. Read errors propagate.
      If objMfpHelperSettings IsNot Nothing Then

        ' No WHERE clause, so every System row gets the new Version and DateLastUpdated.
        strSQL = "UPDATE System SET " &
          "Version = @Version, " &
          "DateLastUpdated = @DateLastUpdated "

        SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@Version", Globals.ToLongString(Version)),
          New SqlCeParameter("@DateLastUpdated", Now))

      Else

        ' The new row holds only Version and DateAdded. The identity, dealership, URL, proxy and
        ' security columns are not set by this insert.
        strSQL = "INSERT INTO System " &
          "  (Version, DateAdded) " &
          "VALUES " &
          " (@Version, @DateAdded)"

        SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@Version", Globals.ToLongString(Version)),
          New SqlCeParameter("@DateAdded", Now))

      End If

    End Sub

    ''' <summary>
    ''' Counts the rows in INFORMATION_SCHEMA.TABLES that carry this table name. For example, a
    ''' count of 1 gives True and 0 gives False. The private connection is disposed in the Finally
    ''' block even when Open or the query throws, though the exception itself still reaches the
    ''' caller.
    ''' </summary>
    Protected Shared Function TableExists(ByVal ConnectionString As String, ByVal TableName As String) As Boolean

      Dim objConnection As SqlCeConnection = Nothing
      Dim intCount As Integer = 0
      Dim strSQL As String

      strSQL = "SELECT Count(*) " &
        "FROM INFORMATION_SCHEMA.TABLES " &
        "WHERE TABLE_NAME = @TableName"

      objConnection = New SqlCeConnection(ConnectionString)
      Try
        objConnection.Open()

        intCount = Convert.ToInt32(SqlCeHelper.ExecuteScalar(objConnection, strSQL,
          New SqlCeParameter("@TableName", TableName)))

        objConnection.Close()
      Finally
        objConnection.Dispose()
      End Try

      If intCount > 0 Then
        Return True
      Else
        Return False
      End If

    End Function

    ''' <summary>
    ''' Opens its own connection and hands it to the Shared connection overload. That overload
    ''' yields Nothing both for an unknown name and for a failed read, while an error opening the
    ''' connection still propagates.
    ''' </summary>
    Protected Shared Function GetAppSchema(ByVal ConnectionString As String, ByVal Name As String) As AppSchema

      Dim objConnection As SqlCeConnection = Nothing
      Dim objAppSchema As AppSchema

      objConnection = New SqlCeConnection(ConnectionString)
      objConnection.Open()
      objAppSchema = GetAppSchema(objConnection, Name)
      objConnection.Close()

      Return objAppSchema

    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Creates the instance connection once, using a lock with a second null check so that two
    ''' threads arriving together build only one. The lock is on the SqlCeProvider type, so first
    ''' use is serialized across all instances even though each instance keeps its own connection.
    ''' Any exception during setup is caught inside the lock and rethrown afterwards. mobjConnection
    ''' then stays Nothing, so the next read of the property tries the whole setup again.
    ''' </summary>
    Private ReadOnly Property Connection As SqlCeConnection
      Get

        Dim strConnectionString As String
        Dim objException As Exception = Nothing
        Dim objConnection As SqlCeConnection

        If mobjConnection Is Nothing Then

          SyncLock GetType(SqlCeProvider)
            Try

              If mobjConnection Is Nothing Then

                strConnectionString = DatabaseUtilities.GetConnectionString()
                objConnection = New SqlCeConnection(strConnectionString)

                ' The file name comes from the parsed connection string. When that file does not
                ' exist, a copy of master.sdf from the master data directory becomes the new
                ' database.
                If Not File.Exists(objConnection.Database) Then
                  File.Copy(Path.Combine(DatabaseUtilities.GetMasterDataDirectory(), "master.sdf"), objConnection.Database)
                  ' Clears bit 0 of the file attributes, the read-only flag, so the copied file
                  ' can be written even if the master file was read-only.
                  File.SetAttributes(objConnection.Database, File.GetAttributes(objConnection.Database) And &HFFFFFFFE)
                End If

                ' Runs after any copy and before Open, so the check sees the file that is about to
                ' be opened.
                DatabaseUtilities.CheckDatabaseVersion()

                objConnection.Open()
                ' Assigned only after Open succeeds, so a failed setup never leaves a half-made
                ' connection cached for later calls.
                mobjConnection = objConnection

              End If

            Catch ex As Exception
              objException = ex
            End Try
          End SyncLock

        End If

        If objException IsNot Nothing Then
          Throw objException
        End If

        Return mobjConnection

      End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Goes through the error-swallowing overload, so Nothing here means either that no schema has
    ''' this name or that the read failed.
    ''' </summary>
    Public Function GetAppSchemaByName(ByVal Name As String) As AppSchema
      Return GetAppSchema(Connection, Name)
    End Function

    ''' <summary>
    ''' Reads every AppSchema row in Name order. An empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Function ListAppSchema() As List(Of AppSchema)

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objAppSchema As AppSchema
      Dim objAppSchemaList As New List(Of AppSchema)

      strSQL = "SELECT * FROM AppSchema ORDER BY Name"

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL)
      Do While objDataReader.Read
        objAppSchema = New AppSchema(objDataReader)
        objAppSchemaList.Add(objAppSchema)
      Loop
      objDataReader.Close()

      Return objAppSchemaList

    End Function

    ''' <summary>
    ''' Keeps only schemas whose Name matches an Apps row with the given status. The inner join
    ''' yields one result per matching Apps row, so a name that appears in several such rows is
    ''' listed more than once.
    ''' </summary>
    Public Function ListAppSchema(ByVal Status As Apps.AgentAppStatus) As List(Of AppSchema)

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objAppSchema As AppSchema
      Dim objAppSchemaList As New List(Of AppSchema)

      strSQL = "SELECT AppSchema.* " &
         "FROM AppSchema INNER JOIN Apps " &
         "ON AppSchema.Name = Apps.AppName " &
         "WHERE Status = @Status " &
         "ORDER BY Name"

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
        New SqlCeParameter("@Status", Status))
      Do While objDataReader.Read
        objAppSchema = New AppSchema(objDataReader)
        objAppSchemaList.Add(objAppSchema)
      Loop
      objDataReader.Close()

      Return objAppSchemaList

    End Function

    ''' <summary>
    ''' An existing schema keeps its stored Version. A new one starts at "00.00.00". In both cases
    ''' KeyAssembly is set from the argument before the record goes to the Shared overload, and its
    ''' return value is passed straight back.
    ''' </summary>
    Public Function SaveAppSchema(ByVal Name As String, ByVal KeyAssembly As String) As AppSchema

      Dim objAppSchema As AppSchema

      objAppSchema = ReadAppSchema(Connection, Name)

      If objAppSchema Is Nothing Then

        objAppSchema = New AppSchema(Name, New Version("00.00.00"))
        objAppSchema.KeyAssembly = KeyAssembly

      Else

        ' An empty KeyAssembly passed here does not clear the stored value, because the Shared
        ' overload falls back to the existing KeyAssembly when the incoming one is empty.
        objAppSchema.KeyAssembly = KeyAssembly

      End If

      Return SaveAppSchema(Connection, objAppSchema)

    End Function

    Public Function SaveAppSchema(ByVal AppSchema As AppSchema) As AppSchema
      ' Saves the caller's object as given, including its Version.
      Return SaveAppSchema(Connection, AppSchema)
    End Function

    ''' <summary>
    ''' Inserts when no schema with this name exists, and otherwise updates it. The return
    ''' value is the record as it was before the save, or Nothing when a new row was inserted.
    ''' Callers must not treat it as the saved state.
    ''' </summary>
    Protected Shared Function SaveAppSchema(ByVal Connection As SqlCeConnection, ByVal AppSchema As AppSchema) As AppSchema

      Dim strSQL As String
      Dim objAppSchemaExisting As AppSchema

      ' Reads through ReadAppSchema, so a failed read throws instead of being taken as "not found"
      ' and turned into an insert of a second row with the same name.
      objAppSchemaExisting = ReadAppSchema(Connection, AppSchema.Name)

      If objAppSchemaExisting Is Nothing Then
        strSQL = "INSERT INTO AppSchema  " &
          " (Name, Version, KeyAssembly, DateAdded) " &
          "VALUES  " &
          " (@Name, @Version, @KeyAssembly, @DateAdded) "
        SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@Name", AppSchema.Name),
          New SqlCeParameter("@Version", Globals.ToLongString(AppSchema.Version)),
          New SqlCeParameter("@KeyAssembly", AppSchema.KeyAssembly),
          New SqlCeParameter("@DateAdded", Now))
      Else
        strSQL = "UPDATE AppSchema " &
                 "SET Version = @Version, " &
                 "KeyAssembly = @KeyAssembly, " &
                 "DateLastUpdated = @DateLastUpdated " &
                 "WHERE Name = @Name"
        ' Version is always overwritten. KeyAssembly is replaced only when the incoming value is
        ' non-empty; an empty string or Nothing keeps the stored one. For example, stored "A.dll"
        ' with incoming "" stays "A.dll", while incoming "B.dll" replaces it.
        SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
            New SqlCeParameter("@Name", AppSchema.Name),
            New SqlCeParameter("@Version", Globals.ToLongString(AppSchema.Version)),
                New SqlCeParameter("@KeyAssembly", IIf(AppSchema.KeyAssembly = String.Empty, objAppSchemaExisting.KeyAssembly, AppSchema.KeyAssembly).ToString),
            New SqlCeParameter("@DateLastUpdated", Now))
      End If

      Return objAppSchemaExisting

    End Function

    Public Function GetMfpHelperSettings() As MfpHelperSettings
      ' The Shared overload swallows errors, so Nothing covers both an empty System table and a
      ' failed read.
      Return GetMfpHelperSettings(Connection)
    End Function

    Protected Shared Function GetMfpHelperSettings(ByVal Connection As SqlCeConnection) As MfpHelperSettings

      Try
        Return ReadMfpHelperSettings(Connection)
      Catch ex As Exception
        Return Nothing
      End Try

    End Function

    ''' <summary>
    ''' Reads only the first System row, or gives Nothing for an empty table. Errors propagate.
    ''' </summary>
    Private Shared Function ReadMfpHelperSettings(ByVal Connection As SqlCeConnection) As MfpHelperSettings

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objMfpHelperSettings As MfpHelperSettings = Nothing

      strSQL = "SELECT * " &
        "FROM System "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL)

      If objDataReader.Read Then
        objMfpHelperSettings = New MfpHelperSettings(objDataReader)
      End If

      objDataReader.Close()

      Return objMfpHelperSettings

    End Function

    ''' <summary>
    ''' Checks through ReadMfpHelperSettings, so a failed read throws rather than falling through to
    ''' an insert, then updates or inserts to match.
    ''' </summary>
    Public Sub SaveMfpHelperSettings(ByVal MfpHelperSettings As MfpHelperSettings)

      If ReadMfpHelperSettings(Connection) IsNot Nothing Then
        UpdateMfpHelperSettings(MfpHelperSettings)
      Else
        AddMfpHelperSettings(MfpHelperSettings)
      End If

    End Sub

    Private Sub UpdateMfpHelperSettings(ByVal MfpHelperSettings As MfpHelperSettings)
      UpdateMfpHelperSettings(Connection, MfpHelperSettings)
    End Sub

    ''' <summary>
    ''' No WHERE clause, so every System row receives these values. Only the identity and dealership
    ''' columns, AgentAllowAutomaticRegistration and DateLastUpdated are written; Version, URL,
    ''' proxy and security columns keep their values.
    ''' </summary>
    Protected Sub UpdateMfpHelperSettings(ByVal Connection As SqlCeConnection, ByVal MfpHelperSettings As MfpHelperSettings)

      Dim strSQL As String

      strSQL = "UPDATE System SET " &
        "MFPHelperID = @MFPHelperID, " &
        "DealershipID = @DealershipID, " &
        "CustomerID = @CustomerID, " &
        "DealershipName = @DealershipName, " &
        "DealershipWebsiteURL = @DealershipWebsiteURL, " &
        "DealershipEmail = @DealershipEmail, " &
        "DealershipImageUrl = @DealershipImageUrl, " &
        "DateLastUpdated = @DateLastUpdated, " &
        "AgentAllowAutomaticRegistration = @AgentAllowAutomaticRegistration"

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
        New SqlCeParameter("@MFPHelperID", MfpHelperSettings.MFPHelperID),
        New SqlCeParameter("@DealershipID", MfpHelperSettings.DealershipID),
        New SqlCeParameter("@CustomerID", MfpHelperSettings.CustomerID),
        New SqlCeParameter("@DealershipName", MfpHelperSettings.DealershipName),
        New SqlCeParameter("@DealershipWebsiteURL", MfpHelperSettings.DealershipWebsiteURL),
        New SqlCeParameter("@DealershipImageUrl", MfpHelperSettings.DealershipImageUrl),
        New SqlCeParameter("@DealershipEmail", MfpHelperSettings.DealershipEmail),
        New SqlCeParameter("@AgentAllowAutomaticRegistration", MfpHelperSettings.AgentAllowAutomaticRegistration),
        New SqlCeParameter("@DateLastUpdated", Now))

    End Sub

    ''' <summary>
    ''' Writes only the two URL columns and DateLastUpdated, on every System row. No read comes
    ''' first, so when the table is empty the statement affects no rows and nothing is stored.
    ''' </summary>
    Public Sub UpdateServerUrlSettings(ByVal AgentServicesUrl As String,
                                       ByVal RenlaNiaURL As String)

      Dim strSQL As String

      strSQL = "UPDATE System SET " &
        "AgentServicesUrl = @AgentServicesUrl, " &
        "RenlaNiaURL = @RenlaNiaURL, " &
        "DateLastUpdated = @DateLastUpdated "

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
        New SqlCeParameter("@AgentServicesUrl", AgentServicesUrl),
        New SqlCeParameter("@RenlaNiaURL", RenlaNiaURL),
        New SqlCeParameter("@DateLastUpdated", Now))

    End Sub

    ''' <summary>
    ''' Same single-statement pattern for the three proxy columns: every System row is updated, and
    ''' nothing is created when the table is empty.
    ''' </summary>
    Public Sub UpdateWebProxySettings(ByVal WebProxyAddress As String,
                                       ByVal WebProxyUsername As String,
                                       ByVal WebProxyPassword As String)

      Dim strSQL As String

      strSQL = "UPDATE System SET " &
        "WebProxyAddress = @WebProxyAddress, " &
        "WebProxyUsername = @WebProxyUsername, " &
        "WebProxyPassword = @WebProxyPassword, " &
        "DateLastUpdated = @DateLastUpdated "

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
        New SqlCeParameter("@WebProxyAddress", WebProxyAddress),
        New SqlCeParameter("@WebProxyUsername", WebProxyUsername),
        New SqlCeParameter("@WebProxyPassword", WebProxyPassword),
        New SqlCeParameter("@DateLastUpdated", Now))

    End Sub

    ''' <summary>
    ''' Leaves DisableRemoteSNMPWalk as it is; the three-argument overload below also sets that
    ''' column.
    ''' </summary>
    Public Sub UpdateSecuritySettings(ByVal RequireAuthentication As Boolean,
                                      ByVal UseWindowsAuthentication As Boolean)

      Dim strSQL As String

      strSQL = "UPDATE System SET " &
        "RequireAuthentication = @RequireAuthentication, " &
        "UseWindowsAuthentication = @UseWindowsAuthentication, " &
        "DateLastUpdated = @DateLastUpdated "

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
        New SqlCeParameter("@RequireAuthentication", RequireAuthentication),
        New SqlCeParameter("@UseWindowsAuthentication", UseWindowsAuthentication),
        New SqlCeParameter("@DateLastUpdated", Now))

    End Sub

    ''' <summary>
    ''' Writes all three security flags plus DateLastUpdated on every System row, again without
    ''' creating a row when none exists.
    ''' </summary>
    Public Sub UpdateSecuritySettings(ByVal RequireAuthentication As Boolean,
                                      ByVal UseWindowsAuthentication As Boolean,
                                      ByVal DisableRemoteSNMPWalk As Boolean)

      Dim strSQL As String

      strSQL = "UPDATE System SET " &
        "RequireAuthentication = @RequireAuthentication, " &
        "UseWindowsAuthentication = @UseWindowsAuthentication, " &
        "DisableRemoteSNMPWalk = @DisableRemoteSNMPWalk, " &
        "DateLastUpdated = @DateLastUpdated "

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
        New SqlCeParameter("@RequireAuthentication", RequireAuthentication),
        New SqlCeParameter("@UseWindowsAuthentication", UseWindowsAuthentication),
        New SqlCeParameter("@DisableRemoteSNMPWalk", DisableRemoteSNMPWalk),
        New SqlCeParameter("@DateLastUpdated", Now))

    End Sub

    Private Sub AddMfpHelperSettings(ByVal MfpHelperSettings As MfpHelperSettings)
      AddMfpHelperSettings(Connection, MfpHelperSettings)
    End Sub

    ''' <summary>
    ''' Reached from SaveMfpHelperSettings only when no System row exists. It sets the identity and
    ''' dealership columns, AgentAllowAutomaticRegistration and DateAdded. Version, URL, proxy and
    ''' security columns are not set by this insert and are filled later by their own Update
    ''' methods.
    ''' </summary>
    Protected Shared Sub AddMfpHelperSettings(ByVal Connection As SqlCeConnection, ByVal MfpHelperSettings As MfpHelperSettings)

      Dim strSQL As String

      strSQL = "INSERT INTO System  " &
        " (MFPHelperID, " &
        "DealershipID, " &
        "CustomerID, " &
        "DealershipName, " &
        "DealershipImageUrl, " &
        "DealershipWebsiteURL, " &
        "DealershipEmail, " &
        "AgentAllowAutomaticRegistration, " &
        "DateAdded) " &
        "VALUES " &
        " (@MFPHelperID, " &
        "@DealershipID, " &
        "@CustomerID, " &
        "@DealershipName, " &
        "@DealershipImageUrl, " &
        "@DealershipWebsiteURL, " &
        "@DealershipEmail, " &
        "@AgentAllowAutomaticRegistration, " &
        "@DateAdded)"

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
        New SqlCeParameter("@MFPHelperID", MfpHelperSettings.MFPHelperID),
        New SqlCeParameter("@DealershipID", MfpHelperSettings.DealershipID),
        New SqlCeParameter("@CustomerID", MfpHelperSettings.CustomerID),
        New SqlCeParameter("@DealershipName", MfpHelperSettings.DealershipName),
        New SqlCeParameter("@DealershipWebsiteURL", MfpHelperSettings.DealershipWebsiteURL),
        New SqlCeParameter("@DealershipImageUrl", MfpHelperSettings.DealershipImageUrl),
        New SqlCeParameter("@DealershipEmail", MfpHelperSettings.DealershipEmail),
        New SqlCeParameter("@AgentAllowAutomaticRegistration", MfpHelperSettings.AgentAllowAutomaticRegistration),
        New SqlCeParameter("@DateAdded", Now))

    End Sub

    ''' <summary>
    ''' Returns an object built from the first row read, or Nothing when the table is empty. Unlike
    ''' GetMfpHelperSettings, read errors propagate to the caller.
    ''' </summary>
    Public Function GetAutomaticUpdateSettings() As AutomaticUpdateSettings

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objAutomaticUpdateSettings As AutomaticUpdateSettings = Nothing

      strSQL = "SELECT * FROM AutomaticUpdateSettings "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL)

      If objDataReader.Read Then
        'Load settings.
        objAutomaticUpdateSettings = New AutomaticUpdateSettings(objDataReader)
      End If

      objDataReader.Close()

      Return objAutomaticUpdateSettings

    End Function

    ''' <summary>
    ''' Inserts the default row (IsEnabled and IsConfigured both False) only when no row exists, so
    ''' repeated calls never overwrite a value already saved.
    ''' </summary>
    Public Sub InitializeAutomaticUpdateSetting()

      Dim objAutomaticUpdateSettings As AutomaticUpdateSettings
      Dim strSQL As String

      objAutomaticUpdateSettings = GetAutomaticUpdateSettings()
      If objAutomaticUpdateSettings Is Nothing Then

        strSQL = "INSERT INTO AutomaticUpdateSettings  " &
                 " (IsEnabled, IsConfigured, DateAdded) " &
                 "VALUES  " &
                 " (@IsEnabled, @IsConfigured, @DateAdded) "

        SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@IsEnabled", False),
          New SqlCeParameter("@IsConfigured", False),
          New SqlCeParameter("@DateAdded", Now))

      End If

    End Sub

    ''' <summary>
    ''' Sets IsConfigured to True in both branches, whereas InitializeAutomaticUpdateSetting inserts
    ''' it as False, so the flag turns True after the first call here. The UPDATE branch has no
    ''' WHERE clause and writes every row.
    ''' </summary>
    Public Sub SaveAutomaticUpdateSetting(ByVal Value As Boolean)

      Dim objAutomaticUpdateSettings As AutomaticUpdateSettings
      Dim strSQL As String

      objAutomaticUpdateSettings = GetAutomaticUpdateSettings()

      If objAutomaticUpdateSettings Is Nothing Then

        strSQL = "INSERT INTO AutomaticUpdateSettings  " &
                 " (IsEnabled, IsConfigured, DateAdded) " &
                 "VALUES  " &
                 " (@IsEnabled, @IsConfigured, @DateAdded) "

        SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@IsEnabled", Value),
          New SqlCeParameter("@IsConfigured", True),
          New SqlCeParameter("@DateAdded", Now))

      Else

        strSQL = "UPDATE AutomaticUpdateSettings SET " &
          "IsEnabled = @IsEnabled, " &
          "IsConfigured = @IsConfigured, " &
          "DateLastUpdated = @DateLastUpdated "

        SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@IsEnabled", Value),
          New SqlCeParameter("@IsConfigured", True),
          New SqlCeParameter("@DateLastUpdated", Now))

      End If

    End Sub

    ''' <summary>
    ''' Does nothing when no settings row exists. The row must first be created by
    ''' InitializeAutomaticUpdateSetting or SaveAutomaticUpdateSetting before a scheduled date can
    ''' be stored.
    ''' </summary>
    Public Sub UpdateAutomaticUpdateSettings(ByVal NextScheduledDate As DateTime)

      Dim objAutomaticUpdateSettings As AutomaticUpdateSettings
      Dim strSQL As String

      objAutomaticUpdateSettings = GetAutomaticUpdateSettings()
      If objAutomaticUpdateSettings IsNot Nothing Then
        strSQL = "UPDATE AutomaticUpdateSettings SET " &
          "NextScheduledDate = @NextScheduledDate, " &
          "DateLastUpdated = @DateLastUpdated "

        SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@NextScheduledDate", NextScheduledDate),
          New SqlCeParameter("@DateLastUpdated", Now))
      End If

    End Sub

    ''' <summary>
    ''' TOP 1 with DateAdded descending picks the most recently added entry; an empty history gives
    ''' Nothing.
    ''' </summary>
    Public Function GetLatestAppUpdateHistory() As AppUpdateHistory

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objAppUpdateHistory As AppUpdateHistory = Nothing

      strSQL = "SELECT TOP 1 * FROM AppUpdateHistory ORDER BY DateAdded DESC "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL)

      If objDataReader.Read Then
        objAppUpdateHistory = New AppUpdateHistory(objDataReader)
      End If

      objDataReader.Close()

      Return objAppUpdateHistory

    End Function

    ''' <summary>
    ''' Same as GetLatestAppUpdateHistory, but only entries with the given status are considered.
    ''' </summary>
    Public Function GetLatestAppUpdateHistoryByStatus(ByVal Status As AppUpdateHistory.AppUpdateHistoryStatus) As AppUpdateHistory

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objAppUpdateHistory As AppUpdateHistory = Nothing

      strSQL = "SELECT TOP 1 * FROM AppUpdateHistory WHERE Status = @Status ORDER BY DateAdded DESC "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
        New SqlCeParameter("@Status", Status))

      If objDataReader.Read Then
        objAppUpdateHistory = New AppUpdateHistory(objDataReader)
      End If

      objDataReader.Close()

      Return objAppUpdateHistory

    End Function

    ''' <summary>
    ''' Besides matching AppID, the query accepts only rows whose Status column holds the literal 0.
    ''' That value is fixed in the SQL text, not passed as a parameter.
    ''' </summary>
    Public Function GetLatestAppUpdateHistoryByAppID(ByVal AppID As Guid) As AppUpdateHistory
      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objAppUpdateHistory As AppUpdateHistory = Nothing

      strSQL = "SELECT TOP 1 * FROM AppUpdateHistory WHERE AppID = @AppID AND Status = 0 ORDER BY DateAdded DESC "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
        New SqlCeParameter("@AppID", AppID))

      If objDataReader.Read Then
        objAppUpdateHistory = New AppUpdateHistory(objDataReader)
      End If

      objDataReader.Close()
      Return objAppUpdateHistory
    End Function

    ''' <summary>
    ''' The sort column is one of three literals chosen by the Select Case, and OrderDirection
    ''' supplies the direction text appended after it. For example, SortOrder Status with Descending
    ''' True builds "ORDER BY Status " followed by OrderDirection(True). Any SortOrder other than
    ''' Name or Status sorts by InstalledDate.
    ''' </summary>
    Public Function ListAppUpdateHistory(ByVal SortOrder As AppUpdateHistory.AppUpdateHistorySortOrder,
                                         ByVal Descending As Boolean) As List(Of AppUpdateHistory)

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objAppUpdateHistory As AppUpdateHistory
      Dim objAppUpdateHistoryList As New List(Of AppUpdateHistory)

      strSQL = "SELECT * FROM AppUpdateHistory "

      Select Case SortOrder
        Case AppUpdateHistory.AppUpdateHistorySortOrder.Name
          strSQL &= "ORDER BY Name " & OrderDirection(Descending)
        Case AppUpdateHistory.AppUpdateHistorySortOrder.Status
          strSQL &= "ORDER BY Status " & OrderDirection(Descending)
        Case Else
          strSQL &= "ORDER BY InstalledDate " & OrderDirection(Descending)
      End Select

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL)
      Do While objDataReader.Read
        objAppUpdateHistory = New AppUpdateHistory(objDataReader)
        objAppUpdateHistoryList.Add(objAppUpdateHistory)
      Loop
      objDataReader.Close()

      Return objAppUpdateHistoryList

    End Function

    ''' <summary>
    ''' The caller supplies ID, but DateAdded is stamped here with Now, and that is the column the
    ''' GetLatest methods order by. InstalledDate is not set by this insert.
    ''' </summary>
    Public Sub AddAppUpdateHistory(ByVal AppUpdateHistory As AppUpdateHistory)

      Dim objAppUpdateHistory As AppUpdateHistory = Nothing
      Dim strSQL As String

      strSQL = "INSERT INTO AppUpdateHistory  " &
               " (ID, AppID, Name, Status, UpdateMethod, FileName, DateAdded) " &
               "VALUES  " &
               " (@ID, @AppID, @Name, @Status, @UpdateMethod, @FileName, @DateAdded) "

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@ID", AppUpdateHistory.ID),
          New SqlCeParameter("@AppID", AppUpdateHistory.AppID),
          New SqlCeParameter("@Name", AppUpdateHistory.Name),
          New SqlCeParameter("@Status", AppUpdateHistory.Status),
          New SqlCeParameter("@UpdateMethod", AppUpdateHistory.UpdateMethod),
          New SqlCeParameter("@FileName", AppUpdateHistory.FileName),
          New SqlCeParameter("@DateAdded", Now))

    End Sub

    ''' <summary>
    ''' Changes the status of the single entry with this ID. An unknown ID affects no rows and
    ''' raises nothing.
    ''' </summary>
    Public Sub UpdateAppUpdateHistory(ByVal AppUpdateHistoryID As Guid,
                                      ByVal Status As AppUpdateHistory.AppUpdateHistoryStatus)

      Dim strSQL As String

      strSQL = "UPDATE AppUpdateHistory SET " &
        "Status = @Status " &
        "WHERE ID = @ID "

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
        New SqlCeParameter("@ID", AppUpdateHistoryID),
        New SqlCeParameter("@Status", Status))

    End Sub

    ''' <summary>
    ''' A bulk change with no ID filter: every entry currently holding ExistingStatus is moved to
    ''' NewStatus in one statement.
    ''' </summary>
    Public Sub UpdateAppUpdateHistoryStatus(ByVal NewStatus As AppUpdateHistory.AppUpdateHistoryStatus,
                                            ByVal ExistingStatus As AppUpdateHistory.AppUpdateHistoryStatus)

      Dim objAppUpdateHistory As AppUpdateHistory = Nothing
      Dim strSQL As String

      strSQL = "UPDATE AppUpdateHistory SET Status = @NewStatus " &
               "WHERE Status = @ExistingStatus "

      SqlCeHelper.ExecuteNonQuery(Connection, strSQL,
          New SqlCeParameter("@NewStatus", NewStatus),
          New SqlCeParameter("@ExistingStatus", ExistingStatus))

    End Sub

    ''' <summary>
    ''' Matches on all three columns. When several rows match, only the first read is returned. If
    ''' the loaded device reports NetworkAddressUpdated, the reader is closed first and the device
    ''' is then passed to UpdateMfpDeviceNetworkAddress on the same connection before being
    ''' returned.
    ''' </summary>
    Public Function GetMfpDevice(ByVal Manufacturer As String, ByVal ModelName As String, ByVal SerialNumber As String) As MfpDevice

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objMfpDevice As MfpDevice = Nothing

      strSQL = "SELECT * FROM Devices WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber"

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
        New SqlCeParameter("@Manufacturer", Manufacturer),
        New SqlCeParameter("@ModelName", ModelName),
        New SqlCeParameter("@SerialNumber", SerialNumber))

      If objDataReader.Read Then
        objMfpDevice = New MfpDevice(objDataReader)
      End If

      objDataReader.Close()

      If objMfpDevice IsNot Nothing AndAlso objMfpDevice.NetworkAddressUpdated Then
        UpdateMfpDeviceNetworkAddress(objMfpDevice)
      End If

      Return objMfpDevice

    End Function

    ''' <summary>
    ''' ID must be the three columns joined by single spaces. For example, manufacturer "M", model
    ''' "X100" and serial "S1" match ID "M X100 S1". The first match goes through the same
    ''' network-address step as the other lookups.
    ''' </summary>
    Public Function GetMfpDevice(ByVal ID As String) As MfpDevice

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objMfpDevice As MfpDevice = Nothing

      strSQL = "SELECT * " &
        "FROM Devices " &
        "WHERE Manufacturer + ' ' + ModelName + ' ' + SerialNumber = @ID "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
        New SqlCeParameter("@ID", ID))

      If objDataReader.Read Then
        objMfpDevice = New MfpDevice(objDataReader)
      End If

      objDataReader.Close()

      If objMfpDevice IsNot Nothing AndAlso objMfpDevice.NetworkAddressUpdated Then
        UpdateMfpDeviceNetworkAddress(objMfpDevice)
      End If

      Return objMfpDevice

    End Function

    ''' <summary>
    ''' Looks the device up by its registration GUID, with the same first-row rule and
    ''' network-address step as the other lookups.
    ''' </summary>
    Public Function GetMfpDeviceByRegistrationID(ByVal RenlaNiaRegistrationID As Guid) As MfpDevice

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objMfpDevice As MfpDevice = Nothing

      strSQL = "SELECT * " &
        "FROM Devices " &
        "WHERE RenlaNiaRegistrationID = @RenlaNiaRegistrationID "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
        New SqlCeParameter("@RenlaNiaRegistrationID", RenlaNiaRegistrationID))

      If objDataReader.Read Then
        objMfpDevice = New MfpDevice(objDataReader)
      End If

      objDataReader.Close()

      If objMfpDevice IsNot Nothing AndAlso objMfpDevice.NetworkAddressUpdated Then
        UpdateMfpDeviceNetworkAddress(objMfpDevice)
      End If

      Return objMfpDevice

    End Function

    ''' <summary>
    ''' A USB device is found by computer name stored in Location and printer name stored in Name,
    ''' and the row must also have the USB connection type. Network devices with the same names are
    ''' not matched.
    ''' </summary>
    Public Function GetMfpDeviceUSB(ByVal ComputerName As String, ByVal PrinterName As String) As MfpDevice

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objMfpDevice As MfpDevice = Nothing

      strSQL = "SELECT * " &
        "FROM Devices " &
        "WHERE Location = @Location AND " &
        "  Name = @Name AND " &
        "  ConnectionType = @ConnectionType "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
        New SqlCeParameter("@Location", ComputerName),
        New SqlCeParameter("@Name", PrinterName),
        New SqlCeParameter("@ConnectionType", MfpDevice.MfpConnectionTypes.USB))

      If objDataReader.Read Then
        objMfpDevice = New MfpDevice(objDataReader)
      End If

      objDataReader.Close()

      If objMfpDevice IsNot Nothing AndAlso objMfpDevice.NetworkAddressUpdated Then
        UpdateMfpDeviceNetworkAddress(objMfpDevice)
      End If

      Return objMfpDevice

    End Function

    ''' <summary>
    ''' Returns the first device stored with this address, or Nothing. It then runs the same
    ''' NetworkAddressUpdated check as the other lookups.
    ''' </summary>
    Public Function GetMfpDeviceByNetworkAddress(ByVal NetworkAddress As String) As MfpDevice

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objMfpDevice As MfpDevice = Nothing

      strSQL = "SELECT * " &
        "FROM Devices " &
        "WHERE NetworkAddress = @NetworkAddress "

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
        New SqlCeParameter("@NetworkAddress", NetworkAddress))

      If objDataReader.Read Then
        objMfpDevice = New MfpDevice(objDataReader)
      End If

      objDataReader.Close()

      If objMfpDevice IsNot Nothing AndAlso objMfpDevice.NetworkAddressUpdated Then
        UpdateMfpDeviceNetworkAddress(objMfpDevice)
      End If

      Return objMfpDevice

    End Function

#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Errors are swallowed here and give Nothing, the same result as "not found". SaveAppSchema
    ''' reads through ReadAppSchema instead, which lets errors propagate. This method is Shared so it
    ''' can run on a connection passed in, without the instance connection.
    ''' </summary>
    Private Shared Function GetAppSchema(ByVal Connection As SqlCeConnection, ByVal Name As String) As AppSchema

      Try
        Return ReadAppSchema(Connection, Name)
      Catch ex As Exception
        Return Nothing
      End Try

    End Function

    ''' <summary>
    ''' Gives Nothing when no schema has this name. Errors propagate.
    ''' </summary>
    Private Shared Function ReadAppSchema(ByVal Connection As SqlCeConnection, ByVal Name As String) As AppSchema

      Dim strSQL As String
      Dim objDataReader As IDataReader
      Dim objAppSchema As AppSchema = Nothing

      ' Names are matched exactly as the database compares them. If several rows share the name,
      ' only the first one read is used.
      strSQL = "SELECT * FROM AppSchema WHERE Name = @Name"

      objDataReader = SqlCeHelper.ExecuteReader(Connection, strSQL,
       New SqlCeParameter("@Name", Name))
      If objDataReader.Read Then
        objAppSchema = New AppSchema(objDataReader)
      End If
      objDataReader.Close()

      Return objAppSchema

    End Function

#End Region

  End Class

End Namespace
