namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class JOBSETTINGS_TYPE {
        
        private JOB_MODE_TYPE jobmodeField;
        
        [System.Xml.Serialization.XmlElementAttribute("job-mode")]
        public JOB_MODE_TYPE jobmode {
            get {
                return this.jobmodeField;
            }
            set {
                this.jobmodeField = value;
            }
        }
    }
}
