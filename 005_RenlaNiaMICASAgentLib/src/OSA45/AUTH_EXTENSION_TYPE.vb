' Holds one extension entry: a dataType string and a metadata list of PROPERTY_TYPE items.
' XmlSerializer writes metadata as a wrapper element with one property child for each array item,
' so the array order is the XML order.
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
    Public Class AUTH_EXTENSION_TYPE

        Private dataTypeField As String

        Private metadataField() As PROPERTY_TYPE

        Public Property dataType() As String
            Get
                Return Me.dataTypeField
            End Get
            Set(ByVal value As String)
                Me.dataTypeField = value
            End Set
        End Property

        ''' <summary>
        ''' With IsNullable false, a null array item is not written as an xsi:nil property element.
        ''' A null array drops the whole metadata wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("property", IsNullable:=false)> _
        Public Property metadata() As PROPERTY_TYPE()
            Get
                Return Me.metadataField
            End Get
            Set(ByVal value As PROPERTY_TYPE())
                Me.metadataField = value
            End Set
        End Property
    End Class
End Namespace
