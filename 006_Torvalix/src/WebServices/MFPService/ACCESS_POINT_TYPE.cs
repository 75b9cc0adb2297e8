namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class ACCESS_POINT_TYPE : ACCESS_POINT_ABSTRACT_TYPE {
        
        private E_ADDRESSPOINT_TYPE URLTypeField;
        
        private string ValueField;
        
        [System.Xml.Serialization.XmlAttributeAttribute("url-type")]
        public E_ADDRESSPOINT_TYPE URLType {
            get {
                return this.URLTypeField;
            }
            set {
                this.URLTypeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlTextAttribute()]
        public string Value {
            get {
                return this.ValueField;
            }
            set {
                this.ValueField = value;
            }
        }
    }
}
