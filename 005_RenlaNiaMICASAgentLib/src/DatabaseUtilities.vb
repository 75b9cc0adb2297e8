' Keeps the local SQL Server Compact database in step with the versioned .sql scripts in a
' DataProvider folder: one set for the main schema, and one set per application schema subfolder.
' CheckDatabaseVersion does this once per process. It compares the highest script version with the
' version stored in the database, runs any newer scripts, then repeats this for each schema
' subfolder. Each script runs against a copy of the database file named after its version. Only
' when every batch succeeds and the new version is recorded is that copy written back over the
' live file. The rest of the file holds small keyed collection types and SqlCeHelper, the static
' command wrappers the script runner uses.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlServerCe
Imports RenlaNia.MICASAgent.Lib.Data

Public Class DatabaseUtilities
    Inherits SqlCeProvider

    ''' <summary>
    ''' Name of the connection string entry in the application configuration.
    ''' </summary>
    Private Const CONNECTION_STRING = "MICASAgent"
    ''' <summary>
    ''' Set only after a complete check, and read both before and inside the lock, so the check runs
    ''' once per process.
    ''' </summary>
    Private Shared mblnDatabaseVersionChecked As Boolean = False

    ''' <summary>
    ''' Gets system specific file path
    ''' </summary>
    Public Shared Function GetDataDirectory() As String
        ' Creates both folder levels on demand, so callers receive a directory that exists.
        Dim result As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Contoso")
        If Not Directory.Exists(result) Then Directory.CreateDirectory(result)

        result = Path.Combine(result, "MICAS Agent")
        If Not Directory.Exists(result) Then Directory.CreateDirectory(result)

        Return result
    End Function

    ''' <summary>
    ''' App_Data in the parent of the assembly's folder. An assembly at C:\Site\bin\Lib.dll gives
    ''' C:\Site\App_Data.
    ''' </summary>
    Public Shared Function GetMasterDataDirectory() As String
        Return Path.Combine(New DirectoryInfo(Path.GetDirectoryName(New Uri(GetType(DatabaseUtilities).Assembly.CodeBase).LocalPath)).Parent.FullName, "App_Data")
    End Function

    Public Shared Function GetConnectionString() As String
        Dim result As String = ConfigurationManager.ConnectionStrings(CONNECTION_STRING).ConnectionString
        ' The |DataDirectory| token in the configured string is replaced with the per-machine data
        ' folder from GetDataDirectory.
        result = result.Replace("|DataDirectory|", GetDataDirectory())
        Return result
    End Function

    Public Shared Sub CheckDatabaseVersion()
        If mblnDatabaseVersionChecked Then Return

        ' The second test inside the lock stops a thread that waited here from repeating a check
        ' another thread has just finished.
        SyncLock GetType(DatabaseUtilities)
            If mblnDatabaseVersionChecked Then Return

            Dim LatestScriptVersion As Version = GetLatestScriptVersion()
            Dim ConnectionString As String = GetConnectionString()
            Dim strVersion As String = SqlCeProvider.GetVersion(ConnectionString)
            Dim version As New Version(strVersion)

            ' Main scripts run only when a newer script exists, but application schemas are
            ' checked on every first call.
            If LatestScriptVersion > version Then
                RunDatabaseScripts(ConnectionString, LatestScriptVersion)
            End If

            CheckAppSchemas()

            ' If a script fails, the DataException escapes before this line, so the flag stays
            ' False and the next call tries again.
            mblnDatabaseVersionChecked = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' An empty schema name selects the main DataProvider folder.
    ''' </summary>
    Private Shared Function GetLatestScriptVersion() As Version
        Return GetLatestScriptVersion("")
    End Function

    Private Shared Function GetScriptDirectory() As String
        Return GetScriptDirectory("")
    End Function

    Private Shared Sub RunDatabaseScripts(ByVal ConnectionString As String, ByVal LatestScriptVersion As Version)
        ' Keyed by the version in the file name, so scripts run in version order:
        ' 1.9.0.sql comes before 1.10.0.sql.
        Dim scripts As New SortedList(Of Version, String)
        Dim scriptPath As String = GetScriptDirectory()

        If scriptPath <> String.Empty AndAlso ConnectionString <> String.Empty Then
            ' Every .sql file here must be named as a version, or the Version constructor
            ' throws.
            For Each scriptFile As String In Directory.GetFiles(scriptPath, "*.sql")
                scripts.Add(New Version(Path.GetFileNameWithoutExtension(scriptFile).ToLower()), Path.GetFileName(scriptFile))
            Next

            ' Position in version order, used to decide which older backup copies are removed.
            Dim scriptIndex As Integer = 0

            For Each scriptFile As String In scripts.Values
                ' The stored version is read again on each pass, because RunScript records the new
                ' version after each script. With a database at 1.2 and scripts 1.1 to 1.4, only
                ' 1.3 and then 1.4 run.
                Dim version As New Version(SqlCeProvider.GetVersion(ConnectionString))
                Dim script As New Version(scriptFile.ToLower().Replace(".sql", ""))

                If version < LatestScriptVersion AndAlso script > version Then
                    RunScript(Path.Combine(scriptPath, scriptFile), ConnectionString)

                ElseIf scriptIndex < (scripts.Values.Count - 3) Then
                    Dim con As SqlCeConnection = GetCopiedConnection(ConnectionString, script)
                    File.Delete(con.Database)
                End If

                scriptIndex += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the current live file to a name carrying the version, replacing any earlier copy of
    ''' that name. It returns an unopened connection whose string points at the copy. The file name
    ''' is swapped by plain text replacement in the connection string.
    ''' </summary>
    Private Shared Function GetCopiedConnection(ByVal ConnectionString As String, ByVal Version As Version) As SqlCeConnection
        Dim con As New SqlCeConnection(ConnectionString)

        'get name of copied db file
        Dim strCopiedDatabaseFile As String = Path.Combine(Path.GetDirectoryName(con.Database), Path.GetFileNameWithoutExtension(con.Database) & "_" & ToLongString(Version) & Path.GetExtension(con.Database))

        'reference the db file in the connection string
        Dim strConnectionString As String = ConnectionString.Replace(Path.GetFileName(con.Database), Path.GetFileName(strCopiedDatabaseFile))

        'delete the target if it exists, copy the current database
        If File.Exists(strCopiedDatabaseFile) Then File.Delete(strCopiedDatabaseFile)
        File.Copy(con.Database, strCopiedDatabaseFile)

        'release the objects
        con = Nothing
        con = New SqlCeConnection(strConnectionString)
        Return con
    End Function

    ''' <summary>
    ''' Overwrites the live database file with the updated copy. Nothing happens if the copy does
    ''' not exist.
    ''' </summary>
    Private Shared Sub MigrateDatabase(ByVal CopiedDBFile As String, ByVal ConnectionString As String)
        Dim con As New SqlCeConnection(ConnectionString)

        If File.Exists(CopiedDBFile) Then File.Copy(CopiedDBFile, con.Database, True)
    End Sub

    Private Shared Function RunScript(ByVal ScriptFileName As String, ByVal ConnectionString As String) As Boolean
        Return RunScript(ScriptFileName, ConnectionString, "")
    End Function

    ''' <summary>
    ''' Reads the script, runs it batch by batch on a version-named copy of the database, and
    ''' records the version. The copy is then promoted over the live file. Any failure is logged and
    ''' rethrown, and the live file is left as it was.
    ''' </summary>
    Private Shared Function RunScript(ByVal ScriptFileName As String, ByVal ConnectionString As String, ByVal AppSchema As String) As Boolean
        ' The version comes from the file name, so 1.3.0.sql records version 1.3.0.
        Dim version As New Version(Path.GetFileNameWithoutExtension(ScriptFileName).ToLower())
        Dim txr As StreamReader = File.OpenText(ScriptFileName)
        Dim script As String = txr.ReadToEnd()
        Dim commandText As String
        txr.Close()
        txr = Nothing

        Dim con As SqlCeConnection = GetCopiedConnection(ConnectionString, version, AppSchema)

        Try
            con.Open()
            ' The longer timeout is set only for the script batches and reset to -1 after them.
            SqlCeHelper.SetCommandTimeout(240)

            ' Batches are split on uppercase "GO" standing as a whole word, case-sensitive.
            ' Scripts must not contain that word except as a separator.
            For Each commandText In Regex.Split(script.Trim(), "\bGO\b")
                If commandText.Length > 0 Then SqlCeHelper.ExecuteNonQuery(con, commandText, Nothing)
            Next

            SqlCeHelper.SetCommandTimeout(-1)

            ' An empty schema name records the main database version; otherwise a version row is
            ' stored for that application schema.
            If AppSchema = String.Empty Then
                SaveVersion(con, version)

            Else
                SaveAppSchema(con, New AppSchema(AppSchema, version))
            End If

            ' Closed before MigrateDatabase so the copy is no longer in use when it replaces the
            ' live file.
            con.Close()

            'first validate the database, only after a successful script update should the database be promoted
            MigrateDatabase(con.Database, ConnectionString)

        Catch ex As Exception
            LogException(New Exception("Run script error [" & ScriptFileName & "]:" & ex.Message))
            ' The original error is kept as the inner exception, and the script path appears in
            ' both the log and the message.
            Throw New DataException("Run script error [" & ScriptFileName & "]:", ex)

        Finally
            If con.State = ConnectionState.Open Then
                con.Close()
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Each immediate subfolder of the script folder is treated as an application schema named
    ''' after the folder. Its scripts run when they are newer than that schema's stored version.
    ''' </summary>
    Private Shared Sub CheckAppSchemas()
        Dim AppSchemaName As String
        Dim ScriptDirectory As String
        Dim LatestScriptVersion As Version
        Dim AppSchemaVersion As Version
        Dim ConnectionString As String = GetConnectionString()
        Dim ScriptDirectoryRootPath As String = GetScriptDirectory()

        If Directory.Exists(ScriptDirectoryRootPath) Then
            With New DirectoryInfo(ScriptDirectoryRootPath)
                For Each ScriptSubDirectory As DirectoryInfo In .GetDirectories()
                    AppSchemaName = ScriptSubDirectory.Name

                    ScriptDirectory = GetScriptDirectory(AppSchemaName)
                    LatestScriptVersion = GetLatestScriptVersion(AppSchemaName)
                    AppSchemaVersion = GetAppSchemaVersion(ConnectionString, AppSchemaName)

                    If LatestScriptVersion > AppSchemaVersion Then
                        RunDatabaseScriptsByAppSchema(ConnectionString, LatestScriptVersion, AppSchemaName)
                    End If
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' A schema with no stored row, or an empty version, reports 0.0.0, so every script of a new
    ''' schema runs.
    ''' </summary>
    Private Shared Function GetAppSchemaVersion(ByVal ConnectionString As String, ByVal Name As String) As Version
        Dim AppSchema As AppSchema = SqlCeProvider.GetAppSchema(ConnectionString, Name)

        If AppSchema IsNot Nothing AndAlso ToLongString(AppSchema.Version) <> String.Empty Then
            Return AppSchema.Version
        Else
            Return New Version("00.00.00")
        End If
    End Function

    ''' <summary>
    ''' Works like RunDatabaseScripts, but the current version is the stored version of this schema
    ''' rather than the database version.
    ''' </summary>
    Private Shared Sub RunDatabaseScriptsByAppSchema(ByVal ConnectionString As String, ByVal LatestScriptVersion As Version, ByVal AppSchemaName As String)
        Dim scripts As New SortedList(Of Version, String)
        Dim scriptPath As String = GetScriptDirectory(AppSchemaName)

        If scriptPath <> String.Empty AndAlso ConnectionString <> String.Empty Then
            For Each scriptFile As String In Directory.GetFiles(scriptPath, "*.sql")
                scripts.Add(New Version(Path.GetFileNameWithoutExtension(scriptFile).ToLower()), Path.GetFileName(scriptFile))
            Next

            Dim scriptIndex As Integer = 0

            For Each scriptFile As String In scripts.Values
                Dim version As Version = GetAppSchemaVersion(ConnectionString, AppSchemaName)
                Dim script As New Version(scriptFile.ToLower().Replace(".sql", ""))

                If version < LatestScriptVersion AndAlso script > version Then
                    RunScript(Path.Combine(scriptPath, scriptFile), ConnectionString, AppSchemaName)

                ElseIf scriptIndex < (scripts.Values.Count - 3) Then
                    Dim con As SqlCeConnection = GetCopiedConnection(ConnectionString, script, AppSchemaName)
                    File.Delete(con.Database)
                End If

                scriptIndex += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' The schema name is added to the copy's file name, so schema copies never collide with
    ''' main-database copies of the same version. For example, agent.sdf with schema Reports gives a
    ''' name starting agent_Reports_.
    ''' </summary>
    Private Shared Function GetCopiedConnection(ByVal ConnectionString As String, ByVal Version As Version, ByVal AppSchema As String) As SqlCeConnection
        Dim con As New SqlCeConnection(ConnectionString)

        'get name of copied db file
        Dim strCopiedDatabaseFile As String = Path.Combine(Path.GetDirectoryName(con.Database), Path.GetFileNameWithoutExtension(con.Database) & IIf(AppSchema <> String.Empty, "_" & AppSchema, "").ToString() & "_" & ToLongString(Version) & Path.GetExtension(con.Database))

        'reference the db file in the connection string
        Dim strConnectionString As String = ConnectionString.Replace(Path.GetFileName(con.Database), Path.GetFileName(strCopiedDatabaseFile))

        'delete the target if it exists, copy the current database
        If File.Exists(strCopiedDatabaseFile) Then File.Delete(strCopiedDatabaseFile)
        File.Copy(con.Database, strCopiedDatabaseFile)

        'release the objects
        con = Nothing
        con = New SqlCeConnection(strConnectionString)
        Return con
    End Function

    ''' <summary>
    ''' Under a web request, the DataProvider folder under the site root is used if it exists.
    ''' Otherwise the folder sits in the parent of the assembly's folder: an assembly in C:\App\bin
    ''' with schema Reports gives C:\App\DataProvider\Reports.
    ''' </summary>
    Private Shared Function GetScriptDirectory(ByVal AppSchema As String) As String
        Dim ScriptDirectory As String = "DataProvider" & IIf(AppSchema <> String.Empty, "\" & AppSchema, "").ToString()
        Dim result As String

        With New DirectoryInfo(Path.GetDirectoryName(New Uri(GetType(DatabaseUtilities).Assembly.CodeBase).LocalPath))
            If HttpContext.Current IsNot Nothing Then
                If Directory.Exists(HttpContext.Current.Server.MapPath("~\" & ScriptDirectory)) Then
                    result = HttpContext.Current.Server.MapPath("~\" & ScriptDirectory)

                Else
                    result = Path.Combine(.Parent.FullName, ScriptDirectory)
                End If

            Else
                result = Path.Combine(.Parent.FullName, ScriptDirectory)
            End If
        End With

        Return result
    End Function

    Private Shared Function GetLatestScriptVersion(ByVal AppSchema As String) As Version
        Dim sources As New SortedList(Of Version, String)
        Dim scriptPath As String
        Dim version As Version = Nothing
        scriptPath = GetScriptDirectory(AppSchema)

        If Not Directory.Exists(scriptPath) Then
            Return New Version(0, 0, 0, 0)
        End If

        If scriptPath <> String.Empty Then
            For Each sourceFile As String In Directory.GetFiles(scriptPath, "*.sql")
                ' Directory.GetFiles with a three-letter extension pattern also matches longer
                ' extensions such as .sqlx, so the extension is checked again.
                If Path.GetExtension(sourceFile).ToLower() = ".sql" Then
                    'only .sql files return a valid version
                    If Version.TryParse(Path.GetFileNameWithoutExtension(sourceFile), version) Then
                        sources.Add(version, Path.GetFileName(sourceFile))
                    End If
                End If
            Next

            If sources.Count = 0 Then Return New Version(0, 0, 0, 0)

            ' The SortedList keeps versions in ascending order, so its last entry holds the
            ' highest version.
            Return New Version(Path.GetFileNameWithoutExtension(sources.Values((sources.Count - 1))))

        Else
            Return New Version()
        End If
    End Function
End Class

''' <summary>
''' Thread-safe map from device ID to its SNMP query.
''' </summary>
Public Class DeviceSNMPQueryList
    Inherits Concurrent.ConcurrentDictionary(Of String, SNMPQuery)

    ''' <summary>
    ''' Replaces any existing entry for the device with Value, rather than merging with it.
    ''' </summary>
    Public Overloads Sub AddOrUpdate(ByVal DeviceID As String, ByVal Value As SNMPQuery)
        MyBase.AddOrUpdate(DeviceID, Value, Function(key As String, item As SNMPQuery) Value)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the device has no entry, instead of throwing.
    ''' </summary>
    Public Function GetDeviceSNMPQuery(ByVal DeviceID As String) As SNMPQuery
        Dim query As SNMPQuery = Nothing
        If TryGetValue(DeviceID, query) Then
            Return query

        Else
            Return Nothing
        End If
    End Function
