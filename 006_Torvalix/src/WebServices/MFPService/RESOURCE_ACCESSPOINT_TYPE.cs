namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class RESOURCE_ACCESSPOINT_TYPE {
        
        private ACCESS_POINT_ABSTRACT_TYPE[] accesspointField;
        
        private PROPERTY_SET_TYPE[] fileinfoField;
        
        [System.Xml.Serialization.XmlElementAttribute("access-point")]
        public ACCESS_POINT_ABSTRACT_TYPE[] accesspoint {
            get {
                return this.accesspointField;
            }
            set {
                this.accesspointField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute("file-info")]
        [System.Xml.Serialization.XmlArrayItemAttribute("property", IsNullable=false)]
        public PROPERTY_SET_TYPE[] fileinfo {
            get {
                return this.fileinfoField;
            }
            set {
                this.fileinfoField = value;
            }
        }
    }
}
