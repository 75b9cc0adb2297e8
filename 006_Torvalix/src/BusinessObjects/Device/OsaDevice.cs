// The exceptions of this folder name the device TorvalixDevice: one class serves both names.
global using TorvalixDevice = Torvalix.BusinessObjects.Device.OsaDevice;

namespace Torvalix.BusinessObjects.Device
{
    using System;
    using System.ComponentModel;
    using System.Reflection;

    using log4net;

    using Torvalix.BusinessObjects.Common;
    using Torvalix.BusinessObjects.Event;
    using Torvalix.BusinessObjects.Service.MfpService;
    using Torvalix.WebServices.MFPService;

    /// <summary>
    /// A device (MFP): what it told of itself, its access-control list and allowance, the session
    /// of the user at its panel, and the handlers of its events, kept in its event table.
    /// </summary>
    public class OsaDevice
    {
        /// <summary>
        /// Used only by Raise, and only when Info logging is on.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Set once, by a constructor. It is empty for a device known only by its address, and
        /// OsaDeviceManager then matches it by NetworkAddress instead.
        /// </summary>
        private string _deviceId;
        private string _networkAddress;
        private string _serialNumber;
        private string _modelName;
        private string _macAddress;
        private string _location;
        private OsaConfigurations _configSettings;
        private OsaSessionState _session;
        /// <summary>
        /// SetAcl and SetAllowance keep the object they are given, so later changes the caller
        /// makes to it show here. GetAcl and GetAllowance hand out copies, so changes made to a
        /// returned copy never reach the device.
        /// </summary>
        private OsaAcl _acl;
        private OsaAllowance _allowance;
        /// <summary>
        /// These are the credentials both RefreshDeviceInfo and ShowStatusScreen pass when creating
        /// the service that calls the device.
        /// </summary>
        private OsaCredentials _credentials;
        /// <summary>
        /// Handlers are kept by event name. Adding several handlers under one name combines them
        /// into one delegate.
        /// </summary>
        private EventHandlerList _eventTable = new EventHandlerList();

        /// <summary>
        /// The device starts with an empty id, the case OsaDeviceManager treats as known only by
        /// its address.
        /// </summary>
        public OsaDevice(OsaConfigurations configSettings)
            : this(string.Empty, configSettings)
        {
        }

        public OsaDevice(string deviceId, OsaConfigurations configSettings)
        {
            _deviceId = deviceId;
            _configSettings = configSettings;
        }

        #region Properties
        public string DeviceId
        {
            get { return _deviceId; }
        }

        public string NetworkAddress
        {
            get { return _networkAddress; }
            set { _networkAddress = value; }
        }

        public string SerialNumber
        {
            get { return _serialNumber; }
            set { _serialNumber = value; }
        }

        public string ModelName
        {
            get { return _modelName; }
            set { _modelName = value; }
        }

        public string MACAddress
        {
            get { return _macAddress; }
            set { _macAddress = value; }
        }

        public string Location
        {
            get { return _location; }
            set { _location = value; }
        }

        public OsaConfigurations ConfigSettings
        {
            get { return _configSettings; }
            set { _configSettings = value; }
        }

        /// <summary>
        /// Gets the session of the user at the device's panel, or null.
        /// </summary>
        public OsaSessionState OsaSession
        {
            get { return _session; }
        }

        internal OsaCredentials ReadOnlyCredentials
        {
            get { return _credentials; }
        }
        #endregion

        #region Methods
        public void SetDeviceSession(OsaSessionState session)
        {
            _session = session;
        }

        public void SetAcl(OsaAcl acl)
        {
            _acl = acl;
        }

        /// <summary>
        /// A copy of the device's access-control list, or null before the device said Hello.
        /// </summary>
        public OsaAcl GetAcl()
        {
            // The copy gets its own sorted list of entries, so setting an entry on it leaves the
            // device's list unchanged.
            return _acl == null ? null : new OsaAcl(_acl);
        }

