namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class RESOURCE_LIST_DOCFILING_TYPE : RESOURCE_LIST_ABSTRACT_TYPE {
        
        private RESOURCE_PAPER_TYPE[] paperoutField;
        
        [System.Xml.Serialization.XmlElementAttribute("paper-out")]
        public RESOURCE_PAPER_TYPE[] paperout {
            get {
                return this.paperoutField;
            }
            set {
                this.paperoutField = value;
            }
        }
    }
}
