namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class RESOURCE_PAPER_TYPE {
        
        private string sheetcountField;
        
        private string invalidsheetcountField;
        
        private JOB_COUNT_TYPE[] copiescountField;
        
        private JOB_COUNT_TYPE[] pagecountField;
        
        private PROPERTY_SET_TYPE[] propertyField;
        
        [System.Xml.Serialization.XmlElementAttribute("sheet-count", DataType="positiveInteger")]
        public string sheetcount {
            get {
                return this.sheetcountField;
            }
            set {
                this.sheetcountField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("invalid-sheet-count", DataType="nonNegativeInteger")]
        public string invalidsheetcount {
            get {
                return this.invalidsheetcountField;
            }
            set {
                this.invalidsheetcountField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("copies-count")]
        public JOB_COUNT_TYPE[] copiescount {
            get {
                return this.copiescountField;
            }
            set {
                this.copiescountField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("page-count")]
        public JOB_COUNT_TYPE[] pagecount {
            get {
                return this.pagecountField;
            }
            set {
                this.pagecountField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("property")]
        public PROPERTY_SET_TYPE[] property {
            get {
                return this.propertyField;
            }
            set {
                this.propertyField = value;
            }
        }
    }
}
