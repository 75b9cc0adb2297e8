' Holds dashboard figures as a list of counters, each a type paired with a Double count, and turns
' them into values or display text. Lookups scan the list in order and use the first counter of
' the requested type. The private GetCounter returns Integer.MinValue as a "missing" marker. Text
' methods turn that marker into "-", and the two-type methods add only the counts that are
' present. Callers fill the list with AddCounter before reading, and removal deletes only the
' first match.
Imports System.Data.SqlServerCe
Imports RenlaNia.MICASAgent.Lib.Data

Namespace Models
Public Class DashboardSummary

#Region "DashboardCounter"
    Public Class DashboardCounter

        Public Enum DashboardCounterTypes As Integer

            DeviceTotalCount
            DeviceReportingCount
            DeviceNotReportingCount
            NewDeviceCount
            NoReportCount
            SharpReportingDeviceCount
            ThirdPartyReportingDeviceCount
            REDDeviceCount
            AgentDeviceCount
            BothDeviceCount


            MonoPrintTotal
            MonoCopyTotal
            MonoScanTotal
            MonoDocFileTotal
            MonoFaxReceivedTotal
            MonoOtherTotal
            MonoTotalSharp
            MonoTotalOEM

            ColorPrintTotal
            ColorCopyTotal
            ColorScanTotal
            ColorDocFileTotal
            ColorOtherTotal
            ColorTotalSharp
            ColorTotalOEM

            DecomissionedDeviceCount
            ServiceOnlyCount
            SellOnlyCount
        End Enum

        Public Property DashboardCounterType As DashboardCounterTypes
        ''' <summary>
        ''' Stored as Double so the same list can hold whole counts and fractional figures; the
        ''' Integer constructor widens its argument into this field.
        ''' </summary>
        Public Property Count As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal Type As DashboardCounterTypes, ByVal Count As Integer)
            Me.DashboardCounterType = Type
            Me.Count = Count
        End Sub

        Public Sub New(ByVal Type As DashboardCounterTypes, ByVal Count As Double)
            Me.DashboardCounterType = Type
            Me.Count = Count
        End Sub

    End Class
