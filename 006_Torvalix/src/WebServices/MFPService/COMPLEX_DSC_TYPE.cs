namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class COMPLEX_DSC_TYPE {
        
        private PROPERTY_DSC_TYPE[] propertyField;
        
        private COMPLEX_DSC_TYPE[] complexField;
        
        private string sysnameField;
        
        [System.Xml.Serialization.XmlElementAttribute("property")]
        public PROPERTY_DSC_TYPE[] property {
            get {
                return this.propertyField;
            }
            set {
                this.propertyField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("complex")]
        public COMPLEX_DSC_TYPE[] complex {
            get {
                return this.complexField;
            }
            set {
                this.complexField = value;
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
