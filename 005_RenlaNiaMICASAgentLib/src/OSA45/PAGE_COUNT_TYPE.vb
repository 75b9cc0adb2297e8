Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Pages counted for one combination of properties (e.g. ColorMode).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class PAGE_COUNT_TYPE

        ''' <summary>
        ''' The property values that identify this count, for example a ColorMode entry. The array
        ''' may hold several entries when the count belongs to a combination of values.
        ''' </summary>
        Private propertyField() As PROPERTY_TYPE

        ''' <summary>
        ''' Number of pages, kept as raw text. Convert and validate it before doing any arithmetic.
        ''' </summary>
        Private countField As String

        ''' <summary>
        ''' No wrapper: each entry is a property element directly under pageCount, which differs
        ''' from the wrapped properties lists on job results.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("property")> _
        Public Property [property]() As PROPERTY_TYPE()
            Get
                Return Me.propertyField
            End Get
            Set(ByVal value As PROPERTY_TYPE())
                Me.propertyField = value
            End Set
        End Property

        ''' <summary>
        ''' Written as a count child element after the property elements. It is omitted while
        ''' Nothing.
        ''' </summary>
        Public Property count() As String
            Get
                Return Me.countField
            End Get
            Set(ByVal value As String)
                Me.countField = value
            End Set
        End Property
    End Class
End Namespace
