namespace Torvalix.WebServices.MFPService {
    using System.ComponentModel;
    using System.Web.Services;
    using System.Web.Services.Description;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    /// <summary>
    /// Client of the device's OSA 1.1 core web service (MfpWebServices/MFPCoreWS.asmx). Every call
    /// carries the Security header (licence key and credentials) and the "generic" version attribute.
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="MFPCoreWSSoap", Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ACCESS_POINT_ABSTRACT_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CREDENTIALS_BASE_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_ABSTRACT_TYPE))]
    public partial class MFPCoreWS : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private const string Ns = "urn:schemas-sc-jp:mfp:osa-1-1";
        
        private SECURITY_SOAPHEADER_TYPE securityField;
        
        private System.Threading.SendOrPostCallback GetDeviceSettingsOperationCompleted;
        
        public SECURITY_SOAPHEADER_TYPE Security {
            get {
                return this.securityField;
            }
            set {
                this.securityField = value;
            }
        }
        
        public event GetDeviceSettingsCompletedEventHandler GetDeviceSettingsCompleted;
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/GetTotalCounters", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlArrayItemAttribute("counter", IsNullable=false)]
        public COUNTER_TYPE[] GetTotalCounters([System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("GetTotalCounters", new object[] {generic});
            generic = ((string)(results[1]));
            return ((COUNTER_TYPE[])(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/Subscribe", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void Subscribe([System.Xml.Serialization.XmlElementAttribute("app-id")] string appid, [System.Xml.Serialization.XmlElementAttribute("event-id")] E_EVENT_ID_TYPE eventid, [System.Xml.Serialization.XmlElementAttribute("access-point")] ACCESS_POINT_TYPE accesspoint, bool subscribe, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("Subscribe", new object[] {appid, eventid, accesspoint, subscribe, generic});
            generic = ((string)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/GetJobSettableElements", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("xml-doc-dsc")]
        public XML_DOC_DSC_TYPE GetJobSettableElements(ARG_SETTABLE_TYPE arg, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("GetJobSettableElements", new object[] {arg, generic});
            generic = ((string)(results[1]));
            return ((XML_DOC_DSC_TYPE)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/CreateJob", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("job-id")]
        public OSA_JOB_ID_TYPE CreateJob([System.Xml.Serialization.XmlElementAttribute("job-type")] E_MFP_JOB_TYPE jobtype, [System.Xml.Serialization.XmlElementAttribute("ui-session-id")] string uisessionid, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("CreateJob", new object[] {jobtype, uisessionid, generic});
            generic = ((string)(results[1]));
            return ((OSA_JOB_ID_TYPE)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/SetJobElements", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void SetJobElements([System.Xml.Serialization.XmlElementAttribute("job-id")] OSA_JOB_ID_TYPE jobid, [System.Xml.Serialization.XmlElementAttribute("xml-doc-set")] XML_DOC_SET_TYPE settings, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("SetJobElements", new object[] {jobid, settings, generic});
            generic = ((string)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/ExecuteJob", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void ExecuteJob([System.Xml.Serialization.XmlElementAttribute("job-id")] OSA_JOB_ID_TYPE jobid, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("ExecuteJob", new object[] {jobid, generic});
            generic = ((string)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/GetJobStatus", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("job-status")]
        public JOB_STATUS_TYPE GetJobStatus([System.Xml.Serialization.XmlElementAttribute("job-id")] OSA_JOB_ID_TYPE jobid, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("GetJobStatus", new object[] {jobid, generic});
            generic = ((string)(results[1]));
            return ((JOB_STATUS_TYPE)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/GetLoginUser", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("user-info")]
        public USERINFO_TYPE GetLoginUser(GETLOGINUSER_ARG_TYPE arg, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic, [System.Xml.Serialization.XmlAttributeAttribute("product-family")] string productfamily, [System.Xml.Serialization.XmlAttributeAttribute("product-version")] string productversion, [System.Xml.Serialization.XmlAttributeAttribute("operation-version")] string operationversion) {
            object[] results = this.Invoke("GetLoginUser", new object[] {arg, generic, productfamily, productversion, operationversion});
            generic = ((string)(results[1]));
            return ((USERINFO_TYPE)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/GetDeviceSettings", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("device-info")]
        public DEVICE_INFO_TYPE GetDeviceSettings([System.Xml.Serialization.XmlAttributeAttribute()] ref string generic, [System.Xml.Serialization.XmlElementAttribute("device-setting")] out DEVICE_SETTING_TYPE devicesetting) {
            object[] results = this.Invoke("GetDeviceSettings", new object[] {generic});
            generic = ((string)(results[1]));
            devicesetting = ((DEVICE_SETTING_TYPE)(results[2]));
            return ((DEVICE_INFO_TYPE)(results[0]));
        }
        
        public void GetDeviceSettingsAsync(string generic) {
            if ((this.GetDeviceSettingsOperationCompleted == null)) {
                this.GetDeviceSettingsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDeviceSettingsOperationCompleted);
            }
            this.InvokeAsync("GetDeviceSettings", new object[] {generic}, this.GetDeviceSettingsOperationCompleted, null);
        }
        
        private void OnGetDeviceSettingsOperationCompleted(object arg) {
            if ((this.GetDeviceSettingsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetDeviceSettingsCompleted(this, new GetDeviceSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    public delegate void GetDeviceSettingsCompletedEventHandler(object sender, GetDeviceSettingsCompletedEventArgs e);
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetDeviceSettingsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal GetDeviceSettingsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public DEVICE_INFO_TYPE Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DEVICE_INFO_TYPE)(this.results[0]));
            }
        }
        
        public string generic {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[1]));
            }
        }
        
        public DEVICE_SETTING_TYPE devicesetting {
            get {
                this.RaiseExceptionIfNecessary();
                return ((DEVICE_SETTING_TYPE)(this.results[2]));
            }
        }
    }
}
