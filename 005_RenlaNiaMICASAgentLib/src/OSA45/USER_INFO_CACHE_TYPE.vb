' Carries cached user data: an accountId element, a metadata list of PROPERTY_TYPE items, and an
' optional cache attribute. The cache attribute is controlled by XmlSerializer's Specified
' pattern, so whether it appears depends on a separate flag rather than on its value.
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
    Public Class USER_INFO_CACHE_TYPE

        Private accountIdField As String

        Private metadataField() As PROPERTY_TYPE

        ''' <summary>
        ''' A Boolean cannot be Nothing, so presence is tracked separately in cacheFieldSpecified.
        ''' </summary>
        Private cacheField As Boolean

        Private cacheFieldSpecified As Boolean

        Public Property accountId() As String
            Get
                Return Me.accountIdField
            End Get
            Set(ByVal value As String)
                Me.accountIdField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("property", IsNullable:=false)> _
        Public Property metadata() As PROPERTY_TYPE()
            Get
                Return Me.metadataField
            End Get
            Set(ByVal value As PROPERTY_TYPE())
                Me.metadataField = value
            End Set
        End Property

        ''' <summary>
        ''' This attribute is written only when cacheSpecified is True. Setting cache to True alone
        ''' writes nothing, so set both.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property cache() As Boolean
            Get
                Return Me.cacheField
            End Get
            Set(ByVal value As Boolean)
                Me.cacheField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML. XmlSerializer reads it on write and sets
        ''' it to True on read when a cache attribute was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property cacheSpecified() As Boolean
            Get
                Return Me.cacheFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.cacheFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
