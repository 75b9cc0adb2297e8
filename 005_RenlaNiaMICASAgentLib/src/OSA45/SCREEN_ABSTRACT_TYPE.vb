' Declares an empty abstract screen base. XmlSerializer can then deliver either an application
' screen or a device-mode screen through one field, told apart by xsi:type.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Both screen subclasses must stay listed in XmlInclude, or serializing an instance of them
    ''' fails.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SCREEN_APP_TYPE)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SCREEN_MFP_TYPE)), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public MustInherit Class SCREEN_ABSTRACT_TYPE
    End Class
End Namespace
