' Describes a group of property descriptors. It has a sys-name and occurrence bounds as
' attributes, and a flat run of property child elements, each a PROPERTY_DSC_TYPE. Bounds stay as
' strings, so XmlSerializer passes them through as integer-typed attribute text and no numeric
' parsing happens in this class.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class COMPLEX_DSC_TYPE

        ''' <summary>
        ''' Holds every direct property child in document order. Nothing means no property elements
        ''' were present or will be written.
        ''' </summary>
        Private propertyField() As PROPERTY_DSC_TYPE

        Private sysnameField As String

        Private minOccursField As String

        Private maxOccursField As String

        ''' <summary>
        ''' XmlElement without XmlArray writes the items as repeated property elements directly
        ''' under this element, with no wrapper. This differs from the metadata lists elsewhere.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("property")> _
        Public Property [property]() As PROPERTY_DSC_TYPE()
            Get
                Return Me.propertyField
            End Get
            Set(ByVal value As PROPERTY_DSC_TYPE())
                Me.propertyField = value
            End Set
        End Property

        ''' <summary>
        ''' The attribute name contains a hyphen, which cannot be a property name, so it is mapped
        ''' explicitly here.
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
        ''' String keeps unbounded schema integers intact, so a value such as "0" is written and
        ''' read back as text.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="nonNegativeInteger")> _
        Public Property minOccurs() As String
            Get
                Return Me.minOccursField
            End Get
            Set(ByVal value As String)
                Me.minOccursField = value
            End Set
        End Property

        ''' <summary>
        ''' A positiveInteger bound excludes zero in the schema. A Nothing value omits the maxOccurs
        ''' attribute entirely.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="positiveInteger")> _
        Public Property maxOccurs() As String
            Get
                Return Me.maxOccursField
            End Get
            Set(ByVal value As String)
                Me.maxOccursField = value
            End Set
        End Property
    End Class
End Namespace
