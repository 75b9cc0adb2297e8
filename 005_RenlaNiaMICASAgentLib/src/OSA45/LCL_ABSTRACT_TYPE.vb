' Declares an empty abstract LCL base so XmlSerializer can carry either the custom-set or the
' group-set subclass through one field, chosen on the wire by xsi:type.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Both subclasses are registered here. Any additional LCL subclass must be added or
    ''' serialization rejects it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LCL_CUSTOM_SET_TYPE)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LCL_GROUP_SET_TYPE)), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public MustInherit Class LCL_ABSTRACT_TYPE
    End Class
End Namespace
