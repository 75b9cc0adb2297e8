' Collects job log entries in a sorted list keyed by JobID and JobLogID joined with a slash, so
' adds, lookups and duplicate checks all work on the pair.
Namespace Data
    Public Class JobLog
        Inherits SortedList(Of String, JobLogItem)

#Region "  Class Level Variable  "

#End Region

#Region "  Class Constructors  "

        Public Sub New()
        End Sub

#End Region

#Region "  Class Properties  "
        Public Property PropertyNames As New List(Of String)
#End Region

#Region "  Class Methods  "

        ''' <summary>
        ''' For example, JobID "12" and JobLogID "7" are stored under "12/7", and adding the same
        ''' pair again throws from the underlying SortedList.
        ''' </summary>
        Public Overloads Sub Add(Item As JobLogItem)
            MyBase.Add(Item.JobID & "/" & Item.JobLogID, Item)
        End Sub

        Public Function Exists(JobID As String, JobLogID As String) As Boolean
            Return (MyBase.ContainsKey(JobID & "/" & JobLogID))
        End Function

        ''' <summary>
        ''' Returns Nothing for an unknown pair instead of throwing.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(JobID As String, JobLogID As String) As JobLogItem
            Get
                If Exists(JobID, JobLogID) Then
                    Return MyBase.Item(JobID & "/" & JobLogID)
                End If
                Return Nothing
            End Get
        End Property

#End Region

#Region "  Supporting Procedures and Functions  "

#End Region

    End Class
End Namespace
