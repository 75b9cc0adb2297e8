namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_DOCFILING_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_PRINT_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_COPY_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_BASE_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_SCAN_TYPE))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public abstract partial class JOB_RESULTS_ABSTRACT_TYPE {
    }
    
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_SCAN_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_COPY_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_PRINT_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_RESULTS_DOCFILING_TYPE))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class JOB_RESULTS_BASE_TYPE : JOB_RESULTS_ABSTRACT_TYPE {
        
        private MFP_JOB_ID_TYPE mfpjobidField;
        
        private JOB_MODE_TYPE jobmodeField;
        
        private JOB_STATUS_TYPE jobstatusField;
        
        private TDSTAMP_TYPE[] timestampField;
        
        private CREDENTIALS_BASE_TYPE userinfoField;
        
        private DEVICE_INFO_TYPE deviceinfoField;
        
        private PROPERTY_SET_TYPE[] propertiesField;
        
        [System.Xml.Serialization.XmlElementAttribute("mfp-job-id")]
        public MFP_JOB_ID_TYPE mfpjobid {
            get {
                return this.mfpjobidField;
            }
            set {
                this.mfpjobidField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("job-mode")]
        public JOB_MODE_TYPE jobmode {
            get {
                return this.jobmodeField;
            }
            set {
                this.jobmodeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("job-status")]
        public JOB_STATUS_TYPE jobstatus {
            get {
                return this.jobstatusField;
            }
            set {
                this.jobstatusField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("timestamp")]
        public TDSTAMP_TYPE[] timestamp {
            get {
                return this.timestampField;
            }
            set {
                this.timestampField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("user-info")]
        public CREDENTIALS_BASE_TYPE userinfo {
            get {
                return this.userinfoField;
            }
            set {
                this.userinfoField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("device-info")]
        public DEVICE_INFO_TYPE deviceinfo {
            get {
                return this.deviceinfoField;
            }
            set {
                this.deviceinfoField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayItemAttribute("property", IsNullable=false)]
        public PROPERTY_SET_TYPE[] properties {
            get {
                return this.propertiesField;
            }
            set {
                this.propertiesField = value;
            }
        }
    }
}
