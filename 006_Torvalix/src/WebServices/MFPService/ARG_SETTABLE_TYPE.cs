namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class ARG_SETTABLE_TYPE {
        
        private object ItemField;
        
        [System.Xml.Serialization.XmlElementAttribute("job-type", typeof(E_MFP_JOB_TYPE))]
        [System.Xml.Serialization.XmlElementAttribute("job-id", typeof(OSA_JOB_ID_TYPE))]
        public object Item {
            get {
                return this.ItemField;
            }
            set {
                this.ItemField = value;
            }
        }
    }
}
