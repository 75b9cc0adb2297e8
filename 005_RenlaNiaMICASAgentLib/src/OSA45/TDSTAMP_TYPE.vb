Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' A time stamp; mark tells which moment of the job it is.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class TDSTAMP_TYPE

        ''' <summary>
        ''' Says which moment of the job this stamp records. The values come from
        ''' E_TDSTAMP_MARK_TYPE.
        ''' </summary>
        Private markField As E_TDSTAMP_MARK_TYPE

        ''' <summary>
        ''' The time itself. It is read from and written to the element text in XML dateTime form.
        ''' </summary>
        Private ValueField As Date

        ''' <summary>
        ''' A value-type enum with no Specified companion, so XmlSerializer always writes this
        ''' attribute. When the attribute is absent on read, the field keeps the enum's default
        ''' value.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property mark() As E_TDSTAMP_MARK_TYPE
            Get
                Return Me.markField
            End Get
            Set(ByVal value As E_TDSTAMP_MARK_TYPE)
                Me.markField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlText makes the element's text the Date. The text must be a valid XML dateTime, or
        ''' deserializing the enclosing document fails.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute()> _
        Public Property Value() As Date
            Get
                Return Me.ValueField
            End Get
            Set(ByVal value As Date)
                Me.ValueField = value
            End Set
        End Property
    End Class
End Namespace
