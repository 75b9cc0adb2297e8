' Replaces the installed files with those from an upgrade folder while the agent service is
' stopped, logging each step and publishing progress. Main parses the /s, /t and /p switches,
' starts the IPC service, stops the agent, binds an HTTP listener on the agent's port, copies
' every file with retries, deletes the upgrade folder, then stops the listener and IPC service
' before restarting the agent. One shared StatusData instance carries the state and percentage
' through the run. The log helpers all append to one log file in the target folder, which is
' copied to an archive folder at the end. Failures are caught in Main, which restarts the agent if
' the listener had already been started.
Imports Microsoft.VisualBasic
Imports System
Imports System.ServiceProcess
Imports System.IO
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports System.ServiceModel


Module Upgrade

    ' Default port for the upgrade web server
    Public Const DEFAULT_PORT As Integer = 8080
    ''' <summary>
    ''' Service name passed to every ServiceController here, so the stop and the restart act on the
    ''' same service.
    ''' </summary>
    Public Const SERVICENAME As String = "Sharp MICAS Agent Service"
    ''' <summary>
    ''' Stays Nothing until StartHttpListener runs, and that only happens after the agent has
    ''' stopped; Main's recovery block relies on this to know whether the agent must be restarted.
    ''' </summary>
    Private WithEvents mobjController As HttpListenerController = Nothing
    Private mstrVirtualdir As String = "/"
    ''' <summary>
    ''' Parent of the exe's folder: an exe in C:\App\bin gives C:\App, which the listener is given
    ''' as its physical directory.
    ''' </summary>
    Private mstrPhysicalDir As String = Path.GetDirectoryName(My.Application.Info.DirectoryPath)
    ''' <summary>
    ''' -1 means the port has not been read yet; the Port property fills it on first use and caches
    ''' it.
    ''' </summary>
    Private mintPort As Integer = -1
    ''' <summary>
    ''' Single instance returned by Status for the whole run; its two values mirror the IIPCService
    ''' operations.
    ''' </summary>
    Private mobjStatus As New StatusData
    Private mstrInstallerOutput As String
    Private Const LOG_FILENAME As String = "upgradelog.txt"
    Private Const PREINSTALLLOG_FILENAME As String = "PreInstallLog.txt"
    Private Const LOG_FOLDER = "Upgrade Logs"
    Private mobjIPCService As IPCService
    ''' <summary>
    ''' Progress is split as 40% once the agent has stopped, 10% spread over the file copies, and
    ''' 40% more, so 40 + 10 + 40 gives the 90 set after copying.
    ''' </summary>
    Private Const PHASE_1_OFFSET As Integer = 40
    Private Const PHASE_2_OFFSET As Integer = 10
    Private Const PHASE_3_OFFSET As Integer = 40
    ''' <summary>
    ''' Counts total copy attempts per file, including the first, not extra retries after it.
    ''' </summary>
    Private Const MAX_RETRIES As Integer = 3

    ''' <summary>
    ''' Tells the argument loop what the next argument means after a /s, /t or /p switch.
    ''' </summary>
    Private Enum CommandLineState
        NoneSet
        NextIsSource
        NextIsTarget
        NextIsPlugin
    End Enum

    '*******************************************************************************************************
    '* Name:	Main
    '*
    '* Description:
    '* Application entry point
    '*******************************************************************************************************
    Sub Main()
        ' Build list of files to copy
        Dim objFileList As New List(Of String)
        Dim intFileCount As Integer
        Dim strTargetFolder As String = Path.GetDirectoryName(My.Application.Info.DirectoryPath)
        Dim strSourceFolder As String = Path.Combine(strTargetFolder, "upgrade")
        Dim objCurrentState As CommandLineState = CommandLineState.NoneSet
        Dim strPlugin As String = ""
        Dim intRetryCount As Integer = 0

        ' Each switch must be followed by its value; a repeated switch keeps its last value, and a
        ' switch left at the end with no value is ignored without a message.
        For Each strArg As String In My.Application.CommandLineArgs
            Select Case objCurrentState
                Case CommandLineState.NoneSet
                    If strArg = "/s" Then
                        objCurrentState = CommandLineState.NextIsSource
                    ElseIf strArg = "/t" Then
                        objCurrentState = CommandLineState.NextIsTarget
                    ElseIf strArg = "/p" Then
                        objCurrentState = CommandLineState.NextIsPlugin
                    Else
                        ' Any other token, including a value with no switch before it, ends the
                        ' run before the log is touched.
                        Console.Writeline("Invalid command line option: " & strArg)
                        Return
                    End If
                Case CommandLineState.NextIsSource
                    objCurrentState = CommandLineState.NoneSet
                    strSourceFolder = strArg
                Case CommandLineState.NextIsTarget
                    objCurrentState = CommandLineState.NoneSet
                    strTargetFolder = strArg
                Case CommandLineState.NextIsPlugin
                    objCurrentState = CommandLineState.NoneSet
                    strPlugin = strArg
            End Select
        Next

        ' The old log is cleared before anything is written, so each run starts a fresh file.
        Try
            ' Clear existing log file
            ClearLog(strTargetFolder)

            ' Startup info
            LogMessage(strTargetFolder, "Sharp MICAS Agent Upgrade " & My.Application.Info.Version.ToString())
            ' Level -1 writes the line as is, with no timestamp or indent.
            LogMessage(strTargetFolder, New String("-", 80), -1)

            ' Copy log file from uninstall and repair
            If System.IO.File.Exists(System.IO.Path.Combine(strTargetFolder, PREINSTALLLOG_FILENAME)) Then File.AppendAllText(System.IO.Path.Combine(strTargetFolder, LOG_FILENAME), System.IO.File.ReadAllText(System.IO.Path.Combine(strTargetFolder, PREINSTALLLOG_FILENAME)))

            LogMessage(strTargetFolder, "Source: " & strSourceFolder)
            LogMessage(strTargetFolder, "Target: " & strTargetFolder)
            LogMessage(strTargetFolder, New String("-", 80), -1)

            If Not strPlugin = String.Empty Then
                LogMessage(strTargetFolder, "Installing '" & strPlugin & "'")
                LogMessage(strTargetFolder, New String("-", 80), -1)
            End If

            ' A missing source folder ends the run here, before the agent is stopped or the
            ' listener started, so the recovery block below does nothing.
            If Not System.IO.Directory.Exists(strSourceFolder) Then
                LogMessage(strTargetFolder, "Source folder '" & strSourceFolder & "' does not exist.")
                LogMessage(strTargetFolder, "Upgrade Failed.")
            Else

                '***************************************************************
                '* Wait for the previous EXE to complete, then start service
                '***************************************************************
                Threading.Thread.Sleep(4000)


                ' Start the IPC service
                mobjIPCService = New IPCService
                ' Started before the agent is stopped, so the state can be polled from
                ' StoppingMICASAgent onward.
                mobjIPCService.Start()

                ' Stop the agent service.  This is absolutely essential to the 
                ' success of the upgrades, as all files must be unlocked to 
                ' be overwritten.
                LogMessage(strTargetFolder, "Stopping Agent Service...", 0, True)
                Status.CurrentState = StatusData.StatusStates.StoppingMICASAgent
                If StopAgentService() Then
                    FinishMessage(strTargetFolder, "OK")
                Else
                    FinishMessage(strTargetFolder, "FAILED")
                    ' The failure throws before the listener exists, so mobjController is still
                    ' Nothing and the recovery block does not try to start the agent.
                    Throw New UpgradeException
                End If

                ' Start the HTTP listener
                StartHttpListener()

                ' Update current progress
                Status.PercentComplete = 40

                ' Set all files to normal (not read only)
                LogMessage(strTargetFolder, "Setting source file attributes...", 0, True)
                ' With normal attributes on the source files, the copies are not created read-only
                ' and the recursive delete later does not stop on read-only files.
                SetAttributes(strSourceFolder)
                FinishMessage(strTargetFolder, "OK")

                ' Copy new upgrade files
                LogMessage(strTargetFolder, "Copying files...")
                Status.CurrentState = StatusData.StatusStates.CopyingFiles

                ' Log file and folder
                LogMessage(strTargetFolder, "Searching for upgrade files...", 1, True)
                ' Gives full paths under the source folder, and every target path below is made
                ' from them by text replacement.
                GetFiles(strSourceFolder, objFileList)
                FinishMessage(strTargetFolder, " " & objFileList.Count.ToString() & " Upgrade Files Found")

                For Each strFile As String In objFileList
                    LogMessage(strTargetFolder, "Copying " & Path.GetFileName(strFile) & " to " & strFile.Replace(strSourceFolder, strTargetFolder) & "...", 1, True)

                    ' Create directory if it does not exist
                    CreateDirectory(strFile.Replace(strSourceFolder, strTargetFolder))

                    ' If target file is read only remove the read only flag
                    CheckReadOnlyFile(strFile.Replace(strSourceFolder, strTargetFolder))

                    ' Copy file upgrade folder to main MICAS folder
                    intRetryCount = 0
                    ' The waits after failures one, two and three are 2, 4 and 6 seconds; after
                    ' the third failure the count reaches 3 and the loop ends.
                    While intRetryCount < MAX_RETRIES
                        Try
                            File.Copy(strFile, strFile.Replace(strSourceFolder, strTargetFolder), True)
                            Exit While
                        Catch ex As Exception
                            intRetryCount += 1
                            LogMessage(strTargetFolder, "Copy failed, retry " & intRetryCount.ToString & " of " & MAX_RETRIES & ".  " & ex.Message)
                            ' Wait longer after each failed attempt
                            Threading.Thread.Sleep(intRetryCount * 2000)
                        End Try
                    End While

                    ' A count below MAX_RETRIES means the copy succeeded before all attempts were
                    ' used.
                    If intRetryCount < MAX_RETRIES Then
                        FinishMessage(strTargetFolder, "OK")
                        intFileCount += 1
                        ' Copying moves progress from 40 to 50; e.g. 1 of 4 files gives 0.25 * 10
                        ' = 2.5, which Convert.ToInt32 rounds to the even 2, so 42.
                        Status.PercentComplete = PHASE_1_OFFSET + (Convert.ToInt32((intFileCount / objFileList.Count) * PHASE_2_OFFSET))
                    Else
                        FinishMessage(strTargetFolder, "Copy failed")
                        ' One file that cannot be copied ends the whole upgrade, leaving the files
                        ' copied so far in place.
                        Throw New UpgradeException
                    End If
                Next
                LogMessage(strTargetFolder, "File Copy Complete")
                Status.PercentComplete = 90

                ' Delete the upgrade folder
                LogMessage(strTargetFolder, "Removing Upgrade File Cache...", 0, True)
                ' Removed only after every copy has succeeded.
                Directory.Delete(strSourceFolder, True)
                FinishMessage(strTargetFolder, "OK")

                Threading.Thread.Sleep(1500)

                ' Stop the HTTP listener
                LogMessage(strTargetFolder, "Stopping HTTP Listener...", 0, True)
                ' The listener and IPC service are stopped before the agent starts, so the agent
                ' can bind its port again.
                StopHttpListener()
                FinishMessage(strTargetFolder, "OK")

                ' Stop the IPC service
                LogMessage(strTargetFolder, "Stopping IPC Service...", 0, True)
                mobjIPCService.Stop()
                FinishMessage(strTargetFolder, "OK")

                ' Start the agent service
                LogMessage(strTargetFolder, "Starting Agent Service...", 0, True)
                Status.CurrentState = StatusData.StatusStates.StartingMICASAgent
                StartAgentService()
                FinishMessage(strTargetFolder, "OK")

                ' Only reached when every step has succeeded; on any earlier failure the state
                ' stays below StartingMICASAgent.
                Status.CurrentState = StatusData.StatusStates.Complete
                LogMessage(strTargetFolder, "Upgrade Complete.")
            End If


        Catch ex As UpgradeException
            LogMessage(strTargetFolder, "")
            LogMessage(strTargetFolder, "Upgrade Failed.")
        Catch ex As Exception
            LogMessage(strTargetFolder, "")
            ' Unexpected errors, such as a service that does not exist or a wait that times out,
            ' log their own message.
            LogMessage(strTargetFolder, ex.Message)
            LogMessage(strTargetFolder, "Upgrade Failed.")
        End Try
        ' A failure after the agent was stopped hands its port back and starts it again.
        If mobjController IsNot Nothing AndAlso Status.CurrentState < StatusData.StatusStates.StartingMICASAgent Then
            Try
                StopHttpListener()
                ' Set whenever mobjController is, since the IPC service starts before the
                ' listener.
                mobjIPCService.Stop()
                LogMessage(strTargetFolder, "Starting Agent Service...", 0, True)
                StartAgentService()
                FinishMessage(strTargetFolder, "OK")
            Catch ex As Exception
                ' Errors during recovery are only logged, so the log is still archived.
                LogMessage(strTargetFolder, ex.Message)
            End Try
        End If
        Try
            ' Archived last so the copy holds the recovery messages as well; the original log
            ' stays in the target folder until the next run clears it.
            ArchiveLogFile(GetLogFileName(strTargetFolder), Path.Combine(strTargetFolder, LOG_FOLDER))
        Catch ex As Exception
            ' log file must not be locked so swallow the exception
        End Try
    End Sub
    Sub IncrementProgress()
        Try
            ' Increment progress
            For intCount As Integer = 1 To 5
                Threading.Thread.Sleep(1000)
                Status.PercentComplete = Convert.ToInt32(Math.Floor(PHASE_1_OFFSET + PHASE_2_OFFSET + (4 * intCount)))
            Next
        Catch ex As Exception
            ' do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the same StatusData instance every time, so its changes are visible to all callers.
    ''' </summary>
    Public ReadOnly Property Status As StatusData
        Get
            Return mobjStatus
        End Get
    End Property

    ''' <summary>
    ''' Adds files to the caller's list without clearing it, visiting each folder's files before its
    ''' subfolders; a missing folder leaves the list unchanged.
    ''' </summary>
    Sub GetFiles(ByVal Folder As String, ByVal objFiles As List(Of String))
        Dim strFile As String

        If Not Directory.Exists(Folder) Then
            Return
        End If

        For Each strFile In Directory.GetFiles(Folder)
            objFiles.Add(strFile)
        Next
        For Each SubFolder As String In Directory.GetDirectories(Folder)
            GetFiles(SubFolder, objFiles)
        Next
    End Sub

    ''' <summary>
    ''' Walks the tree recursively, setting every file to Normal, which clears read-only, hidden and
    ''' the other flags; a missing folder is a no-op.
    ''' </summary>
    Sub SetAttributes(ByVal Folder As String)
        Dim strFile As String
        If Not Directory.Exists(Folder) Then
            Return
        End If

        For Each strFile In Directory.GetFiles(Folder)
            File.SetAttributes(strFile, FileAttributes.Normal)
        Next
        For Each SubFolder As String In Directory.GetDirectories(Folder)
            SetAttributes(SubFolder)
        Next
    End Sub

    Sub OnOutputDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        mstrInstallerOutput &= e.Data & vbCrLf
    End Sub

    Sub RunUninstaller(ByVal TargetFolder As String)
        Dim strAppName As String ' The path and filename of the MICAS Agent
        Dim objProcess As Process

        ' Build the path and filename of the MICAS Agent
        strAppName = Path.Combine(Path.Combine(TargetFolder, "bin"), "renlania.micasagent.exe")

        ' Uninstall
        objProcess = New Process
        objProcess.StartInfo.Arguments = "/u """ & strAppName & """"
        objProcess.StartInfo.CreateNoWindow = True
        objProcess.StartInfo.UseShellExecute = False
        objProcess.StartInfo.RedirectStandardOutput = True
        objProcess.StartInfo.RedirectStandardError = True
        objProcess.StartInfo.WorkingDirectory = Path.Combine(TargetFolder, "bin")
        objProcess.StartInfo.FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Microsoft.NET\Framework\v4.0.30319\installutil")
        mstrInstallerOutput = ""
        AddHandler objProcess.OutputDataReceived, AddressOf OnOutputDataReceived
        objProcess.Start()
        objProcess.BeginOutputReadLine()
        objProcess.BeginErrorReadLine()
        objProcess.WaitForExit()
        objProcess = Nothing

    End Sub
    Sub RunInstaller(ByVal TargetFolder As String)
        Dim strAppName As String ' The path and filename of the MICAS Agent
        Dim objProcess As Process

        ' Build the path and filename of the MICAS Agent
        strAppName = Path.Combine(Path.Combine(TargetFolder, "bin"), "renlania.micasagent.exe")

        ' Install
        objProcess = New Process
        objProcess.StartInfo.Arguments = """" & strAppName & """"
        objProcess.StartInfo.CreateNoWindow = True
        objProcess.StartInfo.UseShellExecute = False
        objProcess.StartInfo.RedirectStandardOutput = True
        objProcess.StartInfo.RedirectStandardError = True
        objProcess.StartInfo.WorkingDirectory = Path.Combine(TargetFolder, "bin")
        objProcess.StartInfo.FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Microsoft.NET\Framework\v4.0.30319\installutil")
        mstrInstallerOutput = ""
        AddHandler objProcess.OutputDataReceived, AddressOf OnOutputDataReceived
        objProcess.Start()
        objProcess.BeginOutputReadLine()
        objProcess.BeginErrorReadLine()
        objProcess.WaitForExit()
        objProcess = Nothing

    End Sub
    '*******************************************************************************************************
    '* Name:	StopAgentService
    '*
    '* Description:
    '* Stops the MICAS Agent Service
    '*******************************************************************************************************
    Function StopAgentService() As Boolean
        ' Reading Status on a service that does not exist throws InvalidOperationException, which
        ' Main's general handler logs.
        Dim objService As New ServiceController(SERVICENAME)

        Status.CurrentState = StatusData.StatusStates.StoppingMICASAgent

        ' Refresh the status two seconds ago.  If we tried to refresh it now,
        ' it would be cached and we wouldn't get a new status
        objService.Refresh()
        If objService.Status <> ServiceControllerStatus.Stopped Then
            objService.Stop()
            ' WaitForStatus throws a timeout exception if the service has not stopped within 90
            ' seconds, so that case fails through Main's general handler rather than by returning
            ' False.
            objService.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 90))
        End If

        ' True when the service was already stopped or reached Stopped within the wait.
        Return objService.Status = ServiceControllerStatus.Stopped
    End Function

    '*******************************************************************************************************
    '* Name:	StartAgentService
    '*
    '* Description:
    '* Starts the MICAS Agent Service
    '*******************************************************************************************************
    Sub StartAgentService()
        Dim objService As New ServiceController(SERVICENAME)

        Status.CurrentState = StatusData.StatusStates.StartingMICASAgent

        ' A service that is already running or starting is left alone, and the method returns
        ' without waiting for it.
        If Not objService.Status() = ServiceControllerStatus.Running AndAlso _
            Not objService.Status() = ServiceControllerStatus.StartPending Then
            objService.Start()
            ' As in StopAgentService, a start that takes longer than 90 seconds throws instead of
            ' returning.
            objService.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 0, 90))
        End If

    End Sub

    '*******************************************************************************************************
    '* Name:	Port
    '*
    '* Description:
    '* Returns the proper port for the HTTP listener for MICAS
    '*******************************************************************************************************
    Private ReadOnly Property Port() As Integer
        Get

            ' Retrieve the port from config file if necessary
            If mintPort = -1 Then
                ' The config is opened only on the first call; later calls return the cached
                ' mintPort.
                Dim objConfig As System.Configuration.Configuration ' Configuration reference

                ' Get configuration file specified in App.config
                Dim objConfigMap As New ExeConfigurationFileMap
                ' The agent's config is beside this exe, in the install root's bin folder.
                objConfigMap.ExeConfigFilename = Path.Combine(My.Application.Info.DirectoryPath, "RenlaNia.MICASAgent.exe.config")
                objConfig = ConfigurationManager.OpenMappedExeConfiguration(objConfigMap, ConfigurationUserLevel.None)

                ' If the configuration file doesn't exist or the value is invalid,
                ' set the port to 8080.
                If Not objConfig.AppSettings.Settings("port") Is Nothing AndAlso IsNumeric(objConfig.AppSettings.Settings("port").Value) Then
                    mintPort = Integer.Parse(objConfig.AppSettings.Settings("port").Value)
                Else
                    mintPort = DEFAULT_PORT
                End If

                objConfig = Nothing
            End If
            Return mintPort
        End Get

    End Property

    '*******************************************************************************************************
    '* Name:	StartHttpListener
    '*
    '* Description:
    '* Starts the HTTP listener
    '*******************************************************************************************************
    Sub StartHttpListener()
        mobjController = New HttpListenerController(New String() {"http://+:" & Port.ToString & "/"}, mstrVirtualdir, mstrPhysicalDir)
        mobjController.Start()
    End Sub

    '*******************************************************************************************************
    '* Name:	StopHttpListener
    '*
    '* Description:
    '* Stops the HTTP listener
    '*******************************************************************************************************
    Sub StopHttpListener()
        ' mobjController is Nothing until StartHttpListener has run, so callers must only call
        ' this after a start, as Main's recovery check does.
        mobjController.Stop()
    End Sub

    '*******************************************************************************************************
    '* Name:	GetLogFileName
    '*
    '* Description:
    '* Returns the log file path
    '*******************************************************************************************************
    Private Function GetLogFileName(ByVal Path As String) As String
        ' Every log helper writes to this one file in the target folder, so ClearLog, LogMessage,
        ' FinishMessage and ArchiveLogFile all agree on it.
        Return System.IO.Path.Combine(Path, LOG_FILENAME)
    End Function

    '*******************************************************************************************************
    '* Name:	ClearLog
    '*
    '* Description:
    '* Deletes the log file
    '*******************************************************************************************************
    Public Sub ClearLog(ByVal Path As String)
        ' A missing log is not an error, so the first run simply starts with no file.
        If System.IO.File.Exists(GetLogFileName(Path)) Then
            System.IO.File.Delete(GetLogFileName(Path))
        End If
    End Sub

    '*******************************************************************************************************
    '* Name:	LogMessage
    '*
    '* Description:
    '* Log a message to both file and console
    '*******************************************************************************************************
    Public Sub LogMessage(ByVal Path As String, ByVal Content As String, Optional ByVal Level As Integer = 0, Optional ByVal Inline As Boolean = False)

        ' Each level indents by three spaces, e.g. level 1 gives the timestamp, ": " and three
        ' spaces; Inline omits the newline so a later FinishMessage can end the line with its
        ' result.
        Try
            ' Console
            If Inline Then
                Console.Write(Now.ToString("dd MMM yyyy HH:mm:ss") & ": " & StrDup(Level * 3, " ") & Content)
            Else
                ' An empty message or level -1 writes the text with no timestamp, which is used
                ' for blank lines and separator rules.
                If Content = String.Empty Or Level = -1 Then
                    Console.WriteLine(Content)
                Else
                    Console.WriteLine(Now.ToString("dd MMM yyyy HH:mm:ss") & ": " & StrDup(Level * 3, " ") & Content)
                End If
            End If

            ' The file is opened and closed on each call so no handle is held between steps, and
            ' any error is swallowed so logging never stops the upgrade.
            Dim log As IO.StreamWriter = IO.File.AppendText(GetLogFileName(Path))
            If Inline Then
                log.Write(Now.ToString("dd MMM yyyy HH:mm:ss") & ": " & StrDup(Level * 3, " ") & Content)
            Else
                If Content = String.Empty Or Level = -1 Then
                    log.WriteLine(Content)
                Else
                    log.WriteLine(Now.ToString("dd MMM yyyy HH:mm:ss") & ": " & StrDup(Level * 3, " ") & Content)
                End If
            End If
            log.Close()
            log = Nothing
        Catch ex As Exception
            ' do nothing
        End Try

    End Sub

    '*******************************************************************************************************
    '* Name:	FinishMessage
    '*
    '* Description:
    '* Display the end of an inline message
    '*******************************************************************************************************
    Public Sub FinishMessage(ByVal Path As String, ByVal Content As String)

        ' Writes its text and a newline to the console and log, completing the line an Inline
        ' LogMessage left open.
        Try
            Console.WriteLine(Content)

            Dim log As IO.StreamWriter = IO.File.AppendText(GetLogFileName(Path))
            log.WriteLine(Content)
            log.Close()
            log = Nothing
        Catch ex As Exception
            ' do nothing
        End Try

    End Sub

    '*******************************************************************************************************
    '* Name:	CheckReadOnlyFile
    '*
    '* Description:
    '* Checks to see if a file exists and if so is set to read only.  If it is, remove the read only
    '* attribute.
    '*******************************************************************************************************
    Public Sub CheckReadOnlyFile(ByVal FileName As String)
        If File.Exists(FileName) Then
            ' Clears only the read-only bit and keeps the other attributes; a file that does not
            ' exist is left alone.
            If (File.GetAttributes(FileName) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                File.SetAttributes(FileName, (File.GetAttributes(FileName) And Not FileAttributes.ReadOnly))
            End If
        End If
    End Sub

    '*******************************************************************************************************
    '* Name:	CreateDirectory
    '*
    '* Description:
    '* Creates a directory if it does not exist
    '*******************************************************************************************************
    Public Sub CreateDirectory(ByVal TargetFileName As String)
        ' Takes a file path, not a folder, and makes sure the file's parent folder exists;
        ' Directory.CreateDirectory also creates any missing folders above it.
        Dim strFolder As String = Path.GetDirectoryName(TargetFileName)

        If Not Directory.Exists(strFolder) Then Directory.CreateDirectory(strFolder)

    End Sub

    '*******************************************************************************************************
    '* Name:	ArchiveLogFile
    '*
    '* Description:
    '* Archive the log file to a 'Upgrade Logs' folder under the installation directory
    '*******************************************************************************************************
    Private Sub ArchiveLogFile(ByVal LogFileName As String, ByVal Path As String)
        If Not Directory.Exists(Path) Then Directory.CreateDirectory(Path)
        ' The archive name is the log's base name, a space, a "dd MMM yyyy HHmmss" stamp and its
        ' extension; File.Copy does not overwrite, so a second archive within the same second
        ' throws, which Main swallows.
        File.Copy(LogFileName, System.IO.Path.Combine(Path, System.IO.Path.GetFileNameWithoutExtension(LOG_FILENAME) & " " & Now.ToString("dd MMM yyyy HHmmss") & System.IO.Path.GetExtension(LOG_FILENAME)))
    End Sub

End Module