#End Region

    ''' <summary>
    ''' Initialized at construction, so AddCounter and the lookups never meet a Nothing list.
    ''' </summary>
    Public Property Counters As New List(Of DashboardCounter)
    Public Property DashboardAlertsEnabled As Boolean

    ''' <summary>
    ''' Duplicates are not checked: adding a type twice keeps both entries, and lookups then see
    ''' only the first.
    ''' </summary>
    Public Sub AddCounter(ByVal Type As DashboardCounter.DashboardCounterTypes, ByVal Count As Integer)
        Me.Counters.Add(New DashboardCounter(Type, Count))
    End Sub

    Public Sub AddCounter(ByVal Type As DashboardCounter.DashboardCounterTypes, ByVal Count As Double)
        Me.Counters.Add(New DashboardCounter(Type, Count))
    End Sub

    ''' <summary>
    ''' Removes only the first counter of that type; a second entry of the same type becomes visible
    ''' to lookups afterwards. An absent type is a no-op.
    ''' </summary>
    Public Sub RemoveCounter(ByVal Type As DashboardCounter.DashboardCounterTypes)
        Dim objCounter As DashboardCounter = Nothing
        For Each objItem As DashboardCounter In Me.Counters
            If objItem.DashboardCounterType = Type Then
                objCounter = objItem
                Exit For
            End If
        Next

        If Not objCounter Is Nothing Then Me.Counters.Remove(objCounter)
    End Sub

    ''' <summary>
    ''' Formats with "N0", which rounds to a whole number with group separators; for example, 1234.6
    ''' becomes "1,235" under an en-US culture.
    ''' </summary>
    Public Function GetCounterText(ByVal Type As DashboardCounter.DashboardCounterTypes) As String
        Dim dblCount As Double = Me.GetCounter(Type)
        If dblCount = Integer.MinValue Then
            Return "-"
        End If
        Return dblCount.ToString("N0")
    End Function

    ''' <summary>
    ''' Returns "-" only when both types are missing; if one is present, its count alone is shown.
    ''' For example, 5 and missing gives "5".
    ''' </summary>
    Public Function GetCounterText(ByVal Type1 As DashboardCounter.DashboardCounterTypes, ByVal Type2 As DashboardCounter.DashboardCounterTypes) As String
        Dim dblCount1 As Double = Me.GetCounter(Type1)
        Dim dblCount2 As Double = Me.GetCounter(Type2)
        Dim dblTotal As Double = 0

        If dblCount1 = Integer.MinValue AndAlso dblCount2 = Integer.MinValue Then
            Return "-"
        End If
        If dblCount1 <> Integer.MinValue Then dblTotal += dblCount1
        If dblCount2 <> Integer.MinValue Then dblTotal += dblCount2

        Return dblTotal.ToString("N0")
    End Function

    ''' <summary>
    ''' Gives Type1's share of the two counts combined. For example, 30 and 10 give 30 / 40 * 100 =
    ''' "75.0%". If Type1 is missing but Type2 is present, the share counts Type1 as 0 and gives
    ''' "0.0%".
    ''' </summary>
    Public Function GetCounterPercentText(ByVal Type1 As DashboardCounter.DashboardCounterTypes, ByVal Type2 As DashboardCounter.DashboardCounterTypes) As String
        Dim dblCount1 As Double = Me.GetCounter(Type1)
        Dim dblCount2 As Double = Me.GetCounter(Type2)
        Dim dblTotal As Double = 0

        If dblCount1 = Integer.MinValue AndAlso dblCount2 = Integer.MinValue Then
            Return "-"
        End If
        If dblCount1 <> Integer.MinValue Then dblTotal += dblCount1
        If dblCount2 <> Integer.MinValue Then dblTotal += dblCount2

        ' A zero total (both present but 0, or one 0 and the other missing) returns "-" instead of
        ' dividing by zero.
        If dblTotal = 0 Then
            Return "-"
        Else
            Return (If(dblCount1 = Integer.MinValue, 0.0, dblCount1) / dblTotal * 100).ToString("0.0") & "%"
        End If
    End Function

    ''' <summary>
    ''' Builds the format from Precision: 2 gives "0.00", so 3.14159 becomes "3.14". There are no
    ''' group separators, unlike the "N0" overload.
    ''' </summary>
    Public Function GetCounterText(ByVal Type As DashboardCounter.DashboardCounterTypes, ByVal Precision As Integer) As String
        Dim dblCount As Double = Me.GetCounter(Type)
        If dblCount = Integer.MinValue Then
            Return "-"
        End If
        Return dblCount.ToString("0." & StrDup(Precision, "0"c))
    End Function

    ''' <summary>
    ''' Integer.MinValue is the "not found" marker; a stored count equal to that value is treated as
    ''' missing by every caller.
    ''' </summary>
    Private Function GetCounter(ByVal Type As DashboardCounter.DashboardCounterTypes) As Double
        For Each objCounter As DashboardCounter In Me.Counters
            If objCounter.DashboardCounterType = Type Then
                Return objCounter.Count
            End If
        Next
        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Unlike GetCounter, a missing type gives 0 here, so callers cannot tell a missing counter
    ''' from a zero one.
    ''' </summary>
    Public Function GetCounterValue(ByVal Type As DashboardCounter.DashboardCounterTypes) As Double
        For Each objCounter As DashboardCounter In Me.Counters
            If objCounter.DashboardCounterType = Type Then
                Return objCounter.Count
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns the Integer.MinValue marker, not 0, when both types are missing; callers must test
    ''' for it before doing arithmetic.
    ''' </summary>
    Public Function GetCounterValue(ByVal Type1 As DashboardCounter.DashboardCounterTypes, ByVal Type2 As DashboardCounter.DashboardCounterTypes) As Double
        Dim dblCount1 As Double = Me.GetCounter(Type1)
        Dim dblCount2 As Double = Me.GetCounter(Type2)
        Dim dblTotal As Double = 0

        If dblCount1 = Integer.MinValue AndAlso dblCount2 = Integer.MinValue Then
            Return Integer.MinValue
        End If
        If dblCount1 <> Integer.MinValue Then dblTotal += dblCount1
        If dblCount2 <> Integer.MinValue Then dblTotal += dblCount2

        Return dblTotal
    End Function

End Class
End Namespace
