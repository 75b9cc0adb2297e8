Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Per-feature access settings; default is "enabled" or "disabled".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class ACL_CUSTOM_TYPE

        ''' <summary>
        ''' Nothing until set or read, so callers must check it before looping over the features.
        ''' </summary>
        Private mfpFeatureField() As ACL_MFP_FEATURE_TYPE

        Private defaultField As String

        ''' <summary>
        ''' With XmlElement on an array, each item is written as a repeated mfpFeature element
        ''' directly inside this element, with no wrapping element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("mfpFeature")> _
        Public Property mfpFeature() As ACL_MFP_FEATURE_TYPE()
            Get
                Return Me.mfpFeatureField
            End Get
            Set(ByVal value As ACL_MFP_FEATURE_TYPE())
                Me.mfpFeatureField = value
            End Set
        End Property

        ''' <summary>
        ''' Brackets escape the Default keyword, and the attribute is written as default; the string
        ''' is stored as given, with no check for enabled or disabled.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property [default]() As String
            Get
                Return Me.defaultField
            End Get
            Set(ByVal value As String)
                Me.defaultField = value
            End Set
        End Property
    End Class
End Namespace
