namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class SUB_ERROR_TYPE {
        
        private E_OSA_ERROR_SUBCODE_TYPE codeField;
        
        private string descriptionField;
        
        private RAW_DATA rawField;
        
        public E_OSA_ERROR_SUBCODE_TYPE code {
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
        
        public RAW_DATA raw {
            get {
                return this.rawField;
            }
            set {
                this.rawField = value;
            }
        }
    }
}
