Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Limits of one job kind (sys-name such as COPY or PRINT).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class LIMITS_TYPE

        ''' <summary>
        ''' Properties limited within this job kind. The element is named property but holds
        ''' LIMITS_PROPERTY_TYPE, not PROPERTY_TYPE.
        ''' </summary>
        Private propertyField() As LIMITS_PROPERTY_TYPE

        ''' <summary>
        ''' Job kind the limits apply to, held as raw text.
        ''' </summary>
        Private sysnameField As String

        ''' <summary>
        ''' Brackets are needed because Property is a Visual Basic keyword. Each entry is written as
        ''' a property element directly under limits, with no wrapper, unlike the wrapped
        ''' PROPERTY_TYPE lists used by job results.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("property")> _
        Public Property [property]() As LIMITS_PROPERTY_TYPE()
            Get
                Return Me.propertyField
            End Get
            Set(ByVal value As LIMITS_PROPERTY_TYPE())
                Me.propertyField = value
            End Set
        End Property

        ''' <summary>
        ''' Maps to the hyphenated sys-name attribute. A lookup by job kind has to match this text.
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
    End Class
End Namespace
