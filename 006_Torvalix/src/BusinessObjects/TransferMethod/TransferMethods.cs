namespace Torvalix.BusinessObjects.TransferMethod
{
	using System;
	using System.Collections.Generic;

	using Osa.Components.Metadata;

	using Torvalix.BusinessObjects.TransferService;

	/// <summary>
	/// How a device delivers a job's document: the protocol and destination written into the job's
	/// delivery-info, towards the transfer service that receives it.
	/// </summary>
	public abstract class TransferMethodBase
	{
		private TransferServiceBase _service;

		public TransferServiceBase Service
		{
			get { return _service; }
			set { _service = value; }
		}

		/// <summary>
		/// Gets the transfer-protocol value of the method.
		/// </summary>
		protected abstract string Protocol { get; }

		/// <summary>
		/// Writes the method into a job's delivery-info; entries the device does not offer are left out.
		/// </summary>
		internal virtual void SetDeliveryInfo(MetadataCollection deliveryInfo)
		{
			Set(deliveryInfo, Protocol, "transfer-protocol");
		}

		/// <summary>
		/// Sets the string entry at a path of sys-names below a collection, if the device offers it.
		/// </summary>
		protected static void Set(MetadataCollection collection, string value, params string[] path)
		{
			for (int i = 0; i < path.Length && collection != null; i++)
			{
				List<MetadataBase> items = collection[path[i]];
				if (items.Count == 0)
				{
					return;
				}
				if (i == path.Length - 1)
				{
					MetadataString item = items[0] as MetadataString;
					if (item != null && value != null)
					{
						item.StringValue = value;
					}
				}
				collection = items[0] as MetadataCollection;
			}
		}
	}

	/// <summary>
	/// Delivery to an FTP server, as the user of the configured transfer service.
	/// </summary>
	public class FtpScan : TransferMethodBase
	{
		protected override string Protocol
		{
			get { return "FTP"; }
		}

		internal override void SetDeliveryInfo(MetadataCollection deliveryInfo)
		{
			base.SetDeliveryInfo(deliveryInfo);
			if (Service != null)
			{
				Set(deliveryInfo, Service.Config.Host, "ftp-destination", "delivery-access-point");
				Set(deliveryInfo, Service.Config.User, "ftp-destination", "Security", "UsernameToken", "user-name");
				Set(deliveryInfo, Service.Config.Password, "ftp-destination", "Security", "UsernameToken", "password");
			}
		}
	}

	/// <summary>
	/// Delivery by HTTP PUT.
	/// </summary>
	public class HttpScan : TransferMethodBase
	{
		protected override string Protocol
		{
			get { return "HTTP"; }
		}
	}

	/// <summary>
	/// Delivery to an SMB share.
	/// </summary>
	public class SmbScan : TransferMethodBase
	{
		protected override string Protocol
		{
			get { return "SMB"; }
		}
	}
}
