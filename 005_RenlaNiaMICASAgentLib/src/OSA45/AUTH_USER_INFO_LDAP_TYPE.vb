Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' User info after the MFP ran the LDAP login itself; authResult "1" means success.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class AUTH_USER_INFO_LDAP_TYPE

        ''' <summary>
        ''' Nothing until set or read, like the other fields.
        ''' </summary>
        Private authTypeField As String

        ''' <summary>
        ''' Kept as a String, so success is tested by comparing text, not a number; "01" or " 1"
        ''' would not equal "1".
        ''' </summary>
        Private authResultField As String

        Private metadataField() As PROPERTY_TYPE

        ''' <summary>
        ''' A plain String element named authType; its values are not checked here.
        ''' </summary>
        Public Property authType() As String
            Get
                Return Me.authTypeField
            End Get
            Set(ByVal value As String)
                Me.authTypeField = value
            End Set
        End Property

        Public Property authResult() As String
            Get
                Return Me.authResultField
            End Get
            Set(ByVal value As String)
                Me.authResultField = value
            End Set
        End Property

        ''' <summary>
        ''' Wrapped array: a metadata element with one property child for each PROPERTY_TYPE item.
        ''' It is Nothing until set or read, so check it before looking up a property.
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
