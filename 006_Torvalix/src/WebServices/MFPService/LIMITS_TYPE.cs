namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    /// <summary>
    /// The limits of one feature (sys-name, e.g. Copy): one property per limit.
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class LIMITS_TYPE {
        
        private PROPERTY_SET_TYPE[] propertyField;
        
        private string sysnameField;
        
        [System.Xml.Serialization.XmlElementAttribute("property")]
        public PROPERTY_SET_TYPE[] property {
            get {
                return this.propertyField;
            }
            set {
                this.propertyField = value;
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
