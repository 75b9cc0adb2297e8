/*
 * Represents a scan job on an OSA device. It picks a transfer method from configuration, writes
 * the custom-scan prompt choice into the job metadata and checks the destination folder before
 * running. In OnDocumentReady it finds the scanned files on disk and hands them to DocumentReady
 * handlers. Create must run before Execute, because Execute, the path helpers and the
 * prompt-settings code all read SettingsManager.CompleteSettings, and they treat its first entry
 * as the job-settings collection holding delivery-info, special-mode and custom. The scanState
 * field becomes InScanning in Execute, Scanned in OnScanCompleted, ScanCancelled in Cancel and
 * ScanJobEnd in NotifyEnd.
 */
namespace Torvalix.BusinessObjects.Job
{
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;

using System.Web;
using System.Web.Hosting;
using System.Security.Principal;
using System.Security.AccessControl;

using Torvalix.BusinessObjects.Device;
using Torvalix.BusinessObjects.TransferService;
using Torvalix.BusinessObjects.TransferMethod;
using Torvalix.BusinessObjects.Documents;
using Torvalix.BusinessObjects.Common;
using Torvalix.BusinessObjects.Service.MfpService;

using Osa.Components.Metadata;

using log4net;

/// <summary>
/// A class which represents an OSA Scan Job.
/// </summary>
public class OsaScanJob : OsaJob
{
    /// <summary>
    /// The custom scan settings
    /// </summary>
    private OsaCustomScan _customScan = OsaCustomScan.Disable;
    /// <summary>
    /// Page number copied from the last ScanCompleted event args and exposed through CurrentPage.
    /// </summary>
    private int _pageno;
    /// <summary>
    /// Scan progress as set by Execute, OnScanCompleted, Cancel and NotifyEnd; Execute writes the
    /// custom-scan settings only while this equals JobCreated.
    /// </summary>
    private OsaScanState scanState;

    #region Public Events
    //---------------------------------------------
    /// <summary>
    /// Raised when the scanned document is ready
    /// </summary>
    public event EventHandler<OsaDocumentReadyEventArgs> DocumentReady
    {
        add 
        {
            // The device's document-end subscription is shared with the "Completed" entry of the
            // event table, so it is requested only when neither entry has a handler yet; adding a
            // second handler does not subscribe again.
            if (_EventTable["DocumentReady"] == null && _EventTable["Completed"] == null)
            {
                this.Subscribe(EventEnum.IppEventEventDocumentEnd);
            }              
            _EventTable["DocumentReady"] = (EventHandler<OsaDocumentReadyEventArgs>)_EventTable["DocumentReady"] + value; 
        }
        remove 
        {
            if (_EventTable["DocumentReady"] != null)
            {
                _EventTable["DocumentReady"] = (EventHandler<OsaDocumentReadyEventArgs>)_EventTable["DocumentReady"] - value;
                // Removing the last delegate leaves the entry null, but the document-end
                // subscription is dropped only when the "Completed" entry is empty too, so
                // handlers there keep their notifications.
                if (_EventTable["DocumentReady"] == null && _EventTable["Completed"] == null)
                {
                    this.UnSubscribe(EventEnum.IppEventEventDocumentEnd);
                }
            }
        }
    }
    //---------------------------------------------
    /// <summary>
    /// Raised when the job is completed
    /// </summary>
    public event EventHandler<OsaScanCompletedEventArgs> ScanCompleted
    {
        add 
        {
            // Handlers can be attached only after WSJobId has been assigned; before that an
            // OsaJobException is thrown.
            if (this.WSJobId == null) 
            {
                throw new OsaJobException(this, Resource.ResourceManager["Exception.Job.Invalid"]);
            }
            _EventTable["ScanCompleted"] = (EventHandler<OsaScanCompletedEventArgs>)_EventTable["ScanCompleted"] + value; 
        }
        remove 
        {
            if (_EventTable["ScanCompleted"] != null)
            {
                _EventTable["ScanCompleted"] = (EventHandler<OsaScanCompletedEventArgs>)_EventTable["ScanCompleted"] - value;
            }
        }
    }
    #endregion


