' Identifies the calling device from the current HTTP request by splitting its device identifier
' into a model name and a serial number, and reads an optional port header. The constructor does
' all the work through HttpContext.Current, so it only works inside a request. It throws when an
' identifier is present but yields no model or serial.
Imports System.Environment
Imports System.Web

Namespace Data
    Public Class MfpDeviceInfo

        Private mstrModelName As String = ""
        Private mstrSerial As String = ""
        Private mintWebServicePort As Integer = -1

        Public Sub New()
            MyBase.New()

            ' An absent identifier returns early without throwing, which leaves both strings empty
            ' (so IsValid is False) and the port at -1.
            If DeviceID() = String.Empty Then
                Exit Sub
            End If
            '"SERIAL" "SN" SN1234MN2345
            Dim tmpDeviceID As String = DeviceID()
            If tmpDeviceID.IndexOf("MN") >= 0 AndAlso tmpDeviceID.IndexOf("SN") >= 0 Then
                mstrModelName = tmpDeviceID.Substring(tmpDeviceID.IndexOf("MN") + 2)
                mstrModelName = mstrModelName.Replace("SHARP ", "")
                ' The serial starts after SN, and its length is the MN position minus two. For
                ' SN1234MN2345, MN is at 6, so the serial is 1234 and the model is 2345.
                mstrSerial = tmpDeviceID.Substring(tmpDeviceID.IndexOf("SN") + 2, tmpDeviceID.IndexOf("MN") - 2)
                mstrSerial = MfpDevice.FixSharpSerialNumber("Sharp", mstrModelName, mstrSerial)
                'check for webservice port
                If HttpContext.Current.Request.Headers("X-WA-Port") IsNot Nothing AndAlso HttpContext.Current.Request.Headers("X-WA-Port") <> String.Empty Then
                    ' Convert.ToInt32 throws on a non-numeric header value. Without the header the
                    ' port stays -1.
                    mintWebServicePort = Convert.ToInt32(HttpContext.Current.Request.Headers("X-WA-Port").ToString)
                End If
            End If

            If Not IsValid Then
                Throw New ApplicationException("Mfp Device info not valid.")
            End If
        End Sub

        Private Function DeviceID() As String
            ' The header takes precedence over the request indexer, which searches the query
            ' string, form, cookies and server variables.
            If HttpContext.Current.Request.Headers("X-DeviceID") IsNot Nothing AndAlso HttpContext.Current.Request.Headers("X-DeviceID") <> String.Empty Then
                Return HttpContext.Current.Request.Headers("X-DeviceID")
            ElseIf HttpContext.Current.Request("DeviceId") IsNot Nothing AndAlso HttpContext.Current.Request("DeviceId") <> String.Empty Then
                Return HttpContext.Current.Request("DeviceId")
            Else
                Return ""
            End If
        End Function

        Public ReadOnly Property SerialNumber As String
            Get
                Return mstrSerial
            End Get
        End Property

        Public ReadOnly Property ModelName As String
            Get
                Return mstrModelName
            End Get
        End Property

        Public ReadOnly Property WebServicePort As Integer
            Get
                Return mintWebServicePort
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not ModelName = String.Empty AndAlso Not SerialNumber = String.Empty
            End Get
        End Property
    End Class

End Namespace
