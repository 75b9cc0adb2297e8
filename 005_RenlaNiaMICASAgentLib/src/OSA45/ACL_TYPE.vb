Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Access control list the MFP reports in ActHello; 003 caches it with XmlSerializer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class ACL_TYPE

        ''' <summary>
        ''' Nothing when no custom element was read and none was set, so callers must check it
        ''' before reaching mfpFeature.
        ''' </summary>
        Private customField As ACL_CUSTOM_TYPE

        ''' <summary>
        ''' With no XML attribute, the property is serialized as a child element named custom in the
        ''' class's osa-2-1 namespace.
        ''' </summary>
        Public Property custom() As ACL_CUSTOM_TYPE
            Get
                Return Me.customField
            End Get
            Set(ByVal value As ACL_CUSTOM_TYPE)
                Me.customField = value
            End Set
        End Property
    End Class
End Namespace
