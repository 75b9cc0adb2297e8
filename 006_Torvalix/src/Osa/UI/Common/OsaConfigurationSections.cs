namespace Osa.UI.Common
{
	using System;
	using System.Collections.Generic;
	using System.Configuration;

	using Osa.UI.Common.ErrorIO;

	/// <summary>
	/// How the error page is reached after an error was stored: a redirect, a Server.Transfer, or
	/// ASP.NET's own customErrors location.
	/// </summary>
	public enum BranchMethodEnum
	{
		RESPONSE,
		TRANSFER,
		LOCATION,
	}

	/// <summary>
	/// Reads the OSA web application's sections from the configuration file.
	/// </summary>
	public static class DOMConfigurator
	{
		/// <summary>
		/// The osaErrors section, or its defaults (nothing logged, mailed or stored) when the file has none.
		/// </summary>
		public static OsaErrorConfigurations GetOsaErrorConfigurations()
		{
			OsaErrorConfigurations config = ConfigurationManager.GetSection("osaErrors") as OsaErrorConfigurations;
			return config ?? new OsaErrorConfigurations();
		}
	}

	/// <summary>
	/// &lt;osaErrors logging="" storageMethod="" errorPage="" branchMethod=""&gt;&lt;email allow="" smtpHost="" from="" to="" subject=""/&gt;&lt;/osaErrors&gt;
	/// </summary>
	public class OsaErrorConfigurations : ConfigurationSection
	{
		[ConfigurationProperty("logging", DefaultValue = false)]
		public bool Logging
		{
			get { return (bool)this["logging"]; }
		}

		[ConfigurationProperty("email")]
		public OsaEmailConfiguration EmailConfig
		{
			get { return (OsaEmailConfiguration)this["email"]; }
		}

		[ConfigurationProperty("storageMethod", DefaultValue = StorageMethodEnum.DISABLED)]
		public StorageMethodEnum StorageMethod
		{
			get { return (StorageMethodEnum)this["storageMethod"]; }
		}

		[ConfigurationProperty("errorPage", DefaultValue = "")]
		public string ErrorPage
		{
			get { return (string)this["errorPage"]; }
		}

		[ConfigurationProperty("branchMethod", DefaultValue = BranchMethodEnum.RESPONSE)]
		public BranchMethodEnum BranchMethod
		{
			get { return (BranchMethodEnum)this["branchMethod"]; }
		}
	}

	/// <summary>
	/// Where errors are mailed to.
	/// </summary>
	public class OsaEmailConfiguration : ConfigurationElement
	{
		[ConfigurationProperty("allow", DefaultValue = false)]
		public bool Allow
		{
			get { return (bool)this["allow"]; }
		}

		[ConfigurationProperty("smtpHost", DefaultValue = "")]
		public string SMTPHost
		{
			get { return (string)this["smtpHost"]; }
		}

		[ConfigurationProperty("from", DefaultValue = "")]
		public string EmailFrom
		{
			get { return (string)this["from"]; }
		}

		[ConfigurationProperty("to", DefaultValue = "")]
		public string EmailTo
		{
			get { return (string)this["to"]; }
		}

		[ConfigurationProperty("subject", DefaultValue = "")]
		public string EmailSubject
		{
			get { return (string)this["subject"]; }
		}
	}

	/// <summary>
	/// &lt;osaSessionExpiration enabled="" pageUrl=""/&gt;: the page a timed-out session is sent to.
	/// </summary>
	public class OsaSessionExpirationConfig : ConfigurationSection
	{
		public static OsaSessionExpirationConfig GetConfig()
		{
			return ConfigurationManager.GetSection("osaSessionExpiration") as OsaSessionExpirationConfig;
		}

		[ConfigurationProperty("enabled", DefaultValue = false)]
		public bool Enabled
		{
			get { return (bool)this["enabled"]; }
		}

		[ConfigurationProperty("pageUrl", DefaultValue = "")]
		public string PageUrl
		{
			get { return (string)this["pageUrl"]; }
		}
	}

	/// <summary>
	/// &lt;osaLocale supportedLanguages="en-US,ja-JP"/&gt;: the cultures a request may ask for; empty
	/// allows every one.
	/// </summary>
	public class OsaLocaleConfig : ConfigurationSection
	{
		public static OsaLocaleConfig CreateOsaLocaleConfigFromConfigFile()
		{
			return ConfigurationManager.GetSection("osaLocale") as OsaLocaleConfig;
		}

		[ConfigurationProperty("supportedLanguages", DefaultValue = "")]
		public string SupportedLanguages
		{
			get { return (string)this["supportedLanguages"]; }
		}
	}

	/// <summary>
	/// &lt;osaIgnoreUrls&gt;&lt;add url="OsaEventManager.asmx"/&gt;&lt;/osaIgnoreUrls&gt;: requests whose URL
	/// holds one of these parts are not bound to an OSA session.
	/// </summary>
	public class IgnoreURLsForOsaSession : ConfigurationSection
	{
		public static IgnoreURLsForOsaSession CreateOsaIgnoreURLCollectionFromFile()
		{
			IgnoreURLsForOsaSession config = ConfigurationManager.GetSection("osaIgnoreUrls") as IgnoreURLsForOsaSession;
			return config ?? new IgnoreURLsForOsaSession();
		}

		[ConfigurationProperty("", IsDefaultCollection = true)]
		public IgnoreUrlElements Urls
		{
			get { return (IgnoreUrlElements)this[""]; }
		}

		public IEnumerable<string> IgnoreUrlCollection
		{
			get
			{
				foreach (IgnoreUrlElement element in Urls)
				{
					yield return element.Url;
				}
			}
		}

		public class IgnoreUrlElements : ConfigurationElementCollection
		{
			protected override ConfigurationElement CreateNewElement()
			{
				return new IgnoreUrlElement();
			}

			protected override object GetElementKey(ConfigurationElement element)
			{
				return ((IgnoreUrlElement)element).Url;
			}
		}

		public class IgnoreUrlElement : ConfigurationElement
		{
			[ConfigurationProperty("url", IsRequired = true, IsKey = true)]
			public string Url
			{
				get { return (string)this["url"]; }
			}
		}
	}
}
