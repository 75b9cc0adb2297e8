' Stand-in printer: the agent's MIB view. Loads a recorded walk in the "oid,value" line form that
' RenlaNia's Data/SNMPSimulator.vb reads (same splitting: the value is the text between the first and
' second comma, one leading and one trailing double quote removed, the first line for an OID wins,
' lines whose OID does not parse are skipped). An optional third field names the SNMP type
' (INTEGER, STRING, Hex-STRING, OID, Counter32, Gauge32, TimeTicks, Counter64, IpAddress); without
' it the type is inferred from the text. sysUpTime, hrSystemUptime, the snmpEngine group and the USM
' statistics are computed live.
Imports System.Text.RegularExpressions

Public Class MibView
    Private _oids As Oid() = New Oid() {}
    Private _values As AsnType() = New AsnType() {}
    Private ReadOnly _live As New Dictionary(Of Oid, Func(Of AsnType))

    Public ReadOnly Property Count As Integer
        Get
            Return _oids.Length
        End Get
    End Property

    ''' <summary>Reads the walk file; returns the recorded entries sorted by OID.</summary>
    Public Shared Function LoadWalk(path As String) As SortedList(Of Oid, AsnType)
        Dim data As New SortedList(Of Oid, AsnType)
        For Each line As String In File.ReadAllLines(path)
            If line.IndexOf(",") < 0 Then Continue For
            Dim fields As String() = line.Split(","c)
            Dim oid As New Oid(fields(0))
            Dim value As String = fields(1)
            If value.StartsWith("""") Then value = value.Substring(1)
            If value.EndsWith("""") Then value = value.Substring(0, value.Length - 1)
            Dim typeName As String = If(fields.Length > 2, fields(2).Trim().Trim(""""c), "")
            If oid.IsNull OrElse data.ContainsKey(oid) Then Continue For
            data.Add(oid, ToValue(value, typeName))
        Next
        Return data
    End Function

    ''' <summary>Types a recorded value: by the named type, else by the look of the text.</summary>
    Public Shared Function ToValue(text As String, typeName As String) As AsnType
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Select Case typeName.ToUpperInvariant()
            Case "INTEGER", "INTEGER32", "INT"
                Return New Integer32(Integer.Parse(text.Trim(), inv))
            Case "STRING", "OCTETSTRING", "OCTET STRING"
                Return New OctetString(text)
            Case "HEX-STRING", "HEX"
                Return New OctetString(HexBytes(text))
            Case "OID", "OBJECTIDENTIFIER", "OBJECT IDENTIFIER"
                Return New Oid(text)
            Case "COUNTER32", "COUNTER"
                Return New Counter32(UInteger.Parse(text.Trim(), inv))
            Case "GAUGE32", "GAUGE", "UNSIGNED32"
                Return New Gauge32(UInteger.Parse(text.Trim(), inv))
            Case "TIMETICKS"
                Return New TimeTicks(UInteger.Parse(text.Trim(), inv))
            Case "COUNTER64"
                Return New Counter64(ULong.Parse(text.Trim(), inv))
            Case "IPADDRESS"
                Return New IpAddressValue(IPAddress.Parse(text.Trim()))
        End Select
        Dim t As String = text.Trim()
        Dim i As Integer
        If Regex.IsMatch(t, "^-?[0-9]+$") Then
            If Integer.TryParse(t, Globalization.NumberStyles.AllowLeadingSign, inv, i) Then Return New Integer32(i)
            Dim u As ULong
            If ULong.TryParse(t, Globalization.NumberStyles.None, inv, u) Then Return If(u <= UInteger.MaxValue, CType(New Counter32(CUInt(u)), AsnType), New Counter64(u))
        End If
        If Regex.IsMatch(t, "^[0-2](\.[0-9]+)+$") Then Return New Oid(t)
        Dim ip As IPAddress = Nothing
        If Regex.IsMatch(t, "^[0-9]{1,3}(\.[0-9]{1,3}){3}$") AndAlso IPAddress.TryParse(t, ip) Then Return New IpAddressValue(ip)
        If Regex.IsMatch(t, "^[0-9A-Fa-f]{2}( [0-9A-Fa-f]{2})+$") Then Return New OctetString(HexBytes(t))
        Return New OctetString(text)
    End Function

    Private Shared Function HexBytes(text As String) As Byte()
        Dim digits As String = New String(text.Where(Function(c) Uri.IsHexDigit(c)).ToArray())
        If digits.Length Mod 2 <> 0 Then Throw New FormatException("Odd number of hex digits: " & text)
        Return Enumerable.Range(0, digits.Length \ 2).Select(Function(k) Convert.ToByte(digits.Substring(2 * k, 2), 16)).ToArray()
    End Function

    Public Sub New(recorded As SortedList(Of Oid, AsnType))
        Dim all As New SortedList(Of Oid, AsnType)(recorded)
        _oids = all.Keys.ToArray()
        _values = all.Values.ToArray()
    End Sub

    ''' <summary>Adds (or replaces) an object whose value is computed at each request.</summary>
    Public Sub AddLive(oid As Oid, value As Func(Of AsnType))
        _live(oid) = value
        Dim index As Integer = Array.BinarySearch(_oids, oid)
        If index < 0 Then
            Dim list As New List(Of Oid)(_oids)
            Dim vals As New List(Of AsnType)(_values)
            list.Insert(Not index, oid)
            vals.Insert(Not index, Nothing)
            _oids = list.ToArray()
            _values = vals.ToArray()
        End If
    End Sub

    ''' <summary>The recorded value at this OID, or Nothing.</summary>
    Public Function Recorded(oid As Oid) As AsnType
        Dim index As Integer = Array.BinarySearch(_oids, oid)
        Return If(index >= 0, _values(index), Nothing)
    End Function

    Private Function ValueAt(index As Integer) As AsnType
        Dim live As Func(Of AsnType) = Nothing
        If _live.TryGetValue(_oids(index), live) Then Return live()
        Return _values(index)
    End Function

    ''' <summary>The value at exactly this OID (skipping Counter64 for v1), or Nothing.</summary>
    Public Function GetExact(oid As Oid, v1 As Boolean) As AsnType
        Dim index As Integer = Array.BinarySearch(_oids, oid)
        If index < 0 Then Return Nothing
        Dim value As AsnType = ValueAt(index)
        If v1 AndAlso TypeOf value Is Counter64 Then Return Nothing
        Return value
    End Function

    ''' <summary>The first object after oid (v1 skips Counter64, RFC 3584); False at the end of the view.</summary>
    Public Function GetNext(oid As Oid, v1 As Boolean, ByRef nextOid As Oid, ByRef value As AsnType) As Boolean
        Dim index As Integer = Array.BinarySearch(_oids, oid)
        index = If(index >= 0, index + 1, Not index)
        While index < _oids.Length
            value = ValueAt(index)
            If Not (v1 AndAlso TypeOf value Is Counter64) Then
                nextOid = _oids(index)
                Return True
            End If
            index += 1
        End While
        Return False
    End Function

    ''' <summary>noSuchInstance when the object (the OID less its last arc) has instances, else noSuchObject.</summary>
    Public Function Missing(oid As Oid) As AsnType
        If oid.Length > 1 Then
            Dim parent As New Oid(oid.ToArray().Take(oid.Length - 1).ToArray())
            Dim index As Integer = Array.BinarySearch(_oids, parent)
            index = If(index >= 0, index + 1, Not index)
            If index < _oids.Length AndAlso parent.IsRootOf(_oids(index)) Then Return New NoSuchInstance()
        End If
        Return New NoSuchObject()
    End Function
End Class
