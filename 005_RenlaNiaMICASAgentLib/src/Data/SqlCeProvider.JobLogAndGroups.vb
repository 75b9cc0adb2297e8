' Stores device print-job log entries and their name/value properties, plus two kinds of settings
' groups (authority groups with ACL entries, limit groups with Limit entries), in a SQL Server
' Compact database through the shared Connection and SqlCeHelper. Saves follow one pattern: look
' the row up by its key with a reader, close the reader, then branch to a private insert or update
' helper. Group saves write the group row first and then each child row under the group's ID,
' which is fixed before any child is written. Reads run a primary query and then, when asked, one
' more query for child rows, attaching each child to its parent in memory. Each reader is closed
' before the next command is issued on the same connection.
Imports System.Data.SqlServerCe

Namespace Data
Partial Public Class SqlCeProvider
    Implements IDisposable

#Region " General Stuff "
#End Region

#Region " Job Log "

#Region " Get One "

    ''' <summary>
    ''' Gets a JobLogItem from the database.
    ''' </summary>
    ''' <param name="Manufacturer"></param>
    ''' <param name="ModelName"></param>
    ''' <param name="SerialNumber"></param>
    ''' <param name="JobID"></param>
    ''' <param name="JobLogID"></param>
    ''' <param name="IncludeProperties"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetJobLog(
        ByVal Manufacturer As String, ByVal ModelName As String, ByVal SerialNumber As String, ByVal JobID As String, ByVal JobLogID As String,
        ByVal IncludeProperties As Boolean
    ) As JobLogItem

        ' Stays Nothing when no JobLog row matches, so the caller receives Nothing and the
        ' property query below is skipped.
        Dim Item As JobLogItem = Nothing

        ' The JobLogID test also accepts a row whose JobLogID is empty, so an entry stored before
        ' its log ID was known is still found by the full key. Only the first row the reader
        ' yields is used.
        Dim sql As String = _
            "SELECT * " & _
            "FROM JobLog " & _
            "WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber AND JobID = @JobID AND (JobLogID = @JobLogID OR JobLogID = '')"
        Dim Reader As IDataReader = SqlCeHelper.ExecuteReader(Connection, sql, _
                New SqlCeParameter("@Manufacturer", Manufacturer), _
                New SqlCeParameter("@ModelName", ModelName), _
                New SqlCeParameter("@SerialNumber", SerialNumber), _
                New SqlCeParameter("@JobID", JobID), _
                New SqlCeParameter("@JobLogID", JobLogID))

        If Reader.Read() Then
            Item = New JobLogItem(Reader)
        End If

        ' The reader must be released here because the property query below reuses the same
        ' Connection.
        Reader.Close()

        ' Properties are loaded only when requested and only for a found item, since otherwise
        ' there is nothing to attach them to.
        If IncludeProperties AndAlso Item IsNot Nothing Then

            ' Unlike the JobLog query above, this one matches JobLogID exactly, so property rows
            ' still stored under an empty JobLogID are not loaded by this method.
            Dim propsql As String = _
                "SELECT * " & _
                "FROM JobLogProperties " & _
                "WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber AND JobID = @JobID AND JobLogID = @JobLogID"
            Reader = SqlCeHelper.ExecuteReader(Connection, propsql, _
                    New SqlCeParameter("@Manufacturer", Manufacturer), _
                    New SqlCeParameter("@ModelName", ModelName), _
                    New SqlCeParameter("@SerialNumber", SerialNumber), _
                    New SqlCeParameter("@JobID", JobID), _
                    New SqlCeParameter("@JobLogID", JobLogID))

            ' Each row becomes one JobLogProperty, appended in the order the reader returns them.
            ' There is no ORDER BY, so that order is whatever the database produces.
            While Reader.Read
                Item.Properties.Add(New JobLogProperty(Reader))
            End While

            Reader.Close()

        End If

        Return Item

    End Function

#End Region

#Region " Save "

    ''' <summary>
    ''' Adds a new JobLogItem to the database.
    ''' </summary>
    ''' <param name="JobLogItem"></param>
    ''' <remarks></remarks>
    Private Sub AddJobLog(ByVal JobLogItem As JobLogItem)

        ' Inserts one row with every job field. Manufacturer, ModelName, SerialNumber, JobID and
        ' JobLogID together form the key that the lookup and update statements in this file use to
        ' find the row.
        Dim insert As String = _
            "INSERT INTO JobLog " & _
            "  (Manufacturer, ModelName, SerialNumber, JobID, JobLogID, JobStatus, JobType, JobMode, Username, LoginName, JobStartDate, JobEndDate, MonoCount, ColorCount, ErrorCode) " & _
            "VALUES " & _
            "  (@Manufacturer, @ModelName, @SerialNumber, @JobID, @JobLogID, @JobStatus, @JobType, @JobMode, @Username, @LoginName, @JobStartDate, @JobEndDate, @MonoCount, @ColorCount, @ErrorCode) "

        ' Date.MinValue means "no date" and is stored as NULL; any other date is stored as given.
        ' For example, a job still running with JobEndDate left at MinValue gets a NULL end date.
        SqlCeHelper.ExecuteNonQuery(Connection, insert, _
                New SqlCeParameter("@Manufacturer", JobLogItem.Manufacturer), _
                New SqlCeParameter("@ModelName", JobLogItem.ModelName), _
                New SqlCeParameter("@SerialNumber", JobLogItem.SerialNumber), _
                New SqlCeParameter("@JobID", JobLogItem.JobID), _
                New SqlCeParameter("@JobLogID", JobLogItem.JobLogID), _
                New SqlCeParameter("@JobStatus", JobLogItem.JobStatus), _
                New SqlCeParameter("@JobType", JobLogItem.JobType), _
                New SqlCeParameter("@JobMode", JobLogItem.JobMode), _
                New SqlCeParameter("@UserName", JobLogItem.UserName), _
                New SqlCeParameter("@LoginName", JobLogItem.LoginName), _
                New SqlCeParameter("@JobStartDate", IIf(JobLogItem.JobStartDate = Date.MinValue, DBNull.Value, CType(JobLogItem.JobStartDate, Object))), _
                New SqlCeParameter("@JobEndDate", IIf(JobLogItem.JobEndDate = Date.MinValue, DBNull.Value, CType(JobLogItem.JobEndDate, Object))), _
                New SqlCeParameter("@MonoCount", JobLogItem.MonoCount), _
                New SqlCeParameter("@ColorCount", JobLogItem.ColorCount), _
                New SqlCeParameter("@ErrorCode", JobLogItem.ErrorCode))

    End Sub

    ''' <summary>
    ''' Updates an existing JobLogItem in the database.
    ''' </summary>
    ''' <param name="JobLogItem"></param>
    ''' <remarks></remarks>
    Private Sub UpdateJobLog(ByVal JobLogItem As JobLogItem)

        ' Sets JobLogID along with the data columns. Because the WHERE also matches JobLogID = '',
        ' a row first stored with an empty JobLogID is given the item's JobLogID by this update.
        ' Manufacturer, ModelName, SerialNumber and JobID only locate the row and are never
        ' changed.
        Dim update As String = _
            "UPDATE JobLog " & _
            "SET JobLogID=@JobLogID, " & _
            "    JobStatus=@JobStatus, " & _
            "    JobType=@JobType, " & _
            "    JobMode=@JobMode, " & _
            "    Username=@Username, " & _
            "    LoginName=@LoginName, " & _
            "    JobStartDate=@JobStartDate, " & _
            "    JobEndDate=@JobEndDate, " & _
            "    MonoCount=@MonoCount, " & _
            "    ColorCount=@ColorCount, " & _
            "    ErrorCode=@ErrorCode " & _
            "WHERE Manufacturer=@Manufacturer AND ModelName=@ModelName AND SerialNumber=@SerialNumber AND JobID=@JobID AND (JobLogID = @JobLogID OR JobLogID = '') "

        ' Uses the same MinValue-to-NULL mapping as AddJobLog, so passing Date.MinValue clears a
        ' date that was stored earlier.
        SqlCeHelper.ExecuteNonQuery(Connection, update, _
                New SqlCeParameter("@Manufacturer", JobLogItem.Manufacturer), _
                New SqlCeParameter("@ModelName", JobLogItem.ModelName), _
                New SqlCeParameter("@SerialNumber", JobLogItem.SerialNumber), _
                New SqlCeParameter("@JobID", JobLogItem.JobID), _
                New SqlCeParameter("@JobLogID", JobLogItem.JobLogID), _
                New SqlCeParameter("@JobStatus", JobLogItem.JobStatus), _
                New SqlCeParameter("@JobType", JobLogItem.JobType), _
                New SqlCeParameter("@JobMode", JobLogItem.JobMode), _
                New SqlCeParameter("@UserName", JobLogItem.UserName), _
                New SqlCeParameter("@LoginName", JobLogItem.LoginName), _
                New SqlCeParameter("@JobStartDate", IIf(JobLogItem.JobStartDate = Date.MinValue, DBNull.Value, CType(JobLogItem.JobStartDate, Object))), _
                New SqlCeParameter("@JobEndDate", IIf(JobLogItem.JobEndDate = Date.MinValue, DBNull.Value, CType(JobLogItem.JobEndDate, Object))), _
                New SqlCeParameter("@MonoCount", JobLogItem.MonoCount), _
                New SqlCeParameter("@ColorCount", JobLogItem.ColorCount), _
                New SqlCeParameter("@ErrorCode", JobLogItem.ErrorCode))

    End Sub

#Region " JobLog Properties On Update "

    ''' <summary>
    ''' Counterpart to the empty-ID matching in UpdateJobLog. It moves this job's property rows
    ''' stored with an empty JobLogID over to the given JobLogID, so GetJobLog's exact-match
    ''' property query can find them. Rows that already carry a JobLogID are untouched.
    ''' </summary>
    Private Sub UpdateJobLogProperties(ByVal Manufacturer As String, ByVal ModelName As String, ByVal SerialNumber As String, ByVal JobID As String, ByVal JobLogID As String)

        Dim update As String = _
            "UPDATE JobLogProperties " & _
            "SET JobLogID = @JobLogID " & _
            "WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber AND JobID = @JobID AND JobLogID = '' "

        SqlCeHelper.ExecuteNonQuery(Connection, update, _
                New SqlCeParameter("@Manufacturer", Manufacturer), _
                New SqlCeParameter("@ModelName", ModelName), _
                New SqlCeParameter("@SerialNumber", SerialNumber), _
                New SqlCeParameter("@JobID", JobID), _
                New SqlCeParameter("@JobLogID", JobLogID))

    End Sub

