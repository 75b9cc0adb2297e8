' Reads printer readings out of SNMP walk results held as a dictionary keyed by Oid, covering
' Printer MIB marker, supplies and colorant tables and an enterprise host counter table. The
' lookups follow one pattern. GetResultSubset scans a column for the row whose value matches. The
' column root is stripped from that key to leave the row's index suffix. The suffix is appended to
' another column's root, and GetResultValueByOID fetches that single value. The methods are Shared
' and read only the dictionaries passed in.
Imports SnmpSharpNet

Namespace Data
Public Class SharpSNMPPrintMIBHelper

    ''' <summary>
    ''' The other OID constants are built from these roots, so a changed root moves every derived
    ''' column with it.
    ''' </summary>
    Public Const PRINTER_MIB_OID As String = "1.3.6.1.2.1.43"
    Public Const MARKER_TABLE_OID As String = PRINTER_MIB_OID & ".10.2"
    Public Const SUPPLIES_TABLE_OID As String = PRINTER_MIB_OID & ".11.1"
    Public Const COLORANT_TABLE_OID As String = PRINTER_MIB_OID & ".12.1"
    Public Const SUPPLIES_ENTRY_OID As String = SUPPLIES_TABLE_OID & ".1"

    Public Const MARKER_MARK_TECH_OID As String = MARKER_TABLE_OID & ".1.2"
    Public Const MARKER_LIFE_COUNT_OID As String = MARKER_TABLE_OID & ".1.4"
    ''' <summary>
    ''' SNMP values are compared through AsnType.ToString, so this value and the other expected
    ''' values are held as strings rather than integers.
    ''' </summary>
    Public Const TECH_TYPE_ELECTROPHOTOGRAPHICLASER_VALUE As String = "4"

    Public Const SUPPLIES_COLORANT_INDEX_OID As String = SUPPLIES_ENTRY_OID & ".3"
    Public Const SUPPLIES_CLASS_OID As String = SUPPLIES_ENTRY_OID & ".4"
    Public Const SUPPLIES_TYPE_OID As String = SUPPLIES_ENTRY_OID & ".5"
    Public Const SUPPLIES_SUPPLY_UNIT_OID As String = SUPPLIES_ENTRY_OID & ".7"
    Public Const SUPPLIES_MAX_CAPACITY_OID As String = SUPPLIES_ENTRY_OID & ".8"
    Public Const SUPPLIES_LEVEL_OID As String = SUPPLIES_ENTRY_OID & ".9"

    Public Const SUPPLIES_TYPE_TONER_VALUE As String = "3"
    Public Const SUPPLIES_TYPE_INK_VALUE As String = "5"
    Public Const SUPPLIES_TYPE_INKCARTRIDGE_VALUE As String = "6"
    Public Const SUPPLIES_TYPE_TONERCARTRIDGE_VALUE As String = "21"

    Public Const SUPPLIES_CLASS_CONTAINER_VALUE As String = "3"
    Public Const SUPPLIES_CLASS_RECEPTACLE_VALUE As String = "4"

    ''' <summary>
    ''' This separator is used twice: inside the colorant column OIDs, and in GetTonerColorValue as
    ''' the prefix placed before a colorant index to form a row suffix.
    ''' </summary>
    Public Const COLORANT_TABLE_ENTRY_NUMBER As String = ".1."
    Public Const COLORANT_INDEX_OID As String = COLORANT_TABLE_OID & COLORANT_TABLE_ENTRY_NUMBER & "1"
    Public Const COLORANT_VALUE_OID As String = COLORANT_TABLE_OID & COLORANT_TABLE_ENTRY_NUMBER & "4"

    Public Const SHARP_HOST_COUNTER_BASE As String = "1.3.6.1.4.1.2385.1.1.19.2.1"
    Public Const SHARP_HOST_COUNTER_DESCRIPTION As String = SHARP_HOST_COUNTER_BASE & ".4"
    Public Const SHARP_HOST_COUNTER_VALUE As String = SHARP_HOST_COUNTER_BASE & ".3"

    Public Const SHARP_BLACK_WHITE_TOTAL_OID As String = SHARP_HOST_COUNTER_VALUE & ".5.4.61"
    Public Const SHARP_FULL_COLOR_TOTAL_OID As String = SHARP_HOST_COUNTER_VALUE & ".5.4.63"
    Public Const SHARP_TWO_COLOR_TOTAL_OID As String = SHARP_HOST_COUNTER_VALUE & ".5.4.64"
    Public Const SHARP_SINGLE_COLOR_TOTAL_OID As String = SHARP_HOST_COUNTER_VALUE & ".5.4.80"


    ''' <summary>
    ''' Finds the marker row whose technology column equals TECH_TYPE_ELECTROPHOTOGRAPHICLASER_VALUE
    ''' and returns that row's life count, or an empty string when no row matches.
    ''' </summary>
    Public Shared Function GetMarkerLifeCount(ByVal Results As Dictionary(Of Oid, AsnType)) As String
        Dim MarkerIndex As String = ""

        ' An empty index with the default non-exact match keeps every key containing the column
        ' root; if several rows match, the last one enumerated wins because the loop never exits
        ' early.
        For Each kvpOID As KeyValuePair(Of Oid, AsnType) In GetResultSubset(Results, MARKER_MARK_TECH_OID, "")
            Select Case kvpOID.Value.ToString
                Case TECH_TYPE_ELECTROPHOTOGRAPHICLASER_VALUE
                    'We have our marker
                    MarkerIndex = kvpOID.Key.ToString.Replace(MARKER_MARK_TECH_OID, "")
                Case Else
                    'Do NOTHING
            End Select
        Next

        If Not MarkerIndex = String.Empty Then
            Return GetResultValueByOID(Results, MARKER_LIFE_COUNT_OID, MarkerIndex, True)
        Else
            Return ""
        End If

    End Function

    Public Shared Function GetSharpEnterpriseMIBValue(ByVal Results As Dictionary(Of Oid, AsnType), ByVal Name As String) As String
        ' If Name matches no description, the index is empty and the exact lookup is made for the
        ' bare SHARP_HOST_COUNTER_VALUE key.
        Return GetResultValueByOID(Results, SHARP_HOST_COUNTER_VALUE, GetSharpEnterpriseMIBIndex(Results, Name), True)
    End Function

    ''' <summary>
    ''' Compares case-insensitively, so "total" matches a description of "TOTAL". Returns the suffix
    ''' after SHARP_HOST_COUNTER_DESCRIPTION, or an empty string if nothing matches. With duplicate
    ''' descriptions, the last one enumerated wins.
    ''' </summary>
    Public Shared Function GetSharpEnterpriseMIBIndex(ByVal Results As Dictionary(Of Oid, AsnType), ByVal Name As String) As String
        Dim strIndexSuffix As String = "" '- Counter name varies from printer to printer, and between different types of meters (e.g. Black White v. Total Copy)

        For Each kvpOID As KeyValuePair(Of Oid, AsnType) In GetResultSubset(Results, SHARP_HOST_COUNTER_DESCRIPTION, "")
            Select Case kvpOID.Value.ToString.ToUpper
                Case Name.ToUpper
                    'We have our Index
                    strIndexSuffix = kvpOID.Key.ToString.Replace(SHARP_HOST_COUNTER_DESCRIPTION, "")
                Case Else
                    'Do NOTHING
            End Select
        Next

        Return strIndexSuffix
    End Function

    Public Shared Function GetSharpEnterpriseMIBOID(ByVal Results As Dictionary(Of Oid, AsnType), ByVal Name As String) As String
        Dim strIndexSuffix As String = GetSharpEnterpriseMIBIndex(Results, Name)

        If strIndexSuffix = String.Empty Then
            Return String.Empty
        Else
            ' The suffix keeps its leading dot, so plain concatenation gives a well-formed OID.
            Return SHARP_HOST_COUNTER_VALUE & strIndexSuffix
        End If
    End Function

    ''' <summary>
    ''' Returns the row suffixes (such as ".1.2") of supply rows whose type is one of the four toner
    ''' or ink values, in the dictionary's enumeration order. These suffixes are the IndexValue that
    ''' GetTonerColorValue expects.
    ''' </summary>
    Public Shared Function GetTonerIndexValues(ByVal Results As Dictionary(Of Oid, AsnType)) As String()
        Dim lstIndexes As New List(Of String)

        For Each kvpOID As KeyValuePair(Of Oid, AsnType) In GetResultSubset(Results, SUPPLIES_TYPE_OID, "")
            Select Case kvpOID.Value.ToString
                Case SUPPLIES_TYPE_TONER_VALUE, SUPPLIES_TYPE_INK_VALUE, SUPPLIES_TYPE_INKCARTRIDGE_VALUE, SUPPLIES_TYPE_TONERCARTRIDGE_VALUE
                    'We have our Index
                    lstIndexes.Add(kvpOID.Key.ToString.Replace(SUPPLIES_TYPE_OID, ""))
                Case Else
                    'Do NOTHING
            End Select

        Next

        Return lstIndexes.ToArray
    End Function

    Public Shared Function GetResultSubset(ByVal Results As Dictionary(Of Oid, AsnType), _
                                                   ByVal OIDRoot As String, _
                                                   ByVal IndexValue As String, _
                                                   Optional ByVal UseExactKeyMatch As Boolean = False) As Dictionary(Of Oid, AsnType)

        ' IndexValue is usually a dotted suffix such as ".1.2", so the key is built by plain
        ' concatenation.
        Dim OIDKey As String = OIDRoot & IndexValue

        If UseExactKeyMatch Then
            Return Results.Where(Function(objOID As KeyValuePair(Of Oid, AsnType)) objOID.Key.ToString = OIDKey).ToDictionary(Function(objOID As KeyValuePair(Of Oid, AsnType)) objOID.Key, Function(objOID As KeyValuePair(Of Oid, AsnType)) objOID.Value)
        Else
            ' The non-exact branch is a substring test, not a prefix test. It returns a new
            ' dictionary, so callers can filter further without touching Results.
            Return Results.Where(Function(objOID As KeyValuePair(Of Oid, AsnType)) objOID.Key.ToString.Contains(OIDKey)).ToDictionary(Function(objOID As KeyValuePair(Of Oid, AsnType)) objOID.Key, Function(objOID As KeyValuePair(Of Oid, AsnType)) objOID.Value)
        End If
    End Function

    Public Shared Function GetResultValueByOID(ByVal Results As Dictionary(Of Oid, AsnType), _
                                                    ByVal OIDRoot As String, _
                                                    ByVal IndexValue As String, _
                                                     ByVal UseExactKeyMatch As Boolean) As String

        ' Always looks up the single exact key OIDRoot & IndexValue.
        Dim dctResults As Dictionary(Of Oid, AsnType) = GetResultSubset(Results, OIDRoot, IndexValue, True)

        If dctResults.Count > 0 Then
            ' Chr(0) characters are removed because string values can arrive padded with NULs.
            Return dctResults.First.Value.ToString.Replace(Chr(0), "")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' IndexValue is a supplies row suffix from GetTonerIndexValues. For example, if ".1.2" has
    ''' colorant index "3", the color is read from COLORANT_VALUE_OID &amp; ".1.3".
    ''' </summary>
    Public Shared Function GetTonerColorValue(ByVal SuppliesResults As Dictionary(Of Oid, AsnType), ByVal ColorantResults As Dictionary(Of Oid, AsnType), ByVal IndexValue As String) As String
        Dim strColorantIndex As String
        Dim strTonerColor As String = "black"

        strColorantIndex = GetResultValueByOID(SuppliesResults, SUPPLIES_COLORANT_INDEX_OID, IndexValue, True)

        If Not strColorantIndex = String.Empty Then
            ' A colorant index of "0" or an empty colorant dictionary gives "black", but a missing
            ' colorant index gives an empty string.
            If strColorantIndex = "0" Then
                'Black supplies - 0 comes back in the Index field
                strTonerColor = "black"
            ElseIf ColorantResults.Count = 0 Then
                'printer not reporting colorant 
                strTonerColor = "black"
            Else
                ' If the colorant row is absent, the lookup returns an empty string, not the
                ' "black" default.
                strTonerColor = GetResultValueByOID(ColorantResults, COLORANT_VALUE_OID, COLORANT_TABLE_ENTRY_NUMBER & strColorantIndex, True)
            End If
        Else
            strTonerColor = ""
        End If

        Return strTonerColor
    End Function
End Class
End Namespace