End Class

''' <summary>
''' Map from device ID to toner levels. Unlike DeviceSNMPQueryList it is a plain Dictionary with no
''' locking.
''' </summary>
Public Class DeviceTonerLevelList
    Inherits Dictionary(Of String, Models.TonerLevelList)

    ''' <summary>
    ''' Returns Nothing for an unknown device ID, instead of throwing.
    ''' </summary>
    Public Function GetDeviceTonerLevels(ByVal DeviceID As String) As Models.TonerLevelList
        If ContainsKey(DeviceID) Then
            Return Item(DeviceID)

        Else
            Return Nothing
        End If
    End Function
End Class

Public Class SqlCeHelper
    ''' <summary>
    ''' Command timeout chosen by callers. RunScript sets it to 240 around script batches and back
    ''' to -1 afterwards.
    ''' </summary>
    Private Shared mintTimeout As Integer = -1

    ''' <summary>
    ''' Private, so the helper is used only through its Shared methods.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub SetCommandTimeout(ByVal Timeout As Integer)
        mintTimeout = Timeout
    End Sub

    Public Shared Function ExecuteReader(ByVal Connection As SqlCeConnection, ByVal CommandText As String) As IDataReader
        Return ExecuteReader(Connection, CommandText, Nothing)
    End Function

    ''' <summary>
    ''' The caller owns the returned reader and must close it; the connection must already be open,
    ''' since it is not opened here.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal Connection As SqlCeConnection, ByVal CommandText As String, ByVal ParamArray Parameters As SqlCeParameter()) As IDataReader
        Dim cmd As SqlCeCommand = New SqlCeCommand(CommandText)
        Dim dataReader As SqlCeDataReader = Nothing

        If Connection Is Nothing Then Throw New ArgumentNullException("connection")
        If (CommandText Is Nothing) OrElse (CommandText.Length = 0) Then Throw New ArgumentNullException("CommandText")

        cmd.Connection = Connection
        PrepareParameters(cmd, Parameters)
        dataReader = cmd.ExecuteReader()
        cmd.Dispose()

        Return dataReader
    End Function

    Public Shared Sub ExecuteNonQuery(ByVal Connection As SqlCeConnection, ByVal CommandText As String)
        ExecuteNonQuery(Connection, CommandText, Nothing)
    End Sub

    Public Shared Sub ExecuteNonQuery(ByVal Connection As SqlCeConnection, ByVal CommandText As String, ByVal ParamArray Parameters As SqlCeParameter())
        Dim cmd As SqlCeCommand = New SqlCeCommand(CommandText)

        If Connection Is Nothing Then Throw New ArgumentNullException("connection")
        If (CommandText Is Nothing) OrElse (CommandText.Length = 0) Then Throw New ArgumentNullException("CommandText")

        cmd.Connection = Connection
        PrepareParameters(cmd, Parameters)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the affected row count. A transaction whose Connection is Nothing has already been
    ''' committed or rolled back, so it is rejected before the command runs.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal Connection As SqlCeConnection, ByVal Transaction As SqlCeTransaction, ByVal CommandText As String, ByVal ParamArray Parameters As SqlCeParameter()) As Integer
        Dim cmd As SqlCeCommand = New SqlCeCommand(CommandText)
        Dim returnValue As Integer = 0

        If (CommandText Is Nothing) OrElse (CommandText.Length = 0) Then Throw New ArgumentNullException("CommandText")

        cmd.Connection = Connection

        If Transaction IsNot Nothing Then
            If Transaction.Connection Is Nothing Then Throw New ArgumentException("The transaction was rollbacked or commited, please provide an open transaction.", "transaction")
            cmd.Transaction = Transaction
        End If

        PrepareParameters(cmd, Parameters)
        returnValue = cmd.ExecuteNonQuery()
        cmd.Dispose()

        Return returnValue
    End Function

    Public Shared Function ExecuteScalar(ByVal Connection As SqlCeConnection, ByVal CommandText As String) As Object
        Return ExecuteScalar(Connection, CommandText, Nothing)
    End Function

    Public Shared Function ExecuteScalar(ByVal Connection As SqlCeConnection, ByVal CommandText As String, ByVal ParamArray Parameters As SqlCeParameter()) As Object
        Dim cmd As SqlCeCommand = New SqlCeCommand(CommandText)

        If Connection Is Nothing Then Throw New ArgumentNullException("connection")
        If (CommandText Is Nothing) OrElse (CommandText.Length = 0) Then Throw New ArgumentNullException("CommandText")

        cmd.Connection = Connection
        PrepareParameters(cmd, Parameters)

        Dim returnValue As Object = cmd.ExecuteScalar()
        cmd.Dispose()
        Return returnValue
    End Function

    ''' <summary>
    ''' A Nothing array, as passed by the shorter overloads, adds no parameters. A parameter whose
    ''' Value is Nothing is set to DBNull.Value so the command sends SQL NULL.
    ''' </summary>
    Private Shared Sub PrepareParameters(ByVal Command As SqlCeCommand, ByVal ParamArray Parameters As SqlCeParameter())
        If Parameters IsNot Nothing Then
            For Each Parameter As SqlCeParameter In Parameters
                If Parameter.Value Is Nothing Then
                    Parameter.Value = DBNull.Value
                End If

                Command.Parameters.Add(Parameter)
            Next
        End If
    End Sub
End Class

Public Class PageDisplayZoneList
    Inherits List(Of PageDisplayZone)
End Class
