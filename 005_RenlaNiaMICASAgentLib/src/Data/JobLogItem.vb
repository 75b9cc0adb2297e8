' Holds one device job record, with the device identity, job identifiers, status, type, user,
' times, error code and mono and color counts, filled column by column from a data reader row.
' Missing or null columns fall back to the DataHelper defaults.
Namespace Data
Public Class JobLogItem
#Region "  Class Level Variable  "

#End Region

#Region "  Class Constructors  "

    Sub New()
    End Sub

    Sub New(objReader As IDataReader)
        Manufacturer = DataHelper.GetString(objReader, "Manufacturer")
        ModelName = DataHelper.GetString(objReader, "ModelName")
        SerialNumber = DataHelper.GetString(objReader, "SerialNumber")
        JobID = DataHelper.GetString(objReader, "JobID")
        JobLogID = DataHelper.GetString(objReader, "JobLogID")
        ' A missing or null status reads as 0, which maps to Finished, the first member. Any other
        ' number also parses, even one that has no member.
        JobStatus = [Enum].Parse(GetType(JobStatusType), DataHelper.GetInteger(objReader, "JobStatus", 0).ToString())
        ' Here 0 maps to Print. Other is fixed at 255, so codes 5 through 254 have no named
        ' member.
        JobType = [Enum].Parse(GetType(JobTypes), DataHelper.GetInteger(objReader, "JobType", 0).ToString())
        JobMode = DataHelper.GetString(objReader, "JobMode")
        UserName = DataHelper.GetString(objReader, "UserName")
        LoginName = DataHelper.GetString(objReader, "LoginName")
        JobStartDate = DataHelper.GetDateTime(objReader, "JobStartdate")
        JobEndDate = DataHelper.GetDateTime(objReader, "JobEndDate")
        ErrorCode = DataHelper.GetInteger(objReader, "ErrorCode", 0)
        MonoCount = DataHelper.GetInteger(objReader, "MonoCount", 0)
        ColorCount = DataHelper.GetInteger(objReader, "ColorCount", 0)
    End Sub

#End Region

#Region "  Class Properties  "
    Public Property Manufacturer As String
    Public Property ModelName As String
    Public Property SerialNumber As String
    Public Property JobID As String
    Public Property JobLogID As String
    Public Property JobStatus As JobStatusType
    Public Property JobType As JobTypes
    Public Property JobMode As String
    Public Property UserName As String
    Public Property LoginName As String
    Public Property JobStartDate As DateTime
    Public Property JobEndDate As DateTime
    Public Property ErrorCode As Integer = 0
    Public Property MonoCount As Integer
    Public Property ColorCount As Integer
    ''' <summary>
    ''' Neither constructor fills this list, so it starts empty.
    ''' </summary>
    Public Property Properties As New JobLogProperties
#End Region

    Public Enum JobStatusType
        Finished
        Cancelled
        Suspended
        [Error]
    End Enum

    Public Enum JobTypes
        Print
        Copy
        Scan
        DocFilePrint
        Fax
        Other = 255
    End Enum

End Class
End Namespace
