namespace Torvalix.BusinessObjects.Account
{
	using System;
	using System.Collections.Specialized;
	using System.Reflection;
	using System.Web.Compilation;

	using log4net;

	using Torvalix.BusinessObjects.Common;
	using Torvalix.BusinessObjects.Event;
	using Torvalix.BusinessObjects.Job;

	/// <summary>
	/// The application's accounts, as its accounting service keeps them.
	/// </summary>
	public interface IAccountingService
	{
		/// <summary>
		/// Whether the credentials are those of a valid account.
		/// </summary>
		bool Validate(OsaCredentials credentials);

		/// <summary>
		/// The properties of an account (e.g. login-name, display-name, email-address); null for
		/// no such account.
		/// </summary>
		void GetAccountInfo(string accountId, out NameValueCollection metadata);

		/// <summary>
		/// Narrows a device's access-control list to what an account may do.
		/// </summary>
		void GetAcl(string accountId, string deviceId, OsaAcl acl);

		/// <summary>
		/// Sets an account's limits into the limits of the features a job uses.
		/// </summary>
		void GetLimits(string accountId, OsaJobSettings settings, OsaLimitsFeature[] features);
	}

	/// <summary>
	/// Finds accounts through the accounting service the osaConfigurations section names
	/// (accountingService="type name"), and passes devices' events on to them.
	/// </summary>
	public class OsaAccountManager
	{
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		private static readonly OsaAccountManager _manager = new OsaAccountManager();

		private IAccountingService _accountingService;
		private bool _loaded;

		private OsaAccountManager()
		{
		}

		public static OsaAccountManager GetManager()
		{
			return _manager;
		}

		/// <summary>
		/// Raised when a device said Hello.
		/// </summary>
		public event EventHandler<OsaHelloEventArgs> Hello;

		/// <summary>
		/// Raised for each event of a device that concerns an account; the sender is the account.
		/// </summary>
		public event EventHandler GenericEvent;

		/// <summary>
		/// Gets the configured accounting service, or null when none is configured.
		/// </summary>
		public IAccountingService AccountingService
		{
			get
			{
				lock (this)
				{
					if (!_loaded)
					{
						OsaConfigurations config = OsaConfigurations.GetOsaConfigurations();
						if (config != null && config.AccountingServiceType.Length > 0)
						{
							_accountingService = (IAccountingService)Activator.CreateInstance(BuildManager.GetType(config.AccountingServiceType, true));
						}
						_loaded = true;
					}
					return _accountingService;
				}
			}
		}

		public OsaAccount GetAccount(string accountId)
		{
			return GetAccount(accountId, null);
		}

		/// <summary>
		/// The account with an id, with the credentials it was given (or only its id), or null when
		/// the accounting service has no such account.
		/// </summary>
		public OsaAccount GetAccount(string accountId, OsaCredentials credentials)
		{
			IAccountingService service = this.AccountingService;
			if (service == null)
			{
				return null;
			}
			NameValueCollection metadata;
			service.GetAccountInfo(accountId, out metadata);
			if (metadata == null)
			{
				return null;
			}
			return new OsaAccount(credentials ?? new OsaCredentials(accountId, null), service);
		}

		public void OnHello(OsaHelloEventArgs e)
		{
			EventHandler<OsaHelloEventArgs> handler = Hello;
			if (handler != null)
			{
				handler(this, e);
			}
		}

		internal void OnGenericEvent(OsaAccount account, EventArgs e)
		{
			log.Info((e == null ? "Event" : e.GetType().Name) + " for account " + account.Credentials.AccountId);
			EventHandler handler = GenericEvent;
			if (handler != null)
			{
				handler(account, e);
			}
		}
	}

	/// <summary>
	/// An account: its access-control list and limits come from the accounting service.
	/// </summary>
	public class OsaAccount
	{
		private OsaCredentials _credentials;
		private IAccountingService _service;

		internal OsaAccount(OsaCredentials credentials, IAccountingService service)
		{
			_credentials = credentials;
			_service = service;
		}

		public OsaCredentials Credentials
		{
			get { return _credentials; }
		}

		/// <summary>
		/// Narrows a device's access-control list to the account's.
		/// </summary>
		public void GetAcl(string deviceId, OsaAcl acl)
		{
			_service.GetAcl(_credentials.AccountId, deviceId, acl);
		}

		/// <summary>
		/// Sets the account's limits into the features a job uses.
		/// </summary>
		public void GetAllowance(OsaJob job, OsaJobSettings settings, OsaLimitsFeature[] features)
		{
			_service.GetLimits(_credentials.AccountId, settings, features);
		}

		public void OnGenericEvent(EventArgs e)
		{
			OsaAccountManager.GetManager().OnGenericEvent(this, e);
		}
	}
}
