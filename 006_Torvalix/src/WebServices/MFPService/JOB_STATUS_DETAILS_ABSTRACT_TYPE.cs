namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_FINISHED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_SCANNED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_QUEUED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_STARTED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_CANCELED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_SUSPENDED_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_READY_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JOB_STATUS_DETAILS_ERROR_TYPE))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public abstract partial class JOB_STATUS_DETAILS_ABSTRACT_TYPE {
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class JOB_STATUS_DETAILS_SCANNED_TYPE : JOB_STATUS_DETAILS_ABSTRACT_TYPE {
        
        private string pagecountField;
        
        private string originalsourceField;
        
        [System.Xml.Serialization.XmlElementAttribute("page-count", DataType="positiveInteger")]
        public string pagecount {
            get {
                return this.pagecountField;
            }
            set {
                this.pagecountField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("original-source")]
        public string originalsource {
            get {
                return this.originalsourceField;
            }
            set {
                this.originalsourceField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class JOB_STATUS_DETAILS_QUEUED_TYPE : JOB_STATUS_DETAILS_ABSTRACT_TYPE {
        
        private string pos_inqueueField;
        
        private System.DateTime queue_atField;
        
        [System.Xml.Serialization.XmlElementAttribute("pos_in-queue", DataType="positiveInteger")]
        public string pos_inqueue {
            get {
                return this.pos_inqueueField;
            }
            set {
                this.pos_inqueueField = value;
            }
        }
        
        public System.DateTime queue_at {
            get {
                return this.queue_atField;
            }
            set {
                this.queue_atField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class JOB_STATUS_DETAILS_CANCELED_TYPE : JOB_STATUS_DETAILS_ABSTRACT_TYPE {
        
        private System.DateTime canceled_atField;
        
        public System.DateTime canceled_at {
            get {
                return this.canceled_atField;
            }
            set {
                this.canceled_atField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class JOB_STATUS_DETAILS_SUSPENDED_TYPE : JOB_STATUS_DETAILS_ABSTRACT_TYPE {
        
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
    public partial class JOB_STATUS_DETAILS_READY_TYPE : JOB_STATUS_DETAILS_ABSTRACT_TYPE {
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class JOB_STATUS_DETAILS_ERROR_TYPE : JOB_STATUS_DETAILS_ABSTRACT_TYPE {
        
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
    public partial class JOB_STATUS_DETAILS_FINISHED_TYPE : JOB_STATUS_DETAILS_ABSTRACT_TYPE {
        
        private System.DateTime started_atField;
        
        private System.DateTime stopped_atField;
        
        private ERROR_TYPE[] errorListField;
        
        public System.DateTime started_at {
            get {
                return this.started_atField;
            }
            set {
                this.started_atField = value;
            }
        }
        
        public System.DateTime stopped_at {
            get {
                return this.stopped_atField;
            }
            set {
                this.stopped_atField = value;
            }
        }
        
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
    public partial class JOB_STATUS_DETAILS_STARTED_TYPE : JOB_STATUS_DETAILS_ABSTRACT_TYPE {
        
        private System.DateTime started_atField;
        
        private ERROR_TYPE[] errorListField;
        
        public System.DateTime started_at {
            get {
                return this.started_atField;
            }
            set {
                this.started_atField = value;
            }
        }
        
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
}
