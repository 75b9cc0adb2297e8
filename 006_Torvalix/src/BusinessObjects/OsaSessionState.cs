namespace Torvalix.BusinessObjects
{
	using System;
	using System.Collections.Generic;
	using System.Reflection;

	using log4net;

	using Torvalix.BusinessObjects.Device;
	using Torvalix.BusinessObjects.Event;
	using Torvalix.BusinessObjects.Job;

	/// <summary>
	/// The session of the user at a device's panel (its UI session id). A device has one session
	/// at a time, so sessions are kept by the address the device's requests come from.
	/// </summary>
	public class OsaSessionState
	{
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		private static readonly Dictionary<string, OsaSessionState> _sessions = new Dictionary<string, OsaSessionState>();

		private string _uiSessionId;
		private string _remoteAddress;
		private string _deviceId;
		private OsaConfigurations _configSettings;

		public OsaSessionState(string uiSessionId)
		{
			_uiSessionId = uiSessionId;
		}

		/// <summary>
		/// Gets or sets the session of the device the current request comes from; null outside a
		/// request or when that device has none.
		/// </summary>
		public static OsaSessionState CurrentSession
		{
			get
			{
				OsaSessionState session;
				lock (_sessions)
				{
					_sessions.TryGetValue(Utils.GetIPAddressFromServerVariables("REMOTE_ADDR"), out session);
				}
				return session;
			}
			set
			{
				string remoteAddress = Utils.GetIPAddressFromServerVariables("REMOTE_ADDR");
				lock (_sessions)
				{
					if (value == null)
					{
						_sessions.Remove(remoteAddress);
					}
					else
					{
						_sessions[remoteAddress] = value;
					}
				}
			}
		}

		public static void RemoveSession(string remoteAddress)
		{
			lock (_sessions)
			{
				_sessions.Remove(remoteAddress ?? string.Empty);
			}
		}

		public string UISessionId
		{
			get { return _uiSessionId; }
		}

		public string RemoteAddress
		{
			get { return _remoteAddress; }
			set { _remoteAddress = value; }
		}

		public string DeviceID
		{
			get { return _deviceId; }
		}

		internal string DeviceIDEx
		{
			set { _deviceId = value; }
		}

		public OsaConfigurations ConfigSettings
		{
			get { return _configSettings; }
			set { _configSettings = value; }
		}

		#region Events
		public event EventHandler<OsaJobStartEventArgs> JobStarted;
		public event EventHandler<OsaJobEventArgs> JobExecuted;
		public event EventHandler<OsaJobCompleteEventArgs> JobCompleted;
		public event EventHandler<OsaJobEventArgs> JobClosed;
		public event EventHandler<OsaJobEventArgs> JobCanceled;
		public event EventHandler<OsaHKeyPressEventArgs> HKeyPressed;
		public event EventHandler<OsaSystemErrorEventArgs> SystemError;
		public event EventHandler<OsaLogoutEventArgs> Logout;
		public event EventHandler<OsaEventArgs> Exited;

		protected internal virtual void OnJobStarted(OsaJobStartEventArgs e) { Raise(JobStarted, e, "JobStarted"); }
		protected internal virtual void OnJobExecuted(OsaJobEventArgs e) { Raise(JobExecuted, e, "JobExecuted"); }
		protected internal virtual void OnJobCompleted(OsaJobCompleteEventArgs e) { Raise(JobCompleted, e, "JobCompleted"); }
		protected internal virtual void OnJobClosed(OsaJobEventArgs e) { Raise(JobClosed, e, "JobClosed"); }
		protected internal virtual void OnJobCanceled(OsaJobEventArgs e) { Raise(JobCanceled, e, "JobCanceled"); }
		protected internal virtual void OnHKeyPressed(OsaHKeyPressEventArgs e) { Raise(HKeyPressed, e, "HKeyPressed"); }
		protected internal virtual void OnSystemError(OsaSystemErrorEventArgs e) { Raise(SystemError, e, "SystemError"); }
		protected internal virtual void OnExited(OsaEventArgs e) { Raise(Exited, e, "Exited"); }

		/// <summary>
		/// Raises Logout; when the configuration says so, the session then ends: it leaves its device
		/// and its jobs are forgotten.
		/// </summary>
		protected internal virtual void OnLogout(OsaLogoutEventArgs e)
		{
			Raise(Logout, e, "Logout");
			if (_configSettings != null && _configSettings.CloseSessionOnDeviceLogout)
			{
				log.Info("Closing " + this.ToString());
				RemoveSession(_remoteAddress);
				OsaDevice device = OsaDeviceManager.GetManager().GetDeviceById(_deviceId);
				if (device != null && device.OsaSession == this)
				{
					device.SetDeviceSession(null);
				}
				OsaJobManager.GetJobManager().Clear(this);
			}
		}

		private void Raise<T>(EventHandler<T> handler, T e, string name) where T : EventArgs
		{
			if (log.IsInfoEnabled)
			{
				log.Info(name + " on " + this.ToString());
			}
			if (handler != null)
			{
				handler(this, e);
			}
		}
		#endregion

		public override string ToString()
		{
			return base.ToString() + " (ui-session-id=" + _uiSessionId + ", device-id=" + _deviceId + ", remote-address=" + _remoteAddress + ")";
		}
	}

	/// <summary>
	/// Thrown when the session of a request has timed out and there is no expire page to send it to.
	/// </summary>
	[Serializable]
	public class OsaSessionTimeoutException : ApplicationException
	{
		public OsaSessionTimeoutException()
			: base(Resource.ResourceManager["Exception.SessionTimeout"]) { }

		protected OsaSessionTimeoutException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
			: base(info, context) { }
	}
}
