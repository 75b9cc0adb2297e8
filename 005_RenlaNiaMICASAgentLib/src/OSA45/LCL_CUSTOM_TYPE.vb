Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Per-job-kind limits; default is "limit" or "no_limit".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class LCL_CUSTOM_TYPE

        ''' <summary>
        ''' One entry for each job kind that has limits. Each LIMITS_TYPE carries its own sys-name.
        ''' </summary>
        Private limitsField() As LIMITS_TYPE

        ''' <summary>
        ''' Default limit setting, held as raw text. It is not checked against any fixed set of
        ''' values here.
        ''' </summary>
        Private defaultField As String

        ''' <summary>
        ''' No wrapper element: each entry becomes a limits element directly under custom, in array
        ''' order.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("limits")> _
        Public Property limits() As LIMITS_TYPE()
            Get
                Return Me.limitsField
            End Get
            Set(ByVal value As LIMITS_TYPE())
                Me.limitsField = value
            End Set
        End Property

        ''' <summary>
        ''' Brackets are needed because Default is a Visual Basic keyword. The value is written as a
        ''' default attribute on the custom element and omitted while Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property [default]() As String
            Get
                Return Me.defaultField
            End Get
            Set(ByVal value As String)
                Me.defaultField = value
            End Set
        End Property
    End Class
End Namespace
