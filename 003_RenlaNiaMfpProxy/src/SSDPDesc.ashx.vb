' Builds an XML device description from an SsdpDevice named after the host machine and writes it
' as UTF-8 bytes. IsReusable returns False, so ASP.NET does not reuse a handler instance across
' requests.
Imports System.Text
Imports System.Web
Imports System.Net

Imports RenlaNia.MICASAgent.Lib.Protocols.Net

Public Class SSDPDesc : Implements IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim device As New SSDP.SsdpDevice(String.Format("Example MICAS Agent Service on {0}", My.Computer.Name), SSDP.DeviceType.Basic, "EF08B933-8BDF-4E4B-833C-AD6625D3573F")
        context.Response.ContentType = "text/xml"
        ' The caller's address family selects IPv4 or IPv6 output; IPAddress.Parse throws if
        ' UserHostAddress is not a valid IP.
        Dim ba() As Byte = Encoding.UTF8.GetBytes(device.ToSoapMessage(IPAddress.Parse(context.Request.UserHostAddress).AddressFamily))
        context.Response.OutputStream.Write(ba, 0, ba.Length)
        context.Response.StatusCode = 200
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
