Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' One setting value of a property; the element text says whether it is allowed.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class ACL_SETTING_TYPE

        Private sysnameField As String

        ''' <summary>
        ''' False by default, so a setting created in code is treated as not allowed until Value is
        ''' assigned.
        ''' </summary>
        Private ValueField As Boolean

        ''' <summary>
        ''' sys-name identifies the setting value; the hyphen forces an explicit attribute name.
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

        ''' <summary>
        ''' The element text holds the Boolean. XmlSerializer reads true, false, 1 or 0 and throws
        ''' on any other text, so a malformed flag fails the whole read.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute()> _
        Public Property Value() As Boolean
            Get
                Return Me.ValueField
            End Get
            Set(ByVal value As Boolean)
                Me.ValueField = value
            End Set
        End Property
    End Class
End Namespace
