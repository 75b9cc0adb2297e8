' Maps a UPnP device description XML document onto objects for XmlSerializer. The root element is
' root in the urn:schemas-upnp-org:device-1-0 namespace and holds a specVersion and a device. Each
' Device carries identity strings, a serviceList of Service entries and a deviceList of embedded
' devices of the same type. Every property names its XML element explicitly, so the element
' casing, such as manufacturerURL or UDN, is kept apart from the property names.
Imports System.Xml.Serialization

Namespace SSDP

<XmlRoot(ElementName:="root", Namespace:="urn:schemas-upnp-org:device-1-0")> _
Public Class SSDPDeviceDescription

    ''' <summary>
    ''' Both children start non-null. Deserialization replaces them through the setters when their
    ''' elements are present, and the empty defaults remain when they are absent.
    ''' </summary>
    Public Sub New()
        mobjSpecVersion = New SpecVersion()
        mobjDevice = New Device()
    End Sub

    Private mobjSpecVersion As SpecVersion
    <XmlElement("specVersion")> _
    Public Property SpecVersion() As SpecVersion
        Get
            Return mobjSpecVersion
        End Get
        Set(value As SpecVersion)
            mobjSpecVersion = value
        End Set
    End Property

    Private mobjDevice As Device
    <XmlElement("device")> _
    Public Property Device() As Device
        Get
            Return mobjDevice
        End Get
        Set(value As Device)
            mobjDevice = value
        End Set
    End Property

End Class


''' <summary>
''' When major or minor is absent the value stays 0, and a non-numeric value makes deserialization
''' fail.
''' </summary>
Public Class SpecVersion
    Private mintMajor As Integer
    <XmlElement("major")> _
    Public Property Major() As Integer
        Get
            Return mintMajor
        End Get
        Set(value As Integer)
            mintMajor = value
        End Set
    End Property

    Private mintMinor As Integer
    <XmlElement("minor")> _
    Public Property Minor() As Integer
        Get
            Return mintMinor
        End Get
        Set(value As Integer)
            mintMinor = value
        End Set
    End Property

End Class

''' <summary>
''' The same class describes the root device and each embedded device in deviceList, so the tree can
''' nest to any depth.
''' </summary>
Public Class Device
    ''' <summary>
    ''' Any string element absent from the document leaves its property Nothing, not an empty
    ''' string.
    ''' </summary>
    Private mstrDeviceType As String
    <XmlElement("deviceType")> _
    Public Property DeviceType() As String
        Get
            Return mstrDeviceType
        End Get
        Set(value As String)
            mstrDeviceType = value
        End Set
    End Property

    Private mstrFriendlyName As String
    <XmlElement("friendlyName")> _
    Public Property FriendlyName() As String
        Get
            Return mstrFriendlyName
        End Get
        Set(value As String)
            mstrFriendlyName = value
        End Set
    End Property

    Private mstrManufacturer As String
    <XmlElement("manufacturer")> _
    Public Property Manufacturer() As String
        Get
            Return mstrManufacturer
        End Get
        Set(value As String)
            mstrManufacturer = value
        End Set
    End Property

    Private mstrManufacturerUrl As String
    <XmlElement("manufacturerURL")> _
    Public Property ManufacturerURL() As String
        Get
            Return mstrManufacturerUrl
        End Get
        Set(value As String)
            mstrManufacturerUrl = value
        End Set
    End Property

    Private mstrModelName As String
    <XmlElement("modelName")> _
    Public Property ModelName() As String
        Get
            Return mstrModelName
        End Get
        Set(value As String)
            mstrModelName = value
        End Set
    End Property

    Private mstrModelNumber As String
    <XmlElement("modelNumber")> _
    Public Property ModelNumber() As String
        Get
            Return mstrModelNumber
        End Get
        Set(value As String)
            mstrModelNumber = value
        End Set
    End Property

    Private mstrModelURL As String
    <XmlElement("modelURL")> _
    Public Property ModelURL() As String
        Get
            Return mstrModelURL
        End Get
        Set(value As String)
            mstrModelURL = value
        End Set
    End Property

    Private mstrPresentationURL As String
    <XmlElement("presentationURL")> _
    Public Property PresentationURL() As String
        Get
            Return mstrPresentationURL
        End Get
        Set(value As String)
            mstrPresentationURL = value
        End Set
    End Property

    Private mstrSerialNumber As String
    <XmlElement("serialNumber")> _
    Public Property SerialNumber() As String
        Get
            Return mstrSerialNumber
        End Get
        Set(value As String)
            mstrSerialNumber = value
        End Set
    End Property

    Private mstrUDN As String
    <XmlElement("UDN")> _
    Public Property UDN() As String
        Get
            Return mstrUDN
        End Get
        Set(value As String)
            mstrUDN = value
        End Set
    End Property

    Private mstrUPC As String
    <XmlElement("UPC")> _
    Public Property UPC() As String
        Get
            Return mstrUPC
        End Get
        Set(value As String)
            mstrUPC = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer fills a read-only collection by adding items to the list the getter returns,
    ''' which is why there is no setter. The getter creates the list on first access, so it is never
    ''' Nothing.
    ''' </summary>
    Private mobjServices As List(Of Service)
    ''' <summary>
    ''' The wrapper and item names give the shape serviceList containing service elements.
    ''' </summary>
    <XmlArrayItem(ElementName:="service")> _
    <XmlArray(ElementName:="serviceList")> _
    Public ReadOnly Property Services() As List(Of Service)
        Get
            If mobjServices Is Nothing Then
                mobjServices = New List(Of Service)()
            End If
            Return mobjServices
        End Get
    End Property

    Private mobjSubDevices As List(Of Device)
    <XmlArrayItem(ElementName:="device")> _
    <XmlArray(ElementName:="deviceList")> _
    Public ReadOnly Property SubDevices() As List(Of Device)
        Get
            ' Because the getter always returns a list, serialization writes a deviceList element
            ' even when there are no embedded devices.
            If mobjSubDevices Is Nothing Then
                mobjSubDevices = New List(Of Device)()
            End If
            Return mobjSubDevices
        End Get
    End Property
End Class

''' <summary>
''' One serviceList entry; its URLs are kept as the raw strings from the document, relative or
''' absolute, and are not resolved here.
''' </summary>
Public Class Service
    Private mstrServiceType As String
    <XmlElement("serviceType")> _
    Public Property ServiceType() As String
        Get
            Return mstrServiceType
        End Get
        Set(value As String)
            mstrServiceType = value
        End Set
    End Property

    Private mstrServiceId As String
    <XmlElement("serviceId")> _
    Public Property ServiceID() As String
        Get
            Return mstrServiceId
        End Get
        Set(value As String)
            mstrServiceId = value
        End Set
    End Property

    Private mstrControlUrl As String
    <XmlElement("controlURL")> _
    Public Property ControlURL() As String
        Get
            Return mstrControlUrl
        End Get
        Set(value As String)
            mstrControlUrl = value
        End Set
    End Property

    Private mstrEventSubUrl As String
    <XmlElement("eventSubURL")> _
    Public Property EventSubURL() As String
        Get
            Return mstrEventSubUrl
        End Get
        Set(value As String)
            mstrEventSubUrl = value
        End Set
    End Property

    Private mstrSCPDURL As String
    <XmlElement("SCPDURL")> _
    Public Property SCPDURL() As String
        Get
            Return mstrSCPDURL
        End Get
        Set(value As String)
            mstrSCPDURL = value
        End Set
    End Property
End Class

End Namespace
