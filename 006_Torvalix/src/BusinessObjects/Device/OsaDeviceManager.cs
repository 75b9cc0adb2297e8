namespace Torvalix.BusinessObjects.Device
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Reflection;
    using System.Web;
    using System.Xml.Serialization;

    using log4net;

    using Torvalix.BusinessObjects.Event;
    using Torvalix.WebServices.MFPService;

    /// <summary>
    /// The devices the application knows. Devices that said Hello are saved in
    /// App_Data/OsaDevices.xml and loaded again when the application starts.
    /// </summary>
    public class OsaDeviceManager
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private static readonly OsaDeviceManager _manager = new OsaDeviceManager();

        private List<OsaDevice> _devices = new List<OsaDevice>();
        private List<OsaDevice> _savedDevices = new List<OsaDevice>();

        private OsaDeviceManager()
        {
        }

        /// <summary>
        /// Raised when a device said Hello, or was loaded again as the application started; the
        /// sender is the application.
        /// </summary>
        public static event EventHandler<OsaHelloEventArgs> Hello;

        public static OsaDeviceManager GetManager()
        {
            return _manager;
        }

        /// <summary>
        /// Gets a copy of the list of devices.
        /// </summary>
        public ICollection<OsaDevice> Devices
        {
            get
            {
                lock (_devices)
                {
                    return _devices.ToArray();
                }
            }
        }

        public OsaDevice GetDeviceById(string deviceId)
        {
            if (string.IsNullOrEmpty(deviceId))
            {
                return null;
            }
            lock (_devices)
            {
                return _devices.Find(delegate(OsaDevice d) { return d.DeviceId == deviceId; });
            }
        }

        /// <summary>
        /// The device the current request comes from: the one its DeviceId parameter names, or
        /// else one with no id at the request's address; null when there is none.
        /// </summary>
        public OsaDevice GetCurrentDevice()
        {
            HttpContext context = HttpContext.Current;
            if (context == null)
            {
                return null;
            }
            string deviceId = context.Request.Params["DeviceId"];
            if (!string.IsNullOrEmpty(deviceId))
            {
                return GetDeviceById(deviceId.Split(',')[0]);
            }
            string remoteAddress = Utils.GetIPAddressFromServerVariables("REMOTE_ADDR");
            lock (_devices)
            {
                return _devices.Find(delegate(OsaDevice d) { return d.DeviceId.Length == 0 && d.NetworkAddress == remoteAddress; });
            }
        }

        /// <summary>
        /// Registers a device in place of one with its id (or, without an id, its address). A
        /// temporary registration (a device known only from its requests) leaves a registered
        /// device as it is and is not saved; any other is saved.
        /// </summary>
        public void RegisterDevice(OsaDevice device, bool temporary)
        {
            lock (_devices)
            {
                int index = _devices.FindIndex(delegate(OsaDevice d)
                {
                    return device.DeviceId.Length > 0 ? d.DeviceId == device.DeviceId : (d.DeviceId.Length == 0 && d.NetworkAddress == device.NetworkAddress);
                });
                if (index >= 0 && temporary)
                {
                    return;
                }
                if (index >= 0)
                {
                    _devices[index] = device;
                }
                else
                {
                    _devices.Add(device);
                    log.Info("Registered " + device.ToString());
                }
                if (!temporary)
                {
                    _savedDevices.RemoveAll(delegate(OsaDevice d) { return d.DeviceId == device.DeviceId; });
                    _savedDevices.Add(device);
                    Save(_savedDevices);
                }
            }
        }

        /// <summary>
        /// Registers the devices saved by an earlier run of the application.
        /// </summary>
        public static void LoadDevices()
        {
            string path = GetFileName();
            if (path == null || !File.Exists(path))
            {
                return;
            }
            DEVICE_INFO_TYPE[] infos;
            using (FileStream stream = File.OpenRead(path))
            {
                infos = (DEVICE_INFO_TYPE[])new XmlSerializer(typeof(DEVICE_INFO_TYPE[])).Deserialize(stream);
            }
            lock (_manager._devices)
            {
                foreach (DEVICE_INFO_TYPE info in infos)
                {
                    OsaDevice device = new OsaDevice(info.uuid, OsaConfigurations.GetOsaConfigurations());
                    Osa.OsaConverter.UpdateDeviceInfo(device, info);
                    _manager._devices.Add(device);
                    _manager._savedDevices.Add(device);
                }
            }
            log.Info("Loaded " + infos.Length + " devices from " + path);
        }

        /// <summary>
        /// Raises Hello for a device.
        /// </summary>
        public static void RaiseHello(OsaDevice device, HelloReason reason, HttpApplication app)
        {
            log.Info("Hello (" + reason + ") from " + device.ToString());
            EventHandler<OsaHelloEventArgs> handler = Hello;
            if (handler != null)
            {
                handler(app, new OsaHelloEventArgs(device, device.GetAcl(), device.GetAllowance(), null, null, null, reason));
            }
        }

        private static string GetFileName()
        {
            string root = HttpRuntime.AppDomainAppPath;
            return root == null ? null : Path.Combine(Path.Combine(root, "App_Data"), "OsaDevices.xml");
        }

        private static void Save(List<OsaDevice> devices)
        {
            string path = GetFileName();
            if (path == null)
            {
                return;
            }
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            DEVICE_INFO_TYPE[] infos = devices.ConvertAll<DEVICE_INFO_TYPE>(Osa.OsaConverter.GetMfpDeviceInfoType).ToArray();
            using (FileStream stream = File.Create(path))
            {
                new XmlSerializer(typeof(DEVICE_INFO_TYPE[])).Serialize(stream, infos);
            }
        }
    }
}
