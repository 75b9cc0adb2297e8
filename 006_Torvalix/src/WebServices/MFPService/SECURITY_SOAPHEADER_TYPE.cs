namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlRootAttribute("Security", Namespace="urn:schemas-sc-jp:mfp:osa-1-1", IsNullable=false)]
    public partial class SECURITY_SOAPHEADER_TYPE : System.Web.Services.Protocols.SoapHeader {
        
        private string licensekeyField;
        
        private CREDENTIALS_TYPE CredentialsField;
        
        [System.Xml.Serialization.XmlElementAttribute("license-key")]
        public string licensekey {
            get {
                return this.licensekeyField;
            }
            set {
                this.licensekeyField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("credentials")]
        public CREDENTIALS_TYPE Credentials {
            get {
                return this.CredentialsField;
            }
            set {
                this.CredentialsField = value;
            }
        }
    }
}
