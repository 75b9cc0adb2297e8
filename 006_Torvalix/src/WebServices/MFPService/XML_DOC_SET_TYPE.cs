namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class XML_DOC_SET_TYPE {
        
        private COMPLEX_SET_TYPE[] complexField;
        
        [System.Xml.Serialization.XmlElementAttribute("complex")]
        public COMPLEX_SET_TYPE[] complex {
            get {
                return this.complexField;
            }
            set {
                this.complexField = value;
            }
        }
    }
}
