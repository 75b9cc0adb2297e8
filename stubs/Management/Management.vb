' Stand-in for WMI (System.Management), which Mono doesn't implement: the members the diagnostics tool (002)
' calls, answering the classes it asks for from this machine. Win32_ComputerSystem (TotalPhysicalMemory) and
' Win32_OperatingSystem (Caption, CSDVersion, Version, NumberOfProcesses, LastBootupTime, FreePhysicalMemory)
' come from /proc and /etc/os-release; Win32_NTLogEvent comes from the event log that Mono keeps for the
' agent (MONO_EVENTLOG_TYPE, as agent.sh sets it). A query is read for its class and for one condition of the
' form "WHERE Property = 'value'"; the columns it selects are not narrowed.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementPath
        Public ReadOnly Property Path As String

        Public Sub New(Path As String)
            Me.Path = Path
        End Sub
    End Class

    Public Class ConnectionOptions
        Public Property Timeout As TimeSpan
    End Class

    Public Class ManagementScope
        Public ReadOnly Property Options As New ConnectionOptions
        Public Property Path As ManagementPath
    End Class

    Public Class ObjectQuery
        Public ReadOnly Property QueryString As String

        Public Sub New(QueryString As String)
            Me.QueryString = QueryString
        End Sub
    End Class

    Public Class EnumerationOptions
        Public Property Timeout As TimeSpan
        Public Property ReturnImmediately As Boolean
        Public Property Rewindable As Boolean
    End Class

    Public Class ManagementObject
        Private ReadOnly mobjProperties As Dictionary(Of String, Object)

        Friend Sub New(Properties As Dictionary(Of String, Object))
            mobjProperties = New Dictionary(Of String, Object)(Properties, StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>The property's value; Nothing for one the class doesn't have here.</summary>
        Default Public ReadOnly Property Item(Name As String) As Object
            Get
                ' Where System.Management throws ManagementException ("Not found") for a property
                ' the class lacks, this indexer returns Nothing instead.
                Dim objValue As Object = Nothing
                mobjProperties.TryGetValue(Name, objValue)
                Return objValue
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly mobjQuery As ObjectQuery
        ''' <summary>
        ''' Timeout, ReturnImmediately and Rewindable are never read here, so unlike
        ''' System.Management these options change nothing about how Get runs.
        ''' </summary>
        Public ReadOnly Property Options As New EnumerationOptions

        ''' <summary>
        ''' The scope is ignored, so the rows always describe this machine, whatever machine or
        ''' namespace its path names.
        ''' </summary>
        Public Sub New(Scope As ManagementScope, Query As ObjectQuery)
            mobjQuery = Query
        End Sub

        Public Function [Get]() As List(Of ManagementObject)
            ' Any other WHERE form is silently dropped rather than applied as WQL would apply it:
            ' for "SELECT * FROM Win32_NTLogEvent WHERE EventType <= 2" only the class matches, so
            ' every row comes back, and with "A = 'x' AND B = 'y'" only A is checked.
            Dim objMatch As Match = Regex.Match(mobjQuery.QueryString, "\bFROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'((?:[^'\\]|\\.)*)')?", RegexOptions.IgnoreCase)
            ' A bad query or class raises ArgumentException here, where System.Management raises
            ' ManagementException.
            If Not objMatch.Success Then Throw New ArgumentException("Invalid query: " & mobjQuery.QueryString)
            Dim lstRows As IEnumerable(Of Dictionary(Of String, Object))
            Select Case objMatch.Groups(1).Value.ToLowerInvariant()
                Case "win32_computersystem" : lstRows = {ComputerSystem()}
                Case "win32_operatingsystem" : lstRows = {OperatingSystem()}
                ' Without a LogFile condition only the Application log is read, where WMI's
                ' Win32_NTLogEvent covers every event log.
                Case "win32_ntlogevent" : lstRows = LogEvents(If(objMatch.Groups(2).Value.Equals("LogFile", StringComparison.OrdinalIgnoreCase), Regex.Unescape(objMatch.Groups(3).Value), "Application"))
                Case Else : Throw New ArgumentException("Invalid class: " & objMatch.Groups(1).Value)
            End Select
            If objMatch.Groups(2).Success Then
                Dim strName As String = objMatch.Groups(2).Value, strValue As String = Regex.Unescape(objMatch.Groups(3).Value)
                lstRows = lstRows.Where(Function(r) r.ContainsKey(strName) AndAlso String.Equals(Convert.ToString(r(strName), CultureInfo.InvariantCulture), strValue, StringComparison.OrdinalIgnoreCase))
            End If
            Return lstRows.Select(Function(r) New ManagementObject(r)).ToList()
        End Function

        ''' <summary>The kB values of /proc/meminfo by name.</summary>
        Private Shared Function MemInfo() As Dictionary(Of String, Long)
            Return File.ReadAllLines("/proc/meminfo").Select(Function(l) l.Split(":"c)).ToDictionary(Function(f) f(0), Function(f) Long.Parse(f(1).Trim().Split(" "c)(0), CultureInfo.InvariantCulture))
        End Function

        Private Shared Function ComputerSystem() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"TotalPhysicalMemory", CULng(MemInfo()("MemTotal") * 1024)}}
        End Function

        Private Shared Function OperatingSystem() As Dictionary(Of String, Object)
            Dim strCaption As String = Environment.OSVersion.VersionString
            If File.Exists("/etc/os-release") Then
                Dim strName As String = File.ReadAllLines("/etc/os-release").FirstOrDefault(Function(l) l.StartsWith("PRETTY_NAME="))
                If strName IsNot Nothing Then strCaption = strName.Substring(12).Trim(""""c)
            End If
            Dim lngBoot As Long = Long.Parse(File.ReadAllLines("/proc/stat").First(Function(l) l.StartsWith("btime ")).Substring(6), CultureInfo.InvariantCulture)
            Return New Dictionary(Of String, Object) From {
                {"Caption", strCaption}, {"CSDVersion", ""}, {"Version", Environment.OSVersion.Version.ToString()},
                {"NumberOfProcesses", CUInt(Directory.GetDirectories("/proc").Count(Function(d) Path.GetFileName(d).All(AddressOf Char.IsDigit)))},
                {"LastBootupTime", ManagementDateTimeConverter.ToDmtfDateTime(DateTimeOffset.FromUnixTimeSeconds(lngBoot).LocalDateTime)},
                {"FreePhysicalMemory", CULng(MemInfo()("MemAvailable"))}}
        End Function

        Private Shared Function LogEvents(LogFile As String) As IEnumerable(Of Dictionary(Of String, Object))
            Dim lstRows As New List(Of Dictionary(Of String, Object))
            If Not Diagnostics.EventLog.Exists(LogFile) Then Return lstRows
            Using objLog As New Diagnostics.EventLog(LogFile)
                For Each objEntry As Diagnostics.EventLogEntry In objLog.Entries
                    lstRows.Add(New Dictionary(Of String, Object) From {
                        {"LogFile", LogFile}, {"EventCode", CUShort(objEntry.InstanceId And &HFFFF)}, {"EventIdentifier", CUInt(objEntry.InstanceId)},
                        {"EventType", EventType(objEntry.EntryType)}, {"Message", objEntry.Message}, {"SourceName", objEntry.Source},
                        {"TimeGenerated", ManagementDateTimeConverter.ToDmtfDateTime(objEntry.TimeGenerated)}})
                Next
            End Using
            Return lstRows
        End Function

        ''' <summary>Win32_NTLogEvent's numbering: 1 error, 2 warning, 3 information, 4 audit success, 5 audit failure.</summary>
        Private Shared Function EventType(EntryType As Diagnostics.EventLogEntryType) As Byte
            Select Case EntryType
                Case Diagnostics.EventLogEntryType.Error : Return 1
                Case Diagnostics.EventLogEntryType.Warning : Return 2
                Case Diagnostics.EventLogEntryType.SuccessAudit : Return 4
                Case Diagnostics.EventLogEntryType.FailureAudit : Return 5
                Case Else : Return 3
            End Select
        End Function
    End Class

    ''' <summary>DMTF date-times: yyyyMMddHHmmss.ffffff and the offset from UTC in minutes, e.g. 20241203101500.000000+060.</summary>
    Public NotInheritable Class ManagementDateTimeConverter
        Public Shared Function ToDateTime(DmtfDate As String) As Date
            Dim objTime As Date = Date.ParseExact(DmtfDate.Substring(0, 21), "yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture)
            Dim intOffset As Integer = Integer.Parse(DmtfDate.Substring(21), CultureInfo.InvariantCulture)
            Return New DateTimeOffset(objTime, TimeSpan.FromMinutes(intOffset)).LocalDateTime
        End Function

        Public Shared Function ToDmtfDateTime([Date] As Date) As String
            Dim intOffset As Integer = CInt(TimeZoneInfo.Local.GetUtcOffset([Date]).TotalMinutes)
            Return [Date].ToString("yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture) & If(intOffset < 0, "-", "+") & Math.Abs(intOffset).ToString("000")
        End Function
    End Class

End Namespace