    /// <summary>
    /// Gets the Page number.
    /// </summary>
    public  int CurrentPage
    {
        get
        {
            return _pageno;
        }
    }
    #region Public Properties
    //---------------------------------------------
    internal OsaScanState ScanState
    {
        get
        {
            return scanState;
        }
    }
    //---------------------------------------------
    /// <summary>
    /// Gets or sets the custom job settings for a job
    /// </summary>
    public OsaCustomScan CustomScan
    {
        get { return _customScan; }
        set
        {
            if (this.WSJobId == null) 
            {
                throw new OsaJobException(this, Resource.ResourceManager["Exception.Job.Invalid"]);
            }
            // SendParamsPrompt and ContinuePrompt exclude each other: a value carrying both flags
            // is rejected, while either one alone, or neither, is accepted.
            if ((value & (OsaCustomScan.SendParamsPrompt | OsaCustomScan.ContinuePrompt)) == (OsaCustomScan.SendParamsPrompt | OsaCustomScan.ContinuePrompt) )
            {
                throw new ArgumentException(Resource.ResourceManager["Exception.InvalidCustomScanPromptSetting"]);
            }

            _customScan = value;
        }
    }
    #endregion

    #region Public Methods
    //---------------------------------------------
    /// <summary>
    /// Returns the job settings that is allowed by the specified device for a Scan job.
    /// </summary>
    /// <param name="device">An <see cref="OsaDevice"/> object representing the device.</param>
    public static MetadataCollection AllowedJobSettings(OsaDevice device)
    {
        // A device with no network address is rejected just like a null one, and both raise a
        // plain Exception.
        if (device == null || string.IsNullOrEmpty(device.NetworkAddress))
        {
            throw new Exception(Resource.ResourceManager["Exception.Device.Invalid"]);
        }
        // This is the same cached-settings call that Create uses to build the job's
        // SettingsManager.
        return OsaScanJob.GetAllowedSettingsFromCache(device, MfpJobEnum.Scan);
    }
    #endregion

    private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    
    /// <summary>
    /// Both constructors end in Init, so every instance gets the Scan job type and, when it is
    /// configured, a transfer method.
    /// </summary>
    internal OsaScanJob()
    {
        if (log.IsDebugEnabled)
        {
            log.Debug("public OsaScanJob()");
        }
         
        Init();
    }

    private void Init()
    {
        this.JobType = MfpJobEnum.Scan;

        // With no configuration, or an empty ScanMethod id, Init assigns no transfer method, and
        // GetPathToScannedFile then falls back to the cached delivery-info.
        if (_configSettings != null &&
            _configSettings.ScanMethod != null && !String.IsNullOrEmpty(_configSettings.ScanMethod.Id))
        {
            // Ids are matched exactly and case-sensitively. Each known id pairs its transfer class
            // with a service built from ScanService, and any other id makes Init assign nothing.
            switch (_configSettings.ScanMethod.Id)
            {
                case "FTP":
                    this._transferMethod = new FtpScan(); 
                    this._transferMethod.Service = TransferServiceBase.CreateService(_configSettings.ScanService);
                    break;
                case "HTTPPUT":
                    this._transferMethod = new HttpScan();
                    this._transferMethod.Service = TransferServiceBase.CreateService(_configSettings.ScanService);
    				break;
                case "SMB":
                    this._transferMethod = new SmbScan();
                    this._transferMethod.Service = TransferServiceBase.CreateService(_configSettings.ScanService);
    				break;
                default:
                    break;
            }
        }
    }

    public OsaScanJob(OsaSessionState currentSession)
        : base(currentSession)
    {
        if (log.IsDebugEnabled)
        {
            log.Debug("public OsaScanJob(OsaSessionState currentSession)");
        }

        Init();   
    }

    /// <summary>
    /// Applies the CustomScan flags to the job settings. When parameters are to be sent (SendParams
    /// or SendParamsPrompt) and next-scan-dialog was actually written, it also subscribes to the
    /// document-consumed event.
    /// </summary>
    private void SetElementsForCustomScan()
    {
        MetadataCollection settableElements = this.SettingsManager.CompleteSettings;
        if ((this.CustomScan & OsaCustomScan.SendParams) == OsaCustomScan.SendParams || 
            (this.CustomScan & OsaCustomScan.SendParamsPrompt) == OsaCustomScan.SendParamsPrompt)
        {
            if (this.ChangeCustomScanPromptSettings(settableElements, this.CustomScan))
            {
                this.Subscribe(EventEnum.IppEventEventDocumentConsumed);
            }
        }
        else
        {
            // Without the SendParams flags the settings are still rewritten, which can switch
            // special-mode back to NONE, but no extra subscription is made.
            this.ChangeCustomScanPromptSettings(settableElements, this.CustomScan);
        }
    }

