namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class OSA_JOB_ID_TYPE {
        
        private E_MFP_JOB_TYPE jobtypeField;
        
        private string uidField;
        
        private string UISessionIdField;
        
        [System.Xml.Serialization.XmlElementAttribute("job-type")]
        public E_MFP_JOB_TYPE jobtype {
            get {
                return this.jobtypeField;
            }
            set {
                this.jobtypeField = value;
            }
        }
        
        public string uid {
            get {
                return this.uidField;
            }
            set {
                this.uidField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ui-session-id")]
        public string UISessionId {
            get {
                return this.UISessionIdField;
            }
            set {
                this.UISessionIdField = value;
            }
        }
    }
}
