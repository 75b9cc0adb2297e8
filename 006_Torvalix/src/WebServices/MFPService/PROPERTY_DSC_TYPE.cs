namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class PROPERTY_DSC_TYPE {
        
        private string valueField;
        
        private string[] allowedValueListField;
        
        private string sysnameField;
        
        public string value {
            get {
                return this.valueField;
            }
            set {
                this.valueField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayItemAttribute("allowed", IsNullable=false)]
        public string[] allowedValueList {
            get {
                return this.allowedValueListField;
            }
            set {
                this.allowedValueListField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute("sys-name")]
        public string sysname {
            get {
                return this.sysnameField;
            }
            set {
                this.sysnameField = value;
            }
        }
    }
}
