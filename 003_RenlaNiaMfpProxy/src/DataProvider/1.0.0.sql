-- Base schema of the agent database (micas-agent.sdf), version 1.0.0.
-- DatabaseUtilities.RunScript splits this file on the upper-case separator word that stands
-- alone on the lines below, and runs each part as one command. That word must appear nowhere
-- else in this file, so each part holds one statement and the comments avoid it.
-- The version row of table System is not written here: RunScript records it with SaveVersion
-- after the last part. The file name must stay a three-part version (ToLongString keeps three).
-- Key columns follow the keys the SqlCeProvider upserts look rows up by. Tables whose upserts
-- can legitimately leave two rows with the same lookup values (Devices, DeviceSettingListItem,
-- JobLog, JobLogProperties, Users by name) have no unique key, so those writes do not fail.

-- System: the single settings row (Data/MfpHelperSettings.vb). Every UPDATE on it has no WHERE.
CREATE TABLE System (
    Version nvarchar(20) NULL,
    MFPHelperID uniqueidentifier NULL,
    DealershipID uniqueidentifier NULL,
    CustomerID uniqueidentifier NULL,
    DealershipName nvarchar(255) NULL,
    DealershipImageUrl nvarchar(1000) NULL,
    DealershipWebsiteURL nvarchar(1000) NULL,
    DealershipEmail nvarchar(255) NULL,
    AgentAllowAutomaticRegistration bit NULL,
    AgentServicesURL nvarchar(1000) NULL,
    RenlaNiaURL nvarchar(1000) NULL,
    WebProxyAddress nvarchar(1000) NULL,
    WebProxyUsername nvarchar(255) NULL,
    WebProxyPassword nvarchar(1000) NULL,
    RequireAuthentication bit NULL,
    UseWindowsAuthentication bit NULL,
    DisableRemoteSNMPWalk bit NULL,
    VerifyRegistrationVersion nvarchar(20) NULL,
    VerifyRegistrationDateLastUpdated datetime NULL,
    DateAdded datetime NULL,
    DateLastUpdated datetime NULL
)
GO

-- AppSchema: version of each app schema folder DataProvider\<Name> (Data/AppSchema.vb).
-- No ID or Status column: ListAppVersionInfo and ListAppSchema(Status) join it to Apps and
-- name Apps.ID and the bare Status and Name, which must stay unambiguous.
CREATE TABLE AppSchema (
    Name nvarchar(100) NOT NULL PRIMARY KEY,
    Version nvarchar(20) NOT NULL,
    KeyAssembly nvarchar(255) NULL,
    DateAdded datetime NULL,
    DateLastUpdated datetime NULL
)
GO

-- Apps: installed plug-in apps (Data/Apps.vb); Status is Apps.AgentAppStatus.
CREATE TABLE Apps (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    AppName nvarchar(100) NOT NULL,
    FriendlyName nvarchar(255) NULL,
    Status int NOT NULL,
    DateAdded datetime NULL,
    DateLastChanged datetime NULL
)
GO

-- AppUpdateHistory (Data/AppUpdateHistory.vb). The row class takes InstalledDate from DateAdded,
-- but ListAppUpdateHistory sorts on a column InstalledDate that no INSERT writes; it defaults to
-- the insert time so that sort follows DateAdded.
CREATE TABLE AppUpdateHistory (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    AppID uniqueidentifier NULL,
    Name nvarchar(255) NULL,
    Status int NOT NULL,
    UpdateMethod int NULL,
    FileName nvarchar(255) NULL,
    DateAdded datetime NULL,
    InstalledDate datetime NULL DEFAULT (GETDATE())
)
GO

-- AutomaticUpdateSettings: single row, created by InitializeAutomaticUpdateSetting.
CREATE TABLE AutomaticUpdateSettings (
    IsEnabled bit NULL,
    IsConfigured bit NULL,
    NextScheduledDate datetime NULL,
    DateAdded datetime NULL,
    DateLastUpdated datetime NULL
)
GO

-- Devices (Data/MfpDevice.vb, DeviceInfo.vb). The code's device key is Manufacturer, ModelName
-- and SerialNumber (MfpDevice.ID joins them with spaces); it is not declared unique because
-- UpdateMfpDeviceByNetworkAddress may give several placeholder rows the same key.
CREATE TABLE Devices (
    Manufacturer nvarchar(100) NULL,
    ModelName nvarchar(100) NULL,
    SerialNumber nvarchar(100) NULL,
    Department nvarchar(255) NULL,
    Name nvarchar(255) NULL,
    Location nvarchar(255) NULL,
    IsThirdParty bit NULL,
    NetworkAddress nvarchar(100) NULL,
    MACAddress nvarchar(50) NULL,
    WebServicePort int NULL,
    HostName nvarchar(255) NULL,
    RenlaNiaRegistrationID uniqueidentifier NULL,
    LastNotification datetime NULL,
    OSAPageID int NULL,
    OSAPortalID int NULL,
    OSAPageDateTime datetime NULL,
    AllowEmailToPrint bit NULL,
    DataCollectionEnabled bit NULL,
    RegistrationStatusIndex int NULL,
    Salt uniqueidentifier NULL,
    SNMPCommunity nvarchar(500) NULL,
    SNMPV3UserName nvarchar(255) NULL,
    SNMPV3AuthenticationKey nvarchar(500) NULL,
    SNMPV3PrivacyKey nvarchar(500) NULL,
    SNMPV3AuthenticationAlgorithm int NULL,
    SNMPV3PrivacyAlgorithm int NULL,
    SNMPV3Enabled bit NULL,
    SNMPV3ContextName nvarchar(255) NULL,
    HasReportedError bit NULL,
    ConnectionType int NULL,
    DeviceTypeIndex int NULL,
    DateAdded datetime NULL,
    DateLastUpdated datetime NULL
)
GO