    public override void Create(OsaCredentials credentials)
    {
        if (log.IsDebugEnabled)
        {
            log.Debug("public OsaScanJob.Create(OsaCredentials credentials)");
        }

        base.Create(credentials);
        // SettingsManager has to exist before Execute, which reads CompleteSettings for both the
        // destination path and the prompt settings.
        this.SettingsManager = new SettingsManager(MfpJobEnum.Scan, OsaScanJob.GetAllowedSettingsFromCache(this.Device, MfpJobEnum.Scan));
    }

    public override void Execute()
    {
        if (log.IsDebugEnabled)
        {
            log.Debug("public OsaScanJob.Execute()");
        }

		// Custom-scan settings are written only while the state is JobCreated; the assignment
		// below moves the state on, so later Execute calls reuse the settings already written.
		if(this.ScanState == OsaScanState.JobCreated)
        {
            SetElementsForCustomScan();
        }

        // The state changes before the destination check, so if the check below throws, the job
        // already reports InScanning.
        this.scanState = OsaScanState.InScanning;

        string dest_path = this.GetFileNamePath();

        // An empty path, which GetFileNamePath returns for non-HTTP delivery, skips the permission
        // check. Otherwise the current Windows user needs a Write rule on the folder.
        if (!String.IsNullOrEmpty(dest_path) && CheckForPermission(dest_path) == false)
        {
            throw new UnauthorizedAccessException(Resource.ResourceManager["Exception.UnauthorizedAccsess"] + dest_path);
        }
      
        try
        {
            base.Execute();
		}
		catch(Exception e)
		{
			throw;
		}
     }

    /// <summary>
    /// Returns the target folder only for HTTP delivery with a non-empty file-name, and throws
    /// DirectoryNotFoundException when that folder is missing. For any other protocol, or when
    /// transfer-protocol is absent, it returns an empty string.
    /// </summary>
    private string GetFileNamePath()
    {
        MetadataCollection settableElements = this.SettingsManager.CompleteSettings;
        MetadataCollection job_settings = settableElements[0] as MetadataCollection;
            
        MetadataCollection delivery_info = job_settings["delivery-info"][0] as MetadataCollection;
        string FileNamePath = ((MetadataString)delivery_info["file-name"][0]).StringValue;

        //
        // Process ONLY for "transfer-protocol" is  "HTTP" 
        //
        MetadataBase mbTransferProtocol = null;
        try 
        { 
            // When transfer-protocol is absent the [0] lookup throws ArgumentOutOfRangeException;
            // it is swallowed, so the protocol counts as not HTTP.
            mbTransferProtocol = (MetadataStringChoice)delivery_info["transfer-protocol"][0]; 
        }
        catch (ArgumentOutOfRangeException)
        {
        }
        string dirPath = string.Empty;
        // Only the exact, case-sensitive text "HTTP" selects the folder check.
        if (!string.IsNullOrEmpty(FileNamePath) && mbTransferProtocol != null && ((MetadataStringChoice)mbTransferProtocol).StringValue.CompareTo("HTTP") == 0)
        {
            dirPath = GetTargetDirectory(FileNamePath);
            if (!Directory.Exists(dirPath))
            {
                throw new DirectoryNotFoundException(Resource.ResourceManager["Exception.InvalidPath"] + dirPath);
            }
        }
        return dirPath;
    }

