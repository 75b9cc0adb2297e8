Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' A sub feature: allowed as a whole (allow) or per detail (details).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class ACL_SUB_FEATURE_TYPE

        ''' <summary>
        ''' Nothing until set or read; a sub feature may carry details alongside, or in place of,
        ''' the allow attribute.
        ''' </summary>
        Private detailsField() As ACL_DETAIL_TYPE

        Private sysnameField As String

        ''' <summary>
        ''' Defaults to False, so reading allow alone cannot tell a missing attribute from
        ''' allow="false"; check allowSpecified.
        ''' </summary>
        Private allowField As Boolean

        ''' <summary>
        ''' XmlSerializer pairs this flag with allow through the Specified suffix of the
        ''' allowSpecified name.
        ''' </summary>
        Private allowFieldSpecified As Boolean

        ''' <summary>
        ''' Wrapped array: one details element with a detail child for each item.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("detail", IsNullable:=false)> _
        Public Property details() As ACL_DETAIL_TYPE()
            Get
                Return Me.detailsField
            End Get
            Set(ByVal value As ACL_DETAIL_TYPE())
                Me.detailsField = value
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
        ''' Setting allow also sets allowSpecified, so an assigned value is always written.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property allow() As Boolean
            Get
                Return Me.allowField
            End Get
            Set(ByVal value As Boolean)
                Me.allowField = value
                ' Without this line an assigned allow would not be written, because XmlSerializer
                ' skips the attribute while allowSpecified is False.
                Me.allowFieldSpecified = true
            End Set
        End Property

        ''' <summary>
        ''' Written only when True; True after reading if the attribute was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property allowSpecified() As Boolean
            Get
                Return Me.allowFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' Setting this to False after allow drops the attribute on write, but allowField
                ' keeps its value, so a later read of allow still returns the old value.
                Me.allowFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
