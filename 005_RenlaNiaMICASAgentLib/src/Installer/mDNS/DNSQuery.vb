Namespace Installer.mDNS

  Public Class DNSQuery
    Sub New()
      ID = GenerateID()
    End Sub

    Public Property ID As UShort

    Public Function ToBytes() As Byte()

      ' Builds a single-question DNS query: a 12-byte header, then one question asking for the
      ' name _pdl-datastream._tcp.local.
      Dim listBytes As New List(Of Byte)
      Dim pdlDataStream() As Byte = System.Text.Encoding.UTF8.GetBytes("_pdl-datastream")
      Dim tcp() As Byte = System.Text.Encoding.UTF8.GetBytes("_tcp")
      Dim local() As Byte = System.Text.Encoding.UTF8.GetBytes("local")

      listBytes.AddRange(BitConverter.GetBytes(ID))

      'flags
      listBytes.Add(0)
      listBytes.Add(0)

      ' The question count is 1, written high byte first; the three zeroed two-byte fields after
      ' it are the answer, authority and additional record counts.
      listBytes.AddRange(New Byte() {0, 1})
      listBytes.AddRange(New Byte(1) {})
      listBytes.AddRange(New Byte(1) {})
      listBytes.AddRange(New Byte(1) {})

      ' Each name label is a length byte followed by its UTF-8 text (for example 4, then the four
      ' bytes of _tcp); the zero byte at the end closes the name.
      listBytes.Add(pdlDataStream.Length)
      listBytes.AddRange(pdlDataStream)
      listBytes.Add(tcp.Length)
      listBytes.AddRange(tcp)
      listBytes.Add(local.Length)
      listBytes.AddRange(local)
      listBytes.Add(0)

      ' Query type 0x00FF asks for any record type; the class that follows, 0x0001, is Internet.
      listBytes.Add(0)

      listBytes.Add(255)
      listBytes.Add(0)
      listBytes.Add(1)

      Return listBytes.ToArray
    End Function

    Private Function GenerateID() As UShort
      Return 0
    End Function

  End Class

End Namespace
