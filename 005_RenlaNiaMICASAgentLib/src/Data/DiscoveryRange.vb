' Describes a named address range for discovery together with its repeat schedule. It can be built
' by hand or from a stored row, and it is copied into a RemoteDiscoveryCommand to pass the range
' on. Every constructor marks the range Selected, and only the reader constructor sets IsSaved.
Imports RenlaNia.MICASAgent.Lib.Models

Namespace Data

    <Serializable()> Public Class DiscoveryRange

#Region "  Class Constructors  "
        Public Sub New()
            Selected = True
        End Sub

        ''' <summary>
        ''' The parameterless constructor leaves ScheduleIntervalType at None (0), while this one
        ''' sets Daily with an interval value of 0.
        ''' </summary>
        Public Sub New(Name As String, Start As String, Finish As String)
            Selected = True
            Me.Name = Name
            RangeStart = Start
            RangeEnd = Finish
            ScheduleIntervalType = IntervalTypes.Daily
            ScheduleIntervalValue = 0
        End Sub

        Public Sub New(objReader As IDataReader)
            Selected = True
            RangeStart = DataHelper.GetString(objReader, "RangeStart")
            RangeEnd = DataHelper.GetString(objReader, "RangeEnd")
            Name = DataHelper.GetString(objReader, "Name")
            ' A missing or null column reads as 0, which gives None. Enum.Parse accepts any
            ' numeric string, so a stored 7 becomes IntervalTypes 7 even though no member has that
            ' value.
            ScheduleIntervalType = CInt([Enum].Parse(GetType(IntervalTypes), DataHelper.GetInteger(objReader, "ScheduleIntervalType", 0).ToString()))
            ScheduleIntervalValue = DataHelper.GetInteger(objReader, "ScheduleIntervalValue", 0)
            ScheduleIntervalData = DataHelper.GetString(objReader, "ScheduleIntervalData")
            DateLastExecuted = DataHelper.GetDateTime(objReader, "DateLastExecuted")
            IsSaved = True
        End Sub

#End Region

#Region "  Class Properties  "

        Public Property RangeStart() As String

        Public Property RangeEnd() As String

        Public Property Name As String

        Public Property ScheduleIntervalType As IntervalTypes
        Public Property ScheduleIntervalValue As Integer
        Public Property ScheduleIntervalData As String
        Public Property DateLastExecuted As DateTime

        Public Property IsSaved As Boolean
        Public Property Selected As Boolean

#End Region

#Region "  Class Methods  "

        ''' <summary>
        ''' Copies the name, range bounds, schedule fields and last-run date; Selected and IsSaved
        ''' are not carried over.
        ''' </summary>
        Public Function CopyRange() As RemoteDiscoveryCommand
            Dim CopiedRange As New RemoteDiscoveryCommand
            CopiedRange.Name = Name
            CopiedRange.RangeStart = RangeStart
            CopiedRange.RangeEnd = RangeEnd
            CopiedRange.ScheduleIntervalType = ScheduleIntervalType
            CopiedRange.ScheduleIntervalValue = ScheduleIntervalValue
            CopiedRange.ScheduleIntervalData = ScheduleIntervalData
            CopiedRange.DateLastExecuted = DateLastExecuted
            Return CopiedRange
        End Function

#End Region

#Region "  Supporting Procedures and Functions  "

#End Region

        Public Enum IntervalTypes
            None = 0
            Daily = 1
            Weekly = 2
            Monthly = 3
        End Enum

    End Class
End Namespace
