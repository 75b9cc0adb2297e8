' Describes an authenticated user as an authType string plus a metadata list of PROPERTY_TYPE
' entries. The list uses the same wrapper-plus-property-children layout as the other metadata
' holders in this namespace.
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
    Public Class AUTH_USER_INFO_TYPE

        Private authTypeField As String

        Private metadataField() As PROPERTY_TYPE

        Public Property authType() As String
            Get
                Return Me.authTypeField
            End Get
            Set(ByVal value As String)
                Me.authTypeField = value
            End Set
        End Property

        ''' <summary>
        ''' The metadata wrapper holds one property element for each array entry. Null entries are
        ''' not emitted as nil elements, and a null array omits the wrapper, so Nothing and an empty
        ''' array serialize differently.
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
