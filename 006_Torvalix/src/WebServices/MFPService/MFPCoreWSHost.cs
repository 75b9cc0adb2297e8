/*
 * Declares, as abstract members of a WebService base, the five operations a device calls on an
 * application; the class holds no logic, so all behaviour lives in the subclass. Every signature
 * passes generic by ref so the application can replace the device's value in its reply. Each also
 * takes product-family, product-version and operation-version only as inputs.
 */
namespace Torvalix.WebServices.MFPService {
    using System.Web.Services;
    
    /// <summary>
    /// Server side of the calls a device makes to an OSA 1.1 application (Event, Authorize,
    /// Authenticate, Hello, GetUserInfo). An application's web service derives from it and gives
    /// each method its [WebMethod] and wire form.
    /// </summary>
    [System.Web.Services.WebServiceBindingAttribute(Name="MFPCoreWSHostSoap", Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ABSTRACT_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_ABSTRACT_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CREDENTIALS_BASE_TYPE))]
    public abstract class MFPCoreWSHost : System.Web.Services.WebService {
        
        public abstract void Event(EVENT_DATA_TYPE eventdata, ref string generic, string productfamily, string productversion, string operationversion);
        
        /// <summary>
        /// Only the returned LIMITS_TYPE array and generic flow back to the device; the job id,
        /// user, device and job settings are inputs alone.
        /// </summary>
        public abstract LIMITS_TYPE[] Authorize(MFP_JOB_ID_TYPE mfpjobid, CREDENTIALS_BASE_TYPE userinfo, DEVICE_INFO_TYPE deviceinfo, JOBSETTINGS_TYPE jobsettings, ref string generic, string productfamily, string productversion, string operationversion);
        
        public abstract ACL_DOC_TYPE Authenticate(CREDENTIALS_TYPE userinfo, DEVICE_INFO_TYPE deviceinfo, ref string generic, string productfamily, string productversion, string operationversion);
        
        /// <summary>
        /// Hello returns nothing but generic; the registered applications, offered services, ACL,
        /// limits and counters arrive only as inputs.
        /// </summary>
        public abstract void Hello(DEVICE_INFO_TYPE deviceinfo, CREDENTIALS_TYPE Credentials, OSA_REG_APPLICATION_TYPE[] osaregapplications, MFP_WEBSERVICE_TYPE[] mfpwebservices, ACL_DOC_TYPE xmldocacl, LIMITS_TYPE[] xmldoclimits, COUNTER_TYPE[] counters, ref string generic, string productfamily, string productversion, string operationversion);
        
        public abstract CREDENTIALS_TYPE GetUserInfo(GETUSERINFO_ARG_TYPE arg, ref string generic, string productfamily, string productversion, string operationversion);
    }
}
