namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    /// <summary>
    /// An access-control list: one property per feature, "true" where it is allowed.
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class ACL_DOC_TYPE {
        
        private PROPERTY_SET_TYPE[] propertyField;
        
        private string accountidField;
        
        [System.Xml.Serialization.XmlElementAttribute("property")]
        public PROPERTY_SET_TYPE[] property {
            get {
                return this.propertyField;
            }
            set {
                this.propertyField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute("account-id")]
        public string accountid {
            get {
                return this.accountidField;
            }
            set {
                this.accountidField = value;
            }
        }
    }
}
