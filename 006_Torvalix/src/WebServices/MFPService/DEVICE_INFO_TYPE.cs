namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DEVICE_INFO_TYPE {
        
        private string nameField;
        
        private string locationField;
        
        private string modelnameField;
        
        private string serialnumberField;
        
        private string network_addressField;
        
        private string mac_addressField;
        
        private string uuidField;
        
        public string name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        public string location {
            get {
                return this.locationField;
            }
            set {
                this.locationField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("model-name")]
        public string modelname {
            get {
                return this.modelnameField;
            }
            set {
                this.modelnameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("serial-number")]
        public string serialnumber {
            get {
                return this.serialnumberField;
            }
            set {
                this.serialnumberField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("network-address")]
        public string network_address {
            get {
                return this.network_addressField;
            }
            set {
                this.network_addressField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("mac-address")]
        public string mac_address {
            get {
                return this.mac_addressField;
            }
            set {
                this.mac_addressField = value;
            }
        }
        
        public string uuid {
            get {
                return this.uuidField;
            }
            set {
                this.uuidField = value;
            }
        }
    }
}
