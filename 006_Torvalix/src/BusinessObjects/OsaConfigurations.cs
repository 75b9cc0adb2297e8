namespace Torvalix.BusinessObjects
{
	using System;
	using System.Configuration;

	using Torvalix.BusinessObjects.Configuration;

	/// <summary>
	/// An OSA application's settings, read from the osaConfigurations section:
	/// <code>
	/// &lt;osaConfigurations mfpUrl="" eventManagerUrl="" cacheTimeout="1440" useSSL="false"
	///     closeSessionOnDeviceLogout="true" multiPageScanPromptPage="" frontBackScanPromptPage=""
	///     scanService="id of a transfer service" accountingService="type of an IAccountingService"&gt;
	///   &lt;scanMethod id="FTP|HTTPPUT|SMB"/&gt;
	///   &lt;transferServices&gt;&lt;Service id="" type="" host="" user="" password="" path=""/&gt;&lt;/transferServices&gt;
	/// &lt;/osaConfigurations&gt;
	/// </code>
	/// Each device and session holds its own copy.
	/// </summary>
	public class OsaConfigurations : ConfigurationSection, ICloneable
	{
		public OsaConfigurations()
		{
		}

		/// <param name="cacheTimeout">Minutes a device's allowed job settings are kept.</param>
		public OsaConfigurations(string mfpUrl, string eventManagerUrl, int cacheTimeout, bool useSSL, bool closeSessionOnDeviceLogout, string multiPageScanPromptPage, string frontBackScanPromptPage)
		{
			this["mfpUrl"] = mfpUrl;
			this["eventManagerUrl"] = eventManagerUrl;
			this["cacheTimeout"] = cacheTimeout;
			this["useSSL"] = useSSL;
			this["closeSessionOnDeviceLogout"] = closeSessionOnDeviceLogout;
			this["multiPageScanPromptPage"] = multiPageScanPromptPage;
			this["frontBackScanPromptPage"] = frontBackScanPromptPage;
		}

		/// <summary>
		/// A copy of the configured section, or null when the configuration has none.
		/// </summary>
		public static OsaConfigurations GetOsaConfigurations()
		{
			OsaConfigurations section = ConfigurationManager.GetSection("osaConfigurations") as OsaConfigurations;
			return section == null ? null : (OsaConfigurations)section.Clone();
		}

		public object Clone()
		{
			OsaConfigurations copy = new OsaConfigurations(MfpUrl, EventManagerUrl, CacheTimeout, UseSSL, CloseSessionOnDeviceLogout, MultiPageScanPromptPage, FrontBackScanPromptPage);
			copy["scanService"] = this["scanService"];
			copy["accountingService"] = this["accountingService"];
			copy["scanMethod"] = new Configuration.Service(ScanMethod);
			copy["transferServices"] = new TransferServices(TransferServices);
			return copy;
		}

		[ConfigurationProperty("mfpUrl", DefaultValue = "")]
		public string MfpUrl
		{
			get { return (string)this["mfpUrl"]; }
			set { this["mfpUrl"] = value; }
		}

		[ConfigurationProperty("eventManagerUrl", DefaultValue = "")]
		public string EventManagerUrl
		{
			get { return (string)this["eventManagerUrl"]; }
			set { this["eventManagerUrl"] = value; }
		}

		[ConfigurationProperty("cacheTimeout", DefaultValue = 1440)]
		public int CacheTimeout
		{
			get { return (int)this["cacheTimeout"]; }
		}

		[ConfigurationProperty("useSSL", DefaultValue = false)]
		public bool UseSSL
		{
			get { return (bool)this["useSSL"]; }
		}

		[ConfigurationProperty("closeSessionOnDeviceLogout", DefaultValue = false)]
		public bool CloseSessionOnDeviceLogout
		{
			get { return (bool)this["closeSessionOnDeviceLogout"]; }
		}

		[ConfigurationProperty("multiPageScanPromptPage", DefaultValue = "")]
		public string MultiPageScanPromptPage
		{
			get { return (string)this["multiPageScanPromptPage"]; }
		}

		[ConfigurationProperty("frontBackScanPromptPage", DefaultValue = "")]
		public string FrontBackScanPromptPage
		{
			get { return (string)this["frontBackScanPromptPage"]; }
		}

		/// <summary>
		/// Gets the transfer method scans use (its Id: FTP, HTTPPUT or SMB).
		/// </summary>
		[ConfigurationProperty("scanMethod")]
		public Configuration.Service ScanMethod
		{
			get { return (Configuration.Service)this["scanMethod"]; }
		}

		/// <summary>
		/// Gets the transfer service scans are delivered to, or null when none is named.
		/// </summary>
		public Configuration.Service ScanService
		{
			get { return TransferServices[ScanServiceId]; }
		}

		[ConfigurationProperty("scanService", DefaultValue = "")]
		private string ScanServiceId
		{
			get { return (string)this["scanService"]; }
		}

		[ConfigurationProperty("accountingService", DefaultValue = "")]
		internal string AccountingServiceType
		{
			get { return (string)this["accountingService"]; }
		}

		[ConfigurationProperty("transferServices")]
		public TransferServices TransferServices
		{
			get { return (TransferServices)this["transferServices"]; }
		}
	}
}
