' Holds one device counter reading: a count for a given job type and colour type, with the dates
' it was added and last changed. The two index columns are parsed into enums whose member values
' match the stored numbers.
Namespace Data

    Public Class DeviceCounter

        Public Sub New()
            ' Nothing
        End Sub

        Public Sub New(ByVal objReader As System.Data.IDataReader)
            DeviceKey = DataHelper.GetString(objReader, "DeviceKey")
            ' The stored index is matched by numeric value, not by position: JobTypeIndex 34 gives
            ' Fax and 0 gives Copy; a number with no member is still accepted as an undefined
            ' JobTypes value.
            JobType = CType([Enum].Parse(GetType(JobTypes), DataHelper.GetInteger(objReader, "JobTypeIndex", 0).ToString), JobTypes)
            ColorType = CType([Enum].Parse(GetType(ColorTypes), DataHelper.GetInteger(objReader, "ColorTypeIndex", 0).ToString), ColorTypes)
            Count = DataHelper.GetInteger(objReader, "Count", 0)
            DateAdded = DataHelper.GetDateTime(objReader, "DateAdded")
            DateLastChanged = DataHelper.GetDateTime(objReader, "DateLastUpdated")
        End Sub

        ''' <summary>
        ''' Member values are the stored index numbers, which is why they are neither sequential nor
        ''' in declaration order.
        ''' </summary>
        Public Enum JobTypes
            Unknown = -1
            Print = 1
            Copy = 0
            DocFilePrint = 5
            OtherPrint = 11
            Fax = 34
            Scan = 2
        End Enum

        Public Enum ColorTypes
            Unknown = -1
            Monochrome = 1
            Color = 5
        End Enum

        ''' <summary>
        ''' Returns the later of the two dates; when they are equal, or DateLastChanged was never
        ''' set, DateAdded is returned.
        ''' </summary>
        Public Function ReadingDate() As Date
            If DateLastChanged > DateAdded Then
                Return DateLastChanged
            Else
                Return DateAdded
            End If
        End Function

        Public Property DeviceKey As String
        Public Property JobType As JobTypes
        Public Property ColorType As ColorTypes
        Public Property Count As Integer
        Public Property DateAdded As DateTime
        Public Property DateLastChanged As DateTime

    End Class
End Namespace
