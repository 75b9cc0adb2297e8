Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' A limited property with one limit per value (e.g. per color mode).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class LIMITS_PROPERTY_TYPE

        ''' <summary>
        ''' One LIMIT_TYPE for each value of this property. Each entry is told apart by its own
        ''' sys-name attribute.
        ''' </summary>
        Private limitField() As LIMIT_TYPE

        ''' <summary>
        ''' Names the limited property. The name is kept as raw text and not validated.
        ''' </summary>
        Private sysnameField As String

        ''' <summary>
        ''' No wrapper: each entry becomes a limit element directly under this property element, in
        ''' array order.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("limit")> _
        Public Property limit() As LIMIT_TYPE()
            Get
                Return Me.limitField
            End Get
            Set(ByVal value As LIMIT_TYPE())
                Me.limitField = value
            End Set
        End Property

        ''' <summary>
        ''' The XML name sys-name contains a hyphen, so it is given explicitly here while the VB
        ''' property name drops the hyphen. The value is written as an attribute, not as an element.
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
