' Describes a device as XmlSerializer data: six string child elements plus three string
' attributes, uuid, machineid and osaversion. Every member is a plain string with no validation,
' so values are stored and emitted exactly as given. A Nothing value leaves its element or
' attribute out.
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
    Public Class DEVICE_INFO_TYPE

        ''' <summary>
        ''' Only the serial number has an explicit element name. The other child elements take their
        ''' names from the property names as written.
        ''' </summary>
        Private serialnumberField As String

        Private modelnameField As String

        Private locationField As String

        Private mac_addressField As String

        Private network_addressField As String

        Private nameField As String

        Private uuidField As String

        Private machineidField As String

        Private osaversionField As String

        ''' <summary>
        ''' The serialized element is serial-number, because a hyphen cannot appear in the property
        ''' name.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("serial-number")> _
        Public Property serialnumber() As String
            Get
                Return Me.serialnumberField
            End Get
            Set(ByVal value As String)
                Me.serialnumberField = value
            End Set
        End Property

        ''' <summary>
        ''' With no XmlElement attribute, renaming this property would rename its XML element as
        ''' well.
        ''' </summary>
        Public Property modelname() As String
            Get
                Return Me.modelnameField
            End Get
            Set(ByVal value As String)
                Me.modelnameField = value
            End Set
        End Property

        Public Property location() As String
            Get
                Return Me.locationField
            End Get
            Set(ByVal value As String)
                Me.locationField = value
            End Set
        End Property

        ''' <summary>
        ''' The underscore is part of the element name, so the element is literally mac_address.
        ''' </summary>
        Public Property mac_address() As String
            Get
                Return Me.mac_addressField
            End Get
            Set(ByVal value As String)
                Me.mac_addressField = value
            End Set
        End Property

        ''' <summary>
        ''' The address is kept as free text, and no format is enforced here.
        ''' </summary>
        Public Property network_address() As String
            Get
                Return Me.network_addressField
            End Get
            Set(ByVal value As String)
                Me.network_addressField = value
            End Set
        End Property

        ''' <summary>
        ''' The element name is simply name, which XmlSerializer takes straight from the property.
        ''' </summary>
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' This value is written on the device element's start tag rather than as a child, so any
        ''' text must be valid as an attribute value.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property uuid() As String
            Get
                Return Me.uuidField
            End Get
            Set(ByVal value As String)
                Me.uuidField = value
            End Set
        End Property

        ''' <summary>
        ''' This is an attribute like uuid. A Nothing value drops it from the tag.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property machineid() As String
            Get
                Return Me.machineidField
            End Get
            Set(ByVal value As String)
                Me.machineidField = value
            End Set
        End Property

        ''' <summary>
        ''' The version is held as a string, so comparisons between versions need parsing done
        ''' elsewhere.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property osaversion() As String
            Get
                Return Me.osaversionField
            End Get
            Set(ByVal value As String)
                Me.osaversionField = value
            End Set
        End Property
    End Class
End Namespace
