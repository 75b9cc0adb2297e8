namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CREDENTIALS_TYPE))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class CREDENTIALS_BASE_TYPE {
        
        private string accountidField;
        
        [System.Xml.Serialization.XmlElementAttribute("account-id")]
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
