Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Base of completed-job results; XmlInclude lists every subclass for xsi:type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(JOB_RESULTS_COMPLETED_BASE_TYPE)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(JOB_RESULTS_PRINT_COMPLETED_TYPE)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(JOB_RESULTS_SCAN_COMPLETED_TYPE)), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public MustInherit Class JOB_RESULTS_ABSTRACT_COMPLETED_TYPE
    End Class
End Namespace
