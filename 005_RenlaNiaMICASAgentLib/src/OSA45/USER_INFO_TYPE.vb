Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' The user a job or request belongs to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class USER_INFO_TYPE

        ''' <summary>
        ''' Account that owns the job or request, held as text. It is written as an accountId
        ''' element and omitted while Nothing.
        ''' </summary>
        Private accountIdField As String

        ''' <summary>
        ''' Extra name/value pairs about the user, each a PROPERTY_TYPE keyed by sys-name.
        ''' </summary>
        Private metadataField() As PROPERTY_TYPE

        ''' <summary>
        ''' Callers identify the user by this text. It may be Nothing when the XML has no accountId
        ''' element.
        ''' </summary>
        Public Property accountId() As String
            Get
                Return Me.accountIdField
            End Get
            Set(ByVal value As String)
                Me.accountIdField = value
            End Set
        End Property

        ''' <summary>
        ''' Wrapped list: one metadata element holds a property child per entry. Nothing entries are
        ''' skipped because IsNullable is false.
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