    /// <summary>
    /// Returns the folder part of a file path, resolving a relative path against the application's
    /// physical folder; for example "Scans\doc.pdf" gives the application folder followed by
    /// "Scans", and a relative name with no backslash gives the application folder. Otherwise
    /// returns an empty string when there is no backslash or the path is malformed.
    /// </summary>
    private static string GetTargetDirectory(string FileNamePath)
    {
        string directory = String.Empty;
        string path = string.Empty;
        try
        {
            // GetPathRoot is empty for a relative path such as "Scans\doc.pdf" and is "C:\" for
            // "C:\Scans\doc.pdf". In the rooted case the text before the last backslash,
            // "C:\Scans", is returned unchanged.
            path = Path.GetPathRoot(FileNamePath);
            int index = FileNamePath.LastIndexOf("\\");
            if (index > -1)
            {
                if (string.IsNullOrEmpty(path))
                {
                    string dir = FileNamePath.Substring(0, index);
                    // The relative folder is appended to ApplicationPhysicalPath by plain string
                    // concatenation, with no separator inserted.
                    directory = HostingEnvironment.ApplicationPhysicalPath + dir;
                }
                else
                {
                    directory = FileNamePath.Substring(0, index);
                }
            }
            else if (string.IsNullOrEmpty(path))
            {
                directory = HostingEnvironment.ApplicationPhysicalPath;
            }
        }
        catch(ArgumentOutOfRangeException){ }
        catch(ArgumentNullException){ }
        catch(ArgumentException){ }
        return directory;
    }

    /// <summary>
    /// Returns true when any access rule, explicit or inherited, names the current Windows identity
    /// exactly and includes the Write right. Rules that name only a group containing the user do
    /// not count.
    /// </summary>
    private static Boolean CheckForPermission(string appdatafolder)
    {
        Boolean hasPermission = false;

        string User = WindowsIdentity.GetCurrent().Name.ToString();
        // GetAccessControl throws for a missing folder; for HTTP delivery, GetFileNamePath has
        // already confirmed that the folder exists.
        DirectorySecurity ds = Directory.GetAccessControl(appdatafolder);

        AuthorizationRuleCollection col = ds.GetAccessRules(true, true, typeof(NTAccount));
        foreach (FileSystemAccessRule access in col)
        {
            if (access.IdentityReference.Value == User)
            {
                // Write is a combined flag, so the rule must carry all of its bits; Modify and
                // FullControl both include them.
                if ((FileSystemRights.Write & access.FileSystemRights) == FileSystemRights.Write)
                {
                    hasPermission = true;
                }
            }
        }

        return hasPermission;
    }

    /// <summary>
    /// Cancels the current Scan operation.
    /// </summary>
    public override void Cancel()
    {
        // The state is recorded before the base cancel, so it reads ScanCancelled even if
        // base.Cancel throws.
        this.scanState = OsaScanState.ScanCancelled;
        base.Cancel();
    }

    /// <summary>
    /// Prefers the transfer service's PathToFile. Only when TransferMethod or its Service is null
    /// is the folder derived from delivery-info.
    /// </summary>
    private string GetPathToScannedFile()
    {
        string path = String.Empty;

        if (this.TransferMethod != null && this.TransferMethod.Service != null)
        {
            return this.TransferMethod.Service.PathToFile;
        }

        Trace.WriteLine("No Transfer services are configured, so get path from the cached destination-info");
        return this.GetPathToScannedFileUsingDestInfo();
    }