        public void SetAllowance(OsaAllowance allowance)
        {
            _allowance = allowance;
        }

        /// <summary>
        /// A copy of the device's allowance, or null before the device said Hello.
        /// </summary>
        public OsaAllowance GetAllowance()
        {
            // Each feature and its table of limits is created anew. Setting a limit on the copy
            // therefore changes nothing in the device's allowance.
            return _allowance == null ? null : new OsaAllowance(_allowance);
        }

        /// <summary>
        /// Keeps the credentials the device gave for calling it back.
        /// </summary>
        public void SetReadOnlyCredentials(OsaCredentials credentials)
        {
            _credentials = credentials;
        }

        /// <summary>
        /// Drops every handler of the device's events.
        /// </summary>
        public void ClearEventTable()
        {
            // The disposed list is replaced at once, so the event accessors have a table to add to
            // and remove from after the clear.
            _eventTable.Dispose();
            _eventTable = new EventHandlerList();
        }

        /// <summary>
        /// Reads the device's details from the device (at its MfpUrl).
        /// </summary>
        public void RefreshDeviceInfo()
        {
            DEVICE_SETTING_TYPE setting;
            // Version is passed by reference, so the call can change the shared
            // OsaInterface.Version that later calls send. Only the returned info updates this
            // device; the settings that come back are not used.
            DEVICE_INFO_TYPE info = OsaInterface.CreateMfpService(this, _credentials).GetDeviceSettings(ref OsaInterface.Version, out setting);
            Osa.OsaConverter.UpdateDeviceInfo(this, info);
        }

        /// <summary>
        /// Shows a page on the device's panel to the user of a UI session.
        /// </summary>
        public void ShowStatusScreen(string url, string uiSessionId)
        {
            OsaInterface.CreateMfpService(this, _credentials).ShowScreen(url, uiSessionId, ref OsaInterface.Version);
        }
        #endregion

        #region Events
        /// <summary>
        /// Each add and remove accessor keys the table by the same string that its On method passes
        /// to Raise. If the two names differed, the handlers would be stored but never called.
        /// </summary>
        public event EventHandler<OsaJobStartEventArgs> JobStarted { add { _eventTable.AddHandler("JobStarted", value); } remove { _eventTable.RemoveHandler("JobStarted", value); } }
        public event EventHandler<OsaJobEventArgs> JobExecuted { add { _eventTable.AddHandler("JobExecuted", value); } remove { _eventTable.RemoveHandler("JobExecuted", value); } }
        public event EventHandler<OsaJobCompleteEventArgs> JobCompleted { add { _eventTable.AddHandler("JobCompleted", value); } remove { _eventTable.RemoveHandler("JobCompleted", value); } }
        public event EventHandler<OsaJobEventArgs> JobClosed { add { _eventTable.AddHandler("JobClosed", value); } remove { _eventTable.RemoveHandler("JobClosed", value); } }
        public event EventHandler<OsaJobEventArgs> JobCanceled { add { _eventTable.AddHandler("JobCanceled", value); } remove { _eventTable.RemoveHandler("JobCanceled", value); } }
        public event EventHandler<OsaJobEventArgs> JobCreated { add { _eventTable.AddHandler("JobCreated", value); } remove { _eventTable.RemoveHandler("JobCreated", value); } }
        public event EventHandler<OsaHKeyPressEventArgs> HKeyPressed { add { _eventTable.AddHandler("HKeyPressed", value); } remove { _eventTable.RemoveHandler("HKeyPressed", value); } }
        public event EventHandler<OsaSystemErrorEventArgs> SystemError { add { _eventTable.AddHandler("SystemError", value); } remove { _eventTable.RemoveHandler("SystemError", value); } }
        public event EventHandler<OsaLogoutEventArgs> Logout { add { _eventTable.AddHandler("Logout", value); } remove { _eventTable.RemoveHandler("Logout", value); } }
        public event EventHandler<OsaEventArgs> Exit { add { _eventTable.AddHandler("Exit", value); } remove { _eventTable.RemoveHandler("Exit", value); } }