#End Region

#Region " Job Log Proporties "

    ''' <summary>
    ''' Upserts one property. The row key is the job key plus PropertyName, so writes made through
    ''' this method keep a single row per name for each job log entry.
    ''' </summary>
    Private Sub SaveJobLogProperty(ByVal Manufacturer As String, ByVal ModelName As String, ByVal SerialNumber As String, ByVal JobID As String, ByVal JobLogID As String, ByVal Prop As JobLogProperty)

        Dim select_sql As String = _
            "SELECT * " & _
            "FROM JobLogProperties " & _
            "WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber AND JobID = @JobID AND JobLogID = @JobLogID AND PropertyName = @PropertyName"
        Dim Reader As IDataReader = SqlCeHelper.ExecuteReader(Connection, select_sql, _
                New SqlCeParameter("@Manufacturer", Manufacturer), _
                New SqlCeParameter("@ModelName", ModelName), _
                New SqlCeParameter("@SerialNumber", SerialNumber), _
                New SqlCeParameter("@JobID", JobID), _
                New SqlCeParameter("@JobLogID", JobLogID), _
                New SqlCeParameter("@PropertyName", Prop.PropertyName))

        ' found only records whether any row came back. The reader has to be closed before the
        ' update or insert runs on the same connection, so the decision is taken after closing.
        Dim found As Boolean = False

        If Reader.Read() Then
            found = True
        End If

        Reader.Close()

        ' An existing row gets its value overwritten; otherwise a new row is inserted with the
        ' same key.
        If found Then
            UpdateJobLogProperty(Manufacturer, ModelName, SerialNumber, JobID, JobLogID, Prop)
        Else
            AddJobLogProperty(Manufacturer, ModelName, SerialNumber, JobID, JobLogID, Prop)
        End If

    End Sub

    ''' <summary>
    ''' Inserts a property row. It is reached from SaveJobLogProperty only after the lookup found no
    ''' row with this key.
    ''' </summary>
    Private Sub AddJobLogProperty(ByVal Manufacturer As String, ByVal ModelName As String, ByVal SerialNumber As String, ByVal JobID As String, ByVal JobLogID As String, ByVal Prop As JobLogProperty)

        Dim insert_sql As String = _
            "INSERT INTO JobLogProperties (" & _
            "Manufacturer, " & _
            "ModelName, " & _
            "SerialNumber, " & _
            "JobID, " & _
            "JobLogID, " & _
            "PropertyName, " & _
            "PropertyValue" & _
            ") VALUES (" & _
            "@Manufacturer, " & _
            "@ModelName, " & _
            "@SerialNumber, " & _
            "@JobID, " & _
            "@JobLogID, " & _
            "@PropertyName, " & _
            "@PropertyValue" & _
            ") "
        SqlCeHelper.ExecuteNonQuery(Connection, insert_sql, _
                New SqlCeParameter("@Manufacturer", Manufacturer), _
                New SqlCeParameter("@ModelName", ModelName), _
                New SqlCeParameter("@SerialNumber", SerialNumber), _
                New SqlCeParameter("@JobID", JobID), _
                New SqlCeParameter("@JobLogID", JobLogID), _
                New SqlCeParameter("@PropertyName", Prop.PropertyName), _
                New SqlCeParameter("@PropertyValue", Prop.PropertyValue))

    End Sub

    Private Sub UpdateJobLogProperty(ByVal Manufacturer As String, ByVal ModelName As String, ByVal SerialNumber As String, ByVal JobID As String, ByVal JobLogID As String, ByVal Prop As JobLogProperty)

        ' Only PropertyValue changes. All six key columns identify the row being overwritten.
        Dim update_sql As String = _
            "UPDATE JobLogProperties " & _
            "SET PropertyValue = @PropertyValue " & _
            "WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber AND JobID = @JobID AND JobLogID = @JobLogID AND PropertyName = @PropertyName "
        SqlCeHelper.ExecuteNonQuery(Connection, update_sql, _
                New SqlCeParameter("@Manufacturer", Manufacturer), _
                New SqlCeParameter("@ModelName", ModelName), _
                New SqlCeParameter("@SerialNumber", SerialNumber), _
                New SqlCeParameter("@JobID", JobID), _
                New SqlCeParameter("@JobLogID", JobLogID), _
                New SqlCeParameter("@PropertyName", Prop.PropertyName), _
                New SqlCeParameter("@PropertyValue", Prop.PropertyValue))

    End Sub

