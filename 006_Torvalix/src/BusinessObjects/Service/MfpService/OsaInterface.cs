namespace Torvalix.BusinessObjects.Service.MfpService
{
	using System;
	using System.ComponentModel;

	using Torvalix.BusinessObjects.Common;
	using Torvalix.BusinessObjects.Device;
	using Torvalix.BusinessObjects.Licensing;
	using Torvalix.WebServices.MFPService;

	/// <summary>
	/// The OSA interface the part speaks to devices: its version (the "generic" attribute of every
	/// call) and the licence whose key every call carries.
	/// </summary>
	[LicenseProvider(typeof(OsaLicenseProvider))]
	public sealed class OsaInterface
	{
		/// <summary>
		/// The OSA version, sent and returned by reference in each call.
		/// </summary>
		public static string Version = "1.1";

		private OsaInterface()
		{
		}

		/// <summary>
		/// A client of a device's web service (at its MfpUrl) whose Security header carries the
		/// licence key and the credentials; the licence is validated first, and without one no call is made.
		/// </summary>
		internal static MFPCoreWS CreateMfpService(OsaDevice device, OsaCredentials credentials)
		{
			string licenseKey;
			using (License license = LicenseManager.Validate(typeof(OsaInterface), null))
			{
				licenseKey = license.LicenseKey;
			}
			MFPCoreWS service = new MFPCoreWS();
			service.Url = device.ConfigSettings == null ? null : device.ConfigSettings.MfpUrl;
			service.Security = new SECURITY_SOAPHEADER_TYPE();
			service.Security.licensekey = licenseKey;
			service.Security.Credentials = Osa.OsaConverter.GetMfpCredentialsType(credentials);
			return service;
		}
	}
}
