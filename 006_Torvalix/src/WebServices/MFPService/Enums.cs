namespace Torvalix.WebServices.MFPService {
    using System.Xml.Serialization;
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_MFP_JOB_TYPE {
        
        PRINT,
        
        SCAN,
        
        COPY,
        
        DOCFILING
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_JOB_STATUS_TYPE {
        
        READY,
        
        QUEUED,
        
        STARTED,
        
        SCANNED,
        
        SUSPENDED,
        
        CANCELED,
        
        FINISHED,
        
        ERROR
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_EVENT_ID_TYPE {
        
        TONER_EMPTY,
        
        PAPER_EMPTY,
        
        PAPER_JAMMED,
        
        PRINTER_MALFUNCTION,
        
        COVER_OPEN,
        
        DEVICE_BUSY,
        
        DEVICE_ERROR,
        
        DEVICE_IDLE,
        
        DEVICE_OFFLINE,
        
        PAPER_PROBLEM,
        
        SCAN_JOB_COMPLETED
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_ADDRESSPOINT_TYPE {
        
        HTTP,
        
        HTTPS
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_JOB_MARK_TYPE {
        
        JobStart,
        
        JobEnd
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_TDSTAMP_MARK_TYPE {
        
        JobStart,
        
        JobEnd
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_OSA_ERROR_SEVERITY_TYPE {
        
        ERROR,
        
        WARNING
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_OSA_ERROR_MAINCODE_TYPE {
        
        SYSTEM_ERROR,
        
        JOB_ERROR,
        
        DEVICE_ERROR
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:schemas-sc-jp:mfp:osa-1-1")]
    public enum E_OSA_ERROR_SUBCODE_TYPE {
        
        GENERAL,
        
        INVALID_ARGUMENT,
        
        NOT_SUPPORTED
    }
}
