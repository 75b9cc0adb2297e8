// The part's files name the converter both Osa.OsaConverter and OsaConverter: one class serves both names.
global using OsaConverter = Osa.OsaConverter;

namespace Osa
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Collections.Specialized;

	using Osa.Components.Metadata;

	using Torvalix.BusinessObjects;
	using Torvalix.BusinessObjects.Common;
	using Torvalix.BusinessObjects.Device;
	using Torvalix.BusinessObjects.Event;
	using Torvalix.BusinessObjects.Job;
	using Torvalix.WebServices.MFPService;

	/// <summary>
	/// Maps the OSA 1.1 wire types to the part's objects and back. A device or job the wire data
	/// names that the application already knows is that known object.
	/// </summary>
	public static class OsaConverter
	{
		#region Users, devices and jobs
		/// <summary>
		/// A null credential block gives null; a full CREDENTIALS_TYPE is converted by
		/// OsaCredentials.CreateOsaCredentials, while any other credentials subtype keeps only its
		/// account id and gets null metadata.
		/// </summary>
		public static OsaCredentials CreateUserInfo(CREDENTIALS_BASE_TYPE userinfo)
		{
			if (userinfo == null)
			{
				return null;
			}
			CREDENTIALS_TYPE credentials = userinfo as CREDENTIALS_TYPE;
			return credentials != null ? OsaCredentials.CreateOsaCredentials(credentials) : new OsaCredentials(userinfo.accountid, null);
		}

		/// <summary>
		/// Used by OsaInterface.CreateMfpService to fill the Security header of each device call;
		/// null credentials give null, so the header then carries no credentials.
		/// </summary>
		public static CREDENTIALS_TYPE GetMfpCredentialsType(OsaCredentials credentials)
		{
			if (credentials == null)
			{
				return null;
			}
			CREDENTIALS_TYPE result = new CREDENTIALS_TYPE();
			result.accountid = credentials.AccountId;
			// The opaque metadata element is created only when there is metadata, so credentials
			// without it are sent with metadata left null.
			if (credentials.Metadata != null)
			{
				result.metadata = new OPAQUE_DATA_TYPE();
				result.metadata.Any = credentials.Metadata;
			}
			return result;
		}

		/// <summary>
		/// The registered device with the uuid, else a new device made from the data; null for no data.
		/// </summary>
		public static OsaDevice CreateDeviceInfo(DEVICE_INFO_TYPE deviceinfo)
		{
			// Without device data there is no device; the event-args factories below then pass a
			// null device on.
			if (deviceinfo == null)
			{
				return null;
			}
			// A registered device is returned as it is: the wire fields do not overwrite what it
			// already holds. Only a newly made device is filled from the data.
			OsaDevice device = OsaDeviceManager.GetManager().GetDeviceById(deviceinfo.uuid);
			if (device == null)
			{
				// A missing uuid becomes an empty id, so the new device's id is never null.
				device = new OsaDevice(deviceinfo.uuid ?? string.Empty, null);
				UpdateDeviceInfo(device, deviceinfo);
			}
			return device;
		}

		/// <summary>
		/// Copies the descriptive fields only; the uuid is left alone because it is the device's
		/// identity. Both arguments must be non-null, or a NullReferenceException follows.
		/// </summary>
		public static void UpdateDeviceInfo(OsaDevice device, DEVICE_INFO_TYPE deviceinfo)
		{
			device.NetworkAddress = deviceinfo.network_address;
			device.SerialNumber = deviceinfo.serialnumber;
			device.ModelName = deviceinfo.modelname;
			device.MACAddress = deviceinfo.mac_address;
			device.Location = deviceinfo.location;
		}

		/// <summary>
		/// The reverse of UpdateDeviceInfo, with the uuid taken from DeviceId.
		/// </summary>
		public static DEVICE_INFO_TYPE GetMfpDeviceInfoType(OsaDevice device)
		{
			DEVICE_INFO_TYPE result = new DEVICE_INFO_TYPE();
			result.uuid = device.DeviceId;
			result.network_address = device.NetworkAddress;
			result.serialnumber = device.SerialNumber;
			result.modelname = device.ModelName;
			result.mac_address = device.MACAddress;
			result.location = device.Location;
			return result;
		}

		/// <summary>
		/// The job an mfp-job-id's item names (an OSA_JOB_ID_TYPE): the known job with its uid,
		/// else a new one (a scan job for SCAN); null for a session-id, which names no job.
		/// </summary>
		public static OsaJob CreateJobInfo(object item)
		{
			// With no device given, a newly made job gets neither a device nor a session.
			return CreateJobInfo(item, null);
		}

		private static OsaJob CreateJobInfo(object item, OsaDevice device)
		{
			// Anything other than an OSA_JOB_ID_TYPE, such as a session-id item or null, names no
			// job.
			OSA_JOB_ID_TYPE jobId = item as OSA_JOB_ID_TYPE;
			if (jobId == null)
			{
				return null;
			}
			// A job already known by its uid is returned unchanged, so its device and session are
			// not re-linked here.
			OsaJob job = OsaJobManager.GetJobManager().GetJobById(jobId.uid);
			if (job == null)
			{
				// SCAN jobs become OsaScanJob so their results can carry a file; every other type
				// is a plain OsaJob.
				job = jobId.jobtype == E_MFP_JOB_TYPE.SCAN ? new OsaScanJob() : new OsaJob();
				job.JobType = (MfpJobEnum)jobId.jobtype;
				job.WSJobIdEx = jobId;
				job.DeviceEx = device;
				// The session is attached only when the device's current session has the job's UI
				// session id. For example, device session "s1" and job id UISessionId "s2" leave
				// the job without a session.
				if (device != null && device.OsaSession != null && device.OsaSession.UISessionId == jobId.UISessionId)
				{
					job.SessionEx = device.OsaSession;
				}
			}
			return job;
		}

		/// <summary>
		/// MfpJobEnum and E_MFP_JOB_TYPE list the same kinds in the same order.
		/// </summary>
		public static E_MFP_JOB_TYPE GetMfpJobType(MfpJobEnum jobType)
		{
			return (E_MFP_JOB_TYPE)jobType;
		}

		/// <summary>
		/// Results that are not JOB_RESULTS_BASE_TYPE, including null, give empty results with no
		/// job, keeping only the device passed in.
		/// </summary>
		public static OsaJobResults CreateJobResults(JOB_RESULTS_ABSTRACT_TYPE jobresults, OsaDevice device)
		{
			JOB_RESULTS_BASE_TYPE results = jobresults as JOB_RESULTS_BASE_TYPE;
			if (results == null)
			{
				return new OsaJobResults(null, device, new NameValueCollection());
			}
			// Device data inside the results takes precedence over the device the caller passed.
			if (results.deviceinfo != null)
			{
				device = CreateDeviceInfo(results.deviceinfo);
			}
			// A missing mfp-job-id gives results with a null job.
			OsaJob job = results.mfpjobid == null ? null : CreateJobInfo(results.mfpjobid.Item, device);
			NameValueCollection properties = CreateProperties(results.properties);
			// Only scan results are turned into OsaScanJobResults with a file name; all others
			// stop here.
			JOB_RESULTS_SCAN_TYPE scan = results as JOB_RESULTS_SCAN_TYPE;
			if (scan == null)
			{
				return new OsaJobResults(job, device, properties);
			}
			string fileName = null;
			if (scan.resources != null && scan.resources.deliveryinfo != null)
			{
				foreach (RESOURCE_ACCESSPOINT_TYPE delivery in scan.resources.deliveryinfo)
				{
					// The first entry that yields a file-name wins, and ?? skips parsing the rest
					// once one is found. For example, entries with none, then "a.pdf", then
					// "b.pdf" give "a.pdf". Two file-name properties in one entry come back
					// comma-joined, as NameValueCollection does.
					fileName = fileName ?? CreateProperties(delivery.fileinfo)["file-name"];
				}
			}
			return new OsaScanJobResults(job, device, properties, fileName);
		}
		#endregion

		#region Event data
		/// <summary>
		/// Only these detail types carry a job id; any other type, or null details, gives null.
		/// </summary>
		private static MFP_JOB_ID_TYPE GetMfpJobId(DETAILS_ABSTRACT_TYPE details)
		{
			if (details is DETAILS_ON_JOB_STARTED_TYPE) return ((DETAILS_ON_JOB_STARTED_TYPE)details).mfpjobid;
			if (details is DETAILS_ON_JOB_EXECUTE_TYPE) return ((DETAILS_ON_JOB_EXECUTE_TYPE)details).mfpjobid;
			if (details is DETAILS_ON_SCAN_COMPLETED_TYPE) return ((DETAILS_ON_SCAN_COMPLETED_TYPE)details).mfpjobid;
			if (details is DETAILS_ON_JOB_CLOSE_TYPE) return ((DETAILS_ON_JOB_CLOSE_TYPE)details).mfpjobid;
			if (details is DETAILS_ON_JOB_CANCEL_TYPE) return ((DETAILS_ON_JOB_CANCEL_TYPE)details).mfpjobid;
			if (details is DETAILS_ON_JOB_CREATE_TYPE) return ((DETAILS_ON_JOB_CREATE_TYPE)details).mfpjobid;
			return null;
		}

		private static OsaJob CreateJobInfo(EVENT_DATA_TYPE eventdata, OsaDevice device)
		{
			MFP_JOB_ID_TYPE mfpJobId = GetMfpJobId(eventdata.details);
			// Routes the job id through the device-aware lookup so a new job can be tied to the
			// device's session.
			return mfpJobId == null ? null : CreateJobInfo(mfpJobId.Item, device);
		}

		public static OsaJobStartEventArgs CreateOsaJobStartEventArgs(EVENT_DATA_TYPE eventdata)
		{
			// The device is resolved first because job creation needs it to match the session.
			OsaDevice device = CreateDeviceInfo(eventdata.deviceinfo);
			return new OsaJobStartEventArgs(CreateUserInfo(eventdata.userinfo), device, CreateJobInfo(eventdata, device));
		}

		public static OsaJobEventArgs CreateOsaJobEventArgs(EVENT_DATA_TYPE eventdata)
		{
			OsaDevice device = CreateDeviceInfo(eventdata.deviceinfo);
			return new OsaJobEventArgs(CreateUserInfo(eventdata.userinfo), device, CreateJobInfo(eventdata, device));
		}

		public static OsaScanCompletedEventArgs CreateOsaScanCompletedEventArgs(EVENT_DATA_TYPE eventdata)
		{
			OsaDevice device = CreateDeviceInfo(eventdata.deviceinfo);
			// The details must be DETAILS_ON_SCAN_COMPLETED_TYPE; any other type makes the cast
			// throw InvalidCastException.
			return new OsaScanCompletedEventArgs(CreateUserInfo(eventdata.userinfo), device, CreateJobInfo(eventdata, device), ((DETAILS_ON_SCAN_COMPLETED_TYPE)eventdata.details).pagenumber);
		}

		public static OsaJobCompleteEventArgs CreateOsaJobCompleteEventArgs(EVENT_DATA_TYPE eventdata)
		{
			// The event's device is only the fallback; device data inside the job results replaces
			// it.
			OsaJobResults results = CreateJobResults(((DETAILS_ON_JOB_COMPLETED_TYPE)eventdata.details).jobresults, CreateDeviceInfo(eventdata.deviceinfo));
			return new OsaJobCompleteEventArgs(CreateUserInfo(eventdata.userinfo), results);
		}

		public static OsaDocumentReadyEventArgs CreateOsaDocumentReadyEventArgs(EVENT_DATA_TYPE eventdata)
		{
			OsaJobResults results = CreateJobResults(((DETAILS_ON_JOB_COMPLETED_TYPE)eventdata.details).jobresults, CreateDeviceInfo(eventdata.deviceinfo));
			// Reads the same completed-job details as CreateOsaJobCompleteEventArgs, but keeps
			// only the device and job the results resolved.
			return new OsaDocumentReadyEventArgs(CreateUserInfo(eventdata.userinfo), results.DeviceInfo, results.JobInfo);
		}

		public static OsaHKeyPressEventArgs CreateOsaHKeyPressEventArgs(EVENT_DATA_TYPE eventdata)
		{
			return new OsaHKeyPressEventArgs(CreateUserInfo(eventdata.userinfo), CreateDeviceInfo(eventdata.deviceinfo));
		}

		public static OsaSystemErrorEventArgs CreateOsaSystemErrorEventArgs(EVENT_DATA_TYPE eventdata)
		{
			// A missing error list gives an event with no errors rather than null.
			ERROR_TYPE[] errors = ((DETAILS_ON_SYSTEM_ERROR_TYPE)eventdata.details).errorList ?? new ERROR_TYPE[0];
			return new OsaSystemErrorEventArgs(CreateUserInfo(eventdata.userinfo), CreateDeviceInfo(eventdata.deviceinfo), Array.ConvertAll<ERROR_TYPE, OsaError>(errors, CreateOsaError));
		}

		public static OsaLogoutEventArgs CreateOsaLogoutEventArgs(EVENT_DATA_TYPE eventdata)
		{
			return new OsaLogoutEventArgs(CreateUserInfo(eventdata.userinfo), CreateDeviceInfo(eventdata.deviceinfo));
		}

		/// <summary>
		/// Each list of sysname/value pairs becomes a collection; a null list gives an empty one.
		/// Repeated sysnames are kept under one key and read back comma-joined.
		/// </summary>
		public static OsaHelloEventArgs CreateOsaHelloEventArgs(OsaDevice device, OsaAcl acl, OsaAllowance allowance, OSA_REG_APPLICATION_TYPE[] applications, MFP_WEBSERVICE_TYPE[] webServices, COUNTER_TYPE[] counters, HelloReason reason)
		{
			NameValueCollection apps = new NameValueCollection();
			foreach (OSA_REG_APPLICATION_TYPE app in applications ?? new OSA_REG_APPLICATION_TYPE[0])
			{
				apps.Add(app.sysname, app.Value);
			}
			NameValueCollection services = new NameValueCollection();
			foreach (MFP_WEBSERVICE_TYPE service in webServices ?? new MFP_WEBSERVICE_TYPE[0])
			{
				services.Add(service.sysname, service.Value);
			}
			NameValueCollection counts = new NameValueCollection();
			foreach (COUNTER_TYPE counter in counters ?? new COUNTER_TYPE[0])
			{
				counts.Add(counter.sysname, counter.Value);
			}
			return new OsaHelloEventArgs(device, acl, allowance, apps, services, counts, reason);
		}
		#endregion

		#region Errors
		/// <summary>
		/// The error enums list the wire enums' values in the same order.
		/// </summary>
		public static OsaError CreateOsaError(ERROR_TYPE error)
		{
			OsaError result = new OsaError();
			result.SeverityEx = (ErrorSeverityEnum)error.severity;
			result.CodeEx = (ErrorMainCodeEnum)error.code;
			result.DescriptionEx = error.description;
			// A missing sub-error list becomes an empty array, so SubErrorListEx is never null
			// here.
			result.SubErrorListEx = Array.ConvertAll<SUB_ERROR_TYPE, OsaSubError>(error.suberrorList ?? new SUB_ERROR_TYPE[0], delegate(SUB_ERROR_TYPE subError)
			{
				OsaSubError osaSubError = new OsaSubError();
				osaSubError.CodeEx = (ErrorSubCodeEnum)subError.code;
				osaSubError.DescriptionEx = subError.description;
				osaSubError.Raw = subError.raw;
				return osaSubError;
			});
			return result;
		}

		public static string ToString(OsaSubError subError)
		{
			// For example, code X and description "jam" give "X: jam".
			return subError.Code + ": " + subError.Description;
		}

		/// <summary>
		/// ftp://user@address/path; the password is left out.
		/// </summary>
		public static string ToString(OsaFTPAccessPoint accessPoint)
		{
			if (accessPoint == null)
			{
				return string.Empty;
			}
			return "ftp://" + accessPoint.UserName + "@" + accessPoint.Address + "/" + (accessPoint.DestPath ?? string.Empty).TrimStart('/');
		}
		#endregion

		#region Settings, access and limits
		/// <summary>
		/// The job mode a job-mode sys-name names (case aside); none for an unknown name.
		/// </summary>
		public static OsaJobSettings GetOsaJobSettings(JOBSETTINGS_TYPE jobsettings)
		{
			OsaJobSettings settings = new OsaJobSettings();
			JobModeEnum jobMode;
			// Enum.TryParse also accepts numeric strings such as "99", which yield values outside
			// the enum; IsDefined rejects those, leaving the default job mode.
			if (jobsettings != null && jobsettings.jobmode != null && Enum.TryParse<JobModeEnum>(jobsettings.jobmode.sysname, true, out jobMode) && Enum.IsDefined(typeof(JobModeEnum), jobMode))
			{
				settings.JobMode = jobMode;
			}
			return settings;
		}

		public static OsaAcl CreateAcl(ACL_DOC_TYPE xmldocacl)
		{
			if (xmldocacl == null)
			{
				return null;
			}
			// A null property list leaves the ACL with just its account id.
			OsaAcl acl = new OsaAcl();
			acl.AccountID = xmldocacl.accountid;
			foreach (PROPERTY_SET_TYPE property in xmldocacl.property ?? new PROPERTY_SET_TYPE[0])
			{
				acl[property.sysname] = property.Value;
			}
			return acl;
		}

		/// <summary>
		/// The acl must not be null. Its entries are written in the order Entries gives them.
		/// </summary>
		public static ACL_DOC_TYPE GetMfpAclType(OsaAcl acl)
		{
			ACL_DOC_TYPE result = new ACL_DOC_TYPE();
			result.accountid = acl.AccountID;
			List<PROPERTY_SET_TYPE> properties = new List<PROPERTY_SET_TYPE>();
			foreach (KeyValuePair<string, string> entry in acl.Entries)
			{
				properties.Add(CreateProperty(entry.Key, entry.Value));
			}
			result.property = properties.ToArray();
			return result;
		}

		/// <summary>
		/// The allowance of the limits a device sent; features of unknown sys-names are left out.
		/// </summary>
		public static OsaAllowance CreateAllowance(LIMITS_TYPE[] xmldoclimits)
		{
			if (xmldoclimits == null)
			{
				return null;
			}
			OsaAllowance allowance = new OsaAllowance();
			foreach (LIMITS_TYPE limits in xmldoclimits)
			{
				FeatureLimitsNameEnum name;
				// The same TryParse and IsDefined pair as for job modes, ignoring case and
				// rejecting numeric names that fall outside the enum.
				if (Enum.TryParse<FeatureLimitsNameEnum>(limits.sysname, true, out name) && Enum.IsDefined(typeof(FeatureLimitsNameEnum), name))
				{
					OsaLimits osaLimits = new OsaLimits();
					// A limit with no properties still adds a feature, with empty limits.
					foreach (PROPERTY_SET_TYPE property in limits.property ?? new PROPERTY_SET_TYPE[0])
					{
						osaLimits[property.sysname] = property.Value;
					}
					allowance.LimitsFeatures.Add(new OsaLimitsFeature(name, osaLimits));
				}
			}
			return allowance;
		}

		public static LIMITS_TYPE[] GetMfpLimitsType(OsaAllowance allowance)
		{
			List<LIMITS_TYPE> result = new List<LIMITS_TYPE>();
			foreach (OsaLimitsFeature feature in allowance.LimitsFeatures)
			{
				LIMITS_TYPE limits = new LIMITS_TYPE();
				// The name is written with the enum member's spelling, which can differ in case
				// from the sysname the device sent.
				limits.sysname = feature.Name.ToString();
				List<PROPERTY_SET_TYPE> properties = new List<PROPERTY_SET_TYPE>();
				// A feature with null limits is sent with an empty property array, not a null one.
				if (feature.Limits != null)
				{
					// Keys and values are turned into strings with Convert.ToString, so a null
					// value becomes an empty string.
					IDictionaryEnumerator entries = feature.Limits.GetEnumerator();
					while (entries.MoveNext())
					{
						properties.Add(CreateProperty(Convert.ToString(entries.Key), Convert.ToString(entries.Value)));
					}
				}
				limits.property = properties.ToArray();
				result.Add(limits);
			}
			return result.ToArray();
		}

		/// <summary>
		/// A device's settable elements as metadata: a complex is a collection (its properties
		/// first), a property allowing only "true" and "false" a bool, one with allowed values a
		/// choice, any other a string.
		/// </summary>
		public static MetadataCollection CreateMetadata(XML_DOC_DSC_TYPE dsc)
		{
			MetadataCollection root = new MetadataCollection("xml-doc-dsc");
			// Null description data gives an empty root, never null.
			AddComplexes(root, dsc == null ? null : dsc.complex);
			return root;
		}

		private static void AddComplexes(MetadataCollection collection, COMPLEX_DSC_TYPE[] complexes)
		{
			foreach (COMPLEX_DSC_TYPE complex in complexes ?? new COMPLEX_DSC_TYPE[0])
			{
				MetadataCollection child = new MetadataCollection(complex.sysname);
				foreach (PROPERTY_DSC_TYPE property in complex.property ?? new PROPERTY_DSC_TYPE[0])
				{
					string[] allowed = property.allowedValueList ?? new string[0];
					// A bool needs exactly the two values "true" and "false", in either order.
					// ["false","true"] gives a MetadataBool, while ["true","false","auto"] gives a
					// choice. The value must be exactly "true" to read as true, so "TRUE" reads as
					// false.
					if (allowed.Length == 2 && Array.IndexOf(allowed, "true") >= 0 && Array.IndexOf(allowed, "false") >= 0)
					{
						child.Add(new MetadataBool(property.sysname, property.value == "true"));
					}
					else if (allowed.Length > 0)
					{
						// The constructor stores the current value without checking it against the
						// allowed list; only later assignments to StringValue are checked.
						child.Add(new MetadataStringChoice(property.sysname, property.value, allowed));
					}
					else
					{
						child.Add(new MetadataString(property.sysname, property.value));
					}
				}
				// Nested complexes are added after the properties, and this recursion gives the
				// order GetComplexes relies on.
				AddComplexes(child, complex.complex);
				collection.Add(child);
			}
		}

		/// <summary>
		/// Job settings as a device takes them: each collection below the root a complex.
		/// </summary>
		public static XML_DOC_SET_TYPE GetMfpXmlDocSetType(MetadataCollection settings)
		{
			XML_DOC_SET_TYPE result = new XML_DOC_SET_TYPE();
			result.complex = GetComplexes(settings);
			return result;
		}

		private static COMPLEX_SET_TYPE[] GetComplexes(MetadataCollection collection)
		{
			List<COMPLEX_SET_TYPE> complexes = new List<COMPLEX_SET_TYPE>();
			for (int i = 0; i < collection.Count; i++)
			{
				// Only collections become complexes, so properties directly under the root are not
				// sent.
				MetadataCollection child = collection[i] as MetadataCollection;
				if (child == null)
				{
					continue;
				}
				COMPLEX_SET_TYPE complex = new COMPLEX_SET_TYPE();
				complex.sysname = child.Name;
				List<PROPERTY_SET_TYPE> properties = new List<PROPERTY_SET_TYPE>();
				for (int j = 0; j < child.Count; j++)
				{
					// A MetadataStringChoice is also a MetadataString and is written here with its
					// chosen value.
					if (child[j] is MetadataString)
					{
						properties.Add(CreateProperty(child[j].Name, ((MetadataString)child[j]).StringValue));
					}
					else if (child[j] is MetadataBool)
					{
						properties.Add(CreateProperty(child[j].Name, ((MetadataBool)child[j]).Value ? "true" : "false"));
					}
				}
				complex.property = properties.ToArray();
				// Mirrors AddComplexes, so a tree built by CreateMetadata is written back with the
				// same nesting and order.
				complex.complex = GetComplexes(child);
				complexes.Add(complex);
			}
			return complexes.ToArray();
		}

		private static PROPERTY_SET_TYPE CreateProperty(string sysname, string value)
		{
			PROPERTY_SET_TYPE property = new PROPERTY_SET_TYPE();
			property.sysname = sysname;
			property.Value = value;
			return property;
		}

		private static NameValueCollection CreateProperties(PROPERTY_SET_TYPE[] properties)
		{
			NameValueCollection result = new NameValueCollection();
			// A null array gives an empty collection. Repeated sysnames share one key, and their
			// values are read back comma-joined.
			foreach (PROPERTY_SET_TYPE property in properties ?? new PROPERTY_SET_TYPE[0])
			{
				result.Add(property.sysname, property.Value);
			}
			return result;
		}
		#endregion
	}
}
