' Builds the UPnP device description XML for one device and finds the local address its
' presentation URL points at. A device only holds strings and a DeviceType. ToSoapMessage reads
' its Type, Name and UDN, asks the shared GetIPAddress for an address of the requested family, and
' maps the type through DeviceTypeHelper, which knows only the Basic type.
Imports System.Net
Imports System.Net.Sockets


Imports System.Net.NetworkInformation

Namespace Protocols.Net.SSDP

    Public Class SsdpDevice
        ''' <summary>
        ''' Only Basic is accepted by DeviceTypeHelper, so any other value makes ToSoapMessage
        ''' throw.
        ''' </summary>
        Private m_Type As DeviceType
        ''' <summary>
        ''' Not read by ToSoapMessage; the friendlyName element is filled from Name.
        ''' </summary>
        Private m_FriendlyName As String
        ''' <summary>
        ''' The manufacturer, model and description fields are only stored; ToSoapMessage writes
        ''' fixed values or empty elements in their place.
        ''' </summary>
        Private m_Manufacturer As String
        Private m_ManufacturerURL As String
        Private m_Description As String
        Private m_Name As String
        Private m_ModelNumber As String
        Private m_ModelURL As String
        ''' <summary>
        ''' Written into the UDN element as given; SsdpServer.StartSSDP passes it with a "uuid:"
        ''' prefix.
        ''' </summary>
        Private m_UDN As String
        Private m_PresentationURL As String

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Sets only Name, Type and UDN, the fields ToSoapMessage reads; the other properties stay
        ''' Nothing.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Type As DeviceType, ByVal UDN As String)
            Me.Name = Name
            Me.Type = Type
            Me.UDN = UDN
        End Sub

        Public Property Type() As DeviceType
            Get
                Return m_Type
            End Get
            Set(ByVal value As DeviceType)
                m_Type = value
            End Set
        End Property

        Public Property FriendlyName() As String
            Get
                Return m_FriendlyName
            End Get
            Set(ByVal value As String)
                m_FriendlyName = value
            End Set
        End Property

        Public Property Manufacturer() As String
            Get
                Return m_Manufacturer
            End Get
            Set(ByVal value As String)
                m_Manufacturer = value
            End Set
        End Property

        Public Property ManufacturerURL() As String
            Get
                Return m_ManufacturerURL
            End Get
            Set(ByVal value As String)
                m_ManufacturerURL = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return m_Description
            End Get
            Set(ByVal value As String)
                m_Description = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        Public Property ModelNumber() As String
            Get
                Return m_ModelNumber
            End Get
            Set(ByVal value As String)
                m_ModelNumber = value
            End Set
        End Property

        Public Property ModelURL() As String
            Get
                Return m_ModelURL
            End Get
            Set(ByVal value As String)
                m_ModelURL = value
            End Set
        End Property

        Public Property UDN() As String
            Get
                Return m_UDN
            End Get
            Set(ByVal value As String)
                m_UDN = value
            End Set
        End Property

        Public Property PresentationURL() As String
            Get
                Return m_PresentationURL
            End Get
            Set(ByVal value As String)
                m_PresentationURL = value
            End Set
        End Property
        Function ToSoapMessage(ByVal AddressFamily As System.Net.Sockets.AddressFamily) As String
            Dim ip As String
            ' IPv6 literals need square brackets inside a URL so the port colon is not read as
            ' part of the address.
            If AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 Then
                ip = "[" & GetIPAddress(AddressFamily).ToString() & "]"
            Else
                ip = GetIPAddress(AddressFamily).ToString()

            End If
            Dim XML As String
            ' modelNumber carries the version of the running application's assembly via
            ' My.Application.Info; serviceType, serviceId and the control, event and SCPD paths
            ' are the same for every device.
            XML = "<?xml version=""1.0""?><root xmlns=""urn:schemas-upnp-org:device-1-0"">" & _
        "<specVersion><major>1</major><minor>0</minor></specVersion>" & _
        "<device>" & _
        "<deviceType>" & DeviceTypeHelper.GetDeviceType(Type) & "</deviceType>" & _
        "<friendlyName>" & Name & "</friendlyName>" & _
        "<manufacturer>Contoso</manufacturer><manufacturerURL>http://www.contoso.example</manufacturerURL>" & _
        "<modelDescription/><modelName></modelName><modelNumber>Version: " & My.Application.Info.Version.ToString & "</modelNumber><modelURL/>" & _
        "<UDN>" & UDN & "</UDN>" & _
        "<iconList/><serviceList>" & _
        "<service>" & _
        "<serviceType>urn:www-contoso-example:service:micasagent:1</serviceType>" & _
        "<serviceId>urn:upnp-org:serviceId:DA821CF4-12A7-4653-AD97-E989A06D3CD4</serviceId>" & _
        "<controlURL>/upnp/control</controlURL>" & _
        "<eventSubURL>/upnp/control</eventSubURL>" & _
        "<SCPDURL>/scpd.xml</SCPDURL>" & _
        "</service></serviceList><deviceList/>" & _
        "<presentationURL>http://" & ip & ":8080</presentationURL>" & _
        "</device></root>"
            Return XML
        End Function

        ''' <summary>
        ''' Walks interfaces in the order the system reports them and returns the first non-loopback
        ''' unicast address of the requested family on an interface that is up, or Nothing if none
        ''' exists; with several adapters the result depends on that order.
        ''' </summary>
        Public Shared Function GetIPAddress(ByVal AddressFamily As System.Net.Sockets.AddressFamily) As IPAddress
            For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus = OperationalStatus.Up Then
                    For Each ip As UnicastIPAddressInformation In ni.GetIPProperties().UnicastAddresses
                        If Not IPAddress.IsLoopback(ip.Address) Then
                            If ip.Address.AddressFamily = AddressFamily Then
                                Return ip.Address
                            End If
                        End If
                    Next
                End If
            Next
            Return Nothing
        End Function
    End Class

    Friend Class DeviceTypeHelper
        ''' <summary>
        ''' Maps a DeviceType to its UPnP device URN; any value other than Basic falls out of the
        ''' Select and raises NotSupportedException, which propagates out of ToSoapMessage.
        ''' </summary>
        Friend Shared Function GetDeviceType(ByVal type As DeviceType) As String
            Select Case type
                Case DeviceType.Basic
                    Return "urn:schemas-upnp-org:device:Basic:1"
            End Select
            Throw New NotSupportedException("This device type is not yet supported.")
        End Function
    End Class

End Namespace