    /// <summary>
    /// Get path to the file to be scanned from the cached destination-info
    /// </summary>
    private string GetPathToScannedFileUsingDestInfo()
    {
        // Reads the same first job-settings collection as GetFileNamePath. A missing element or an
        // element of another type throws here, and that exception is not caught in this method.
        MetadataCollection settableElements = this.SettingsManager.CompleteSettings;
        MetadataCollection job_settings = settableElements[0] as MetadataCollection;
        MetadataStringChoice file_format = (MetadataStringChoice)job_settings["file-format"][0];
        string ext = file_format.StringValue;

        MetadataCollection delivery_info = job_settings["delivery-info"][0] as MetadataCollection;
        
        string path = string.Empty;
        MetadataStringChoice transfer_protocol = (MetadataStringChoice)delivery_info["transfer-protocol"][0];
            
        // Dispatches on the protocol's Value; any protocol other than FTP, HTTP or SMB yields an
        // empty string.
        switch (transfer_protocol.Value)
        {
            case "FTP" :
                Trace.WriteLine("ftp-destination");
                    
                MetadataCollection ftp_destination = (MetadataCollection)delivery_info["ftp-destination"][0];
                string delivery_access_point = ((MetadataString)ftp_destination["delivery-access-point"][0]).StringValue;
                // Only the text before the first colon is used, so "ftphost:21" contributes
                // "ftphost". With the user name from Security/UsernameToken it locates the FTP
                // root folder, and dest-path is joined to that folder.
                string[] delivery_access_points = delivery_access_point.Split(':');
                MetadataCollection ftpSecurity = (MetadataCollection)ftp_destination["Security"][0];
				MetadataCollection ftpUsernameToken = (MetadataCollection)ftpSecurity["UsernameToken"][0];

				string userName = ((MetadataString)ftpUsernameToken["user-name"][0]).StringValue;

                string ftpDirChrootPath = IISFtpScanService.GetFtpRootPath(delivery_access_points[0], userName);
                string dest_path = ((MetadataString)ftp_destination["dest-path"][0]).StringValue;
                
                path = Path.Combine(ftpDirChrootPath, dest_path);
                break;

            case "HTTP" :
                Trace.WriteLine("http-destination");
                    
                MetadataCollection http_destination = (MetadataCollection)delivery_info["http-destination"][0];            
                string file_name = ((MetadataString)delivery_info["file-name"][0]).StringValue;
                    
                // A rooted file-name gives its own folder, so "D:\Out\scan.pdf" gives "D:\Out". A
                // relative name is first combined with the current request's physical application
                // path, so this branch needs an active HttpContext.
                if (Path.IsPathRooted(file_name))
                {
                    path = Path.GetDirectoryName(file_name);
                }
                else
                {
                    string absolute_path = Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, file_name);
                    path = Path.GetDirectoryName(absolute_path);
                }
                break;
            
            case "SMB" :
                Trace.WriteLine("smp-destination");
                    
                MetadataCollection smb_destination = (MetadataCollection)delivery_info["smb-destination"][0];
                    
                // For SMB the stored dest-path is returned as it is, without being resolved.
                path = ((MetadataString)smb_destination["dest-path"][0]).StringValue;
                break;

            default :
                break;
        }

        return path;
    } 

