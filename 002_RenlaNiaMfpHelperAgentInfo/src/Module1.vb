' Collects diagnostic data about the agent service and its host into one zip archive that the user
' picks through a save dialog. Main stops the service and fills the archive one entry at a time,
' then starts the service again. Each Get* producer writes text into a MemoryStream and passes it
' through PrepareStream, and AddEntry copies it into the archive. The producers share module
' state: GetDevices fills the device count and GetEventLog fills the most recent error, and
' GetSystemInformation reads both. Main must therefore call those two first. Windows event log and
' system data come from WMI queries that share one lazily created scope.
Imports System.IO
Imports System.IO.Compression
Imports System.ServiceProcess
Imports System.Management
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Helpers

Module Module1

    ''' <summary>
    ''' Backing field for GetMgmtScope; stays Nothing until the first WMI query.
    ''' </summary>
    Private mobjMgmtScope As ManagementScope
    Private Const SERVICENAME As String = "Sharp MICAS Agent Service"
    ''' <summary>
    ''' Set by GetDevices and read later by GetSystemInformation, so it reads 0 if devices have not
    ''' been listed yet.
    ''' </summary>
    Private mintDeviceCount As Integer
    ''' <summary>
    ''' Newest Error event of the service, set by GetEventLog; Nothing when no such event was found
    ''' in the window.
    ''' </summary>
    Private mobjError As SystemEvent
    ''' <summary>
    ''' Every stream handed out by PrepareStream is kept here so Main can close them all after the
    ''' archive is written.
    ''' </summary>
    Private mobjStreams As List(Of Stream) = New List(Of Stream)

    ''' <summary>
    ''' Builds the scope once for the local machine's root\cimv2 namespace with a 10 second timeout;
    ''' every later WMI query in the module reuses it.
    ''' </summary>
    Private ReadOnly Property GetMgmtScope() As ManagementScope
        Get
            If mobjMgmtScope Is Nothing Then
                mobjMgmtScope = New ManagementScope
                mobjMgmtScope.Options.Timeout = New TimeSpan(0, 0, 10)
                mobjMgmtScope.Path = New ManagementPath("\\.\root\cimv2")
            End If
            Return mobjMgmtScope
        End Get
    End Property

    Sub Main()
        Dim strPath As String = GetTargetFilePath()
        ' The controller only binds to the service by name here; a missing service surfaces later
        ' as an exception from Status or Stop.
        Dim objService As New ServiceController(SERVICENAME)
        Dim blnStopped As Boolean = False

        Console.WriteLine("MICAS Agent System Information Version " & My.Application.Info.Version.ToString)
        Console.WriteLine("--------------------------------------------------------------------------------")

        ' Any failure below, including a missing file, prints the exception and restarts the
        ' service only if it had been stopped.
        Try
            ' An empty path means the save dialog was cancelled, so the service is left untouched.
            If strPath <> String.Empty Then
                Console.Write("Stopping Sharp MICAS Agent Service ... ")
                If objService.Status = ServiceControllerStatus.Running Then objService.Stop()
                ' Waits at most 15 seconds; a timeout throws before blnStopped is set, so the
                ' Catch then makes no restart attempt.
                objService.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 15))
                blnStopped = True
                Console.WriteLine("Done")
                Console.WriteLine("")

                ' The producers run in this order because GetSystemInformation reports
                ' mintDeviceCount and mobjError, which GetDevices and GetEventLog set first.
                Using objZip As ZipArchive = ZipFile.Open(strPath, ZipArchiveMode.Create)
                    Console.Write("Getting Device List ... ")
                    AddEntry(objZip, "devices.csv", GetDevices)
                    Console.WriteLine("Done")
                    Console.Write("Getting Error Log ... ")
                    AddEntry(objZip, "error-log.csv", GetEventLog)
                    Console.WriteLine("Done")
                    Console.Write("Getting System Information ... ")
                    AddEntry(objZip, "index.txt", GetSystemInformation)
                    Console.WriteLine("Done")
                    Console.Write("Getting Network Information ... ")
                    AddEntry(objZip, "network.csv", GetNetworkData)
                    Console.WriteLine("Done")
                    Console.Write("Getting File Version Information ... ")
                    AddEntry(objZip, "version.csv", GetFileVersionData)
                    Console.WriteLine("Done")
                    Console.Write("Getting Database ... ")
                    ' The database file is copied from disk as-is into the archive while the
                    ' service is stopped.
                    objZip.CreateEntryFromFile(Path.Combine(DatabaseUtilities.GetDataDirectory, "micas-agent.sdf"), "micas-agent.sdf")
                    Console.WriteLine("Done")
                    ' upgradelog.txt and settings.config are optional and looked up relative to
                    ' the current directory; the bin config and web.config are opened
                    ' unconditionally.
                    If File.Exists("upgradelog.txt") Then
                        Console.Write("Getting upgradelog.txt ... ")
                        AddEntry(objZip, "upgradelog.txt", GetFile("upgradelog.txt"))
                        Console.WriteLine("Done")
                    End If
                    Console.Write("Getting RenlaNia.MICASAgent.exe.config ... ")
                    AddEntry(objZip, "RenlaNia.MICASAgent.exe.config", GetFile(Path.Combine("bin", "RenlaNia.MICASAgent.exe.config")))
                    Console.WriteLine("Done")
                    If File.Exists("settings.config") Then
                        Console.Write("Getting settings.config ... ")
                        AddEntry(objZip, "settings.config", GetFile("settings.config"))
                        Console.WriteLine("Done")
                    End If
                    Console.Write("Getting web.config ... ")
                    AddEntry(objZip, "web.config", GetFile("web.config"))
                    Console.WriteLine("Done")
                    Console.Write("Generating zip file [" & strPath & "] ... ")
                    objZip.Dispose()
                End Using
                Console.WriteLine("Done")
                For Each objStream As Stream In mobjStreams
                    objStream.Close()
                Next
                Console.WriteLine("")
                Console.Write("Starting Sharp MICAS Agent Service ... ")
                ' Cleared before Start so that, if Start itself throws, the Catch does not try to
                ' start the service a second time.
                blnStopped = False
                objService.Start()
                Console.WriteLine("Done")
                Console.WriteLine("")
                Console.WriteLine("Processing Complete.")
            Else
                Console.WriteLine("")
                Console.WriteLine("Cancelled.")
            End If

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            If blnStopped Then
                Try
                    objService.Start()
                Catch exStart As Exception
                    Console.WriteLine(exStart.ToString)
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates an entry with the given name and copies the stream from its current position, which
    ''' PrepareStream has rewound to the start. It then closes the source stream.
    ''' </summary>
    Public Sub AddEntry(ByVal objZip As ZipArchive, ByVal name As String, ByVal data As Stream)
        Dim objEntry As ZipArchiveEntry = objZip.CreateEntry(name)
        Using objStream As Stream = objEntry.Open
            data.CopyTo(objStream)
        End Using
        data.Close()
    End Sub

    ''' <summary>
    ''' Returns the chosen full path, or an empty string when the dialog is cancelled. The suggested
    ''' name holds the month abbreviation, day, year, hours, minutes and seconds of the current
    ''' time.
    ''' </summary>
    Public Function GetTargetFilePath() As String
        Dim objDialog As New Windows.Forms.SaveFileDialog
        With objDialog
            .AddExtension = True
            .DefaultExt = "*.zip"
            .FileName = "AgentInfo-" & Now.ToString("MMMddyyyyHHmmss") & ".zip"
            .Filter = "Zip Archive|*.zip"
            .OverwritePrompt = True
            .Title = ""
            .ValidateNames = True
        End With
        If objDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Return objDialog.FileName
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Opens the file read-only; a missing file throws here, and the exception propagates to Main.
    ''' </summary>
    Public Function GetFile(ByVal Path As String) As Stream
        Dim objStream As Stream = File.OpenRead(Path)
        Return PrepareStream(objStream)
    End Function

    ''' <summary>
    ''' Rewinding is required because the producers leave a MemoryStream positioned at its end after
    ''' writing. Without it, CopyTo in AddEntry would copy nothing.
    ''' </summary>
    Public Function PrepareStream(ByVal Stream As Stream) As Stream
        mobjStreams.Add(Stream)
        Stream.Seek(0, SeekOrigin.Begin)
        Return Stream
    End Function

    ''' <summary>
    ''' Pads the label with 20 spaces and cuts it to exactly 20 characters, so values line up. For
    ''' example, "Dealership" (10 chars) gets 10 trailing spaces before ": ", and labels longer than
    ''' 20 chars are truncated.
    ''' </summary>
    Public Sub WriteState(ByVal Writer As StreamWriter, ByVal Label As String, ByVal Value As String)
        Writer.WriteLine((Label & Space(20)).Substring(0, 20) & ": " & Value)
    End Sub

    ''' <summary>
    ''' Writes one CSV row per unicast address on every interface, with its prefix origin.
    ''' </summary>
    Public Function GetNetworkData() As Stream
        Dim objStream As New MemoryStream
        Dim objWriter As New StreamWriter(objStream)
        objWriter.WriteLine("Address,Origin")
        For Each objNetwork As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            Dim objProperties As System.Net.NetworkInformation.IPInterfaceProperties = objNetwork.GetIPProperties
            For Each objIP As System.Net.NetworkInformation.UnicastIPAddressInformation In objProperties.UnicastAddresses
                Dim strOrigin As String
                Try
                    strOrigin = objIP.PrefixOrigin.ToString
                Catch ex As NotImplementedException
                    ' Mono on Linux doesn't tell an address's origin: it is left empty.
                    strOrigin = ""
                End Try
                ' Case-insensitive test that drops addresses whose origin is WellKnown; an empty
                ' origin still passes and is written.
                If strOrigin.ToLower <> "wellknown" Then
                    objWriter.WriteLine(CSV.FormatCSV(objIP.Address.ToString) & "," & CSV.FormatCSV(strOrigin))
                End If
            Next
            objProperties = Nothing
        Next
        ' Flush pushes the writer's buffered text into the MemoryStream before it is rewound and
        ' copied.
        objWriter.Flush()
        Return PrepareStream(objStream)
    End Function

    ''' <summary>
    ''' Lists name, description, size in bytes and file version for files in the current directory
    ''' and in its immediate subdirectories, one level deep only.
    ''' </summary>
    Public Function GetFileVersionData() As Stream
        Dim objStream As New MemoryStream
        Dim objWriter As New StreamWriter(objStream)
        objWriter.WriteLine("Name,Description,Size,Version")
        For Each objFileVersion As FileVersionInfo In GetFiles(Environment.CurrentDirectory)
            objWriter.WriteLine(CSV.FormatCSV(objFileVersion.FileName) & "," & CSV.FormatCSV(objFileVersion.FileDescription) & "," & CSV.FormatCSV(New FileInfo(objFileVersion.FileName).Length.ToString) & "," & CSV.FormatCSV(objFileVersion.FileVersion))
        Next
        For Each strPath As String In Directory.GetDirectories(Environment.CurrentDirectory)
            Dim strLowerPath As String = Path.GetFileName(strPath).ToLower
            ' A subdirectory named help, in any letter case, is skipped.
            If strLowerPath <> "help" Then
                For Each objFile As FileVersionInfo In GetFiles(strPath)
                    objWriter.WriteLine(CSV.FormatCSV(objFile.FileName) & "," & CSV.FormatCSV(objFile.FileDescription) & "," & CSV.FormatCSV(New FileInfo(objFile.FileName).Length.ToString) & "," & CSV.FormatCSV(objFile.FileVersion))
                Next
            End If
        Next
        objWriter.Flush()
        Return PrepareStream(objStream)
    End Function

    ''' <summary>
    ''' Reads version resources for every file in the folder, not recursing; files without version
    ''' data still yield an entry with empty description and version.
    ''' </summary>
    Private Function GetFiles(Folder As String) As List(Of FileVersionInfo)
        Dim lstFiles As New List(Of FileVersionInfo)
        For Each strFile As String In Directory.GetFiles(Folder)
            lstFiles.Add(FileVersionInfo.GetVersionInfo(strFile))
        Next
        Return lstFiles
    End Function

    ''' <summary>
    ''' Builds the plain-text summary, starting with stored agent settings from the local database,
    ''' then host name and domain. It then adds WMI memory, process and uptime figures, the device
    ''' count and the latest service error.
    ''' </summary>
    Public Function GetSystemInformation() As Stream
        Dim objStream As New MemoryStream
        Dim objWriter As New StreamWriter(objStream)

        objWriter.WriteLine("MICAS Agent System Information")
        objWriter.WriteLine("Generated Date: " & Now.ToString)
        objWriter.WriteLine("")

        Dim objMfpHelper As Data.MfpHelperSettings
        ' The provider is used for one read and disposed immediately after.
        With New Data.SqlCeProvider
            objMfpHelper = .GetMfpHelperSettings
            .Dispose()
        End With
        WriteState(objWriter, "Dealership", objMfpHelper.DealershipName & " [" & objMfpHelper.DealershipID.ToString & "]")
        WriteState(objWriter, "Customer", "[" & objMfpHelper.CustomerID.ToString & "]")
        WriteState(objWriter, "MFP Helper ID", "[" & objMfpHelper.MFPHelperID.ToString & "]")
        WriteState(objWriter, "Database Version", objMfpHelper.Version)
        objWriter.WriteLine("")

        WriteState(objWriter, "Computer Name", System.Net.Dns.GetHostName)
        With System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties
            WriteState(objWriter, "Domain Name", .DomainName)
        End With

        Dim objResults As ManagementObjectSearcher
        Dim objResult As ManagementObject
        Dim strQuery As String

        strQuery = "SELECT TotalPhysicalMemory FROM Win32_ComputerSystem"
        objResults = New ManagementObjectSearcher(GetMgmtScope, New ObjectQuery(strQuery))
        objResults.Options.Timeout = New TimeSpan(0, 0, 10)
        Dim lngTotalMemory As Long
        For Each objResult In objResults.Get
            ' TotalPhysicalMemory is divided by 1000 and rounded to a Long; for example 8000000000
            ' becomes 8000000. If several rows came back, the last one wins.
            lngTotalMemory = CLng(Long.Parse(objResult.Item("TotalPhysicalMemory").ToString) / 1000)
        Next

        Dim strLastBootupTime As String
        strQuery = "SELECT Caption, CSDVersion, Version, NumberOfProcesses, LastBootupTime, FreePhysicalMemory FROM Win32_OperatingSystem"
        objResults = New ManagementObjectSearcher(GetMgmtScope, New ObjectQuery(strQuery))
        objResults.Options.Timeout = New TimeSpan(0, 0, 10)
        Dim datBoot As DateTime
        Dim lngAvailableMemory As Long
        For Each objResult In objResults.Get
            WriteState(objWriter, "SystemProcesses", Integer.Parse(objResult.Item("NumberOfProcesses").ToString).ToString)
            strLastBootupTime = objResult.Item("LastBootupTime").ToString
            If strLastBootupTime <> String.Empty Then
                ' WMI returns boot time as yyyyMMddHHmmss followed by fractional seconds and an
                ' offset. Only the part before the dot is parsed, so the offset is ignored.
                datBoot = DateTime.ParseExact(strLastBootupTime.Split("."c)(0), "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture)
                ' Uptime is the current local time minus that boot time; for example 1 day and 2
                ' hours prints as "1 days, 2 hours, 0 minutes, 0 seconds.".
                Dim objUptime As TimeSpan = Now.Subtract(datBoot)
                WriteState(objWriter, "Time Online", objUptime.Days & " days, " & objUptime.Hours & " hours, " & objUptime.Minutes & " minutes, " & objUptime.Seconds & " seconds.")
            End If
            lngAvailableMemory = Long.Parse(objResult.Item("FreePhysicalMemory").ToString)
        Next

        ' The percentage is computed in floating point. For example, 2000000 free of 8000000 total
        ' gives "25.00". A total of 0 yields infinity or NaN text rather than an exception.
        WriteState(objWriter, "Memory", lngAvailableMemory.ToString & " bytes free, " & lngTotalMemory & " bytes total (" & Format((CDbl(lngAvailableMemory) / lngTotalMemory * 100), "0.00") & "% free).")

        objWriter.WriteLine("")
        WriteState(objWriter, "Devices", mintDeviceCount.ToString)

        ' The error block appears only when GetEventLog ran earlier and found an Error entry from
        ' the service.
        If mobjError IsNot Nothing Then
            objWriter.WriteLine("")
            WriteState(objWriter, "Most Recent Error", mobjError.TimeGenerated.ToString)
            objWriter.WriteLine("--------------------------------------------------------------------------------------------------")
            objWriter.WriteLine(mobjError.Message)
            objWriter.WriteLine("--------------------------------------------------------------------------------------------------")
        End If

        objWriter.Flush()
        Return PrepareStream(objStream)
    End Function

    ''' <summary>
    ''' Writes the service's Application-log events from the last 30 days as CSV rows, newest first.
    ''' </summary>
    Public Function GetEventLog() As Stream
        Dim objStream As New MemoryStream
        Dim objWriter As New StreamWriter(objStream)

        objWriter.WriteLine("EventDateTime,EventType,Message")
        For Each objEvent As SystemEvent In GetEvents("Application", 30)
            objWriter.WriteLine(CSV.FormatCSV(objEvent.TimeGenerated, True) & "," & CSV.FormatCSV(objEvent.EventType) & "," & CSV.FormatCSV(objEvent.Message))
            ' Because GetEvents returns events sorted newest first, the first Error seen is the
            ' most recent one, and later ones are ignored.
            If objEvent.EventType = "Error" Then
                If mobjError Is Nothing Then
                    mobjError = objEvent
                End If
            End If
        Next

        objWriter.Flush()
        Return PrepareStream(objStream)
    End Function

    ''' <summary>
    ''' Writes one CSV row per stored device in any registration state and records the total count
    ''' in mintDeviceCount for the summary.
    ''' </summary>
    Public Function GetDevices() As Stream
        Dim objStream As New MemoryStream
        Dim objWriter As New StreamWriter(objStream)

        Dim mfpDevices As Data.MfpDeviceList
        Dim strStatus As String = ""

        objWriter.WriteLine("Manufacturer,Model,Serial,Name,Location,Address,Department,Status,LastNotification,DataCollectionEnabled")
        With New Data.SqlCeProvider
            mfpDevices = .ListMfpDevices(Data.MfpDevice.RegistrationStates.All)
            .Dispose()
        End With
        mintDeviceCount = mfpDevices.Count
        For Each mfpDevice As RenlaNia.MICASAgent.Lib.Data.MfpDevice In mfpDevices
            Select Case mfpDevice.RegistrationStatus
                Case Data.MfpDevice.RegistrationStates.Registered
                    ' A Registered device only counts as "Registered" when it holds a non-empty
                    ' registration Guid; otherwise it is reported as "Not Registered".
                    strStatus = IIf(mfpDevice.RenlaNiaRegistrationId <> Guid.Empty, "Registered", "Not Registered").ToString
                Case Data.MfpDevice.RegistrationStates.Detected
                    strStatus = "Pending"
                Case Data.MfpDevice.RegistrationStates.Disabled
                    strStatus = "Disabled"
            End Select
            objWriter.WriteLine(CSV.FormatCSV(mfpDevice.Manufacturer) & "," & CSV.FormatCSV(mfpDevice.ModelName) & "," & CSV.FormatCSV(mfpDevice.SerialNumber) & "," & CSV.FormatCSV(mfpDevice.Name) & "," & CSV.FormatCSV(mfpDevice.Location) & "," & CSV.FormatCSV(mfpDevice.NetworkAddress) & "," & CSV.FormatCSV(mfpDevice.Department) & "," & CSV.FormatCSV(strStatus) & "," & CSV.FormatCSV(mfpDevice.LastNotification, True) & "," & CSV.FormatCSV(mfpDevice.DataCollectionEnabled, True))
        Next

        objWriter.Flush()
        Return PrepareStream(objStream)
    End Function

    ''' <summary>
    ''' Queries all entries of the named event log through WMI. It keeps only those whose source
    ''' equals SERVICENAME and whose time falls within the last Days days, then returns them sorted
    ''' newest first.
    ''' </summary>
    Private Function GetEvents(ByVal LogFile As String, ByVal Days As Integer) As List(Of SystemEvent)
        ' Backslashes and single quotes in the log name are escaped so the value stays inside the
        ' quoted WQL string literal; Nothing becomes an empty name.
        Dim strQuery As String = "SELECT * FROM Win32_NTLogEvent WHERE LogFile = '" & If(LogFile, "").Replace("\", "\\").Replace("'", "\'") & "'"
        Dim objErrors As New List(Of SystemEvent)
        Dim objResults As New Management.ManagementObjectSearcher(GetMgmtScope, New ObjectQuery(strQuery))
        objResults.Options.Timeout = New TimeSpan(0, 0, 15)
        ' Results stream back as they arrive and are forward-only, so the collection can be
        ' enumerated just once.
        objResults.Options.ReturnImmediately = True
        objResults.Options.Rewindable = False
        Dim objResult As ManagementObject
        For Each objResult In objResults.Get
            Dim strMessage As String
            ' Message and SourceName can be null in WMI results, so they fall back to empty
            ' strings before use.
            If objResult.Item("Message") Is Nothing Then
                strMessage = ""
            Else
                strMessage = objResult.Item("Message").ToString
            End If
            Dim strSourceName As String
            If objResult.Item("SourceName") Is Nothing Then
                strSourceName = ""
            Else
                strSourceName = objResult.Item("SourceName").ToString
            End If
            If strSourceName = SERVICENAME Then
                Dim objEvent As New SystemEvent(
                    objResult.Item("LogFile").ToString,
                    objResult.Item("EventCode").ToString,
                    objResult.Item("EventIdentifier").ToString,
                    Integer.Parse(objResult.Item("EventType").ToString),
                    strMessage,
                    objResult.Item("SourceName").ToString,
                    objResult.Item("TimeGenerated").ToString)
                If objEvent.TimeGenerated >= Now.AddDays(-Days) Then objErrors.Add(objEvent)
                ' Collection stops after 100 matching events. The cap counts events in the order
                ' WMI returns them, before the sort.
                If objErrors.Count >= 100 Then Exit For
            End If
        Next
        objErrors.Sort(New EventComparer)
        Return objErrors
    End Function

    ''' <summary>
    ''' Reverses the usual comparison so sorting puts later TimeGenerated values first.
    ''' </summary>
    Public Class EventComparer
        Implements IComparer(Of SystemEvent)

        Public Function Compare(x As SystemEvent, y As SystemEvent) As Integer Implements IComparer(Of SystemEvent).Compare
            Return y.TimeGenerated.CompareTo(x.TimeGenerated)
        End Function
    End Class

    ''' <summary>
    ''' Immutable snapshot of one event log entry. The type code is mapped to text, and the WMI
    ''' timestamp is kept in both raw and parsed form.
    ''' </summary>
    Public Class SystemEvent
        Private mstrEventCode As String
        Private mstrEventIdentifier As String
        Private mstrEventType As String
        Private mstrMessage As String
        Private mstrSourceName As String
        Private mdatTimeGenerated As Date
        Private mstrLogFile As String
        Private mstrRawTimeGenerated As String

        Public ReadOnly Property EventCode() As String
            Get
                Return mstrEventCode
            End Get
        End Property

        Public ReadOnly Property RawTimeGenerated() As String
            Get
                Return mstrRawTimeGenerated
            End Get
        End Property

        Public ReadOnly Property EventIdentifier() As String
            Get
                Return mstrEventIdentifier
            End Get
        End Property

        Public ReadOnly Property EventType() As String
            Get
                Return mstrEventType
            End Get
        End Property

        Public ReadOnly Property Message() As String
            Get
                Return mstrMessage
            End Get
        End Property

        Public ReadOnly Property SourceName() As String
            Get
                Return mstrSourceName
            End Get
        End Property

        Public ReadOnly Property TimeGenerated() As Date
            Get
                Return mdatTimeGenerated
            End Get
        End Property

        Public ReadOnly Property LogFile() As String
            Get
                Return mstrLogFile
            End Get
        End Property

        Public Sub New(ByVal LogFile As String, ByVal EventCode As String, ByVal EventIdentifier As String, ByVal EventType As Integer, ByVal Message As String, ByVal SourceName As String, ByVal TimeGenerated As String)
            mstrLogFile = LogFile
            mstrEventCode = EventCode
            mstrEventIdentifier = EventIdentifier
            ' Maps the Win32_NTLogEvent type codes 1 to 5 to their names; any other code gives an
            ' empty string.
            Select Case EventType
                Case 1
                    mstrEventType = "Error"
                Case 2
                    mstrEventType = "Warning"
                Case 3
                    mstrEventType = "Information"
                Case 4
                    mstrEventType = "Security audit success"
                Case 5
                    mstrEventType = "Security audit failure"
                Case Else
                    mstrEventType = ""
            End Select
            mstrMessage = Message
            mstrSourceName = SourceName
            mstrRawTimeGenerated = TimeGenerated
            ' ManagementDateTimeConverter parses the WMI date string into a DateTime; a malformed
            ' value throws here, and the exception propagates to the caller.
            mdatTimeGenerated = ManagementDateTimeConverter.ToDateTime(TimeGenerated)
        End Sub
    End Class

End Module
