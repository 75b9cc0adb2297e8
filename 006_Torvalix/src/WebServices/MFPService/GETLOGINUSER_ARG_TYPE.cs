namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GETLOGINUSER_ARG_TYPE {
        
        private string UISessionIdField;
        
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