#End Region

#End Region

#Region " List "

    ''' <summary>
    ''' Retrieves a complete job log from the database.
    ''' </summary>
    ''' <param name="Manufacturer"></param>
    ''' <param name="ModelName"></param>
    ''' <param name="SerialNumber"></param>
    ''' <param name="IncludeProperties"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListJobLog(ByVal Manufacturer As String, ByVal ModelName As String, ByVal SerialNumber As String, ByVal IncludeProperties As Boolean) As JobLog

        ' Gathers every job entry for one device, identified by Manufacturer, ModelName and
        ' SerialNumber, optionally with properties and the list of known property names.
        Dim JobLog As New JobLog()

        ' Sorted by JobID and then JobLogID, so entries that share a JobID are added next to each
        ' other.
        Dim sqlJob As String = _
            "SELECT * " & _
            "FROM JobLog " & _
            "WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber " & _
            "ORDER BY JobID ASC, JobLogID ASC"
        Dim ReaderJob As IDataReader = SqlCeHelper.ExecuteReader(Connection, sqlJob, _
            New SqlCeParameter("@Manufacturer", Manufacturer), _
            New SqlCeParameter("@ModelName", ModelName), _
            New SqlCeParameter("@SerialNumber", SerialNumber))
        While (ReaderJob.Read())
            JobLog.Add(New JobLogItem(ReaderJob))
        End While
        ReaderJob.Close()

        ' Properties are read after the items have been loaded, because each property row is
        ' attached by looking up its JobId and JobLogId pair in the list just built.
        If IncludeProperties Then

            'Get the job properties
            Dim sqlProp As String = _
                "SELECT * " & _
                "FROM JobLogProperties " & _
                "WHERE Manufacturer = @Manufacturer AND ModelName = @ModelName AND SerialNumber = @SerialNumber " & _
                "ORDER BY JobId, JobLogId"
            Dim ReaderProp As IDataReader = SqlCeHelper.ExecuteReader(Connection, sqlProp, _
                New SqlCeParameter("@Manufacturer", Manufacturer), _
                New SqlCeParameter("@ModelName", ModelName), _
                New SqlCeParameter("@SerialNumber", SerialNumber))
            ' A single query fetches the properties for all of the device's jobs instead of one
            ' query per job. A property whose JobId and JobLogId pair matches no loaded item is
            ' dropped. For example, a row with JobId "7" and an empty JobLogId is kept only if an
            ' entry with exactly that pair was loaded.
            While ReaderProp.Read
                If JobLog.Exists(DataHelper.GetString(ReaderProp, "JobId"), DataHelper.GetString(ReaderProp, "JobLogId")) Then
                    JobLog(DataHelper.GetString(ReaderProp, "JobId"), DataHelper.GetString(ReaderProp, "JobLogId")).Properties.Add( _
                            New JobLogProperty(ReaderProp))
                End If
            End While
            ReaderProp.Close()

            'Get the property names
            Dim sqlPropName As String = _
                "SELECT DISTINCT PropertyName " & _
                "FROM JobLogProperties " & _
                "ORDER BY PropertyName"
            Dim ReaderPropName As IDataReader = SqlCeHelper.ExecuteReader(Connection, sqlPropName)
            While ReaderPropName.Read
                JobLog.PropertyNames.Add(DataHelper.GetString(ReaderPropName, "PropertyName"))
            End While
            ReaderPropName.Close()

        End If

        Return JobLog

    End Function

#End Region

#End Region

#Region " Settings "

#Region " Authority Groups "

#Region " Authority Group "

#Region " Authority Group Save "

    ''' <summary>
    ''' Saves an AuthorityGroup and all of its permissions.
    ''' </summary>
    ''' <param name="AuthorityGroup">The AuthorityGroup to save.</param>
    ''' <remarks></remarks>
    Public Sub SaveAuthorityGroup(ByVal AuthorityGroup As AuthorityGroup)
        ' Stays Nothing for a new group, which sends the save down the insert branch below.
        Dim AuthorityGroupCurrent As AuthorityGroup = Nothing
        ' An empty ID is replaced with a fresh GUID on the caller's object itself. The insert and
        ' every SaveACL call below then use the new ID, and the caller sees it after the call.
        If AuthorityGroup.ID = Guid.Empty Then
            'If the record contains a zeroed GUID (shouldn't happen)
            '  Generate a new GUID and save (insert)
            AuthorityGroup.ID = Guid.NewGuid()
        Else
            'If the record contains a valid GUID
            '  Check to see the record exists already (should)
            AuthorityGroupCurrent = GetAuthorityGroup(AuthorityGroup.ID, False)
        End If
        'If the record already exists
        '  Save (update)
        'Else
        '  Save (insert)
        If Not AuthorityGroupCurrent Is Nothing Then
            ' The update rewrites only Name. A non-empty ID with no stored row falls through to an
            ' insert that keeps the ID as given.
            UpdateAuthorityGroup(AuthorityGroup)
        Else
            AddAuthorityGroup(AuthorityGroup)
        End If
        'Update each ACL
        For Each ACL As ACL In AuthorityGroup.ACLList.Values
            ' Each ACL is upserted on its own under the group ID. Stored ACL rows that are absent
            ' from ACLList are left in place, because nothing here deletes them.
            SaveACL(AuthorityGroup.ID, ACL)
        Next
    End Sub

