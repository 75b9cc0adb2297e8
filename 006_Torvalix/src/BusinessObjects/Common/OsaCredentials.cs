namespace Torvalix.BusinessObjects.Common
{
	using System;
	using System.Collections.Specialized;
	using System.Xml;

	using Torvalix.WebServices.MFPService;

	/// <summary>
	/// A user's account id and the properties the device sent with it (metadata elements
	/// &lt;property sys-name="name"&gt;value&lt;/property&gt;).
	/// </summary>
	public class OsaCredentials
	{
		private string _accountId;
		private XmlElement[] _metadata;
		private NameValueCollection _properties = new NameValueCollection();

		public OsaCredentials(string accountId, XmlElement[] metadata)
		{
			_accountId = accountId;
			_metadata = metadata;
			if (metadata != null)
			{
				foreach (XmlElement element in metadata)
				{
					_properties.Add(element.GetAttribute("sys-name"), element.InnerText);
				}
			}
		}

		public string AccountId
		{
			get { return _accountId; }
		}

		/// <summary>
		/// Gets the metadata properties by sys-name.
		/// </summary>
		public NameValueCollection Properties
		{
			get { return _properties; }
		}

		internal XmlElement[] Metadata
		{
			get { return _metadata; }
		}

		/// <summary>
		/// The credentials a device sent, or null when it sent none.
		/// </summary>
		public static OsaCredentials CreateOsaCredentials(CREDENTIALS_TYPE credentials)
		{
			if (credentials == null)
			{
				return null;
			}
			return new OsaCredentials(credentials.accountid, credentials.metadata == null ? null : credentials.metadata.Any);
		}

		/// <summary>
		/// Names the account only: the properties may hold a password.
		/// </summary>
		public override string ToString()
		{
			return base.ToString() + " (account-id=" + _accountId + ")";
		}
	}
}
