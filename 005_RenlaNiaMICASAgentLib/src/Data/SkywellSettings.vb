
' Holds connection settings loaded from a data reader row, keeping the password only in encrypted
' form.
Namespace Data
    Public Class SkywellSettings
        Public Sub New()

        End Sub

        Public Sub New(objReader As IDataReader)
            DeviceKey = DataHelper.GetString(objReader, "DeviceKey")
            FtpUserName = DataHelper.GetString(objReader, "FtpUserName")
            ' The column value is kept as is in the encrypted field and is not decrypted on load.
            _EncryptedFtpPassword = DataHelper.GetString(objReader, "FtpPassword")
            FtpPort = DataHelper.GetInteger(objReader, "FtpPort", 0)
            FtpUsePassive = DataHelper.GetBoolean(objReader, "FtpUsePassive")
            FullLogLastProcessingDate = DataHelper.GetDateTime(objReader, "FullLogLastProcessingDate")

        End Sub

        Public Property DeviceKey As String
        Public Property FtpUserName As String
        Private _EncryptedFtpPassword As String
        Public ReadOnly Property EncryptedFtpPassword As String
            Get
                Return _EncryptedFtpPassword
            End Get
        End Property
        Public Property FtpPort As Integer
        Public Property FtpUsePassive As Boolean

        Public Property FullLogLastProcessingDate As DateTime
        ''' <summary>
        ''' The data reader constructor does not fill this, so it keeps its default value unless
        ''' assigned.
        ''' </summary>
        Public Property CurrentSettingsLastProcessingDate As DateTime

        ''' <summary>
        ''' Encrypts with the dealership ID and salt, and GetPassword must be given the same pair to
        ''' recover the text.
        ''' </summary>
        Public Sub SetPassword(Password As String, DealershipID As Guid, Salt As Guid)
            _EncryptedFtpPassword = Security.Encrypt(Password, DealershipID, Salt)
        End Sub

        Public Function GetPassword(DealershipID As Guid, Salt As Guid) As String
            Return Security.Decrypt(EncryptedFtpPassword, DealershipID, Salt)
        End Function
    End Class
End Namespace
