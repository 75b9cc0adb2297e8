/*
 * Implements the SOAP service the multifunction device calls back into. Event reads the runtime
 * type of the event details, converts the payload through OsaConverter, and passes it on to the
 * registered device, that device's OSA session and the job registry, then to the user's account.
 * Authorize and Authenticate read the allowance and ACL that Hello stored on the device. They
 * narrow them through the account and return the result; if nothing was stored they throw a
 * not-initialized error. GetUserInfo turns the accounting service's metadata into property
 * elements. All shared state lives in the OsaDeviceManager, OsaJobManager and OsaAccountManager
 * singletons.
 */
using Torvalix.BusinessObjects.Account;
using Torvalix.BusinessObjects.Common;
using Torvalix.BusinessObjects.Device;
using Torvalix.BusinessObjects.Event;
using Torvalix.BusinessObjects.Job;
using Torvalix.BusinessObjects.Modules;
using Torvalix.WebServices.MFPService;
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.Security;
using System.Reflection;
using System.Web;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;
using System.Collections;

namespace Torvalix.BusinessObjects
{
	/// <summary>
	/// The service namespace matches the one every SoapDocumentMethod below uses for its action,
	/// request and response, so incoming messages deserialize into the method parameters.
	/// </summary>
	[WebServiceAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
	[ToolboxItem(false)]
	public class OsaEventManager : MFPCoreWSHost
	{
		/// <summary>
		/// Designer container; it stays null unless something assigns it, and Dispose releases it
		/// only when set.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// A single static logger named after this type is shared by all requests; most calls check
		/// the level first so the message strings are built only when that level is on.
		/// </summary>
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
		
		/// <summary>
		/// Parameterless constructor required by the web service host; it only runs the empty
		/// designer initializer.
		/// </summary>
		public OsaEventManager()
		{
			InitializeComponent();
		}

		private void InitializeComponent()
		{
		}

		/// <summary>
		/// Disposes the designer container on an explicit dispose and then lets the base host
		/// release its own resources.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// The Event method is implemented by an application 
		/// that wishes to be notified of events on the 
		/// MFP. The MFP calls Event when an event occurs for which your 
		/// application has requested to be notified. To request 
		/// notifications, use the Subscribe method.
		/// </summary>
		[SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-1-1/Event", RequestNamespace="urn:schemas-sc-jp:mfp:osa-1-1", ResponseNamespace="urn:schemas-sc-jp:mfp:osa-1-1", Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[WebMethod(Description=@"
			The Event method is implemented by an application that wishes to be notified of events on the MFP. 
            The MFP calls Event when an event occurs for which your application has requested to be notified. 
            To request notifications, use the Subscribe method.
			")]
		public override void Event([XmlElement("event-data")]EVENT_DATA_TYPE eventdata, [XmlAttribute] ref System.String generic, [XmlAttribute("product-family", DataType="positiveInteger")]System.String productfamily, [XmlAttribute("product-version")]System.String productversion, [XmlAttribute("operation-version")]System.String operationversion)
		{
            // Holds the event arguments built by whichever branch ran, so the account notification
            // after the dispatch can receive them; it stays null for unrecognized detail types.
            System.EventArgs evtarg = null;

            if (log.IsDebugEnabled)
            {
                log.Debug("public void Event(EVENT_DATA_TYPE eventdata, [XmlAttributeAttribute()] ref string generic)");
            }
            try
            {
                // A missing payload is rejected before any dispatch; the exception goes through
                // the catch below, which logs it and rethrows it to the SOAP layer.
                if (null == eventdata)
                {
                    throw new ApplicationException(Resource.ResourceManager["Exception.InvalidParameter"]);
                }

                if (log.IsInfoEnabled)
                {
                    log.Info("Event: " + eventdata.details.ToString());
                }

                // Filled only by branches that carry device info; a null result from the lookup
                // means the device is not registered, and that branch then skips the device
                // callbacks.
                OsaDevice device = null;
                // Each branch tests the concrete details type, builds the matching event-args
                // object, and then notifies the device, its session and the job. The order of
                // those calls differs from branch to branch, so keep it when editing.
                if (eventdata.details is DETAILS_ON_JOB_STARTED_TYPE)
                {
                    OsaJobStartEventArgs jobstartedinfo = OsaConverter.CreateOsaJobStartEventArgs(eventdata);
                    evtarg = jobstartedinfo;
                    // For a job start the device and its session are notified before the job
                    // itself.
                    if (null != jobstartedinfo.DeviceInfo)
                    {
                        device = GetGlobalDevice(jobstartedinfo.DeviceInfo.DeviceId);
                        if (null != device)
                        {
                            Trace.Write(device.ToString());
                            device.OnJobStarted(jobstartedinfo);

                            // A device may have no active OSA session, so session callbacks are
                            // guarded in every branch.
                            if (null != device.OsaSession)
                            {
                                device.OsaSession.OnJobStarted(jobstartedinfo);
                            }
                        }
                    }

                    // A job the registry does not yet know is added from the event data without
                    // receiving OnStarted; only an already registered job gets the callback.
                    if (null != jobstartedinfo.JobInfo)
                    {
                        OsaJob job = OsaJobManager.GetJobManager().GetJobById(jobstartedinfo.JobInfo.JobId);
                        if (null == job)
                        {
                            OsaJobManager.GetJobManager().AddJob(jobstartedinfo.JobInfo);
                            job = jobstartedinfo.JobInfo;
                        }
                        else
                        {
                            Trace.Write(job.ToString());
                            job.OnStarted(jobstartedinfo);
                        }
                    }
                }
                else if (eventdata.details is DETAILS_ON_JOB_EXECUTE_TYPE)
                {
                    // For an executed job the job is handled first and the device second.
                    OsaJobEventArgs jobexecuteinfo = OsaConverter.CreateOsaJobEventArgs(eventdata);
                    evtarg = jobexecuteinfo;
                    if (null != jobexecuteinfo.JobInfo)
                    {
                        OsaJob job = OsaJobManager.GetJobManager().GetJobById(jobexecuteinfo.JobInfo.JobId);
                        if (null == job)
                        {
                            OsaJobManager.GetJobManager().AddJob(jobexecuteinfo.JobInfo);
                            job = jobexecuteinfo.JobInfo;
                        }
                        else
                        {
                            // The status is set before OnExecuted so handlers already see the job
                            // as executed.
                            job.Status.StatusEx = JobStatusEnum.Executed;
                            Trace.Write(job.ToString());
                            job.OnExecuted(jobexecuteinfo);
                        }
                    }

                    if (null != jobexecuteinfo.DeviceInfo)
                    {
                        device = GetGlobalDevice(jobexecuteinfo.DeviceInfo.DeviceId);
                        if (null != device)
                        {
                            Trace.Write(device.ToString());
                            device.OnJobExecuted(jobexecuteinfo);
                            if (null != device.OsaSession)
                            {
                                device.OsaSession.OnJobExecuted(jobexecuteinfo);
                            }
                        }
                    }
                }
                else if (eventdata.details is DETAILS_ON_SCAN_COMPLETED_TYPE)
                {
                    // The registered job is cast to OsaScanJob; a missing job or any other job
                    // type yields null and the branch does nothing further.
                    OsaScanCompletedEventArgs scancompleteinfo = OsaConverter.CreateOsaScanCompletedEventArgs(eventdata);
                    evtarg = scancompleteinfo;
                    OsaScanJob job = OsaJobManager.GetJobManager().GetJobById(scancompleteinfo.JobInfo.JobId) as OsaScanJob;
                    if (null != job)
                    {
                        job.OnScanCompleted(scancompleteinfo);

                        //is customized scan sequence?
                        string promptUrl = null;
                        // Chooses a prompt page from the job's prompt flags and page counter: the
                        // multipage flag or any page beyond the second selects the multipage page,
                        // while a front/back job on its first page selects the front/back page.
                        // For example, a job with no flags that reaches page 3 still needs the
                        // multipage page configured.
                        if (((ScanJobPromptEnum)job.CustomScan & ScanJobPromptEnum.Multipage) != 0 || job.CurrentPage > 2)
                        {
                            promptUrl = job.Device.ConfigSettings.MultiPageScanPromptPage;
                            if (String.IsNullOrEmpty(promptUrl))
                            {
                                // A required prompt page that is not configured aborts the event
                                // with a job-specific exception, which the outer catch logs and
                                // rethrows.
                                throw new OsaJobException(job, Resource.ResourceManager["Exception.MissingMultiPagePromptUrl"]);
                            }
                        }
                        else if (((ScanJobPromptEnum)job.CustomScan & ScanJobPromptEnum.FrontBack) != 0 && job.CurrentPage == 1)
                        {
                            promptUrl = job.Device.ConfigSettings.FrontBackScanPromptPage;
                            if (String.IsNullOrEmpty(promptUrl))
                            {
                                throw new OsaJobException(job, Resource.ResourceManager["Exception.MissingFrontBackPromptUrl"]);
                            }
                        }

                        // A front/back job at page 2 ends here even if a multipage URL was chosen
                        // above, so no prompt is shown for it. For example, front/back only at
                        // page 1 shows the front/back prompt, and at page 2 calls NotifyEnd.
                        if (((ScanJobPromptEnum)job.CustomScan & ScanJobPromptEnum.FrontBack) != 0 && job.CurrentPage == 2)
                        {
                            job.NotifyEnd();
                        }
                        else if (promptUrl != null)
                        {
                            // The job id is appended as a query parameter, so a prompt page
                            // "scanprompt.aspx" and job 17 give "scanprompt.aspx?jobid=17". The
                            // screen is opened in the UI session named by the event's device info.
                            string statusScreenUrl = string.Format("{0}?jobid={1}", promptUrl, scancompleteinfo.JobInfo.JobId);
                            job.Device.ShowStatusScreen(statusScreenUrl, scancompleteinfo.DeviceInfo.OsaSession.UISessionId);
                        }
                    }
                }
                else if (eventdata.details is DETAILS_ON_JOB_COMPLETED_TYPE)
                {
                    // Job completion carries the device and job info inside JobResults rather than
                    // at the top level of the event args.
                    OsaJobCompleteEventArgs jobcompleteinfo = OsaConverter.CreateOsaJobCompleteEventArgs(eventdata);
                    evtarg = jobcompleteinfo;
                    if (null != jobcompleteinfo.JobResults)
                    {
                        if (null != jobcompleteinfo.JobResults.DeviceInfo)
                        {
                            device = GetGlobalDevice(jobcompleteinfo.JobResults.DeviceInfo.DeviceId);
                            if (null != device)
                            {
                                Trace.Write(device.ToString());
                                device.OnJobCompleted(jobcompleteinfo);

                                if (null != device.OsaSession)
                                {
                                    device.OsaSession.OnJobCompleted(jobcompleteinfo);
                                }
                            }
                        }

                        // Unknown jobs are registered from the event data; known jobs get
                        // OnCompleted and may also get a document-ready notification.
                        if (null != jobcompleteinfo.JobResults.JobInfo)
                        {
                            OsaJob job = OsaJobManager.GetJobManager().GetJobById(jobcompleteinfo.JobResults.JobInfo.JobId);
                            if (null == job)
                            {
                                OsaJobManager.GetJobManager().AddJob(jobcompleteinfo.JobInfo);
                                job = jobcompleteinfo.JobInfo;
                            }
                            else
                            {
                                Trace.Write(job.ToString());
                                job.OnCompleted(jobcompleteinfo);

                                // The job status is read after OnCompleted has run. A scan result
                                // whose job ends up Completed also raises OnDocumentReady, with
                                // arguments built from the same raw event data.
                                if (jobcompleteinfo.JobResults is OsaScanJobResults 
                                    && job.Status.Status == JobStatusEnum.Completed)
                                {
                                    OsaDocumentReadyEventArgs eventArgs =
                                        OsaConverter.CreateOsaDocumentReadyEventArgs(eventdata);
                                    OsaScanJob docReadyJob = job as OsaScanJob;
                                    docReadyJob.OnDocumentReady(eventArgs);
                                }
                            }
                        }
                    }
                }
                else if (eventdata.details is DETAILS_ON_JOB_CLOSE_TYPE)
                {
                    // A closed job is marked, notified and later removed from the registry. The
                    // job variable is declared outside the lookup so the removal at the end of the
                    // branch can use it.
                    OsaJobEventArgs jobcloseinfo = OsaConverter.CreateOsaJobEventArgs(eventdata);
                    evtarg = jobcloseinfo;
                    OsaJob job = null;
                    if (null != jobcloseinfo.JobInfo)
                    {
                        job = OsaJobManager.GetJobManager().GetJobById(jobcloseinfo.JobInfo.JobId);
                        if (null == job)
                        {
                            OsaJobManager.GetJobManager().AddJob(jobcloseinfo.JobInfo);
                            job = jobcloseinfo.JobInfo;
                        }
                        else
                        {
                            // The status is set to Closed before OnClosed so the job's handlers
                            // see the final state.
                            job.Status.StatusEx = JobStatusEnum.Closed;

                            Trace.Write(job.ToString());
                            job.OnClosed(jobcloseinfo);
                        }
                    }
                    // Device and session are notified while the job is still registered.
                    if (null != jobcloseinfo.DeviceInfo)
                    {
                        device = GetGlobalDevice(jobcloseinfo.DeviceInfo.DeviceId);
                        if (null != device)
                        {
                            Trace.Write(device.ToString());
                            device.OnJobClosed(jobcloseinfo);
                            if (null != device.OsaSession)
                            {
                                device.OsaSession.OnJobClosed(jobcloseinfo);
                            }
                        }
                    }

                    // Removal comes last, after all callbacks. A job that was unknown and only
                    // just added from the event is removed again here too.
                    if (null != job)
                    {
                        // Unregistering the job and dropping its event subscriptions ends its
                        // lifecycle in this service.
                        OsaJobManager.GetJobManager().RemoveJob(job);
                        job.RemoveJobSubscriptions();
                    }
                }
                else if (eventdata.details is DETAILS_ON_JOB_CANCEL_TYPE)
                {
                    // A canceled job is marked and notified but stays in the registry; in this
                    // method only the close event removes jobs.
                    OsaJobEventArgs jobcancelinfo = OsaConverter.CreateOsaJobEventArgs(eventdata);
                    evtarg = jobcancelinfo;
                    if (null != jobcancelinfo.JobInfo)
                    {
                        OsaJob job = OsaJobManager.GetJobManager().GetJobById(jobcancelinfo.JobInfo.JobId);
                        if (null == job)
                        {
                            OsaJobManager.GetJobManager().AddJob(jobcancelinfo.JobInfo);
                            job = jobcancelinfo.JobInfo;
                        }
                        else
                        {
                            // The status is set before OnCanceled so handlers observe the canceled
                            // state.
                            job.Status.StatusEx = JobStatusEnum.Canceled;
                            Trace.Write(job.ToString());
                            job.OnCanceled(jobcancelinfo);
                        }
                    }

                    if (null != jobcancelinfo.DeviceInfo)
                    {
                        device = GetGlobalDevice(jobcancelinfo.DeviceInfo.DeviceId);
                        if (null != device)
                        {
                            Trace.Write(device.ToString());
                            device.OnJobCanceled(jobcancelinfo);
                            if (null != device.OsaSession)
                            {
                                device.OsaSession.OnJobCanceled(jobcancelinfo);
                            }
                        }
                    }
                }
                else if (eventdata.details is DETAILS_ON_JOB_CREATE_TYPE)
                {
                    // For job creation an already registered job only gets its status reset to
                    // Created, with no job callback. The device is notified, but the session is
                    // not.
                    OsaJobEventArgs jobcreateinfo = OsaConverter.CreateOsaJobEventArgs(eventdata);
                    evtarg = jobcreateinfo;
                    if (null != jobcreateinfo.JobInfo)
                    {
                        OsaJob job = OsaJobManager.GetJobManager().GetJobById(jobcreateinfo.JobInfo.JobId);
                        if (null == job)
                        {
                            OsaJobManager.GetJobManager().AddJob(jobcreateinfo.JobInfo);
                            job = jobcreateinfo.JobInfo;
                        }
                        else
                        {
                            job.Status.StatusEx = JobStatusEnum.Created;
                            Trace.Write(job.ToString());
                        }
                    }

                    if (null != jobcreateinfo.DeviceInfo)
                    {
                        device = GetGlobalDevice(jobcreateinfo.DeviceInfo.DeviceId);
                        if (null != device)
                        {
                            Trace.Write(device.ToString());
                            device.OnJobCreated(jobcreateinfo);
                        }
                    }
                }
                else if (eventdata.details is DETAILS_ON_HKEY_PRESSED_TYPE)
                {
                    // Hardware key presses are device events only; the device is looked up only
                    // when the payload names one.
                    OsaHKeyPressEventArgs eventargs = OsaConverter.CreateOsaHKeyPressEventArgs(eventdata);
                    evtarg = eventargs;
                    if (null != eventargs.DeviceInfo)
                    {
                        device = GetGlobalDevice(eventargs.DeviceInfo.DeviceId);
                    }
                    if (null != device)
                    {
                        Trace.Write(device.ToString());
                        device.OnHKeyPressed(eventargs);
                        if (null != device.OsaSession)
                        {
                            device.OsaSession.OnHKeyPressed(eventargs);
                        }
                    }
                }
                else if (eventdata.details is DETAILS_ON_SYSTEM_ERROR_TYPE)
                {
                    // A system error goes to the device first and then its session, the same way
                    // as key presses.
                    OsaSystemErrorEventArgs eventargs = OsaConverter.CreateOsaSystemErrorEventArgs(eventdata);
                    evtarg = eventargs;
                    if (null != eventargs.DeviceInfo)
                    {
                        device = GetGlobalDevice(eventargs.DeviceInfo.DeviceId);
                    }
                    if (null != device)
                    {
                        Trace.Write(device.ToString());
                        device.OnSystemError(eventargs);
                        if (null != device.OsaSession)
                        {
                            device.OsaSession.OnSystemError(eventargs);
                        }
                    }
                }
                else if (eventdata.details is DETAILS_ON_USER_LOGOUT_TYPE)
                {
                    // A user logout goes to the device and its session; the account notification
                    // below still runs for the logged-out user.
                    OsaLogoutEventArgs eventargs = OsaConverter.CreateOsaLogoutEventArgs(eventdata);
                    evtarg = eventargs;
                    if (null != eventargs.DeviceInfo)
                    {
                        device = GetGlobalDevice(eventargs.DeviceInfo.DeviceId);
                    }
                    if (null != device)
                    {
                        Trace.Write(device.ToString());
                        device.OnLogout(eventargs);
                        if (null != device.OsaSession)
                        {
                            device.OsaSession.OnLogout(eventargs);
                        }
                    }
                }
				else if (eventdata.details is DETAILS_ON_MODE_EXITED_TYPE)
				{
					// Mode exit has no dedicated converter, so a plain OsaEventArgs is built
					// directly from the raw user and device info with no job.
					OsaEventArgs eventargs = new OsaEventArgs(OsaConverter.CreateUserInfo(eventdata.userinfo), OsaConverter.CreateDeviceInfo(eventdata.deviceinfo), null);
					evtarg = eventargs;
					if (null != eventargs.DeviceInfo)
					{
						device = GetGlobalDevice(eventargs.DeviceInfo.DeviceId);
					}
					if (null != device)
					{
						Trace.Write(device.ToString());
						device.OnExit(eventargs);
					}

					// The session notification repeats the device null check because it sits
					// outside the block above.
					if (null != device && null != device.OsaSession)
					{
						device.OsaSession.OnExited(eventargs);
					}
				}
				else
                {
                    // Detail types with no branch are only logged; evtarg stays null for them.
                    if (log.IsInfoEnabled)
                    {
                        log.Info("Default Event " + eventdata.ToString());
                    }
                }

                // Every event whose user has a non-empty account id is also forwarded to that
                // account, but only when an accounting service is configured. Unrecognized events
                // pass a null evtarg.
                if (eventdata.userinfo != null
                    && eventdata.userinfo.accountid.Length > 0
                    && Torvalix.BusinessObjects.Account.OsaAccountManager.GetManager().AccountingService != null)
                {
                    OsaAccount account = Torvalix.BusinessObjects.Account.OsaAccountManager.GetManager().GetAccount(eventdata.userinfo.accountid, null);
                    if (account != null)
                    {
                        account.OnGenericEvent(evtarg);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure in the dispatch or in a callback is logged and rethrown, so the
                // device receives a SOAP fault.
                if( log.IsErrorEnabled )
                {
                    log.Error("Error in EVENT WEBSERVICE: ", ex);
                }
                throw ex;
            }
        }

		/// <summary>
		/// Authorize() is called by the MFP 
		/// when any job is about to start executing.
		/// It checks to see if the  account is authorized for the required 
		/// job settings, as determined by the function account balances.
		/// The MFP provides user_info and configdata 
		/// in order to be authorized. 
		/// The return is an array of TARGET_TYPE 
		/// which consists of page limits 
		/// for various job settings.
		/// </summary>
		[WebMethod(Description=@"
			Authorize() is called by the MFP 
			when any job is about to start executing.
			It checks to see if the  account is authorized for the required 
			job settings, as determined by the function account balances.
			The MFP provides user_info and configdata 
			in order to be authorized. 
			The return is an array of TARGET_TYPE 
			which consists of page limits 
			for various job settings.
			")]
		[SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-1-1/Authorize", RequestNamespace="urn:schemas-sc-jp:mfp:osa-1-1", ResponseNamespace="urn:schemas-sc-jp:mfp:osa-1-1", Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlArrayItem("limits", IsNullable=false), XmlArray("xml-doc-limits")]
        public override LIMITS_TYPE[] Authorize([XmlElement("mfp-job-id")]MFP_JOB_ID_TYPE mfpjobid, [XmlElement("user-info")]CREDENTIALS_BASE_TYPE userinfo, [XmlElement("device-info")]DEVICE_INFO_TYPE deviceinfo, [XmlElement("job-settings")]JOBSETTINGS_TYPE jobsettings, [XmlAttribute] ref System.String generic, [XmlAttribute("product-family", DataType = "positiveInteger")]System.String productfamily, [XmlAttribute("product-version")]System.String productversion, [XmlAttribute("operation-version")]System.String operationversion)
		{
            // Parameter and device checks run before the try block, so their exceptions skip this
            // method's error logging.
            if (log.IsDebugEnabled)
            {
                log.Debug("Authorize");
            }

            // An account id is mandatory; a null user or an empty id is treated as an invalid
            // parameter.
            if ((null == userinfo) || (0 == userinfo.accountid.Length))
			{
				throw new ApplicationException(Resource.ResourceManager["Exception.InvalidParameter"]);
			}

			// The device must already be registered, which Hello does; an unknown uuid is
			// rejected.
			OsaDevice device = OsaDeviceManager.GetManager().GetDeviceById(deviceinfo.uuid);
			if (null == device)
			{
				throw new ApplicationException(Resource.ResourceManager["Exception.Device.Invalid"]);
			}

            try
			{
				if (log.IsInfoEnabled)
				{
					log.Info("Getting account targets for " + userinfo.accountid);
				}
				// An unknown account falls through to the invalid-account exception after this
				// block, inside the try, so that case is logged.
				OsaAccount account = OsaAccountManager.GetManager().GetAccount(userinfo.accountid);
				if (null != account)
				{
					OsaJob job = null;
					// The job id element is optional; without it the account is asked for an
					// allowance with a null job.
					if (null != mfpjobid)
					{
						job = OsaConverter.CreateJobInfo(mfpjobid.Item);
					}

					//Result permission from device.
					OsaAllowance deviceAllowance = device.GetAllowance();
					if (null == deviceAllowance)
					{
						throw new ApplicationException(Resource.ResourceManager["Exception.Device.NotInitialized"]);
					}

					OsaJobSettings settings = OsaConverter.GetOsaJobSettings(jobsettings);
					// Starts empty, so modes that select no feature ask the account about nothing
					// and return the device allowance unchanged.
					OsaLimitsFeature[] limitsTypes = new OsaLimitsFeature[] {};

					// Maps the job mode to the limit features whose values the account may
					// override. Each case first checks that the device has any features at all. In
					// the single-feature cases an ArgumentException from the feature indexer is
					// not caught locally and reaches the outer catch.
					switch (settings.JobMode)
					{
						// Scan2Home is limited by the Copy feature.
						case JobModeEnum.Scan2Home:
                            {
							if (0 < deviceAllowance.LimitsFeatures.Count)
							{
								limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.Copy] };
							}
							break;
						}

						// All print-type modes share the Print feature.
						case JobModeEnum.PrintFile:
						case JobModeEnum.PrintNotify:
						case JobModeEnum.PrintEcoPrint:
						case JobModeEnum.HPImage:
							{
							if (0 < deviceAllowance.LimitsFeatures.Count)
							{
								limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.Print] };
							}
							break;
						}

						// Printing from a folder is limited by the document-filing print feature.
						case JobModeEnum.PrintFolder:
							{
							if (0 < deviceAllowance.LimitsFeatures.Count)
							{
								limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.DocFilingPrint] };
							}
							break;
						}

						case JobModeEnum.PrintList:
							{
							if (0 < deviceAllowance.LimitsFeatures.Count)
							{
								limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.ListPrint] };
							}
							break;
						}

						// Collects up to four features, and a lookup that throws ArgumentException
						// is skipped. Because i advances only after a successful assignment, the
						// next feature fills the slot. For example, if only Scanner and IFaxSend
						// resolve, the buffer holds two entries and i ends at 2.
						case JobModeEnum.Copy2InternetFax:
							{
								if (0 < deviceAllowance.LimitsFeatures.Count)
								{
									int i = 0;
									OsaLimitsFeature[] tmpLimitsTypes = new OsaLimitsFeature[4];
									try
									{
										tmpLimitsTypes[i] = deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.Scanner];
										i++;
									}
									catch (ArgumentException)
									{
									}
									try
									{
										tmpLimitsTypes[i] = deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.FaxSend];
										i++;
									}
									catch (ArgumentException)
									{
									}
									try
									{
										tmpLimitsTypes[i] = deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.IFaxSend];
										i++;
									}
									catch (ArgumentException)
									{
									}
									try
									{
										tmpLimitsTypes[i] = deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.Fax2Send];
										i++;
									}
									catch (ArgumentException)
									{
									}
									// Copies only the first i buffered entries, so skipped
									// features leave no null gaps in the array sent to the
									// account.
									limitsTypes = new OsaLimitsFeature[i];
									for (int j = 0; j < i; j++)
									{
										limitsTypes[j] = tmpLimitsTypes[j];
									}
								}
								break;
							}