-- DeviceSetting: default job settings per device (Data/DeviceSetting.vb); DeviceKey is MfpDevice.ID.
CREATE TABLE DeviceSetting (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    DeviceKey nvarchar(255) NULL,
    JobType int NULL,
    Name nvarchar(100) NULL,
    Value nvarchar(1000) NULL
)
GO

-- DeviceSettingListItem: allowed values of a DeviceSetting (SettingID = DeviceSetting.ID).
-- Value is compared in a WHERE, so it is nvarchar, not ntext.
CREATE TABLE DeviceSettingListItem (
    SettingID uniqueidentifier NOT NULL,
    Value nvarchar(255) NULL
)
GO

-- DeviceCounters: USB job counters (Data/DeviceCounter.vb), one row per key, job and colour type.
CREATE TABLE DeviceCounters (
    DeviceKey nvarchar(255) NOT NULL,
    JobTypeIndex int NOT NULL,
    ColorTypeIndex int NOT NULL,
    Count int NOT NULL,
    DateAdded datetime NULL,
    DateLastUpdated datetime NULL,
    PRIMARY KEY (DeviceKey, JobTypeIndex, ColorTypeIndex)
)
GO

-- DeviceSubscription (Data/DeviceSubscription.vb), upserted by HostName. The INSERT leaves
-- LastChecked and Retry to their defaults.
CREATE TABLE DeviceSubscription (
    HostName nvarchar(255) NOT NULL PRIMARY KEY,
    EndPoint nvarchar(1000) NULL,
    SubscribeInfoType int NULL,
    SubscriberName nvarchar(255) NULL,
    LastChecked datetime NULL,
    Retry int NOT NULL DEFAULT 0
)
GO

-- Computers (Data/Computer.vb), upserted by Name.
CREATE TABLE Computers (
    Name nvarchar(255) NOT NULL PRIMARY KEY,
    Description nvarchar(1000) NULL,
    OperatingSystem nvarchar(255) NULL,
    IsAgent bit NULL,
    IsCentro bit NULL,
    NetworkAddress nvarchar(100) NULL,
    CentroSSDPTimeout datetime NULL
)
GO

-- DiscoveryQueue (Data/DiscoveryQueueItem.vb), upserted by IPAddress; State is its Status enum.
CREATE TABLE DiscoveryQueue (
    IPAddress nvarchar(50) NOT NULL PRIMARY KEY,
    SortableAddress nvarchar(100) NULL,
    State int NOT NULL,
    ConnectionInfo nvarchar(1000) NULL,
    Comment nvarchar(1000) NULL,
    UpdatedDateTime datetime NULL
)
GO

-- DiscoveryRange (Data/DiscoveryRange.vb), upserted by RangeStart.
CREATE TABLE DiscoveryRange (
    RangeStart nvarchar(50) NOT NULL PRIMARY KEY,
    RangeEnd nvarchar(50) NULL,
    Name nvarchar(255) NULL,
    ScheduleIntervalType int NULL,
    ScheduleIntervalValue int NULL,
    ScheduleIntervalData nvarchar(1000) NULL,
    DateLastExecuted datetime NULL,
    DateAdded datetime NULL,
    DateLastUpdated datetime NULL
)
GO

-- FirmwareUpdateQueue (Data/FirmwareUpdate.vb), one entry per ProductRegistrationID.
CREATE TABLE FirmwareUpdateQueue (
    ProductRegistrationID uniqueidentifier NOT NULL PRIMARY KEY,
    ScheduledDateTime datetime NULL,
    StatusIndex int NULL,
    StatusDescription nvarchar(1000) NULL,
    NewVersion nvarchar(50) NULL,
    FirmwareID uniqueidentifier NULL,
    FirmwareFilename nvarchar(255) NULL
)
GO

-- JobLog (Data/JobLogItem.vb). Looked up by device, JobID and JobLogID, where an empty JobLogID
-- also matches; UpdateJobLog can then give two rows the same values, so no unique key.
CREATE TABLE JobLog (
    Manufacturer nvarchar(100) NULL,
    ModelName nvarchar(100) NULL,
    SerialNumber nvarchar(100) NULL,
    JobID nvarchar(100) NULL,
    JobLogID nvarchar(100) NULL,
    JobStatus int NULL,
    JobType int NULL,
    JobMode nvarchar(100) NULL,
    Username nvarchar(255) NULL,
    LoginName nvarchar(255) NULL,
    JobStartDate datetime NULL,
    JobEndDate datetime NULL,
    MonoCount int NULL,
    ColorCount int NULL,
    ErrorCode int NULL
)
GO

