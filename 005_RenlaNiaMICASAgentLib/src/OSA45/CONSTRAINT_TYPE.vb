' Represents a single constraint element whose name is an enum attribute and whose value is the
' element's text content. For example, an element with text 5 deserializes to Value "5", with the
' name attribute parsed into E_CONSTRAINT_NAME_ATTR_TYPE.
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
    Public Class CONSTRAINT_TYPE

        ''' <summary>
        ''' An enum is a value type and has no companion Specified flag, so the name attribute is
        ''' always written, even when never assigned.
        ''' </summary>
        Private nameField As E_CONSTRAINT_NAME_ATTR_TYPE

        Private valueField As String

        ''' <summary>
        ''' XmlSerializer writes the enum member's name, or its XmlEnum override, as the attribute
        ''' text. An unrecognized name in incoming XML fails deserialization.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property name() As E_CONSTRAINT_NAME_ATTR_TYPE
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As E_CONSTRAINT_NAME_ATTR_TYPE)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlText binds this property to the element's inner text instead of a child element. A
        ''' Nothing value yields an empty element.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute()> _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set(ByVal value As String)
                Me.valueField = value
            End Set
        End Property
    End Class
End Namespace