#End Region

#Region " Authority Group Get "

    ''' <summary>
    ''' Gets an AuthorityGroup object.
    ''' </summary>
    ''' <param name="ID">The ID of the AuthorityGroup to return.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAuthorityGroup(ByVal ID As System.Guid, ByVal IncludeACL As Boolean) As AuthorityGroup
        Dim sql As String
        Dim Reader As IDataReader
        Dim AuthorityGroup As AuthorityGroup = Nothing

        'Get the AuthorityGroup
        sql = _
            "SELECT * " & _
            "FROM AuthorityGroups " & _
            "WHERE ID = @ID "
        ' Looks the group up by its GUID key. When no row matches, AuthorityGroup stays Nothing
        ' and that is what the function returns.
        Reader = SqlCeHelper.ExecuteReader(Connection, sql, _
                New SqlCeParameter("@ID", ID))

        If Reader.Read() Then
            AuthorityGroup = New AuthorityGroup(Reader)
        End If

        Reader.Close()

        ' ACLs are fetched only for a group that exists and only when requested.
        ' SaveAuthorityGroup passes False because it needs nothing beyond existence.
        If Not AuthorityGroup Is Nothing Then

            If IncludeACL Then
                'Get the ACL list
                sql = _
                    "SELECT * " & _
                    "FROM AuthorityGroupAccessList " & _
                    "WHERE AuthorityGroupID = @ID " & _
                    "ORDER BY MFPFeatureIndex, MFPSettingIndex, SubFeatureIndex, DetailIndex"
                ' Sorted by the feature, setting, sub-feature and detail indexes, so ACLList is
                ' filled in that order. MFPPropertyIndex is not part of the sort.
                Reader = SqlCeHelper.ExecuteReader(Connection, sql, _
                    New SqlCeParameter("@ID", AuthorityGroup.ID))
                While Reader.Read()
                    AuthorityGroup.ACLList.Add(New ACL(Reader))
                End While
                Reader.Close()
            End If

        End If

        Return AuthorityGroup

    End Function

    ''' <summary>
    ''' Gets an AuthorityGroup object.
    ''' </summary>
    ''' <param name="Name">The name of the AuthorityGroup to return.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAuthorityGroup(ByVal Name As String, ByVal IncludeACL As Boolean) As AuthorityGroup
        Dim sql As String
        Dim Reader As IDataReader
        Dim AuthorityGroup As AuthorityGroup = Nothing


        'Get the AuthorityGroup
        sql = _
            "SELECT * " & _
            "FROM AuthorityGroups " & _
            "WHERE Name = @Name "
        ' Looks the group up by Name. If several groups share a name, the first row the reader
        ' returns is used.
        Reader = SqlCeHelper.ExecuteReader(Connection, sql, _
                New SqlCeParameter("@Name", Name))

        If Reader.Read() Then
            AuthorityGroup = New AuthorityGroup(Reader)
        End If

        Reader.Close()

        ' Same ACL loading as the ID overload, keyed by the ID read from the row that was found.
        If IncludeACL Then
            If Not AuthorityGroup Is Nothing Then
                'Get the ACL list
                sql = _
                    "SELECT * " & _
                    "FROM AuthorityGroupAccessList " & _
                    "WHERE AuthorityGroupID = @ID " & _
                    "ORDER BY MFPFeatureIndex, MFPSettingIndex, SubFeatureIndex, DetailIndex"
                Reader = SqlCeHelper.ExecuteReader( _
                    Connection, sql, New SqlCeParameter("@ID", AuthorityGroup.ID))
                While Reader.Read()
                    AuthorityGroup.ACLList.Add(New ACL(Reader))
                End While
                Reader.Close()
            End If
        End If

        Return AuthorityGroup

    End Function

