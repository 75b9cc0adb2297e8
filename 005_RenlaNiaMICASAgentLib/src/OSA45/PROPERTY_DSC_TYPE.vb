' Describes one configurable property for XmlSerializer. Child elements hold its constraints, a
' current value and an allowed-values list. Attributes carry its sys-name, its kind as an enum,
' and occurrence bounds kept as integer-typed strings. COMPLEX_DSC_TYPE repeats these descriptors
' to describe a whole group.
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
    Public Class PROPERTY_DSC_TYPE

        ''' <summary>
        ''' Each entry becomes a hasConstraint element inside an appInfo wrapper.
        ''' </summary>
        Private appInfoField() As CONSTRAINT_TYPE

        Private valueField As String

        Private allowedValueListField() As String

        Private sysnameField As String

        Private isTypeField As E_ISTYPE_ATTR_TYPE

        Private minOccursField As String

        Private maxOccursField As String

        ''' <summary>
        ''' Null entries are not written as nil elements. A null array removes the appInfo wrapper
        ''' entirely.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("hasConstraint", IsNullable:=false)> _
        Public Property appInfo() As CONSTRAINT_TYPE()
            Get
                Return Me.appInfoField
            End Get
            Set(ByVal value As CONSTRAINT_TYPE())
                Me.appInfoField = value
            End Set
        End Property

        ''' <summary>
        ''' The property and its setter parameter share the name value. Me.valueField therefore
        ''' targets the field unambiguously.
        ''' </summary>
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As String)
                Me.valueField = value
            End Set
        End Property

        ''' <summary>
        ''' Each allowed value is written as an allowed element inside an allowedValueList wrapper.
        ''' For example, two entries produce two allowed children in order.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("allowed", IsNullable:=false)> _
        Public Property allowedValueList() As String()
            Get
                Return Me.allowedValueListField
            End Get
            Set(ByVal value As String())
                Me.allowedValueListField = value
            End Set
        End Property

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
        ''' Without an isTypeSpecified companion, this attribute is always emitted. An unassigned
        ''' descriptor writes the enum's zero value.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property isType() As E_ISTYPE_ATTR_TYPE
            Get
                Return Me.isTypeField
            End Get
            Set(ByVal value As E_ISTYPE_ATTR_TYPE)
                Me.isTypeField = value
            End Set
        End Property

        ''' <summary>
        ''' Bounds stay as strings, so schema integers of any size pass through. Nothing omits the
        ''' attribute.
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
        ''' The positiveInteger data type excludes 0 in the schema, unlike minOccurs, which allows
        ''' it.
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
