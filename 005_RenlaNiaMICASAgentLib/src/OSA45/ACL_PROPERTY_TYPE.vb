Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' A job property under settingConstraints with the settings allowed for it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class ACL_PROPERTY_TYPE

        ''' <summary>
        ''' Nothing until set or read, so check it before looping over the settings.
        ''' </summary>
        Private settingField() As ACL_SETTING_TYPE

        Private sysnameField As String

        ''' <summary>
        ''' Each setting is a repeated setting element directly inside the property element, with no
        ''' wrapper, and each carries its own allowed flag as an ACL_SETTING_TYPE.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("setting")> _
        Public Property setting() As ACL_SETTING_TYPE()
            Get
                Return Me.settingField
            End Get
            Set(ByVal value As ACL_SETTING_TYPE())
                Me.settingField = value
            End Set
        End Property

        ''' <summary>
        ''' Maps the hyphenated sys-name attribute onto sysname. It names the job property whose
        ''' allowed settings are listed in setting.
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
