namespace Torvalix.BusinessObjects.Event
{
	using System;
	using System.Collections.Specialized;

	using Torvalix.BusinessObjects.Common;
	using Torvalix.BusinessObjects.Device;
	using Torvalix.BusinessObjects.Job;

	/// <summary>
	/// An event a device reported: the user, the device and the job it concerns (each may be null).
	/// </summary>
	public class OsaEventArgs : EventArgs
	{
		private OsaCredentials _userInfo;
		private OsaDevice _deviceInfo;
		private OsaJob _jobInfo;

		public OsaEventArgs(OsaCredentials userInfo, OsaDevice deviceInfo, OsaJob jobInfo)
		{
			_userInfo = userInfo;
			_deviceInfo = deviceInfo;
			_jobInfo = jobInfo;
		}

		public OsaCredentials UserInfo
		{
			get { return _userInfo; }
		}

		public OsaDevice DeviceInfo
		{
			get { return _deviceInfo; }
		}

		public OsaJob JobInfo
		{
			get { return _jobInfo; }
		}
	}

	/// <summary>
	/// A job was created, executed, closed or canceled on a device.
	/// </summary>
	public class OsaJobEventArgs : OsaEventArgs
	{
		public OsaJobEventArgs(OsaCredentials userInfo, OsaDevice deviceInfo, OsaJob jobInfo)
			: base(userInfo, deviceInfo, jobInfo) { }
	}

	/// <summary>
	/// A job started on a device.
	/// </summary>
	public class OsaJobStartEventArgs : OsaJobEventArgs
	{
		public OsaJobStartEventArgs(OsaCredentials userInfo, OsaDevice deviceInfo, OsaJob jobInfo)
			: base(userInfo, deviceInfo, jobInfo) { }
	}

	/// <summary>
	/// A job completed on a device, with its results.
	/// </summary>
	public class OsaJobCompleteEventArgs : OsaJobEventArgs
	{
		private OsaJobResults _jobResults;

		public OsaJobCompleteEventArgs(OsaCredentials userInfo, OsaJobResults jobResults)
			: base(userInfo, jobResults.DeviceInfo, jobResults.JobInfo)
		{
			_jobResults = jobResults;
		}

		public OsaJobResults JobResults
		{
			get { return _jobResults; }
		}
	}

	/// <summary>
	/// A hardware key was pressed on a device.
	/// </summary>
	public class OsaHKeyPressEventArgs : OsaEventArgs
	{
		public OsaHKeyPressEventArgs(OsaCredentials userInfo, OsaDevice deviceInfo)
			: base(userInfo, deviceInfo, null) { }
	}

	/// <summary>
	/// A device reported system errors.
	/// </summary>
	public class OsaSystemErrorEventArgs : OsaEventArgs
	{
		private OsaError[] _errors;

		public OsaSystemErrorEventArgs(OsaCredentials userInfo, OsaDevice deviceInfo, OsaError[] errors)
			: base(userInfo, deviceInfo, null)
		{
			_errors = errors;
		}

		public OsaError[] Errors
		{
			get { return _errors; }
		}
	}

	/// <summary>
	/// The user logged out of a device.
	/// </summary>
	public class OsaLogoutEventArgs : OsaEventArgs
	{
		public OsaLogoutEventArgs(OsaCredentials userInfo, OsaDevice deviceInfo)
			: base(userInfo, deviceInfo, null) { }
	}

	/// <summary>
	/// A device said Hello (it started, or the application restarted): what it sent.
	/// </summary>
	public class OsaHelloEventArgs : OsaEventArgs
	{
		private OsaAcl _acl;
		private OsaAllowance _allowance;
		private NameValueCollection _applications;
		private NameValueCollection _webServices;
		private NameValueCollection _counters;
		private HelloReason _reason;

		public OsaHelloEventArgs(OsaDevice device, OsaAcl acl, OsaAllowance allowance, NameValueCollection applications, NameValueCollection webServices, NameValueCollection counters, HelloReason reason)
			: base(null, device, null)
		{
			_acl = acl;
			_allowance = allowance;
			_applications = applications;
			_webServices = webServices;
			_counters = counters;
			_reason = reason;
		}

		public OsaAcl Acl
		{
			get { return _acl; }
		}

		public OsaAllowance Allowance
		{
			get { return _allowance; }
		}

		/// <summary>
		/// Gets the OSA applications registered on the device, URL by id.
		/// </summary>
		public NameValueCollection Applications
		{
			get { return _applications; }
		}

		/// <summary>
		/// Gets the device's web services, URL by name.
		/// </summary>
		public NameValueCollection WebServices
		{
			get { return _webServices; }
		}

		/// <summary>
		/// Gets the device's counters by sys-name.
		/// </summary>
		public NameValueCollection Counters
		{
			get { return _counters; }
		}

		public HelloReason Reason
		{
			get { return _reason; }
		}
	}
}
