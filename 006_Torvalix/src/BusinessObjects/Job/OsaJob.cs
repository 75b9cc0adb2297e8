namespace Torvalix.BusinessObjects.Job
{
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Web;
using System.Web.Caching;

using Torvalix.BusinessObjects.Common;
using Torvalix.BusinessObjects.Device;
using Torvalix.BusinessObjects.Event;
using Torvalix.BusinessObjects.TransferMethod;
using Torvalix.BusinessObjects.Service.MfpService;
using Torvalix.WebServices.MFPService;

using Osa.Components.Metadata;

using log4net;

/// <summary>
/// A job on a device: made for a session by the application (Create, Execute, Cancel), or known
/// from the device's events. Its handlers are kept in an event table by name.
/// </summary>
public class OsaJob
{
    private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

    protected EventHandlerList _EventTable = new EventHandlerList();
    protected OsaConfigurations _configSettings;
    protected TransferMethodBase _transferMethod;
    protected OSA_JOB_ID_TYPE _wsJobId;

    private OsaSessionState _session;
    private OsaDevice _device;
    private OsaCredentials _credentials;
    private MfpJobEnum _jobType;
    private SettingsManager _settingsManager;
    private string _fileName;
    private OsaJobStatus _status = new OsaJobStatus();
    private List<EventEnum> _subscriptions = new List<EventEnum>();

    /// <summary>
    /// A job known from a device's event; it takes the settings of the session of the device the
    /// request comes from, or else the configured ones.
    /// </summary>
    internal OsaJob()
    {
        OsaSessionState session = OsaSessionState.CurrentSession;
        _configSettings = (session != null && session.ConfigSettings != null) ? session.ConfigSettings : OsaConfigurations.GetOsaConfigurations();
    }

    /// <summary>
    /// A job for a session, on the session's device.
    /// </summary>
    public OsaJob(OsaSessionState currentSession)
    {
        if (currentSession == null)
        {
            throw new ArgumentNullException("currentSession");
        }
        _session = currentSession;
        _configSettings = currentSession.ConfigSettings;
        _device = OsaDeviceManager.GetManager().GetDeviceById(currentSession.DeviceID);
    }

    #region Properties
    public OSA_JOB_ID_TYPE WSJobId
    {
        get { return _wsJobId; }
    }

    internal OSA_JOB_ID_TYPE WSJobIdEx
    {
        set { _wsJobId = value; }
    }

    /// <summary>
    /// Gets the device's id of the job (its uid); null before the job exists on the device.
    /// </summary>
    public string JobId
    {
        get { return _wsJobId == null ? null : _wsJobId.uid; }
    }

    public MfpJobEnum JobType
    {
        get { return _jobType; }
        set { _jobType = value; }
    }

    public SettingsManager SettingsManager
    {
        get { return _settingsManager; }
        set { _settingsManager = value; }
    }

    public OsaDevice Device
    {
        get { return _device; }
    }

    internal OsaDevice DeviceEx
    {
        set { _device = value; }
    }

    public OsaSessionState Session
    {
        get { return _session; }
    }

    internal OsaSessionState SessionEx
    {
        set { _session = value; }
    }

    /// <summary>
    /// Gets the name of the job's document: from its results once completed, else from its
    /// delivery settings.
    /// </summary>
    public string FileName
    {
        get { return _fileName; }
    }

    public OsaJobStatus Status
    {
        get { return _status; }
    }

    public TransferMethodBase TransferMethod
    {
        get { return _transferMethod; }
    }

    /// <summary>
    /// Gets a client of the device's web service for this job, carrying its user's credentials.
    /// </summary>
    protected MFPCoreWS MfpService
    {
        get
        {
            if (_device == null)
            {
                throw new OsaJobException(this, Resource.ResourceManager["Exception.Device.Invalid"]);
            }
            return OsaInterface.CreateMfpService(_device, _credentials);
        }
    }
    #endregion

    #region Public Events
    public event EventHandler<OsaJobStartEventArgs> Started
    {
        add { _EventTable.AddHandler("Started", value); }
        remove { _EventTable.RemoveHandler("Started", value); }
    }

    public event EventHandler<OsaJobEventArgs> Executed
    {
        add { _EventTable.AddHandler("Executed", value); }
        remove { _EventTable.RemoveHandler("Executed", value); }
    }

    /// <summary>
    /// Raised when the job completed; shares the device subscription with a scan job's DocumentReady.
    /// </summary>
    public event EventHandler<OsaJobCompleteEventArgs> Completed
    {
        add
        {
            if (_EventTable["Completed"] == null && _EventTable["DocumentReady"] == null)
            {
                this.Subscribe(EventEnum.IppEventEventDocumentEnd);
            }
            _EventTable.AddHandler("Completed", value);
        }
        remove
        {
            _EventTable.RemoveHandler("Completed", value);
            if (_EventTable["Completed"] == null && _EventTable["DocumentReady"] == null && _subscriptions.Contains(EventEnum.IppEventEventDocumentEnd))
            {
                this.UnSubscribe(EventEnum.IppEventEventDocumentEnd);
            }
        }
    }

    public event EventHandler<OsaJobEventArgs> Closed
    {
        add { _EventTable.AddHandler("Closed", value); }
        remove { _EventTable.RemoveHandler("Closed", value); }
    }

    public event EventHandler<OsaJobEventArgs> Canceled
    {
        add { _EventTable.AddHandler("Canceled", value); }
        remove { _EventTable.RemoveHandler("Canceled", value); }
    }
    #endregion

    #region Methods
    /// <summary>
    /// Creates the job on the device for the session's user.
    /// </summary>
    public virtual void Create(OsaCredentials credentials)
    {
        _credentials = credentials;
        string uiSessionId = _session == null ? null : _session.UISessionId;
        _wsJobId = this.MfpService.CreateJob(OsaConverter.GetMfpJobType(_jobType), uiSessionId, ref OsaInterface.Version);
        _status.StatusEx = JobStatusEnum.Created;
        OsaJobManager.GetJobManager().AddJob(this);
        log.Info("Created " + this.ToString());
    }

    /// <summary>
    /// Sends the job's settings, with the delivery of its transfer method, and executes it.
    /// </summary>
    public virtual void Execute()
    {
        if (_wsJobId == null)
        {
            throw new OsaJobException(this, Resource.ResourceManager["Exception.Job.Invalid"]);
        }
        if (_settingsManager != null && _settingsManager.CompleteSettings != null)
        {
            MetadataCollection jobSettings = _settingsManager.CompleteSettings.Count > 0 ? _settingsManager.CompleteSettings[0] as MetadataCollection : null;
            if (jobSettings != null && jobSettings["delivery-info"].Count > 0)
            {
                MetadataCollection deliveryInfo = (MetadataCollection)jobSettings["delivery-info"][0];
                if (_transferMethod != null)
                {
                    _transferMethod.SetDeliveryInfo(deliveryInfo);
                }
                if (deliveryInfo["file-name"].Count > 0 && deliveryInfo["file-name"][0] is MetadataString)
                {
                    _fileName = ((MetadataString)deliveryInfo["file-name"][0]).StringValue;
                }
            }
            this.MfpService.SetJobElements(_wsJobId, OsaConverter.GetMfpXmlDocSetType(_settingsManager.CompleteSettings), ref OsaInterface.Version);
        }
        this.MfpService.ExecuteJob(_wsJobId, ref OsaInterface.Version);
        _status.StatusEx = JobStatusEnum.Executed;
    }

    public virtual void Cancel()
    {
        if (_wsJobId == null)
        {
            throw new OsaJobException(this, Resource.ResourceManager["Exception.Job.Invalid"]);
        }
        this.MfpService.CancelJob(_wsJobId, ref OsaInterface.Version);
        _status.StatusEx = JobStatusEnum.Canceled;
    }

    /// <summary>
    /// Subscribes the application's event manager to a device event for the job; the device
    /// reports both document events through its scan-completed event.
    /// </summary>
    protected void Subscribe(EventEnum eventId)
    {
        this.MfpService.Subscribe(null, E_EVENT_ID_TYPE.SCAN_JOB_COMPLETED, GetEventAccessPoint(), true, ref OsaInterface.Version);
        _subscriptions.Add(eventId);
    }

    protected void UnSubscribe(EventEnum eventId)
    {
        _subscriptions.Remove(eventId);
        if (!_subscriptions.Contains(EventEnum.IppEventEventDocumentEnd) && !_subscriptions.Contains(EventEnum.IppEventEventDocumentConsumed))
        {
            this.MfpService.Subscribe(null, E_EVENT_ID_TYPE.SCAN_JOB_COMPLETED, GetEventAccessPoint(), false, ref OsaInterface.Version);
        }
    }

    /// <summary>
    /// Ends every device subscription the job made.
    /// </summary>
    protected internal void RemoveJobSubscriptions()
    {
        while (_subscriptions.Count > 0)
        {
            this.UnSubscribe(_subscriptions[0]);
        }
    }

    private ACCESS_POINT_TYPE GetEventAccessPoint()
    {
        ACCESS_POINT_TYPE accessPoint = new ACCESS_POINT_TYPE();
        accessPoint.URLType = _configSettings.UseSSL ? E_ADDRESSPOINT_TYPE.HTTPS : E_ADDRESSPOINT_TYPE.HTTP;
        accessPoint.Value = _configSettings.EventManagerUrl;
        return accessPoint;
    }

    /// <summary>
    /// The settings a device allows for a kind of job, asked of the device once and then kept for
    /// the device's cache timeout.
    /// </summary>
    protected static MetadataCollection GetAllowedSettingsFromCache(OsaDevice device, MfpJobEnum jobType)
    {
        string key = "Osa.AllowedSettings:" + device.DeviceId + ":" + jobType;
        MetadataCollection settings = HttpRuntime.Cache[key] as MetadataCollection;
        if (settings == null)
        {
            ARG_SETTABLE_TYPE arg = new ARG_SETTABLE_TYPE();
            arg.Item = OsaConverter.GetMfpJobType(jobType);
            XML_DOC_DSC_TYPE dsc = OsaInterface.CreateMfpService(device, device.ReadOnlyCredentials).GetJobSettableElements(arg, ref OsaInterface.Version);
            settings = OsaConverter.CreateMetadata(dsc);
            int minutes = device.ConfigSettings == null ? 1440 : device.ConfigSettings.CacheTimeout;
            HttpRuntime.Cache.Insert(key, settings, null, DateTime.Now.AddMinutes(minutes), Cache.NoSlidingExpiration);
        }
        return settings;
    }

    protected internal virtual void OnStarted(OsaJobStartEventArgs e)
    {
        Raise("Started", e);
    }

    protected internal virtual void OnExecuted(OsaJobEventArgs e)
    {
        Raise("Executed", e);
    }

    /// <summary>
    /// Marks the job completed, takes its document's name from the results and raises Completed.
    /// </summary>
    protected internal virtual void OnCompleted(OsaJobCompleteEventArgs e)
    {
        _status.StatusEx = JobStatusEnum.Completed;
        OsaScanJobResults scanResults = e.JobResults as OsaScanJobResults;
        if (scanResults != null && !string.IsNullOrEmpty(scanResults.FileName))
        {
            _fileName = scanResults.FileName;
        }
        Raise("Completed", e);
    }

    protected internal virtual void OnClosed(OsaJobEventArgs e)
    {
        Raise("Closed", e);
    }

    protected internal virtual void OnCanceled(OsaJobEventArgs e)
    {
        Raise("Canceled", e);
    }

    private void Raise<T>(string name, T e) where T : EventArgs
    {
        log.Info(name + ": " + this.ToString());
        EventHandler<T> handler = (EventHandler<T>)_EventTable[name];
        if (handler != null)
        {
            handler(this, e);
        }
    }
    #endregion

    public override string ToString()
    {
        return base.ToString() + " (job-id=" + JobId + ", type=" + _jobType + ", status=" + _status.Status
            + ", device-id=" + (_device == null ? null : _device.DeviceId)
            + ", ui-session-id=" + (_session == null ? null : _session.UISessionId) + ")";
    }
}

/// <summary>
/// A job's status: read by all, set by the part.
/// </summary>
public class OsaJobStatus
{
    private JobStatusEnum _status = JobStatusEnum.Created;

    public JobStatusEnum Status
    {
        get { return _status; }
    }

    internal JobStatusEnum StatusEx
    {
        set { _status = value; }
    }
}
}