    /// <summary>
    /// Raises the <see cref="OsaScanJob.DocumentReady"/> event.
    /// </summary>
    /// <param name="e">A <see cref="OsaDocumentReadyEventArgs"/> that contains the event data.</param>
    protected internal void OnDocumentReady(OsaDocumentReadyEventArgs e)
    {
        if (log.IsDebugEnabled)
        {
            log.Debug("protected internal virtual void OsaScanJob.OnDocumentReady(OsaJobCompleteEventArgs e)");
        } 
        
        // A closed job rejects the notification with OsaJobException before the handler check.
        if (this.Status.Status == JobStatusEnum.Closed)
        {
            throw new OsaJobException(this, Resource.ResourceManager["Exception.Job.Closed"]);
        }

        // Without handlers the file search is skipped entirely.
        if (_EventTable["DocumentReady"] == null) return;


        string filePath = string.Empty;
        try
        {
            // A transfer-service failure is stored on the event args instead of being thrown.
            // filePath then stays empty, no files are found, and the handlers still run.
            filePath = this.GetPathToScannedFile();
        }
        catch(OsaTransferServiceException ee)
        {
            e.Exception = new OsaJobException(this, Resource.ResourceManager["Exception.FailedToGetPathToScannedFile"], ee);
        }
        DirectoryInfo di = null;

        try
        {
            // An empty or malformed path throws ArgumentException here, which leaves di null so no
            // files are listed.
            di = new DirectoryInfo(filePath);
        }
        catch (ArgumentException exception)
        {
        }

        // Embedded '*' and '?' characters in filenames are removed.
        // Therefore, we need to replace all '*' and '?' with the SearchPattern.
        // Because the ScannedFileName include number of page, we need to add '*'.
        string searchPattern = Path.GetFileNameWithoutExtension(this.FileName) + "*";
        // The extension checks are case-sensitive. FileName "scan.JPEG" gives the pattern
        // "scan*.JP?*", "scan.TIFF" gives "scan*.TIF?", and other extensions stay as they are, so
        // "scan.pdf" gives "scan*.pdf".
        string ext = Path.GetExtension(this.FileName);
        if (ext == ".JPEG")
        {
            ext = ".JP?*";
        }
        else if (ext == ".TIFF")
        {
            ext = ".TIF?";
        }
        searchPattern = Path.ChangeExtension(searchPattern, ext);

        Trace.WriteLine(" ");
        Trace.WriteLine(String.Format("Job ID: {0}", this.JobId), "OnDocumentReady");
        Trace.WriteLine(String.Format("PathToFile is: {0}", filePath), "OnDocumentReady");
        Trace.WriteLine(String.Format("OsaScanJob.ScannedFileName is: {0}", this.FileName), "OnDocumentReady");
        Trace.WriteLine(String.Format("SearchPattern is: {0}", searchPattern), "OnDocumentReady");
        Trace.WriteLine(" ");

        FileInfo[] fileInfos = null;

        try
        {
            if (di != null)
            {
                // Only the top folder is searched, not its subfolders.
                fileInfos = di.GetFiles(searchPattern, SearchOption.TopDirectoryOnly);
            }
        }
        catch (DirectoryNotFoundException exception)
        {
            Trace.WriteLine(String.Format("Failure in OnDocumentReady. The DirectoryInfo.GetFiles({0}) call failed with exception message: {1}", searchPattern, exception.Message));
            e.Exception = new OsaJobException(this, Resource.ResourceManager["Exception.FilePathIsNullOrInvalid"], exception);
        }
        catch (IOException exception)
        {
            Trace.WriteLine(String.Format("Failure in OnDocumentReady. The DirectoryInfo.GetFiles({0}) call failed with exception message: {1}", searchPattern, exception.Message));
            e.Exception = new OsaJobException(this, Resource.ResourceManager["Exception.FilePathIsNullOrInvalid"], exception);
        }
        catch (UnauthorizedAccessException exception)
        {
            Trace.WriteLine(String.Format("Failure in OnDocumentReady. The DirectoryInfo.GetFiles({0}) call failed with exception message: {1}", searchPattern, exception.Message));
            e.Exception = new OsaJobException(this, Resource.ResourceManager["Exception.FilePathIsNullOrInvalid"], exception);
        }
        catch (System.Security.SecurityException exception)
        {
            Trace.WriteLine(String.Format("Failure in OnDocumentReady. The DirectoryInfo.GetFiles({0}) call failed with exception message: {1}", searchPattern, exception.Message));
            e.Exception = new OsaJobException(this, Resource.ResourceManager["Exception.FilePathIsNullOrInvalid"], exception);
        }

        // e.Exception can come from the path lookup or from the file listing. The same message is
        // logged at debug, error and warn levels, and the handlers are still invoked afterwards.
        if (e.Exception != null)
        {
            string errorMessage = String.Format("Failure in OnDocumentReady. The DirectoryInfo.GetFiles({0}) call failed with exception message: {1}", searchPattern, e.Exception.Message);
            if (log.IsDebugEnabled)
            {
                log.Debug(errorMessage);
            }
            if (log.IsErrorEnabled)
            {
                log.Error(errorMessage);
            }
            if (log.IsWarnEnabled)
            {
                log.Warn(errorMessage);
            }               
        }

        Trace.WriteLine(String.Format("OnDocumentReady...file count is : {0}", fileInfos == null? "0" : fileInfos.Length.ToString()));

        OsaDocument document;

        // Each matching file is appended to e.Documents as one OsaDocument.
        if (fileInfos != null)
        {
            foreach (FileInfo fi in fileInfos)
            {
                document = new OsaDocument(fi.FullName);
                Trace.WriteLine(String.Format("OnDocumentReady...scanned file is: {0}", fi.FullName));
                e.Documents.Add(document);
            }
        }
        
        EventHandler<OsaDocumentReadyEventArgs> eventHandler;
        if (_EventTable["DocumentReady"] != null)
        {
            // Invokes the delegates(s)
            eventHandler = (EventHandler<OsaDocumentReadyEventArgs>)_EventTable["DocumentReady"];
            eventHandler(this, e);
        }
    }

