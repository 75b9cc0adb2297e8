' Declares an empty abstract base for event details so XmlSerializer can carry any of three detail
' subclasses through a single field. The concrete type travels as xsi:type.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Each concrete detail type must be listed in XmlInclude. An unlisted subclass makes
    ''' serialization fail with an unexpected-type error.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DETAILS_ON_JOB_COMPLETED_TYPE)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DETAILS_ON_JOB_STARTED_TYPE)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DETAILS_ON_USER_LOGOUT_TYPE)), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public MustInherit Class DETAILS_ABSTRACT_BASE_TYPE
    End Class
End Namespace
