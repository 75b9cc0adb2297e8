namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(RESOURCE_LIST_DOCFILING_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(RESOURCE_LIST_COPY_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(RESOURCE_LIST_PRINT_TYPE))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(RESOURCE_LIST_SCAN_TYPE))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public abstract partial class RESOURCE_LIST_ABSTRACT_TYPE {
    }
}
