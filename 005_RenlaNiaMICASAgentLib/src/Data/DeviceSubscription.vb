' Holds one subscription record read from an IDataReader. HostName is derived from EndPoint on
' each access.
Namespace Data

  Public Class DeviceSubscription

#Region " Enumerations "

    ''' <summary>
    ''' Flags allow values to combine, so Basic Or Capabilities is 3. All is -1, which sets every
    ''' bit and therefore includes both.
    ''' </summary>
    <Flags()>
    Public Enum SubscribeInfoTypes
      [All] = -1
      None = 0
      Basic = 1
      Capabilities = 2
    End Enum

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Being private, this constructor means outside code can only build instances from a reader.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Sub New(ByVal objReader As IDataReader)
      EndPoint = DataHelper.GetString(objReader, "EndPoint")
      ' Same integer-to-enum route as elsewhere: 0 gives None and 3 gives Basic Or Capabilities.
      SubscribeInfoType = [Enum].Parse(GetType(SubscribeInfoTypes), DataHelper.GetInteger(objReader, "SubscribeInfoType", 0).ToString)
      SubscriberName = DataHelper.GetString(objReader, "SubscriberName")
      LastChecked = DataHelper.GetDateTime(objReader, "LastChecked")
      Retry = DataHelper.GetInteger(objReader, "Retry", 0)
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property HostName As String
      Get
        ' System.Uri throws UriFormatException for a relative or malformed EndPoint. Host drops
        ' the scheme, port and path.
        Dim u As New System.Uri(EndPoint)

        Return u.Host
      End Get
    End Property

    Public Property EndPoint As String
    Public Property SubscribeInfoType As SubscribeInfoTypes
    Public Property SubscriberName As String
    Public Property LastChecked As Date
    Public Property Retry As Integer = 0

#End Region

  End Class


End Namespace
