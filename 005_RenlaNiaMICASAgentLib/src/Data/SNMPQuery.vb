' Tracks a fixed set of SNMP OIDs and the latest value seen for each. The constructor registers
' queries keyed by OID, SNMPQueryString supplies the OIDs to poll, the SNMPResults setter merges a
' response back in, and Results exports the values held so far. Timestamp is never set here, so
' IsExpired reads whatever value callers store.
Imports RenlaNia.MICASAgent.Lib.Models
Imports SnmpSharpNet

Namespace Data

Public Class SNMPQuery

    Private Class QueryData
        Public Property Query As Models.SNMPQuery
        Public Property Result As SNMPResult
        Public Property DateStamp As DateTime
        Public Sub New(Query As Models.SNMPQuery)
            Me.Query = Query
        End Sub

        Public Sub SetResult(Value As String)
            Result = New SNMPResult With {.ID = Query.ID, .Value = Value}
            DateStamp = Now
        End Sub

    End Class

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only the first query for a given OID is kept; later duplicates are skipped.
    ''' </summary>
    Public Sub New(OIDList As Models.SNMPQuery())
        For Each Query As Models.SNMPQuery In OIDList
            If Me.OIDList.ContainsKey(Query.OID) = False Then
                Me.OIDList.Add(Query.OID, New QueryData(Query))
            End If
        Next
    End Sub

    Public Function SNMPQueryString() As String()
        Dim intIndex As Integer
        Dim OIDs(OIDList.Count - 1) As String
        intIndex = 0
        For Each Result In OIDList.Values
            OIDs(intIndex) = Result.Query.OID
            intIndex += 1
        Next
        Return OIDs
    End Function

    Private Property OIDList As New Dictionary(Of String, QueryData)

    Public Property Warnings As New List(Of String)

    Public Property Timestamp As DateTime

    ''' <summary>
    ''' True when Timestamp was never set (Nothing equals DateTime.MinValue) or is more than 12
    ''' hours old.
    ''' </summary>
    Public Function IsExpired() As Boolean
        Return (Timestamp = Nothing OrElse Timestamp < Now.AddHours(-12))
    End Function

    ''' <summary>
    ''' Clears the stored values and the warnings but keeps each entry's DateStamp and the set of
    ''' OIDs.
    ''' </summary>
    Public Sub ClearResults()
        For Each Result In OIDList.Values
            Result.Result = Nothing
        Next
        Warnings.Clear()
    End Sub

    Public WriteOnly Property SNMPResults As Dictionary(Of Oid, AsnType)
        Set(value As Dictionary(Of Oid, AsnType))
            If value Is Nothing Then Exit Property
            ' Result.Key.ToString must match the stored OID text exactly, or the value is reported
            ' as unexpected. A stored value is replaced when none exists yet, when it is more than
            ' 24 hours old, or when the new text differs. Debug ends up holding the last value
            ' processed.
            For Each Result In value
                If TypeOf Result.Value Is SnmpSharpNet.NoSuchInstance OrElse TypeOf Result.Value Is SnmpSharpNet.NoSuchObject Then
                    Debug = Result.Value.ToString
                ElseIf OIDList.ContainsKey(Result.Key.ToString) = False Then
                    Warnings.Add("Unexpected result: " & Result.Key.ToString & " = " & Result.Value.ToString)
                ElseIf OIDList(Result.Key.ToString).Result Is Nothing OrElse OIDList(Result.Key.ToString).DateStamp < Now.AddHours(-24) _
                    OrElse OIDList(Result.Key.ToString).Result.Value <> Result.Value.ToString Then
                    OIDList(Result.Key.ToString).SetResult(Result.Value.ToString)
                    Debug = Result.Value.ToString
                End If
            Next
        End Set
    End Property

    Public Property Debug As String

    Public Function Count() As Integer
        Return OIDList.Count
    End Function

    Public ReadOnly Property Results() As List(Of SNMPResult)
        Get
            Dim Export As New List(Of SNMPResult)
            For Each Result In OIDList.Values
                If Result.Result IsNot Nothing Then
                    Export.Add(Result.Result)
                End If
            Next
            Return Export
        End Get
    End Property
End Class
End Namespace