#End Region

#Region " Authority Group Add "

    ''' <summary>
    ''' Adds an AuthorityGroup object to the database.
    ''' </summary>
    ''' <param name="AuthorityGroup">The AuthorityGroup object to add to the database.</param>
    ''' <remarks></remarks>
    Private Sub AddAuthorityGroup(ByVal AuthorityGroup As AuthorityGroup)

        ' Writes only ID and Name. ACL rows are written separately by SaveACL after this returns.
        Dim sql As String = _
            "INSERT INTO AuthorityGroups " & _
            "  (ID, Name) " & _
            "VALUES " & _
            "  (@ID, @Name) "

        SqlCeHelper.ExecuteNonQuery(Connection, sql, _
                New SqlCeParameter("@ID", AuthorityGroup.ID), _
                New SqlCeParameter("@Name", AuthorityGroup.Name))

    End Sub

#End Region

#Region " Authority Group Update "

    ''' <summary>
    ''' Updates an AuthorityGroup object in the database.
    ''' </summary>
    ''' <param name="AuthorityGroup">The AuthorityGroup object to update in the database.</param>
    ''' <remarks></remarks>
    Private Sub UpdateAuthorityGroup(ByVal AuthorityGroup As AuthorityGroup)

        ' Only Name can change; ID is the fixed key the row is found by.
        Dim sql As String = _
            "UPDATE AuthorityGroups " & _
            "SET Name=@Name " & _
            "WHERE ID=@ID "

        SqlCeHelper.ExecuteNonQuery(Connection, sql, _
                New SqlCeParameter("@ID", AuthorityGroup.ID), _
                New SqlCeParameter("@Name", AuthorityGroup.Name))

    End Sub

#End Region

