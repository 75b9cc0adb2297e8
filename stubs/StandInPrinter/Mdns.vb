' Stand-in printer: the device's mDNS (RFC 6762) answer for its print service. It listens on
' 224.0.0.251:5353 and answers a query that asks for _pdl-datastream._tcp.local with a PTR record to
' the group, sent from the printer's own address, and announces itself so once at start, as devices do.
Imports System.Threading

Public Class Mdns
    Private Const Group As String = "224.0.0.251"
    Private Const Port As Integer = 5353
    Private Shared ReadOnly Service As String() = {"_pdl-datastream", "_tcp", "local"}
    Private ReadOnly _address As IPAddress
    Private ReadOnly _instance As String
    Private _listener As Socket

    Public Sub New(address As IPAddress, instance As String)
        _address = address
        _instance = instance
    End Sub

    Public Sub Start()
        _listener = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        _listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        _listener.Bind(New IPEndPoint(IPAddress.Any, Port))
        _listener.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(IPAddress.Parse(Group)))
        Dim listenThread As New Thread(AddressOf Listen) With {.IsBackground = True, .Name = "mDNS"}
        listenThread.Start()
        Announce()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Listen()
        Dim buffer(9000) As Byte
        Dim from As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        Try
            Do
                Dim length As Integer = _listener.ReceiveFrom(buffer, from)
                ' A query (QR bit clear) that names the print service.
                If length > 12 AndAlso (buffer(2) And &H80) = 0 AndAlso Encoding.ASCII.GetString(buffer, 12, length - 12).Contains("_pdl-datastream") Then
                    Console.WriteLine("StandInPrinter: mDNS query from {0}", from)
                    Announce()
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Private Sub Announce()
        ' The answer carries only the PTR record, with no SRV, TXT or address records in an
        ' additional section, unlike an RFC 6763 DNS-SD responder, which should add them; a client
        ' must learn host and port some other way.
        Dim answer As New List(Of Byte) From {0, 0, &H84, 0, 0, 0, 0, 1, 0, 0, 0, 0}
        Dim target As Byte() = Name({_instance}.Concat(Service))
        answer.AddRange(Name(Service))
        answer.AddRange({0, 12, 0, 1, 0, 0, &H11, &H94, CByte(target.Length >> 8), CByte(target.Length And &HFF)})
        answer.AddRange(target)
        Using sender As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            sender.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            sender.Bind(New IPEndPoint(_address, Port))
            sender.SendTo(answer.ToArray(), New IPEndPoint(IPAddress.Parse(Group), Port))
        End Using
    End Sub

    Private Shared Function Name(labels As IEnumerable(Of String)) As Byte()
        Dim bytes As New List(Of Byte)
        For Each label As String In labels
            Dim text As Byte() = Encoding.UTF8.GetBytes(label)
            bytes.Add(CByte(text.Length))
            bytes.AddRange(text)
        Next
        bytes.Add(0)
        Return bytes.ToArray()
    End Function
End Class
