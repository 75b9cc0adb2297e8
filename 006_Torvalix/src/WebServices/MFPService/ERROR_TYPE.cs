namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class ERROR_TYPE {
        
        private E_OSA_ERROR_SEVERITY_TYPE severityField;
        
        private E_OSA_ERROR_MAINCODE_TYPE codeField;
        
        private string descriptionField;
        
        private SUB_ERROR_TYPE[] suberrorListField;
        
        public E_OSA_ERROR_SEVERITY_TYPE severity {
            get {
                return this.severityField;
            }
            set {
                this.severityField = value;
            }
        }
        
        public E_OSA_ERROR_MAINCODE_TYPE code {
            get {
                return this.codeField;
            }
            set {
                this.codeField = value;
            }
        }
        
        public string description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute("sub-errorList")]
        [System.Xml.Serialization.XmlArrayItemAttribute("sub-error", IsNullable=false)]
        public SUB_ERROR_TYPE[] suberrorList {
            get {
                return this.suberrorListField;
            }
            set {
                this.suberrorListField = value;
            }
        }
    }
}
