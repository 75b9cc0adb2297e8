' Describes a network computer, loaded from a data reader or built from a bare address. When no
' address is stored, the NetworkAddress getter resolves one from Name by DNS and caches it in the
' private field.
Namespace Data

    Public Class Computer

        ''' <summary>
        ''' Backing store for NetworkAddress; it is filled by the reader and address constructors,
        ''' or lazily by the getter.
        ''' </summary>
        Private mstrNetworkAddress As String

        Public Sub New()
            ' Nothing
        End Sub

        ''' <summary>
        ''' Only the address is set here; Name stays Nothing, so no DNS lookup can run later.
        ''' </summary>
        Public Sub New(ByVal NetworkAddress As String)
            mstrNetworkAddress = NetworkAddress
        End Sub

        Public Sub New(ByVal objReader As System.Data.IDataReader)
            Name = DataHelper.GetString(objReader, "Name")
            Description = DataHelper.GetString(objReader, "Description")
            OperatingSystem = DataHelper.GetString(objReader, "OperatingSystem")
            IsAgent = DataHelper.GetBoolean(objReader, "IsAgent")
            IsCentro = DataHelper.GetBoolean(objReader, "IsCentro")
            mstrNetworkAddress = DataHelper.GetString(objReader, "NetworkAddress")
            CentroSSDPTimeout = DataHelper.GetDateTime(objReader, "CentroSSDPTimeout")
        End Sub

        Public Property Name As String
        Public Property Description As String
        Public Property OperatingSystem As String
        Public Property IsAgent As Boolean = False
        Public Property IsCentro As Boolean = False
        Public Property CentroSSDPTimeout As DateTime
        Public ReadOnly Property NetworkAddress As String
            Get
                ' In VB, comparing Nothing to String.Empty with = is True, so this runs both when
                ' the field was never set and when it holds an empty string.
                If mstrNetworkAddress = String.Empty Then
                    Try
                        ' Any lookup failure, including an empty or unresolvable Name, lands in
                        ' the Catch and leaves the field empty, so the next access tries again.
                        For Each objAddress As System.Net.IPAddress In System.Net.Dns.GetHostEntry(Name).AddressList
                            ' Each pass overwrites the field, so the last address in the list is
                            ' the one kept.
                            mstrNetworkAddress = objAddress.ToString
                        Next
                    Catch e As Exception
                        ' Leave network address empty, silent fail
                    End Try
                End If

                Return mstrNetworkAddress
            End Get
        End Property

    End Class

End Namespace
