namespace Torvalix.BusinessObjects.TransferService
{
	using System;

	using Torvalix.BusinessObjects.Configuration;

	/// <summary>
	/// The receiving end of a transfer: where the files a device sends are found.
	/// </summary>
	public abstract class TransferServiceBase
	{
		private Service _config;

		protected TransferServiceBase(Service config)
		{
			_config = config;
		}

		protected internal Service Config
		{
			get { return _config; }
		}

		/// <summary>
		/// Gets the folder the transferred files are in; throws OsaTransferServiceException when it
		/// can't be found.
		/// </summary>
		public abstract string PathToFile { get; }

		/// <summary>
		/// Makes the service of the class a configured service names; null for no service.
		/// </summary>
		public static TransferServiceBase CreateService(Service config)
		{
			if (config == null)
			{
				return null;
			}
			Type type = Type.GetType(config.Type, false);
			if (type == null || !typeof(TransferServiceBase).IsAssignableFrom(type))
			{
				throw new OsaTransferServiceException(Resource.ResourceManager.FormatMessage("Exception.TransferService.InvalidType", config.Id, config.Type));
			}
			return (TransferServiceBase)Activator.CreateInstance(type, config);
		}
	}

	/// <summary>
	/// An FTP server on this machine that devices deliver to (IIS's FTP service on Windows, any
	/// FTP server elsewhere).
	/// </summary>
	public class IISFtpScanService : TransferServiceBase
	{
		public IISFtpScanService(Service config) : base(config)
		{
		}

		public override string PathToFile
		{
			get { return GetFtpRootPath(Config.Host, Config.User); }
		}

		/// <summary>
		/// The local root folder of an FTP user: the path of the transfer service configured for that
		/// host and user.
		/// </summary>
		public static string GetFtpRootPath(string host, string user)
		{
			OsaConfigurations config = OsaConfigurations.GetOsaConfigurations();
			if (config != null)
			{
				foreach (Service service in config.TransferServices)
				{
					if (service.Host == host && service.User == user && service.Path.Length > 0)
					{
						return service.Path;
					}
				}
			}
			throw new OsaTransferServiceException(Resource.ResourceManager.FormatMessage("Exception.TransferService.NoFtpRoot", host, user));
		}
	}

	[Serializable]
	public class OsaTransferServiceException : ApplicationException
	{
		public OsaTransferServiceException(string message)
			: base(message) { }

		protected OsaTransferServiceException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
			: base(info, context) { }
	}
}
