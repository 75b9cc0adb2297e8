Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' One MFP feature (mfpFeature element) of an ACL.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class ACL_MFP_FEATURE_TYPE

        ''' <summary>
        ''' Nothing until set or read; holds the property entries of the settingConstraints element.
        ''' </summary>
        Private settingConstraintsField() As ACL_PROPERTY_TYPE

        Private subFeatureField() As ACL_SUB_FEATURE_TYPE

        Private sysnameField As String

        ''' <summary>
        ''' XmlArrayItem without XmlElement wraps the array, giving one settingConstraints element
        ''' with a property element per item. IsNullable:=false means a Nothing item is not written
        ''' as an xsi:nil element.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("property", IsNullable:=false)> _
        Public Property settingConstraints() As ACL_PROPERTY_TYPE()
            Get
                Return Me.settingConstraintsField
            End Get
            Set(ByVal value As ACL_PROPERTY_TYPE())
                Me.settingConstraintsField = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike settingConstraints, subFeature items repeat directly under this element with no
        ''' wrapper, so the two arrays take different shapes in the same XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("subFeature")> _
        Public Property subFeature() As ACL_SUB_FEATURE_TYPE()
            Get
                Return Me.subFeatureField
            End Get
            Set(ByVal value As ACL_SUB_FEATURE_TYPE())
                Me.subFeatureField = value
            End Set
        End Property

        ''' <summary>
        ''' Maps the hyphenated sys-name attribute onto sysname; the string is kept exactly as
        ''' given.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute("sys-name")> _
        Public Property sysname() As String
            Get
                Return Me.sysnameField
            End Get
            Set(ByVal value As String)
                Me.sysnameField = value
            End Set
        End Property
    End Class
End Namespace