#Region " Save ACL "

    ''' <summary>
    ''' Saves an ACL to the database.
    ''' </summary>
    ''' <param name="AuthorityGroupID">The ID of the AuthorityGroup in which to save the ACL in.</param>
    ''' <param name="ACL">The ACL to save to the database.</param>
    ''' <remarks></remarks>
    Private Sub SaveACL(ByVal AuthorityGroupID As Guid, ByVal ACL As ACL)

        Dim sql As String

        'Check to see the record already exists
        sql = _
            "SELECT * " & _
            "FROM AuthorityGroupAccessList " & _
            "WHERE AuthorityGroupID = @AuthorityGroupID AND MFPFeatureIndex = @MfpFeatureIndex AND MFPPropertyIndex = @MFPPropertyIndex AND MFPSettingIndex = @MFPSettingIndex AND SubFeatureIndex = @SubFeatureIndex AND DetailIndex = @DetailIndex "
        Dim Reader As IDataReader = SqlCeHelper.ExecuteReader(Connection, sql, _
                New SqlCeParameter("@AuthorityGroupID", AuthorityGroupID), _
                New SqlCeParameter("@MFPFeatureIndex", ACL.MFPFeature), _
                New SqlCeParameter("@MFPPropertyIndex", ACL.MFPProperty), _
                New SqlCeParameter("@MFPSettingIndex", ACL.MFPSetting), _
                New SqlCeParameter("@SubFeatureIndex", ACL.SubFeature), _
                New SqlCeParameter("@DetailIndex", ACL.Detail))

        ' The reader is closed before branching, so the insert or update does not run while it is
        ' still open on the connection.
        Dim found As Boolean = False
        If Reader.Read() Then
            found = True
        End If

        Reader.Close()

        ' For example, flipping IsAllowed on an entry that is already stored updates it in place
        ' instead of adding a second row with the same indexes.
        If found Then
            UpdateACL(AuthorityGroupID, ACL)
        Else
            AddACL(AuthorityGroupID, ACL)
        End If

    End Sub

    ''' <summary>
    ''' Creates a record in the database for a new ACL item
    ''' </summary>
    ''' <param name="AuthorityGroupID">The ID of the AuthorityGroup in which to save the ACL in.</param>
    ''' <param name="ACL">The ACL to save to the database.</param>
    ''' <remarks></remarks>
    Private Sub AddACL(ByVal AuthorityGroupID As Guid, ByVal ACL As ACL)

        Dim sql As String
        ' Inserts the six key columns together with IsAllowed. SaveACL calls this only when its
        ' lookup found no row with this key.
        sql = _
            "INSERT INTO AuthorityGroupAccessList " & _
            "(AuthorityGroupID, MFPFeatureIndex, MFPPropertyIndex, MFPSettingIndex, SubFeatureIndex, DetailIndex, IsAllowed) " & _
            "VALUES " & _
            "(@AuthorityGroupID, @MFPFeatureIndex, @MFPPropertyIndex, @MFPSettingIndex, @SubFeatureIndex, @DetailIndex, @IsAllowed) "

        SqlCeHelper.ExecuteNonQuery(Connection, sql, _
                New SqlCeParameter("@AuthorityGroupID", AuthorityGroupID), _
                New SqlCeParameter("@MFPFeatureIndex", ACL.MFPFeature), _
                New SqlCeParameter("@MFPPropertyIndex", ACL.MFPProperty), _
                New SqlCeParameter("@MFPSettingIndex", ACL.MFPSetting), _
                New SqlCeParameter("@SubFeatureIndex", ACL.SubFeature), _
                New SqlCeParameter("@DetailIndex", ACL.Detail), _
                New SqlCeParameter("@IsAllowed", ACL.IsAllowed))

    End Sub

    ''' <summary>
    ''' Updates the IsAllowed value for a given ACL item.
    ''' </summary>
    ''' <param name="AuthorityGroupID">The ID of the AuthorityGroup the ACL is in.</param>
    ''' <param name="ACL">The ACL to update in the database.</param>
    ''' <remarks></remarks>
    Private Sub UpdateACL(ByVal AuthorityGroupID As Guid, ByVal ACL As ACL)

        ' Only IsAllowed changes, and it is matched by the same six-column key that SaveACL looks
        ' up.
        Dim sql As String = _
            "UPDATE AuthorityGroupAccessList " & _
            "SET IsAllowed = @IsAllowed " & _
            "WHERE AuthorityGroupID = @AuthorityGroupID AND MFPFeatureIndex = @MfpFeatureIndex AND MFPPropertyIndex = @MFPPropertyIndex AND MFPSettingIndex = @MFPSettingIndex AND SubFeatureIndex = @SubFeatureIndex AND DetailIndex = @DetailIndex"

        SqlCeHelper.ExecuteNonQuery(Connection, sql, _
                New SqlCeParameter("@AuthorityGroupID", AuthorityGroupID), _
                New SqlCeParameter("@MFPFeatureIndex", ACL.MFPFeature), _
                New SqlCeParameter("@MFPPropertyIndex", ACL.MFPProperty), _
                New SqlCeParameter("@MFPSettingIndex", ACL.MFPSetting), _
                New SqlCeParameter("@SubFeatureIndex", ACL.SubFeature), _
                New SqlCeParameter("@DetailIndex", ACL.Detail), _
                New SqlCeParameter("@IsAllowed", ACL.IsAllowed))

    End Sub

#End Region

#End Region

