namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class EVENT_DATA_TYPE {
        
        private DETAILS_ABSTRACT_TYPE detailsField;
        
        private CREDENTIALS_BASE_TYPE userinfoField;
        
        private DEVICE_INFO_TYPE deviceinfoField;
        
        public DETAILS_ABSTRACT_TYPE details {
            get {
                return this.detailsField;
            }
            set {
                this.detailsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("user-info")]
        public CREDENTIALS_BASE_TYPE userinfo {
            get {
                return this.userinfoField;
            }
            set {
                this.userinfoField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("device-info")]
        public DEVICE_INFO_TYPE deviceinfo {
            get {
                return this.deviceinfoField;
            }
            set {
                this.deviceinfoField = value;
            }
        }
    }
}
