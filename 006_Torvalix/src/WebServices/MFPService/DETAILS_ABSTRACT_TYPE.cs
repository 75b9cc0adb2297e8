namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    /// <summary>
    /// What an event reports; the event-data's details carry one of the DETAILS_ON_*_TYPE kinds (xsi:type).
    /// </summary>
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_JOB_STARTED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_JOB_EXECUTE_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_SCAN_COMPLETED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_JOB_COMPLETED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_JOB_CLOSE_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_JOB_CANCEL_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_JOB_CREATE_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_HKEY_PRESSED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_SYSTEM_ERROR_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_USER_LOGOUT_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DETAILS_ON_MODE_EXITED_TYPE))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public abstract partial class DETAILS_ABSTRACT_TYPE {
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_JOB_STARTED_TYPE : DETAILS_ABSTRACT_TYPE {
        
        private MFP_JOB_ID_TYPE mfpjobidField;
        
        [System.Xml.Serialization.XmlElementAttribute("mfp-job-id")]
        public MFP_JOB_ID_TYPE mfpjobid {
            get {
                return this.mfpjobidField;
            }
            set {
                this.mfpjobidField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_JOB_EXECUTE_TYPE : DETAILS_ABSTRACT_TYPE {
        
        private MFP_JOB_ID_TYPE mfpjobidField;
        
        [System.Xml.Serialization.XmlElementAttribute("mfp-job-id")]
        public MFP_JOB_ID_TYPE mfpjobid {
            get {
                return this.mfpjobidField;
            }
            set {
                this.mfpjobidField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_SCAN_COMPLETED_TYPE : DETAILS_ABSTRACT_TYPE {
        
        private MFP_JOB_ID_TYPE mfpjobidField;
        
        private int pagenumberField;
        
        [System.Xml.Serialization.XmlElementAttribute("mfp-job-id")]
        public MFP_JOB_ID_TYPE mfpjobid {
            get {
                return this.mfpjobidField;
            }
            set {
                this.mfpjobidField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("page-number")]
        public int pagenumber {
            get {
                return this.pagenumberField;
            }
            set {
                this.pagenumberField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_JOB_COMPLETED_TYPE : DETAILS_ABSTRACT_TYPE {
        
        private JOB_RESULTS_ABSTRACT_TYPE jobresultsField;
        
        [System.Xml.Serialization.XmlElementAttribute("job-results")]
        public JOB_RESULTS_ABSTRACT_TYPE jobresults {
            get {
                return this.jobresultsField;
            }
            set {
                this.jobresultsField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_JOB_CLOSE_TYPE : DETAILS_ABSTRACT_TYPE {
        
        private MFP_JOB_ID_TYPE mfpjobidField;
        
        [System.Xml.Serialization.XmlElementAttribute("mfp-job-id")]
        public MFP_JOB_ID_TYPE mfpjobid {
            get {
                return this.mfpjobidField;
            }
            set {
                this.mfpjobidField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_JOB_CANCEL_TYPE : DETAILS_ABSTRACT_TYPE {
        
        private MFP_JOB_ID_TYPE mfpjobidField;
        
        [System.Xml.Serialization.XmlElementAttribute("mfp-job-id")]
        public MFP_JOB_ID_TYPE mfpjobid {
            get {
                return this.mfpjobidField;
            }
            set {
                this.mfpjobidField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_JOB_CREATE_TYPE : DETAILS_ABSTRACT_TYPE {
        
        private MFP_JOB_ID_TYPE mfpjobidField;
        
        [System.Xml.Serialization.XmlElementAttribute("mfp-job-id")]
        public MFP_JOB_ID_TYPE mfpjobid {
            get {
                return this.mfpjobidField;
            }
            set {
                this.mfpjobidField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_HKEY_PRESSED_TYPE : DETAILS_ABSTRACT_TYPE {
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_SYSTEM_ERROR_TYPE : DETAILS_ABSTRACT_TYPE {
        
        private ERROR_TYPE[] errorListField;
        
        [System.Xml.Serialization.XmlArrayItemAttribute("error", IsNullable=false)]
        public ERROR_TYPE[] errorList {
            get {
                return this.errorListField;
            }
            set {
                this.errorListField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_USER_LOGOUT_TYPE : DETAILS_ABSTRACT_TYPE {
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DETAILS_ON_MODE_EXITED_TYPE : DETAILS_ABSTRACT_TYPE {
    }
}