#Region " Authority Group List "

    ''' <summary>
    ''' Retrieves a list of all the AuthorityGroups
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListAuthorityGroups(ByVal IncludeACL As Boolean) As AuthorityGroup()
        Dim sql As String
        Dim Reader As IDataReader
        ' Groups are keyed by GUID so that the ACL pass can find each row's owner with one lookup.
        ' Dictionary.Add throws if two rows share an ID.
        Dim AuthorityGroups As New Dictionary(Of Guid, AuthorityGroup)

        'Get the AuthorityGroup
        sql = _
            "SELECT * " & _
            "FROM AuthorityGroups " & _
            "ORDER BY Name ASC"
        Reader = SqlCeHelper.ExecuteReader(Connection, sql)
        ' Rows arrive in Name order and are added in that order.
        While Reader.Read()
            AuthorityGroups.Add( _
                    DataHelper.GetGUID(Reader, "ID"), _
                    New AuthorityGroup(Reader))
        End While
        Reader.Close()

        ' One query loads the ACLs for all groups instead of one query per group.
        If IncludeACL Then
            'Get the AuthorityGroup ACL Lists
            sql = _
                "SELECT * " & _
                "FROM AuthorityGroupAccessList " & _
                "ORDER BY AuthorityGroupID"
            ' Sorted only by AuthorityGroupID. Unlike GetAuthorityGroup, the ACLs within a group
            ' have no defined index order here.
            Reader = SqlCeHelper.ExecuteReader(Connection, sql)
            While Reader.Read()
                ' ACL rows whose group ID is not among the loaded groups are skipped.
                If AuthorityGroups.ContainsKey(DataHelper.GetGUID(Reader, "AuthorityGroupId")) Then
                    AuthorityGroups(DataHelper.GetGUID(Reader, "AuthorityGroupId")).ACLList.Add( _
                            New ACL(Reader))
                End If
            End While
            Reader.Close()
        End If

        ' Returns an empty array when there are no groups. The array follows the dictionary's
        ' enumeration order.
        Return AuthorityGroups.Values.ToArray()

    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Deletes an AuthorityGroup object.
    ''' </summary>
    ''' <param name="ID">The ID of the AuthorityGroup to delete.</param>
    ''' <remarks></remarks>
    Public Sub DeleteAuthorityGroup(ByVal ID As System.Guid)
        'Delete the ACL list
        Dim sqlDeleteACL As String = _
            "DELETE FROM AuthorityGroupAccessList " & _
            "WHERE AuthorityGroupID = @AuthorityGroupID"
        ' ACL rows are removed first so that none remain pointing at a group ID that no longer
        ' exists. An ID with no rows simply affects nothing in either statement.
        SqlCeHelper.ExecuteNonQuery(Connection, sqlDeleteACL, _
                New SqlCeParameter("@AuthorityGroupID", ID))

        'Delete the AuthorityGroup
        Dim sqlDelete As String = _
            "DELETE FROM AuthorityGroups " & _
            "WHERE ID = @ID"
        ' The group row itself is removed after its ACL rows.
        SqlCeHelper.ExecuteNonQuery(Connection, sqlDelete, _
                New SqlCeParameter("@ID", ID))
    End Sub

#End Region

#End Region

#Region " Limit Groups "

#Region " LimitGroup "

#Region " LimitGroup Save "

    ''' <summary>
    ''' Follows the same flow as SaveAuthorityGroup, applied to a limit group and its Limit entries.
    ''' </summary>
    Public Sub SaveLimitGroup(ByVal LimitGroup As LimitGroup)
        'Save the data
        '----------------------------------------------------------------
        Dim LimitGroupCurrent As LimitGroup = Nothing
        ' An empty ID gets a new GUID written into the caller's LimitGroup, so the insert and each
        ' SaveLimit call below use that ID.
        If LimitGroup.ID = Guid.Empty Then
            'If the record contains a zeroed GUID (shouldn't happen)
            '  Generate a new GUID and save (insert)
            LimitGroup.ID = Guid.NewGuid()
        Else
            'If the record contains a valid GUID
            '  Check to see the record exists already (should)
            LimitGroupCurrent = GetLimitGroup(LimitGroup.ID, False)
        End If
        'If the record already exists
        '  Save (update)
        'Else
        '  Save (insert)
        If Not LimitGroupCurrent Is Nothing Then
            ' Rewrites only Name. A non-empty ID with no stored row is inserted with that ID.
            UpdateLimitGroup(LimitGroup)
        Else
            AddLimitGroup(LimitGroup)
        End If
        'Update each Limit
        For Each Limit As Limit In LimitGroup.LimitList.Values
            ' Each Limit is upserted individually. Stored limits that are absent from LimitList
            ' are kept.
            SaveLimit(LimitGroup.ID, Limit)
        Next
    End Sub

#End Region

#Region " LimitGroup Get "

    ''' <summary>
    ''' Gets a LimitGroup object.
    ''' </summary>
    ''' <param name="ID">The ID of the LimitGroup to return.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLimitGroup(ByVal ID As System.Guid, ByVal IncludeLimit As Boolean) As LimitGroup
        Dim sql As String
        Dim Reader As IDataReader
        Dim LimitGroup As LimitGroup = Nothing


        'Get the LimitGroup
        sql = _
            "SELECT * " & _
            "FROM LimitGroups " & _
            "WHERE ID = @ID "
        ' When no row has this ID, LimitGroup stays Nothing and is returned as such.
        Reader = SqlCeHelper.ExecuteReader(Connection, sql, _
            New SqlCeParameter("@ID", ID))
        If Reader.Read() Then
            LimitGroup = New LimitGroup(Reader)
        End If
        Reader.Close()
        ' Limits are loaded only for a found group, and only when IncludeLimit is True.
        ' SaveLimitGroup passes False.
        If Not LimitGroup Is Nothing AndAlso IncludeLimit Then
            'Get the Limit List
            sql = _
                "SELECT * " & _
                "FROM LimitGroupLimitList " & _
                "WHERE LimitGroupID = @ID " & _
                "ORDER BY LimitTypeIndex, ValueTypeIndex"
            ' Sorted by LimitTypeIndex and then ValueTypeIndex. PropertyTypeIndex is not part of
            ' the sort.
            Reader = SqlCeHelper.ExecuteReader(Connection, sql, _
                New SqlCeParameter("@ID", LimitGroup.ID))
            While Reader.Read()
                LimitGroup.LimitList.Add(New Limit(Reader))
            End While
            Reader.Close()
        End If
        Return LimitGroup
    End Function

    ''' <summary>
    ''' Gets an LimitGroup object.
    ''' </summary>
    ''' <param name="Name">The name of the LimitGroup to return.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLimitGroup(ByVal Name As String, ByVal IncludeLimit As Boolean) As LimitGroup
        Dim sql As String
        Dim Reader As IDataReader
        Dim LimitGroup As LimitGroup = Nothing


        'Get the LimitGroup
        sql = _
            "SELECT * " & _
            "FROM LimitGroups " & _
            "WHERE Name = @Name "
        ' Looks the group up by Name. If several groups share a name, the first row returned is
        ' used.
        Reader = SqlCeHelper.ExecuteReader(Connection, sql, _
                New SqlCeParameter("@Name", Name))

        If Reader.Read() Then
            LimitGroup = New LimitGroup(Reader)
        End If

        Reader.Close()

        ' Same Limit loading as the ID overload, keyed by the ID read from the found row.
        If Not LimitGroup Is Nothing Then
            If IncludeLimit Then
                'Get the Limit list
                sql = _
                    "SELECT * " & _
                    "FROM LimitGroupLimitList " & _
                    "WHERE LimitGroupID = @ID " & _
                    "ORDER BY LimitTypeIndex, ValueTypeIndex"
                Reader = SqlCeHelper.ExecuteReader(Connection, sql, _
                    New SqlCeParameter("@ID", LimitGroup.ID))
                While Reader.Read()
                    LimitGroup.LimitList.Add(New Limit(Reader))
                End While
                Reader.Close()
            End If
        End If

        Return LimitGroup

    End Function