						case JobModeEnum.Scan2Email:
						case JobModeEnum.Scan2SMB:
						case JobModeEnum.Scan2FTP:
						case JobModeEnum.Scan:
							{
								if (0 < deviceAllowance.LimitsFeatures.Count)
								{
									limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.Scanner] };
								}
								break;
							}

						case JobModeEnum.Fax2InternetFax:
							{
								if (0 < deviceAllowance.LimitsFeatures.Count)
								{
									limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.FaxSend] };
								}
								break;
							}

						// Same skip-and-compact pattern as above, over the Scanner and FaxSend
						// features only; with only Scanner present the result has length 1.
						case JobModeEnum.Scan2Internetfax:
							{
								if (0 < deviceAllowance.LimitsFeatures.Count)
								{
									int i = 0;
									OsaLimitsFeature[] tmpLimitsTypes = new OsaLimitsFeature[2];
									try
									{
										tmpLimitsTypes[i] = deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.Scanner];
										i++;
									}
									catch (ArgumentException) { }
									try
									{
										tmpLimitsTypes[i] = deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.FaxSend];
										i++;
									}
									catch (ArgumentException) { }
									limitsTypes = new OsaLimitsFeature[i];
									for (int j = 0; j < i; j++)
									{
										limitsTypes[j] = tmpLimitsTypes[j];
									}
								}
								break;
							}
						// Copy and Copy2Email are limited by the Scanner feature, the same as the
						// scan modes above.
						case JobModeEnum.Copy:
						case JobModeEnum.Copy2Email:
							{
                                if (0 < deviceAllowance.LimitsFeatures.Count)
                                {
                                    limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.Scanner] };
                                }
                                break;
                            }

						// Internet fax modes use the IFaxSend feature.
						case JobModeEnum.InternetFax:
						case JobModeEnum.Copy2IFax:
							{
								if (0 < deviceAllowance.LimitsFeatures.Count)
								{
									limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.IFaxSend] };
								}
								break;
							}

						// Copy2Fax and Copy2Factory use the FaxSend feature.
						case JobModeEnum.Copy2Fax:
						case JobModeEnum.Copy2Factory:
							{
								if (0 < deviceAllowance.LimitsFeatures.Count)
								{
									limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.FaxSend] };
								}
								break;
							}

						// These copy-to-destination modes are limited only by the Scanner feature.
						case JobModeEnum.Copy2FTP:
						case JobModeEnum.Copy2SMB:
						case JobModeEnum.Copy2Box:
                        case JobModeEnum.Copy2DocFiling:
                        case JobModeEnum.Copy2Lan:
						case JobModeEnum.Copy2Destination:
                            {
                                if (0 < deviceAllowance.LimitsFeatures.Count)
                                {
                                    limitsTypes = new OsaLimitsFeature[] { deviceAllowance.LimitsFeatures[FeatureLimitsNameEnum.Scanner] };
                                }
                                break;
                            }

                        // These modes select no feature; the account still gets GetAllowance with
                        // an empty array, and the reply equals the device allowance.
                        case JobModeEnum.Scan2Factory:
                        case JobModeEnum.Copy2SharedFolder:
                        case JobModeEnum.Copy2External:
						case JobModeEnum.Copy2USB:
                        case JobModeEnum.Copy2IC:
                        case JobModeEnum.UTscanSaveInMyFolder:
                        case JobModeEnum.UTscanSaveInMyBox:
						case JobModeEnum.Scan2URL:
                        case JobModeEnum.UTscanSaveInNetworkFolder:
                        case JobModeEnum.UTscanSad:
                        case JobModeEnum.UTscanSadLight:
                        case JobModeEnum.UTscanSad0Page:
                        case JobModeEnum.Scan2SharedFolder:
						case JobModeEnum.Scan2DocFiling:
						case JobModeEnum.Scan2External:
						case JobModeEnum.AutoFile:
                        case JobModeEnum.Scan2Me:
                        case JobModeEnum.HDDBackup:
                        case JobModeEnum.HDDRestore:
                        case JobModeEnum.ScanAndEmailSend:
                        case JobModeEnum.ServerScan:
                        case JobModeEnum.ScanForManagedServer:
                        case JobModeEnum.SignatureScan:
                            {
                                break;
                            }

                        // A mode with no case is an error reported with the mode's system name
                        // from the request, and it aborts authorization.
                        default:
							ApplicationException appEx = new ApplicationException(string.Format(Resource.ResourceManager["Exception.RES_InvalidJobMode"], jobsettings.jobmode.sysname));
							if (log.IsErrorEnabled)
							{
								log.Error("Error in Authorize webservice: ", appEx);
							}
							throw appEx;
					}

                    // The loop below reads Limits from these same feature objects, so whatever
                    // account.GetAllowance leaves in them is what gets applied.
                    account.GetAllowance(job, settings, limitsTypes);
					// The merged limits are written into a new OsaAllowance built from the device
					// allowance, and that object is converted for the reply.
					OsaAllowance result = new OsaAllowance(deviceAllowance);
					foreach (OsaLimitsFeature limitsType in limitsTypes)
					{
						try
						{
							// For each selected feature, every key in the result's limits takes
							// the account's value for the same key; keys found only in the
							// account's limits are ignored. For example, {pages: 100} with the
							// account giving {pages: 20} becomes {pages: 20}.
							OsaLimits osaAllowanceLimits = result.LimitsFeatures[limitsType.Name].Limits;
							OsaLimits osaAccountLimits = limitsType.Limits;
							if (null != osaAllowanceLimits && null != osaAccountLimits)
							{
								IDictionaryEnumerator iter = osaAllowanceLimits.GetEnumerator();
								while (iter.MoveNext())
								{
									DictionaryEntry item = iter.Entry;
									osaAllowanceLimits[item.Key] = osaAccountLimits[item.Key];
								}
							}
						}
						catch (ArgumentException ex)
						{
							Trace.WriteLine(ex);
						}
					}

					// The merged allowance is converted to the wire LIMITS_TYPE array declared as
					// "xml-doc-limits" with "limits" items.
					LIMITS_TYPE[] retval = OsaConverter.GetMfpLimitsType(result);
					return retval;
				}
				throw new ApplicationException(Resource.ResourceManager["Exception.InvalidAccount"]);
			}
			catch (Exception ex)
			{
				if (log.IsErrorEnabled)
				{
                    log.Error("Error in Authorize WEBSERVICE: ", ex);
				}
				throw ex;
			}
		}

		/// <summary>
		/// Remote job authentication: checks the account through the accounting service and returns
		/// the device ACL narrowed for that account.
		/// </summary>
		[WebMethod(Description=@"
			Authenticate() is called by the MFP when 
			it receives a job request from another device (such as 
			a print request from a PC). This is the MFP asking 
			external authority to authenticate this device.
			Authenticate() is NOT called during walk-up jobs 
			where the user has logged on via the MFP on front panel. 
			This is because the user is already authenticated 
			through methods called from the UI channel.
			")]
		[SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-1-1/Authenticate", RequestNamespace="urn:schemas-sc-jp:mfp:osa-1-1", ResponseNamespace="urn:schemas-sc-jp:mfp:osa-1-1", Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("xml-doc-acl")]
        public override ACL_DOC_TYPE Authenticate([XmlElement("user-info")]CREDENTIALS_TYPE userinfo, [XmlElement("device-info")]DEVICE_INFO_TYPE deviceinfo, [XmlAttribute] ref System.String generic, [XmlAttribute("product-family", DataType="positiveInteger")]System.String productfamily, [XmlAttribute("operation-version")]System.String productversion, System.String operationversion)
		{
			if (log.IsDebugEnabled)
			{
				log.Debug("Authenticate");
			}

			// The same preconditions as Authorize, checked outside the try so they are not logged
			// here.
			if ((null == userinfo) || (0 == userinfo.accountid.Length))
			{
				throw new ApplicationException(Resource.ResourceManager["Exception.InvalidParameter"]);
			}

			OsaDevice device = OsaDeviceManager.GetManager().GetDeviceById(deviceinfo.uuid);
			if (null == device)
			{
				throw new ApplicationException(Resource.ResourceManager["Exception.Device.Invalid"]);
			}

			try
			{
				// Unlike Event, this path needs an accounting service and fails without one.
				if (OsaAccountManager.GetManager().AccountingService == null)
				{
					throw new ApplicationException(Resource.ResourceManager["Exception.MissingAccountingService"]);
				}

				// Opaque metadata is optional; without it the credentials are built with a null
				// metadata array.
				XmlElement[] metadata = null;
				if (userinfo.metadata != null)
				{
					metadata = userinfo.metadata.Any;
				}

				OsaCredentials credentials = new OsaCredentials(userinfo.accountid, metadata);

				log.Info("Authenticating " + credentials.ToString());


				// A failed validation raises a SecurityException whose message includes the
				// account id, and the catch below logs and rethrows it.
				if (!OsaAccountManager.GetManager().AccountingService.Validate(credentials))
				{
					throw new SecurityException(Resource.ResourceManager.FormatMessage("Exception.InvalidAccount", userinfo.accountid));
				}

				// The account is looked up only after validation succeeds; a validated id with no
				// account object still ends as invalid account.
				OsaAccount account = OsaAccountManager.GetManager().GetAccount(userinfo.accountid);
				if (null != account)
				{
					// Reads back the ACL Hello stored on the device; a device without one is
					// reported as not initialized.
					OsaAcl devicePermission = device.GetAcl();

					if (null == devicePermission)
					{
						throw new ApplicationException(Resource.ResourceManager["Exception.Device.NotInitialized"]);
					}

					// The device ACL object is stamped with the account id and then passed to the
					// account, and that same object is converted for the reply. Any changes
					// account.GetAcl makes to it are therefore returned to the device.
					devicePermission.AccountID = account.Credentials.AccountId;

					account.GetAcl(deviceinfo.uuid, devicePermission);
					ACL_DOC_TYPE retVal = OsaConverter.GetMfpAclType(devicePermission);
					return retVal;
				}

				log.Info("No account found");
				throw new ApplicationException(Resource.ResourceManager["Exception.InvalidAccount"]);
			}
			catch (System.Exception ex2)
			{
				if (log.IsErrorEnabled)
				{
					log.Error("Error in Authentication WEBSERVICE: ", ex2);
				}
				throw ex2;
			}
		}

		/// <summary>
		/// This web service is called by the MFP when it powers up. 
		///							The MFP sends the information about itself so 
		///							that the server can store the information. 
		/// </summary>
		[WebMethod(Description = @"	This web service is called by the MFP when it powers up. 
									The MFP sends the information about itself so 
									that the server can store the information. 
			")]
		[SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-1-1/Hello", RequestNamespace = "urn:schemas-sc-jp:mfp:osa-1-1", ResponseNamespace = "urn:schemas-sc-jp:mfp:osa-1-1", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public override void Hello([XmlElement("device-info")] DEVICE_INFO_TYPE deviceinfo, [XmlElement(IsNullable = true)] CREDENTIALS_TYPE Credentials, [XmlArray("osa-reg-applications", IsNullable = true), XmlArrayItem("osa-reg-app", IsNullable = false)] OSA_REG_APPLICATION_TYPE[] osaregapplications, [XmlArray("mfp-web-services", IsNullable = true), XmlArrayItem("web-service", IsNullable = false)] MFP_WEBSERVICE_TYPE[] mfpwebservices, [XmlElement("xml-doc-acl", IsNullable = true)] ACL_DOC_TYPE xmldocacl, [XmlArray("xml-doc-limits", IsNullable = true), XmlArrayItem("limits", IsNullable = false)] LIMITS_TYPE[] xmldoclimits, [XmlArray(IsNullable = true), XmlArrayItem("counter", IsNullable = false)] COUNTER_TYPE[] counters, [XmlAttribute] ref System.String generic, [XmlAttribute("product-family", DataType = "positiveInteger")] System.String productfamily, [XmlAttribute("product-version")] System.String productversion, [XmlAttribute("operation-version")] System.String operationversion)
		{
			// Called when the device powers up; it registers the device or refreshes an existing
			// registration with the state it reports.
			if (log.IsDebugEnabled)
            {
                log.Debug("Hello");
            }
			// Device info is the only mandatory part; every other part of the message may be null.
			if ((null == deviceinfo))
            {
                throw new ApplicationException(Resource.ResourceManager["Exception.Device.MissingDeviceinfo"]);
            }

            try
            {
                // A device already known by uuid is reused, so its object is updated in place;
                // otherwise a new one is built from the request.
                OsaDevice device = OsaDeviceManager.GetManager().GetDeviceById(deviceinfo.uuid);
                if (null == device)
                {
                    device = OsaConverter.CreateDeviceInfo(deviceinfo);
                }

                // Credentials sent by the device may be absent and are passed through the factory
                // as they are.
                device.SetReadOnlyCredentials(OsaCredentials.CreateOsaCredentials(Credentials));

                // The ACL and limits reported here are the ones Authenticate and Authorize later
                // read back from the device.
                OsaAcl acl = OsaConverter.CreateAcl(xmldocacl);
                device.SetAcl(acl);

                OsaAllowance allowance = OsaConverter.CreateAllowance(xmldoclimits);
                device.SetAllowance(allowance);
                // The hello event args are built before the device info is updated and
                // registration happens, and always give DeviceRestart as the reason.
                OsaHelloEventArgs helloArgs = OsaConverter.CreateOsaHelloEventArgs(device, acl, allowance, 
                                                                    osaregapplications, mfpwebservices, 
                                                                    counters, HelloReason.DeviceRestart);
                OsaConverter.UpdateDeviceInfo(device, deviceinfo);
                // Reloads the configuration settings, which include the scan prompt pages the
                // scan-completed handler needs, and clears the device's event table before
                // registering.
                device.ConfigSettings = SessionModule.GetConfigurations();
                device.ClearEventTable();
                // Registration comes before the account manager and the Hello event subscribers
                // are notified, so they find the device already registered.
                OsaDeviceManager.GetManager().RegisterDevice(device, false);
                OsaAccountManager.GetManager().OnHello(helloArgs);

                // Passes the current HTTP application instance, so this call relies on running
                // inside an ASP.NET request.
                OsaDeviceManager.RaiseHello(device, HelloReason.DeviceRestart, HttpContext.Current.ApplicationInstance);
            }
            catch (Exception ex)
            {
                // Any failure during registration is logged and rethrown as a SOAP fault to the
                // device.
                if( log.IsErrorEnabled )
                {
                    log.Error( "Error in Hello.", ex );
                }
                throw ex;
            }
		}

		/// <summary>
		/// GetUserInfo() method is implemented by 
		/// external authority applications. It retrieves 
		/// information about the user identified by account-id.
		/// When the MFP needs information about the user, 
		/// it calls the GetUserInfo method exposed by the external 
		/// authority application's web service, passing the account-id. 
		/// This can occur just after EnableDevice or AuthenticateResponse.
		/// The CREDENTIALS_TYPE value returned tells the MFP information 
		/// about the user specified. Besides account-id, it contains metadata, 
		/// which in turn typically contains login-name, display-name and 
		/// email-address of the user.
		/// </summary>
		[SoapDocumentMethod("urn:schemas-sc-jp:mfp:osa-1-1/GetUserInfo", RequestNamespace="urn:schemas-sc-jp:mfp:osa-1-1", ResponseNamespace="urn:schemas-sc-jp:mfp:osa-1-1", Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[WebMethod(Description=@"
			GetUserInfo() method is implemented by 
            external authority applications. It retrieves 
            information about the user identified by account-id.
            When the MFP needs information about the user, 
            it calls the GetUserInfo method exposed by the external 
            authority application's web service, passing the account-id. 
            This can occur just after EnableDevice or AuthenticateResponse.
            The CREDENTIALS_TYPE value returned tells the MFP information 
            about the user specified. Besides account-id, it contains metadata, 
            which in turn typically contains login-name, display-name and 
            email-address of the user.
			")]
		[return: XmlElement("user-info")]
		public override CREDENTIALS_TYPE GetUserInfo(GETUSERINFO_ARG_TYPE arg, [XmlAttribute] ref System.String generic, [XmlAttribute("product-family", DataType="positiveInteger")]System.String productfamily, [XmlAttribute("product-version")]System.String productversion, [XmlAttribute("operation-version")]System.String operationversion)
		{
			// Stays null when the account has no metadata or when one of the caught exceptions
			// occurs before the reply object is created.
			CREDENTIALS_TYPE userinfo = null;
			try
			{
				NameValueCollection metaData = null;
				// The accounting service fills metaData through an out parameter; a null result
				// means there is nothing to return for this account.
				OsaAccountManager.GetManager().AccountingService.GetAccountInfo(arg.userinfo.accountid, out metaData);
				if (metaData == null)
				{
					return null;
				}

				userinfo = new CREDENTIALS_TYPE();
				userinfo.accountid = arg.userinfo.accountid;
				
				userinfo.metadata = new OPAQUE_DATA_TYPE();
				XmlDocument document = new XmlDocument();
				// Each metadata entry becomes one "property" element named by its key. For
				// example, key "email-address" with value "x" becomes a property element with
				// sys-name "email-address" and text "x".
				XmlElement[] metaElements = new XmlElement[metaData.Count];
				for (int i = 0; i < metaData.Count; i++)
				{
					XmlElement element = document.CreateElement("property");
					XmlAttribute attribute = document.CreateAttribute("sys-name");
					// Keys[i] and GetKey(i) return the same key for index i. Get(key) joins
					// multiple values stored under that key with commas.
					System.String key = metaData.Keys[i];
					attribute.Value = metaData.GetKey(i);
					element.Attributes.Append(attribute);
					element.InnerText = metaData.Get(key);
					metaElements[i] = element;
				}
				userinfo.metadata.Any = metaElements;
			}
			catch (SoapException)
			{
				//silently gobble the error
			}
			catch (System.NotImplementedException)
			{
				//silently gobble NotImplemented messages
			}
			catch (System.Net.WebException)
			{
				//silently gobble the error
			}
			return userinfo;
		}
		
		/// <summary>
		/// Looks up a registered device by id with debug and info logging; it returns the lookup
		/// result unchanged, null included, and Event checks for null before each use.
		/// </summary>
		private OsaDevice GetGlobalDevice(string deviceID)
		{
			if (log.IsDebugEnabled)
			{
				log.Debug("private OsaDevice GetGlobalDevice(string deviceID)");
			}
			if (log.IsInfoEnabled)
			{
				log.Info("GetDeviceById(" + deviceID + ")");
			}
			OsaDevice device = OsaDeviceManager.GetManager().GetDeviceById(deviceID);

			return device;
		}
	}
}
