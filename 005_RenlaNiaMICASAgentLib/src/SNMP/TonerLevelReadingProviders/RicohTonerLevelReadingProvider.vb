' Reads toner levels from Ricoh-family devices over SNMP, using a vendor supplies table and a
' colorant table. Each table is walked once and cached. ListTonerLevels takes the row indexes from
' the supplies table's toner-type column. It reads each row's level and colorant description by
' the same index, maps the description to a color and turns the level code into a TonerLevel.
' ReadingsValid ends true only if some row reports a non-negative level.
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Models.TonerLevel
Imports RenlaNia.MICASAgent.Lib.Data
Imports SnmpSharpNet

Namespace SNMP.TonerLevelReadingProviders
Public Class RicohTonerLevelReadingProvider
    Inherits TonerLevelReadingProviderBase

    ''' <summary>
    ''' Cached walk of the supplies table, filled on the first read of SuppliesResults and reused by
    ''' every later call on this instance.
    ''' </summary>
    Private mobjSupplyResult As Dictionary(Of Oid, AsnType)
    Public Const RICOH_MARKER_SUPPLIES As String = "1.3.6.1.4.1.367.3.2.1.2.24"
    Public Const MARKER_COLORANT As String = "1.3.6.1.4.1.367.3.2.1.2.24.1.1.3"
    ''' <summary>
    ''' Cached walk of the colorant table, filled lazily the same way by ColorantResults.
    ''' </summary>
    Private mobjColorResult As Dictionary(Of Oid, AsnType)
    ''' <summary>
    ''' Column OIDs are the table OID plus ".1." plus the column number, so LEVEL is
    ''' "1.3.6.1.4.1.367.3.2.1.2.24.1.1.5".
    ''' </summary>
    Public Class RICOH_MarkerSupplies
        Public Const TABLE_ENTRY_NUMBER As String = ".1."
        Public Const RICOH_ENG_TONER_TYPE As String = RICOH_MARKER_SUPPLIES & TABLE_ENTRY_NUMBER & "1.4"
        Public Const LEVEL As String = RICOH_MARKER_SUPPLIES & TABLE_ENTRY_NUMBER & "1.5"
    End Class
    Public Sub New(Device As MfpDevice)
        MyBase.New(Device)
    End Sub
    Public ReadOnly Property SuppliesResults() As Dictionary(Of Oid, AsnType)
        Get
            If mobjSupplyResult Is Nothing Then
                mobjSupplyResult = SNMPProvider.SNMPWrapper.List(RICOH_MARKER_SUPPLIES)
            End If
            Return mobjSupplyResult
        End Get
    End Property

    Private ReadOnly Property ColorantResults() As Dictionary(Of Oid, AsnType)
        Get
            If mobjColorResult Is Nothing Then
                mobjColorResult = SNMPProvider.SNMPWrapper.List(MARKER_COLORANT)
            End If
            Return mobjColorResult
        End Get
    End Property
    ''' <summary>
    ''' Matches the description case-insensitively, checking cyan, magenta, yellow, then black, so
    ''' the first match wins; an unmatched text gives Black or NotApplicable depending on
    ''' DefaultToBlack.
    ''' </summary>
    Private Function GetColorType(ColorantIndex As String, DefaultToBlack As Boolean) As TonerTypes
        Dim strDesc As String = SNMPHelper.GetResultValueByOID(ColorantResults, MARKER_COLORANT, ColorantIndex, True)

        If strDesc.ToLower.Contains("cyan") Then
            Return TonerTypes.Cyan
        ElseIf strDesc.ToLower.Contains("magenta") Then
            Return TonerTypes.Magenta
        ElseIf strDesc.ToLower.Contains("yellow") Then
            Return TonerTypes.Yellow
        ElseIf strDesc.ToLower.Contains("black") Then
            Return TonerTypes.Black
        Else
            If DefaultToBlack Then
                Return TonerTypes.Black
            Else
                Return TonerTypes.NotApplicable
            End If
        End If
    End Function
    Public Overrides Function ListTonerLevels() As List(Of TonerLevel)
        Dim intLevel As Integer = -2
        Dim strLevel As String
        Dim objOID As Dictionary(Of Oid, AsnType)
        Dim objTonerLevel As TonerLevel
        Dim lstTonerLevels As New List(Of TonerLevel)
        Dim TonerTypeKeys As New List(Of String)
        Dim tnrTonerType As TonerTypes
        ' Initialize Toners First
        ReadingsValid = False
        objOID = SNMPHelper.GetResultSubset(SuppliesResults, RICOH_MarkerSupplies.RICOH_ENG_TONER_TYPE, "", False)
        If objOID.Count > 0 Then
            ' Removing the column prefix from each key leaves the row index suffix, which
            ' addresses the same row in the level and colorant columns.
            TonerTypeKeys = objOID.Select(
                Function(objEntry) objEntry.Key.ToString.Replace(RICOH_MarkerSupplies.RICOH_ENG_TONER_TYPE, "")
                ).ToList
            For Each itm In TonerTypeKeys
                strLevel = SNMPHelper.GetResultValueByOID(SuppliesResults, RICOH_MarkerSupplies.LEVEL, itm, True)
                tnrTonerType = GetColorType(itm, True)
                ' Rows with no level value produce no entry at all.
                If strLevel <> String.Empty Then
                    objTonerLevel = New TonerLevel
                    objTonerLevel.TonerType = tnrTonerType
                    objTonerLevel.DateTime = Now
                    ' A non-numeric level string makes Convert.ToInt32 throw, which ends the whole
                    ' listing.
                    intLevel = Convert.ToInt32(strLevel)
                    Select Case intLevel
                        ' For example, -3 keeps an entry with TonerRemaining Integer.MinValue and
                        ' TonerLow set, -2 drops the row, and 40 gives TonerRemaining 40; the kept
                        ' -3 entry does not set ReadingsValid.
                        Case -3, -100 'No CL/Unknown
                            objTonerLevel.TonerRemaining = Integer.MinValue
                            objTonerLevel.TonerLow = True
                        Case Is < 0 'Unsupported or not configured
                            objTonerLevel = Nothing
                        Case Else
                            objTonerLevel.TonerRemaining = intLevel
                            ' One non-negative level is enough to mark the readings valid.
                            ReadingsValid = True
                    End Select
                    If objTonerLevel IsNot Nothing Then
                        lstTonerLevels.Add(objTonerLevel)
                    End If
                End If
            Next
        End If

        Return lstTonerLevels

    End Function

End Class

End Namespace
