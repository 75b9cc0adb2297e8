namespace Torvalix.BusinessObjects.Modules 
{
	using System;
	using System.Text;
	using System.Reflection;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.Caching;
	using System.Web.Configuration;
	using System.Web.Mobile;
	using System.Web.UI;
	using System.IO;
	using System.Threading;
	using System.Globalization;
	using System.Xml.Serialization;
	using System.Diagnostics;
	using System.Security;
	using System.Security.Cryptography.X509Certificates;
	using System.Net;
	using System.Net.Security;
	using System.Net.Mail;
	using System.ComponentModel;
	using System.Configuration;

    using log4net;

	using Torvalix.BusinessObjects;
	using Torvalix.BusinessObjects.Account;
	using Torvalix.BusinessObjects.Device;
	using Torvalix.BusinessObjects.Job;
	using Torvalix.BusinessObjects.Configuration;

	using Osa.UI.Common;
	using Osa.UI.Common.ErrorIO;
	
	public class SessionModule : IHttpModule, IRequiresSessionState
	{
		private enum SessionStateEnum
		{
			SessionStateCreated = 0,
			SessionStateTimedOut = 1,
			SessionStateCreatedAndPreviousTimedOut = 2,
		};

		// app cookie value used by Anti-cache-flag 
		private const string HitStamp = "OsaStamp";

		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		private SmtpClient smtp;
		private static string _expirePageUrl;
         
		// app start time as DateTime ticks value 
		private static long _startStamp; 
		// app timeout as TimeSpan tics value 
		private static long _timeout;
		//app mode, inproc or server
		private static SessionStateMode _sessionMode;
		private const string ExpireFlag = "?expirepage=1";

		static SessionModule()
		{
			OsaSessionExpirationConfig config = OsaSessionExpirationConfig.GetConfig ();
			if (config != null && config.Enabled)
			{
				_expirePageUrl = config.PageUrl;
			}

			_startStamp = DateTime.Now.Ticks;
			
			SessionStateSection section = (SessionStateSection)ConfigurationManager.GetSection("system.web/sessionState");
			_timeout = section.Timeout.Ticks;
			_sessionMode = section.Mode;
		}
		
		#region IHttpModule Members
		public void Init(HttpApplication app)
		{
            // Due to .NET framework 2.0, we must add the cert to validate the callback.
            System.Net.ServicePointManager.ServerCertificateValidationCallback =
                (RemoteCertificateValidationCallback)Delegate.Combine(System.Net.ServicePointManager.ServerCertificateValidationCallback, new RemoteCertificateValidationCallback(
                delegate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors) { return sslPolicyErrors == SslPolicyErrors.None; })
                );

            app.BeginRequest += new EventHandler(this.Application_BeginRequest);
            app.AcquireRequestState += new EventHandler(this.Application_AcquireRequestState);
			app.Error += new EventHandler(this.OnError);
			
			if (app.Modules["Session"] != null) 
			{
				
				SessionStateModule session = (SessionStateModule) app.Modules["Session"];
				if (session != null) 
				{
					session.Start += new EventHandler(this.session_Start);
					session.End += new EventHandler(this.session_End);
				}
			}
			
			lock (typeof(OsaDeviceManager))
			{
				if (OsaDeviceManager.GetManager().Devices.Count == 0)
				{
					OsaDeviceManager.LoadDevices();
					foreach (OsaDevice device in OsaDeviceManager.GetManager().Devices)
					{
						OsaDeviceManager.RaiseHello(device, HelloReason.ApplicationRestart, app);
					}
				}
			}
		}
		
		public void OnError(Object obj, EventArgs args)
		{
			OsaErrorConfigurations oeCfg = DOMConfigurator.GetOsaErrorConfigurations();
			HttpApplication app = (HttpApplication) obj;
			Exception ex = app.Server.GetLastError();
			
			if (ex == null)
			{
				return;
			}

            if (oeCfg.Logging)
			{
				bool writeErrorToLogResult = WriteErrorToLog(ex);
				if (!writeErrorToLogResult && log.IsDebugEnabled)
				{
					log.Debug(string.Format("WriteErrorToLog(ex={0}) error", ex.ToString()));
					if (ex.InnerException != null)
					{
						log.Debug(string.Format("WriteErrorToLog(ex={0}) error", ex.InnerException.ToString()));
					}
				}
			}
			
			if (oeCfg.EmailConfig.Allow)
			{
				string smtpHost = oeCfg.EmailConfig.SMTPHost;
				string eFrom = oeCfg.EmailConfig.EmailFrom;
				string eTo = oeCfg.EmailConfig.EmailTo;
				string eSubject = oeCfg.EmailConfig.EmailSubject;

				smtp = new SmtpClient();
				if (smtpHost != null && smtpHost.Length > 0)
				{
                    smtp.Host = smtpHost;
				}

                bool emailErrorResult = EmailError(ex, eFrom, eTo, eSubject);
				if (!emailErrorResult && log.IsDebugEnabled)
				{
					log.Debug(string.Format("EmailError(ex={0}, from={1}, to={2}, subject={3}) error. (SMTPHost={4}", ex.ToString(), eFrom, eTo, eSubject, smtpHost));
				}
			}

            StorageMethodEnum storageMethod = oeCfg.StorageMethod;
            if (storageMethod != StorageMethodEnum.DISABLED)
            {

                IErrorIOHandler ei = ErrorIOFactory.Create(storageMethod);

                 // Clear error context first
                ei.Clear();

                string baseErrUrl = oeCfg.ErrorPage;
                string errQSEx = ei.Store(ex);
                string errUrl = baseErrUrl + errQSEx;

                if (baseErrUrl != string.Empty) 
                {
                    BranchMethodEnum branchMethod = oeCfg.BranchMethod;
                    switch (branchMethod)
                    {
                        case BranchMethodEnum.RESPONSE:
                            if (storageMethod == StorageMethodEnum.SESSION || storageMethod == StorageMethodEnum.QUERY_STRING)
                            {
                                HttpContext.Current.Response.Redirect(errUrl);		
                            }
                            else
                            {
                                if (log.IsDebugEnabled)
                                {
                                    log.Debug(string.Format("Invalid combination of ErrorMethod={0} and BranchMethod={1} in web.config", storageMethod.ToString(), branchMethod.ToString()));
                                }
                            }
                            break;
                        case BranchMethodEnum.TRANSFER:

                            if (storageMethod == StorageMethodEnum.SESSION || storageMethod == StorageMethodEnum.WEB_CACHE || storageMethod == StorageMethodEnum.DATABASE)
                            {
                                try
                                {
                                    HttpContext.Current.Server.Transfer(errUrl, false); 
                                }
                                catch (HttpException e)
                                {
                                    Trace.WriteLine(e.Message);
                                }
                            }
                            else
                            {
                                if (log.IsDebugEnabled)
                                {
                                    log.Debug(string.Format("Invalid combination of ErrorMethod={0} and BranchMethod={1} in web.config", storageMethod.ToString(), branchMethod.ToString()));
                                }
                            }
                            break;
                        case BranchMethodEnum.LOCATION:

                            if (log.IsInfoEnabled)
                            {
                                log.Info("Use ASP.NET default customm error setting.");
                            }
                            break;
                        default:
                            if (log.IsDebugEnabled)
                            {
                                log.Debug(string.Format("Invalid combination of ErrorMethod={0} and BranchMethod={1} in web.config", storageMethod.ToString(), branchMethod.ToString()));
                            }
                            break;
                    }
                }
            }
		}
		
		private bool WriteErrorToLog(Exception ex)
		{
			bool result = false;
			
			try
			{				
				string errmsg = ex.ToString();
				if (!EventLog.SourceExists("Osa.NET"))
				{
					EventLog.CreateEventSource("Osa.NET", "Application");
				}

				EventLog appLog = new EventLog("Application");
				appLog.Source = "Osa.NET";
				appLog.WriteEntry(errmsg, EventLogEntryType.Error);

				result = true;
			}
			catch (SecurityException se)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in WriteErrorToLog(SecurityException ex)" + se.ToString());
				}
			}
			catch (ArgumentNullException ane)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in WriteErrorToLog(ArgumentNullException ex)" + ane.ToString());
				}
			}
			catch (InvalidEnumArgumentException iea)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in WriteErrorToLog(InvalidEnumArgumentException ex)" + iea.ToString());
				}
			}
			catch (InvalidOperationException ioe)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in WriteErrorToLog(InvalidOperationException ex)" + ioe.ToString());
				}
			}
			catch (ArgumentException ae)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in WriteErrorToLog(ArgumentException ex)" + ae.ToString());
				}
			}
			catch (Win32Exception w32e)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in WriteErrorToLog(Win32Exception ex)" + w32e.ToString());
				}
			}
			
			return result;
		}
		
		private bool EmailError(Exception ex, string from, string to, string subject)
		{
			bool result = false;

			try
			{
				string errmsg = ex.ToString();

				HttpRequest request = HttpContext.Current.Request;
				string url = request.RawUrl;
				
				StringBuilder msgBuilder = new StringBuilder();
				msgBuilder.Append("\nError Occured: ");
				msgBuilder.Append(DateTime.Now.ToString());
				msgBuilder.Append("\nURL: ");
				msgBuilder.Append(url);
				msgBuilder.Append("\nError: ");
				msgBuilder.Append(errmsg);

                smtp.Send(from, to, subject, msgBuilder.ToString());
				result = true;
			}
			catch (SmtpFailedRecipientsException e)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in EmailError(System.Net.Mail.SmtpFailedRecipientsException ex, string from, string to, string subject)" + e.ToString());
				}
			}
			catch (ArgumentNullException e)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in EmailError(ArgumentNullException ex, string from, string to, string subject)" + e.ToString());
				}
			}
			catch (SmtpException e)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in EmailError(System.Net.Mail.SmtpException ex, string from, string to, string subject)" + e.ToString());
				}
			}
			catch (ArgumentOutOfRangeException e)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in EmailError(ArgumentOutOfRangeException ex, string from, string to, string subject)" + e.ToString());
				}
			}
			catch (ObjectDisposedException e)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in EmailError(ObjectDisposedException ex, string from, string to, string subject)" + e.ToString());
				}
			}
			catch (InvalidOperationException e)
			{
				if (log.IsDebugEnabled)
				{
					log.Debug("Error in EmailError(InvalidOperationException ex, string from, string to, string subject)" + e.ToString());
				}
			}
			
			return result;
		}
		
		// Serialize an error
		private string ErrorSerialize(Exception ex)
		{
			string errorStr;

			XmlSerializer s = new XmlSerializer(typeof(Exception));
			StringWriter sw = new StringWriter();
			s.Serialize(sw, ex);
			errorStr = sw.ToString();
			sw.Close();

			return errorStr;
		}
		
		// Deserialize an error
		private Exception ErrorDeserialize (string error)
		{
			Exception ex = new Exception(Resource.ResourceManager["Placeholder"]);

			XmlSerializer s = new XmlSerializer(ex.GetType());	
			StringReader sr = new StringReader("");
			ex = (Exception) s.Deserialize(sr); 

			return ex;
		}
		
		public void Dispose()
		{
		}
		#endregion
		
		//
		//Check if the passed in language perfer is in the list 
		//of supported languages
		//
		bool IsLangSupported(string Prefer)
		{
			bool result = false;

			OsaLocaleConfig oc = OsaLocaleConfig.CreateOsaLocaleConfigFromConfigFile();
			if (oc != null)
			{
				string languages = oc.SupportedLanguages;
				if (languages.Trim().Length == 0)
				{
					result = true;
				}
				else
				{
					string[] alist = languages.Split(',');
					for (int i = 0; i < alist.Length; ++i)
					{
						if (string.Compare(alist[i], Prefer, true) == 0)
						{
							result = true;
							break;
						}
					}
				}
			}
			else
			{
				result = true;
			}

			return result;
		}
		
		//
		//Called when request starts
		//
		//* store current timestamp as app cookie value */
		//* setup application cookie for next request    */
		//
		
		private void Application_BeginRequest (Object source, EventArgs e)
		{
			string CookieValue;
			HttpContext Context = HttpContext.Current;
			HttpCookie cookie1 = Context.Request.Cookies[HitStamp];

			bool SendCookies = true;

			if ("mfp" == Context.Request.Browser["browser"])
			   SendCookies = false;
			
			if (cookie1 == null)
			{
				// init cookie with current timestamp  */
			    CookieValue = DateTime.Now.Ticks.ToString();
				
				cookie1 = new HttpCookie(HitStamp, CookieValue);
				if (SendCookies)	// only non mfp devices
				{ 
					// Setup cookie for the next request 	
					Context.Response.Cookies.Add(cookie1);
				}
			}
			else
			{
				// ok, it's not new session, check for session timeout
				long val = long.Parse(cookie1.Value);
				long elapsedTicks = DateTime.Now.Ticks - val;

				if (elapsedTicks > _timeout || _sessionMode == SessionStateMode.InProc && val < _startStamp)
				{
					Context.ApplicationInstance.CompleteRequest ();

					HttpContext  context = HttpContext.Current;
					context.Response.StatusCode = 302;
					context.Response.StatusDescription = "Session Expired";
					context.Response.ContentType = "text/html";
					
					Uri uri = context.Request.Url ;  
					String appPath = context.Request.ApplicationPath;

					string redirect = "http://" + uri.Authority + appPath+"/"+_expirePageUrl+ExpireFlag ;

					context.Response.RedirectLocation = redirect;
					//Expire the previous cookie 
					cookie1.Expires = DateTime.Now.AddDays(-1);
					if (SendCookies)
					{
						context.Response.Cookies.Add(cookie1);
					}

				}
				else
				{
					// refresh the cookie with current timestamp
					cookie1.Value = DateTime.Now.Ticks.ToString();
					if (SendCookies)
						Context.Response.Cookies.Add(cookie1);
				}
			} 
		} 
        
		private void Application_AcquireRequestState(object sender, EventArgs e)
		{
			try
			{
				
				HttpRequest request = HttpContext.Current.Request;
				#region log the request
				if (log.IsDebugEnabled)
				{
					log.Debug(request.RawUrl);
				}
				#endregion

				#region check if the request should be ignored for OsaSession
				IgnoreURLsForOsaSession ignoreURLCollection = IgnoreURLsForOsaSession.CreateOsaIgnoreURLCollectionFromFile();
				string url = request.Url.AbsoluteUri;
				foreach (string ignoreUrl in ignoreURLCollection.IgnoreUrlCollection)
				{
					if (url.IndexOf(ignoreUrl) > 0) // ok, we index from 1
					{
						return;
					}
				}
				#endregion

				#region set locale(or culture) and character encoding
				//
				// Get language preference
				//
				if (null != request.UserLanguages)
				{
					foreach(string pref in request.UserLanguages)
					{
						string Prefer = pref;
						if (pref.IndexOf(';') > 0)
						{
							Prefer = pref.Substring (0, pref.IndexOf(';'));
						}
            
						bool IsSupportedLocale = IsLangSupported (Prefer);
						if (IsSupportedLocale)
						{
							// Set the current Locale
							CultureInfo newCulture = CultureInfo.CreateSpecificCulture (Prefer);
							Thread.CurrentThread.CurrentCulture = newCulture;
							Thread.CurrentThread.CurrentUICulture = newCulture;
							break;
						}
					}
				}
				
				//
				// Set the output charset according to browser's preferernce
				// 
				string acceptCharset = HttpContext.Current.Request.Headers["Accept-Charset"];
				if ((acceptCharset != null) && (acceptCharset.Trim().Length > 0))
				{
					string[] charsets = acceptCharset.Split( new char[] {',', ' '});
					
					Encoding encoding = null;
					foreach (string charset in charsets)
					{
						string encodingName = charset.Trim();
						if (encodingName == "*")  // skip "*"
						{
							continue;
						}
						try
						{
							encoding = Encoding.GetEncoding(encodingName);
							break;		// find the encoding
						}
						catch (NotSupportedException)
						{
						}
						catch (ArgumentException)
						{
						}
					}
	
					if (encoding != null)
					{
						HttpContext.Current.Response.ContentEncoding = encoding;
						HttpContext.Current.Request.ContentEncoding  = encoding;
					}
				}
				#endregion

				#region check if any server expirtion has been set
				//check for session timeout
				if (IsTimeout())
				{
					if (_expirePageUrl == null)
					{	
						throw new OsaSessionTimeoutException();
					}

					((HttpApplication) sender).CompleteRequest();


					HttpContext context = HttpContext.Current;
					context.Response.StatusCode = 302;
					context.Response.StatusDescription = "Session Expired";
					context.Response.ContentType = "text/html";

					Uri uri = context.Request.Url;
					String appPath = context.Request.ApplicationPath;

					string redirect = "http://" + uri.Authority + appPath + "/" + _expirePageUrl + ExpireFlag;

					context.Response.RedirectLocation = redirect;
				}

				#endregion

				#region bind the request to its device and session
				OsaSessionState currentSession = OsaSessionState.CurrentSession;
				string uiSessionId = GetMFPRequestParam(request, "UISessionId");
				string deviceId = GetMFPRequestParam(request, "DeviceId");
				if (uiSessionId == null)
				{
					uiSessionId = string.Empty;
				}
				if (deviceId == null)
				{
					deviceId = string.Empty;
				}

				string remoteAddress = Utils.GetIPAddressFromServerVariables("REMOTE_ADDR");
				OsaConfigurations configurations = GetConfigurations();

				OsaDevice device = OsaDeviceManager.GetManager().GetCurrentDevice();
				if (null == device)
				{
					if (deviceId.Length > 0)
					{
						device = new OsaDevice(deviceId, configurations);
					}
					else
					{
						device = new OsaDevice(configurations);
					}
					device.NetworkAddress = remoteAddress;
				}
				OsaDeviceManager.GetManager().RegisterDevice(device, true);

				if (null == currentSession && uiSessionId.Length > 0)
				{
					currentSession = new OsaSessionState(uiSessionId);
					currentSession.RemoteAddress = remoteAddress;
					if (null != device)
					{
						currentSession.DeviceIDEx = device.DeviceId;
					}
					currentSession.ConfigSettings = (OsaConfigurations) configurations.Clone();
				}

				if (null != device)
				{
					device.SetDeviceSession(currentSession);
				}
				OsaSessionState.CurrentSession = currentSession;

				// a different UI session id means the device user has changed
				if (null != currentSession && currentSession.UISessionId != uiSessionId)
				{
					if (log.IsInfoEnabled)
					{
						log.Info(string.Format("New UISessionID={0} received is different from the current session (UISessionID={1})", uiSessionId, currentSession.UISessionId));
					}

					OsaSessionState.RemoveSession(currentSession.RemoteAddress);
					if (null != device)
					{
						device.SetDeviceSession(null);
					}
					OsaJobManager.GetJobManager().Clear(currentSession);

					if (currentSession.ConfigSettings.CloseSessionOnDeviceLogout)
					{
						if (log.IsInfoEnabled)
						{
							log.Info(string.Format("Abandon current session (UISessionID={0})", currentSession.UISessionId));
						}
						HttpContext.Current.Session.Abandon();
					}

					OsaSessionState newSession = new OsaSessionState(uiSessionId);
					newSession.RemoteAddress = remoteAddress;
					if (null != device)
					{
						newSession.DeviceIDEx = device.DeviceId;
					}
					newSession.ConfigSettings = (OsaConfigurations) configurations.Clone();
					OsaSessionState.CurrentSession = newSession;
				}

				OsaSessionState traceSession = OsaSessionState.CurrentSession;
				OsaDevice traceDevice = OsaDeviceManager.GetManager().GetCurrentDevice();
				Trace.WriteLine(this.ToString());
				Trace.WriteLine("\tUISessionID=" + uiSessionId);
				Trace.WriteLine("\tDeviceID=" + deviceId);
				if (traceSession != null)
				{
					Trace.Write("\t" + traceSession.ToString());
				}
				if (traceDevice != null)
				{
					Trace.Write("\t" + traceDevice.ToString());
				}
				#endregion
			}
			catch(OsaSessionTimeoutException ex)
			{
				if (log.IsErrorEnabled)
				{
					log.Error("Error in AcquireRequestState method, error: " + ex.Message);
				}

				throw ex;
			}
			catch(ArgumentOutOfRangeException ex)
			{
				if (log.IsErrorEnabled)
				{
					log.Error("Error in AcquireRequestState method, error: " + ex.Message);
				}
				// intentionally do nothing here. This is just DBC, adding this for not disturbing debugging
			}
			catch(ArgumentNullException ex)
			{
				if (log.IsErrorEnabled)
				{
					log.Error("Error in AcquireRequestState method, error: " + ex.Message);
				}
							// intentionally do nothing here. This is just DBC, adding this for not disturbing debugging
			}
			catch(NullReferenceException ex)
			{
				if (log.IsErrorEnabled)
				{
					log.Error("Error in AcquireRequestState method, error: " + ex.Message);
				}
							// intentionally do nothing here. This is just DBC, adding this for not disturbing debugging
			}
			catch(ArgumentException ex)
			{
				if (log.IsErrorEnabled)
				{
					log.Error("Error in AcquireRequestState method, error: " + ex.Message);
				}
							// intentionally do nothing here. This is just DBC, adding this for not disturbing debugging
			}
			catch(NotSupportedException ex)
			{
				if (log.IsErrorEnabled)
				{
					log.Error("Error in AcquireRequestState method, error: " + ex.Message);
				}
							// intentionally do nothing here. This is just DBC, adding this for not disturbing debugging
			}
			catch(IndexOutOfRangeException ex)
			{
				if (log.IsErrorEnabled)
				{
					log.Error("Error in AcquireRequestState method, error: " + ex.Message);
				}
							// intentionally do nothing here. This is just DBC, adding this for not disturbing debugging
			}
		}

		static string GetMFPRequestParam(HttpRequest request, string name)
		{
			string value = string.Empty;
			char[] separator = new char[] {','};
		
			try
			{
				if ("GET" == request.HttpMethod || "POST" == request.HttpMethod)
				{
					//have to use Params, because Get/Post value
					//is same while clinet browser is "mpc"  
					value = request.Params[name];
					if (value != null && (value.IndexOf(",") >= 0) )
					{
						string[] result = value.Split(separator);	
						value = result[0];
					}
				}
				return value;
			}
			catch (ArgumentNullException anex)
			{
				Trace.WriteLine("\tException message is : " + anex.Message);
				return value;
			}
			catch (ArgumentOutOfRangeException aoorex)
			{
				Trace.WriteLine("\tException message is : " + aoorex.Message);
				return value;
			}
			catch (ArgumentException aex)
			{
				Trace.WriteLine("\tException message is : " + aex.Message);
				return value;
			}			
		}

		private static string QualifiedString(string source)
		{
			if (source.IndexOf("/") != 0)
			{
				return "/" + source;
			}

			return source;
		}

		internal static OsaConfigurations GetConfigurations() 
		{
			OsaConfigurations result = OsaConfigurations.GetOsaConfigurations();
			if (result == null)
			{
				result = new OsaConfigurations();
			}

			string hostName =  "";
			string requestProtocol = string.Empty;
			if (result.UseSSL) 
			{
				requestProtocol = "https://";
			}
			else
			{
				requestProtocol = "http://";
			}
			
			string requestServerAddress = Utils.GetIPAddressFromServerVariables("REMOTE_ADDR");

			
			if (result.MfpUrl == null || result.MfpUrl.Length == 0)
			{
				
				result.MfpUrl = requestProtocol + requestServerAddress + hostName + "/MfpWebServices/MFPCoreWS.asmx";
			}

            // validate if MfpUrl is valid
            try
            {
                new Uri(result.MfpUrl);
            }
            catch (UriFormatException e)
            {
                Trace.WriteLine("GetConfigurations() error: " + e.Message);
                
                result.MfpUrl = requestProtocol + requestServerAddress + hostName + QualifiedString(result.MfpUrl);
            }

            // validate if MfpUrl has valid hostname/IPAddress
			try
			{
				UriBuilder mfpUrlBuilder = new UriBuilder(result.MfpUrl);
				if ("client" == mfpUrlBuilder.Host || mfpUrlBuilder.Host.Length == 0 || mfpUrlBuilder.Host != requestServerAddress)
				{
					mfpUrlBuilder.Host = requestServerAddress;
				}
                result.MfpUrl = mfpUrlBuilder.Uri.AbsoluteUri;
			}
			catch (UriFormatException)
			{
                result.MfpUrl = requestProtocol + Utils.GetIPAddressFromServerVariables("REMOTE_ADDR") + hostName + QualifiedString(result.MfpUrl);
			}

            // validate MfpUrl one more time
            try
            {
                new Uri(result.MfpUrl);
            }
            catch (UriFormatException)
            {
                result.MfpUrl = requestProtocol + Utils.GetIPAddressFromServerVariables("REMOTE_ADDR") + hostName + "/MfpWebServices/MFPCoreWS.asmx";
            }
			
			if (result.EventManagerUrl == null || result.EventManagerUrl.Length == 0)
			{
				result.EventManagerUrl = requestProtocol + Utils.GetIPAddressFromServerVariables("LOCAL_ADDR") + hostName + HttpContext.Current.Request.ApplicationPath + "/OsaEventManager.asmx";
			}

            // validate if EventManagerUrl is valid
            try
            {
                new Uri(result.EventManagerUrl);
            }
            catch (UriFormatException e)
            {
                Trace.WriteLine("GetConfigurations() error: " + e.Message);
                
                result.EventManagerUrl = requestProtocol + Utils.GetIPAddressFromServerVariables("LOCAL_ADDR") + hostName + HttpContext.Current.Request.ApplicationPath + QualifiedString(result.EventManagerUrl);
            }

            // validate if EventManagerUrl has valid hostname/IPAddress
            try
            {
                UriBuilder eventManagerUrlBuilder = new UriBuilder(result.EventManagerUrl);
                if ("host" == eventManagerUrlBuilder.Host || eventManagerUrlBuilder.Host.Length == 0)
                {
                    eventManagerUrlBuilder.Host = Utils.GetIPAddressFromServerVariables("LOCAL_ADDR");
                    
                }
                result.EventManagerUrl = eventManagerUrlBuilder.Uri.AbsoluteUri;
            }
            catch (UriFormatException)
            {
                result.EventManagerUrl = requestProtocol + Utils.GetIPAddressFromServerVariables("LOCAL_ADDR") + hostName + HttpContext.Current.Request.ApplicationPath + QualifiedString(result.EventManagerUrl);
            }

            // validate EventManagerUrl one more time
            try
            {
                new Uri(result.EventManagerUrl);
            }
            catch (UriFormatException )
            {
                result.EventManagerUrl = requestProtocol + Utils.GetIPAddressFromServerVariables("LOCAL_ADDR") + hostName + HttpContext.Current.Request.ApplicationPath + "/OsaEventManager.asmx";
            }
			
			return result;
		}

		private void session_Start(object sender, EventArgs e)
		{
			HttpContext context = HttpContext.Current;
			string sessionId = context.Session.SessionID;
			SessionStateEnum sessionStateEnum;
			
			//if this a new session or we reset the app, reset the session state for the session
			if (HttpRuntime.Cache[sessionId] == null)
			{
				sessionStateEnum = SessionStateEnum.SessionStateCreated;
			}
			else
			{
				//new session has been started while old session hasn't been completely recycled 
				sessionStateEnum = (SessionStateEnum) HttpRuntime.Cache[sessionId];

				if (sessionStateEnum == SessionStateEnum.SessionStateTimedOut)
				{
					sessionStateEnum = SessionStateEnum.SessionStateCreatedAndPreviousTimedOut;
				}
			}

			try
			{
				//add the session state to the cache and to the session
				context.Session["timedout"] = sessionStateEnum;
				CacheItemRemovedCallback onRemove = new CacheItemRemovedCallback(this.CacheRemoveCallback);
				HttpRuntime.Cache.Insert(sessionId, sessionStateEnum, null, System.Web.Caching.Cache.NoAbsoluteExpiration, new TimeSpan(0,context.Session.Timeout,0), CacheItemPriority.NotRemovable, onRemove);
			}
			catch(ArgumentNullException ae)
			{
				Trace.WriteLine("session_Start error: " + ae.Message);
			}
			catch (ArgumentOutOfRangeException aoore)
			{
				Trace.WriteLine("session_Start error: " + aoore.Message);
			}
			catch (ArgumentException ae)
			{
				Trace.WriteLine("session_Start error: " + ae.Message);
			}
		}

		
		private void session_End(object sender, EventArgs e)
		{
		}
		
		/// <summary>
		/// store timed out session states for 5 Days, so we can track when the user next comes
		/// back to the web app.  When they do come back they are considered the created and
		/// previously timed out so we can handle logouts correctly after a timeout.
		/// </summary>
		private void CacheRemoveCallback(string key, Object source, CacheItemRemovedReason reason)
		{
			//if the session timed out, 
			if (reason == CacheItemRemovedReason.Expired)
			{
				SessionStateEnum sessionState = SessionStateEnum.SessionStateTimedOut;
		     		
				try
				{
					// place the timedout session in the cache for 5 days - only permanent way to do this
					HttpRuntime.Cache.Insert(key, sessionState, null, DateTime.Now.AddDays(5), TimeSpan.Zero, CacheItemPriority.Normal, null);
				}
				catch (ArgumentNullException ane)
				{
					Trace.WriteLine("CacheRemoveCallback error: " + ane.Message);
				}
				catch (ArgumentOutOfRangeException aoore)
				{
					Trace.WriteLine("CacheRemoveCallback error: " + aoore.Message);
				}
				catch (ArgumentException ae)
				{
					Trace.WriteLine("CacheRemoveCallback error: " + ae.Message);
				}
			}
		}

		/// <summary>
		/// checks for session timeout by checking for this session id in the cache.  If this
		/// session is new, we'll inspect the cache to see what happened to a session with this id.
		/// Two situations will cause a user to be logged out automatically.
		/// 1.  SessionStateEnum.SessionStateTimedOut:  we know this session already expired, and
		///	since it is new and using a session with the same id we know they are in a login
		///	situation.
		///	
		/// 2. SessionStateEnum.SessionStateCreatedAndPreviousTimedOut:  new session with a 
		///	previously existing session id with no timeout in between: they are in a similar situation as
		///	in situation 1., so log them out.
		/// </summary>
		private bool IsTimeout()
		{
			HttpContext context = HttpContext.Current;
			string sessionId = context.Session.SessionID;

			object oReturned = HttpRuntime.Cache[sessionId];

			SessionStateEnum sessionState;
			
			bool timedOut = false;
			
			if (oReturned == null)
			{
				//the isNewSession value alone is not enough to tell us if this
				//is a new session or not. Since we keep the cache values for 5 days,
				//we'll see this as a timeout if we don't consider the case where
				//the cache is null and the session is new
				if (!context.Session.IsNewSession)
				{
					sessionState = SessionStateEnum.SessionStateCreated;

					context.Session["timedout"] = sessionState;
					HttpRuntime.Cache.Insert(sessionId, sessionState, null, System.Web.Caching.Cache.NoAbsoluteExpiration, new TimeSpan(0,context.Session.Timeout,0), CacheItemPriority.NotRemovable, null);
				}
				
			}
			else
			{
				sessionState = (SessionStateEnum) oReturned;

				if (context.Session.IsNewSession)
				{
					// IsNewSession is somehow not reliable, because session is brand new in this state
					if (sessionState == SessionStateEnum.SessionStateTimedOut)
					{
						//session is timedOut
						RemoveSession();
						timedOut = true;
					}
				
					/*
					the following three lines of code is used to handle the following situation:
					(1):say our abstract timeout = 15 minutes
					(2):suppose currently we already active 14 minutes,and the user clicks the "Share Option" link
					(3):invokes our Session_start,this is the first time we access the cache,we found that it's not timeout
					(4):Then a new session is started
					(5):before it finished,the abstract timeout is reached
					(6):our cacheItem callback get invoked,so "SessionStateEnum.SessionStateTimedOut" is inserted into the cache
					(7):Then Session_start is invoked,which is because of the new session started in (4)
					(8):In this point,we find that this is a "timeout" session
					(9):so we didn't send the ExpireFlag to the client,
					because inside UIUtil.GetSessionDataFromCache,“cacheStr == null” -> "if (!IsTimeout())"
					*/  
					else if (sessionState == SessionStateEnum.SessionStateCreatedAndPreviousTimedOut)
					{
						CacheItemRemovedCallback onRemove = new CacheItemRemovedCallback(this.CacheRemoveCallback);
						HttpRuntime.Cache.Insert(sessionId, SessionStateEnum.SessionStateCreated, null, System.Web.Caching.Cache.NoAbsoluteExpiration, new TimeSpan(0,context.Session.Timeout,0), CacheItemPriority.Normal, onRemove);
						timedOut = true;
					}
					else
					{
						//If the expire URL is not set, it would be undefined and if equal to some other defined values,
						// the following check would be skipped
						if (_expirePageUrl == null)
							return false;

						//Here we check if the current  request is Query String
						// if the user type the query string for expire page,  take them home
						HttpRequest request = context.Request;
						string refer = request.QueryString ["expirepage"];
						Uri  uri = request.UrlReferrer;
						// if refer is null, means something was not correct, just continue
						// and if web site URL query string for expirePageUrl is true, reset it
						if (uri != null && refer != "1" && context.Session.IsCookieless)
						{
							try
							{
								// there is a goofball situation where when you login with your blank password after timeout, all of the
								// sessions in the cache are new, so you get an empty session_no-cookies session.  If you use a cached
								// password, all the server artifacts like the device are in the cache, and the cache is not empty.
								
								string strUrlString = uri.ToString();
								// Parse out any reference to S(XXXX) where XXXX is the Session id that is encoded in the URL
								// E.g., http://www.microsoft.com/S(DB0V24KC2OV0EVYR2T4YB3J0)/epshost/osadialog/copydialog.aspx
								// We would pick out DB0V24KC2OV0EVYR2T4YB3J0 and compare it against the session sent with this request.
								// If, they do not match, then we would start a new session and handle it as an expire 
								String appPath = context.Request.ApplicationPath+@"/";
								int pathIndex = strUrlString.IndexOf(appPath) + appPath.Length;

								int startIndex = strUrlString.IndexOf("S(", pathIndex)+2;
								int endIndex = strUrlString.IndexOf(")", startIndex);

								string strPossSessionId = strUrlString.Substring(startIndex, endIndex - startIndex);

								if (strPossSessionId != context.Session.SessionID)
									timedOut = true;
							}
							catch
							{
								// we're just checking for URL references to an earlier session - just ignore problems
							}
						}
					}
				}
			}

			return timedOut;
		}

		private void RemoveSession()
		{
			HttpContext context = HttpContext.Current;
			HttpRuntime.Cache.Remove(context.Session.SessionID);
		}
	}
}