        /// <summary>
        /// Other classes of the assembly call these to raise the events, and a subclass can
        /// override them to change what raising does.
        /// </summary>
        protected internal virtual void OnJobStarted(OsaJobStartEventArgs e) { Raise("JobStarted", e); }
        protected internal virtual void OnJobExecuted(OsaJobEventArgs e) { Raise("JobExecuted", e); }
        protected internal virtual void OnJobCompleted(OsaJobCompleteEventArgs e) { Raise("JobCompleted", e); }
        protected internal virtual void OnJobClosed(OsaJobEventArgs e) { Raise("JobClosed", e); }
        protected internal virtual void OnJobCanceled(OsaJobEventArgs e) { Raise("JobCanceled", e); }
        protected internal virtual void OnJobCreated(OsaJobEventArgs e) { Raise("JobCreated", e); }
        protected internal virtual void OnHKeyPressed(OsaHKeyPressEventArgs e) { Raise("HKeyPressed", e); }
        protected internal virtual void OnSystemError(OsaSystemErrorEventArgs e) { Raise("SystemError", e); }
        protected internal virtual void OnLogout(OsaLogoutEventArgs e) { Raise("Logout", e); }
        protected internal virtual void OnExit(OsaEventArgs e) { Raise("Exit", e); }

        private void Raise<T>(string name, T e) where T : EventArgs
        {
            // Checking the level first avoids building the message when Info logging is off.
            if (log.IsInfoEnabled)
            {
                OsaEventArgs args = e as OsaEventArgs;
                // The job is named only when the arguments are OsaEventArgs that carry JobInfo;
                // other arguments give just the event and the device.
                log.Info(name + " on " + this.ToString() + (args != null && args.JobInfo != null ? " for " + args.JobInfo.ToString() : string.Empty));
            }
            // The table hands back a plain Delegate. The cast holds because each name is added to
            // only through its event's accessors, which take EventHandler<T> for the matching T.
            EventHandler<T> handler = (EventHandler<T>)_eventTable[name];
            if (handler != null)
            {
                // The device itself is the sender, so a handler can tell which device raised the
                // event.
                handler(this, e);
            }
        }
        #endregion

        /// <summary>
        /// The log messages of Raise and OsaDeviceManager use this text. Without a session, or for
        /// an id-less device, the field after the equals sign is left empty, because concatenating
        /// null adds nothing.
        /// </summary>
        public override string ToString()
        {
            return base.ToString() + " (device-id=" + _deviceId + ", network-address=" + _networkAddress + ", model=" + _modelName
                + ", serial-number=" + _serialNumber + ", ui-session-id=" + (_session == null ? null : _session.UISessionId) + ")";
        }
    }

    /// <summary>
    /// Why a device's Hello is raised: the device started, or the application did.
    /// </summary>
    public enum HelloReason
    {
        ApplicationRestart,
        DeviceRestart,
    }

    /// <summary>
    /// A failure to save a device.
    /// </summary>
    [Serializable]
    public class TorvalixDeviceException : ApplicationException
    {
        /// <summary>
        /// The device is not carried through serialization. An exception rebuilt by the
        /// serialization constructor therefore has a null Device.
        /// </summary>
        [NonSerialized]
        private TorvalixDevice _device;

        public TorvalixDeviceException(TorvalixDevice device, string message)
            : base(message)
        {
            _device = device;
        }

        public TorvalixDeviceException(TorvalixDevice device, string message, Exception ex)
            : base(message, ex)
        {
            _device = device;
        }

        public TorvalixDeviceException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
            : base(info, context) { }

        public TorvalixDevice Device
        {
            get { return _device; }
        }
    }
}