-- JobLogProperties (Data/JobLogProperty.vb): name/value pairs of a JobLog row.
CREATE TABLE JobLogProperties (
    Manufacturer nvarchar(100) NULL,
    ModelName nvarchar(100) NULL,
    SerialNumber nvarchar(100) NULL,
    JobID nvarchar(100) NULL,
    JobLogID nvarchar(100) NULL,
    PropertyName nvarchar(255) NULL,
    PropertyValue nvarchar(4000) NULL
)
GO

-- AuthorityGroups (Data/AuthorityGroup.vb); users refer to a group by Name.
CREATE TABLE AuthorityGroups (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(255) NULL
)
GO

-- AuthorityGroupAccessList (Data/ACL.vb): the six columns SaveACL looks a row up by.
CREATE TABLE AuthorityGroupAccessList (
    AuthorityGroupID uniqueidentifier NOT NULL,
    MFPFeatureIndex int NOT NULL,
    MFPPropertyIndex int NOT NULL,
    MFPSettingIndex int NOT NULL,
    SubFeatureIndex int NOT NULL,
    DetailIndex int NOT NULL,
    IsAllowed bit NOT NULL,
    PRIMARY KEY (AuthorityGroupID, MFPFeatureIndex, MFPPropertyIndex, MFPSettingIndex, SubFeatureIndex, DetailIndex)
)
GO

-- LimitGroups (Data/LimitGroup.vb); users refer to a group by Name.
CREATE TABLE LimitGroups (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(255) NULL
)
GO

-- LimitGroupLimitList (Data/Limit.vb): the four columns SaveLimit looks a row up by.
CREATE TABLE LimitGroupLimitList (
    LimitGroupID uniqueidentifier NOT NULL,
    LimitTypeIndex int NOT NULL,
    PropertyTypeIndex int NOT NULL,
    ValueTypeIndex int NOT NULL,
    Value int NOT NULL,
    PRIMARY KEY (LimitGroupID, LimitTypeIndex, PropertyTypeIndex, ValueTypeIndex)
)
GO

-- AuthorizationRoles (Data/AuthorizationRole.vb). ID is an identity: AddAuthorizationRole reads
-- it back with @@IDENTITY. IsBuiltIn and IsFixed are read but never written by the code.
CREATE TABLE AuthorizationRoles (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL,
    IsBuiltIn bit NOT NULL DEFAULT 0,
    IsFixed bit NOT NULL DEFAULT 0,
    AddedById int NULL,
    DateAdded datetime NULL,
    ChangedById int NULL,
    DateLastChanged datetime NULL
)
GO

-- AuthorizationRolePermissions: one row per role and resource (page name).
CREATE TABLE AuthorizationRolePermissions (
    AuthorizationRoleID int NOT NULL,
    ResourceIdentifier nvarchar(255) NOT NULL,
    PermissionTypeIndex int NOT NULL,
    PRIMARY KEY (AuthorizationRoleID, ResourceIdentifier)
)
GO

-- Users (Models/User.vb). ID is an identity: AddUser reads it back with @@IDENTITY. Username is
-- not unique: SaveUser without ReplaceExisting always adds a row.
CREATE TABLE Users (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Username nvarchar(255) NULL,
    LimitGroup nvarchar(255) NULL,
    AuthorityGroup nvarchar(255) NULL,
    AuthorizationRoleID int NULL,
    UserTypeIndex int NULL,
    PasswordHash nvarchar(100) NULL,
    ForcePasswordChange bit NULL,
    LastLoginDate datetime NULL,
    AddedById int NULL,
    DateAdded datetime NULL,
    ChangedById int NULL,
    DateLastChanged datetime NULL
)
GO

-- SkywellSettings (Data/SkywellSettings.vb), one row per DeviceKey (MfpDevice.ID).
CREATE TABLE SkywellSettings (
    DeviceKey nvarchar(255) NOT NULL PRIMARY KEY,
    FtpUserName nvarchar(255) NULL,
    FtpPassword nvarchar(1000) NULL,
    FtpPort int NULL,
    FtpUsePassive bit NULL,
    FullLogLastProcessingDate datetime NULL,
    DateAdded datetime NULL,
    DateLastUpdated datetime NULL
)
GO

-- The built-in administrator role. AddWindowsUser gives members of the administrators' Windows
-- group role ID 1, and GetUserPermission grants full control to the role named Administrators;
-- no code creates it. Inserted without an ID so the identity gives it 1.
INSERT INTO AuthorizationRoles (Name, IsBuiltIn, IsFixed, DateAdded) VALUES ('Administrators', 1, 1, GETDATE())
GO