#End Region

#Region " LimitGroup Add "

    ''' <summary>
    ''' Adds an LimitGroup object to the database.
    ''' </summary>
    ''' <param name="LimitGroup">The LimitGroup object to add to the database.</param>
    ''' <remarks></remarks>
    Private Sub AddLimitGroup(ByVal LimitGroup As LimitGroup)

        ' Writes only ID and Name. Limits are written separately by SaveLimit.
        Dim sql As String = _
            "INSERT INTO LimitGroups " & _
            "  (ID, Name) " & _
            "VALUES " & _
            "  (@ID, @Name) "

        SqlCeHelper.ExecuteNonQuery(Connection, sql, _
                New SqlCeParameter("@ID", LimitGroup.ID), _
                New SqlCeParameter("@Name", LimitGroup.Name))

    End Sub

#End Region

#Region " LimitGroup Update "

    ''' <summary>
    ''' Updates an LimitGroup object in the database.
    ''' </summary>
    ''' <param name="LimitGroup">The LimitGroup object to update in the database.</param>
    ''' <remarks></remarks>
    Private Sub UpdateLimitGroup(ByVal LimitGroup As LimitGroup)

        ' Only Name can change; ID is the fixed key.
        Dim sql As String = _
            "UPDATE LimitGroups " & _
            "SET Name=@Name " & _
            "WHERE ID=@ID "

        SqlCeHelper.ExecuteNonQuery(Connection, sql, _
                New SqlCeParameter("@ID", LimitGroup.ID), _
                New SqlCeParameter("@Name", LimitGroup.Name))

    End Sub

#End Region

#Region " Save Limit "

    ''' <summary>
    ''' Saves an Limit to the database.
    ''' </summary>
    ''' <param name="LimitGroupID">The ID of the LimitGroup in which to save the Limit in.</param>
    ''' <param name="Limit">The Limit to save to the database.</param>
    ''' <remarks></remarks>
    Private Sub SaveLimit(ByVal LimitGroupID As Guid, ByVal Limit As Limit)

        Dim sql As String

        'Check to see the record already exists
        sql = _
            "SELECT * " & _
            "FROM LimitGroupLimitList " & _
            "WHERE LimitGroupID = @LimitGroupID AND PropertyTypeIndex = @PropertyTypeIndex AND LimitTypeIndex = @LimitTypeIndex AND ValueTypeIndex = @ValueTypeIndex "
        Dim Reader As IDataReader = SqlCeHelper.ExecuteReader(Connection, sql, _
                New SqlCeParameter("@LimitGroupID", LimitGroupID), _
                New SqlCeParameter("@LimitTypeIndex", Limit.LimitType), _
                New SqlCeParameter("@PropertyTypeIndex", Limit.PropertyType), _
                New SqlCeParameter("@ValueTypeIndex", Limit.ValueType))
        ' The reader is closed before the update or insert so that neither runs while it is still
        ' open.
        Dim found As Boolean = False
        If Reader.Read() Then
            found = True
        End If
        Reader.Close()

        ' An existing limit with the same three indexes is updated in place; otherwise a new row
        ' is added.
        If found Then
            UpdateLimit(LimitGroupID, Limit)
        Else
            AddLimit(LimitGroupID, Limit)
        End If

    End Sub

#End Region

#Region " List Limit Group "


#End Region

#End Region

#Region " Decrement "

    ''' <summary>
    ''' Subtracts Count inside a single UPDATE, so the arithmetic is applied by the database to the
    ''' currently stored Value rather than to a value read earlier. For example, Value 100 with
    ''' Count 3 leaves 97. No lower bound is applied: Value 2 with Count 5 gives -3, and a negative
    ''' Count raises the value. When no row matches the four keys, nothing changes and no row is
    ''' created.
    ''' </summary>
    Public Sub DecrementLimit(LimitGroupID As Guid, LimitType As Limit.LimitTypes, PropertyType As Limit.PropertyTypes, ValueType As Limit.ColorTypes, Count As Integer)

        Dim sql As String = _
            "UPDATE LimitGroupLimitList " & _
            "SET Value=Value - @Count " & _
            "WHERE LimitGroupID = @LimitGroupID AND LimitTypeIndex = @LimitTypeIndex AND PropertyTypeIndex = @PropertyTypeIndex AND ValueTypeIndex = @ValueTypeIndex "

        ' The enum arguments are matched against the Index columns the same way SaveLimit matches
        ' a Limit's LimitType, PropertyType and ValueType.
        SqlCeHelper.ExecuteNonQuery(Connection, sql, _
                New SqlCeParameter("@LimitGroupID", LimitGroupID), _
                New SqlCeParameter("@LimitTypeIndex", LimitType), _
                New SqlCeParameter("@PropertyTypeIndex", PropertyType), _
                New SqlCeParameter("@ValueTypeIndex", ValueType), _
                New SqlCeParameter("@Count", Count) _
            )

    End Sub

#End Region

#End Region

#End Region

End Class
End Namespace