    /// <summary>
    /// Returns true only when next-scan-dialog was found and set. special-mode becomes JOB_BUILD
    /// when Enable is set, when either SendParams flag is set, or when it already reads JOB_BUILD,
    /// and NONE otherwise. next-scan-dialog follows the SendParams flags alone.
    /// </summary>
    private Boolean ChangeCustomScanPromptSettings(MetadataCollection settableElements, OsaCustomScan customScanSettings)
    {
        Boolean settingChanged = false;

        Boolean customScanMode = ((customScanSettings & OsaCustomScan.Enable) == OsaCustomScan.Enable);
        Boolean nextScanMode = ((customScanSettings & (OsaCustomScan.SendParams | OsaCustomScan.SendParamsPrompt)) != OsaCustomScan.Disable);
        if (nextScanMode == true)
        {
            customScanMode = true;
        }

        MetadataCollection job_settings = settableElements[0] as MetadataCollection;
        try
        {
            // Reading the current value first means an existing JOB_BUILD is kept when
            // special-mode is written again below.
            MetadataStringChoice special_mode = job_settings["special-mode"][0] as MetadataStringChoice;
            if (special_mode != null && special_mode.Value == "JOB_BUILD")
            {
                customScanMode = true;
            }
        }
        catch (ArgumentOutOfRangeException) 
        {
            // A missing special-mode element is tolerated here; the second block then also fails
            // on it and returns false.
            log.Debug("Ignore Job build");
        }

        try
        {
            MetadataStringChoice special_mode = job_settings["special-mode"][0] as MetadataStringChoice;

            if (special_mode != null)
            {
                // special-mode is written before the custom/message path is checked, so if
                // next-scan-dialog is missing, special-mode has still changed even though the
                // method returns false.
                special_mode.StringValue = customScanMode ? "JOB_BUILD" : "NONE";

                MetadataCollection custom_object = job_settings["custom"][0] as MetadataCollection;

                if (custom_object != null)
                {
                    MetadataCollection message_object = custom_object["message"][0] as MetadataCollection;

                    if (message_object != null)
                    {
                        MetadataBool next_scan_dialog = message_object["next-scan-dialog"][0] as MetadataBool;

                        if (next_scan_dialog != null)
                        {
                            next_scan_dialog.Value = nextScanMode;
                            settingChanged = true;
                        }
                    }
                }
            }
        }
        catch (ArgumentOutOfRangeException) 
        {
            // A missing element anywhere along special-mode, custom, message or next-scan-dialog
            // ends here with false.
            return settingChanged;
        }

        return settingChanged;
    }

    /// <summary>
    /// Raises the <see cref="OsaScanJob.ScanCompleted"/> event.
    /// </summary>
    /// <param name="e">A <see cref="OsaScanCompletedEventArgs"/> that contains the event data.</param>
    protected internal virtual void OnScanCompleted(OsaScanCompletedEventArgs e)
    {
        if (log.IsDebugEnabled)
        {
            log.Debug("protected internal virtual void OnScanCompleted(OsaScanCompletedEventArgs e)");
        }

        // State and page number are updated before handlers run, so CurrentPage already holds
        // e.PageNumber inside a handler, and they are updated even when no handler is attached.
        this.scanState = OsaScanState.Scanned;
        this._pageno = e.PageNumber;

        if (_EventTable["ScanCompleted"] != null)
        {
            // Invokes the delegates(s)
            EventHandler<OsaScanCompletedEventArgs> eventHandler = (EventHandler<OsaScanCompletedEventArgs>)_EventTable["ScanCompleted"];
            eventHandler(this, e);
        }
    }

    internal void NotifyEnd()
    {
        if (log.IsDebugEnabled)
        {
            log.Debug("internal void NotifyEnd()");
        }

        // Like the ScanCompleted and CustomScan setters, this requires a web-service job id.
        if (this._wsJobId == null)
        {
            throw new OsaJobException(this, Resource.ResourceManager["Exception.Job.Invalid"]);
        }

        try
        {
            // ScanJobEnd is set only after NotifyReadEnd returns. A SOAP fault leaves the state
            // unchanged, is logged with its code and detail, and is rethrown.
            this.MfpService.NotifyReadEnd(this._wsJobId, ref OsaInterface.Version);

            this.scanState = OsaScanState.ScanJobEnd;
        }
        catch (System.Web.Services.Protocols.SoapException se)
        {
            if (log.IsErrorEnabled)
            {
                log.Error("Error: " + se.Message + " code: " + se.Code + " details: " + se.Detail, se);
            }
            throw se;
        }
    }
}
}
