' SnmpSharpNet replacement: Oid, an OBJECT IDENTIFIER value. Parsed from dotted text (a leading dot
' is allowed; text that is not an OID gives an empty, IsNull Oid), compared by value and ordered
' arc by arc, so it can key Dictionary and SortedList.

Namespace SnmpSharpNet

    Public Class Oid
        Inherits AsnType
        Implements IComparable(Of Oid), IComparable, IEquatable(Of Oid)

        Private _arcs As UInteger()

        Public Sub New()
            MyBase.New(Ber.TagOid)
            _arcs = New UInteger() {}
        End Sub

        Public Sub New(value As String)
            Me.New()
            _arcs = Parse(value)
        End Sub

        Public Sub New(arcs As UInteger())
            Me.New()
            _arcs = If(arcs Is Nothing, New UInteger() {}, CType(arcs.Clone(), UInteger()))
        End Sub

        Private Shared Function Parse(value As String) As UInteger()
            If value Is Nothing Then Return New UInteger() {}
            Dim text As String = value.Trim()
            If text.StartsWith(".") Then text = text.Substring(1)
            If text.Length = 0 Then Return New UInteger() {}
            Dim parts As String() = text.Split("."c)
            Dim arcs(parts.Length - 1) As UInteger
            For i As Integer = 0 To parts.Length - 1
                If parts(i).Length = 0 OrElse Not parts(i).All(Function(c) c >= "0"c AndAlso c <= "9"c) OrElse
                   Not UInteger.TryParse(parts(i), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, arcs(i)) Then
                    Return New UInteger() {}
                End If
            Next
            Return arcs
        End Function

        ''' <summary>True when the Oid holds no arcs (empty or unparsable text).</summary>
        Public ReadOnly Property IsNull As Boolean
            Get
                Return _arcs.Length = 0
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return _arcs.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As UInteger
            Get
                Return _arcs(index)
            End Get
        End Property

        Public Function ToArray() As UInteger()
            Return CType(_arcs.Clone(), UInteger())
        End Function

        ''' <summary>True when leaf lies strictly below this Oid.</summary>
        Public Function IsRootOf(leaf As Oid) As Boolean
            If leaf Is Nothing OrElse leaf._arcs.Length <= _arcs.Length Then Return False
            For i As Integer = 0 To _arcs.Length - 1
                If leaf._arcs(i) <> _arcs(i) Then Return False
            Next
            Return True
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(".", _arcs.Select(Function(a) a.ToString(Globalization.CultureInfo.InvariantCulture)))
        End Function

        Friend Overrides Function Content() As Byte()
            Dim out As New List(Of Byte)
            Dim arcs As UInteger() = _arcs
            If arcs.Length = 0 Then arcs = New UInteger() {0, 0}
            Dim first As ULong = CULng(arcs(0)) * 40UL + If(arcs.Length > 1, CULng(arcs(1)), 0UL)
            AddBase128(out, first)
            For i As Integer = 2 To arcs.Length - 1
                AddBase128(out, arcs(i))
            Next
            Return out.ToArray()
        End Function

        Private Shared Sub AddBase128(out As List(Of Byte), value As ULong)
            Dim groups As New List(Of Byte)
            Dim v As ULong = value
            groups.Insert(0, CByte(v And &H7FUL))
            v >>= 7
            While v <> 0UL
                groups.Insert(0, CByte((v And &H7FUL) Or &H80UL))
                v >>= 7
            End While
            out.AddRange(groups)
        End Sub

        Friend Shared Function FromBer(content As Byte()) As Oid
            Dim arcs As New List(Of UInteger)
            Dim v As ULong = 0UL
            Dim firstDone As Boolean = False
            For Each b As Byte In content
                v = (v << 7) Or CULng(b And &H7F)
                If v > &H1FFFFFFFFUL Then Throw New SnmpException("BER: OID arc too large")
                If (b And &H80) = 0 Then
                    If Not firstDone Then
                        If v < 40UL Then
                            arcs.Add(0UI) : arcs.Add(CUInt(v))
                        ElseIf v < 80UL Then
                            arcs.Add(1UI) : arcs.Add(CUInt(v - 40UL))
                        Else
                            arcs.Add(2UI) : arcs.Add(CUInt(v - 80UL))
                        End If
                        firstDone = True
                    Else
                        If v > UInteger.MaxValue Then Throw New SnmpException("BER: OID arc too large")
                        arcs.Add(CUInt(v))
                    End If
                    v = 0UL
                End If
            Next
            Return New Oid(arcs.ToArray())
        End Function

        Public Function CompareTo(other As Oid) As Integer Implements IComparable(Of Oid).CompareTo
            If other Is Nothing Then Return 1
            Dim n As Integer = Math.Min(_arcs.Length, other._arcs.Length)
            For i As Integer = 0 To n - 1
                If _arcs(i) <> other._arcs(i) Then Return If(_arcs(i) < other._arcs(i), -1, 1)
            Next
            Return _arcs.Length.CompareTo(other._arcs.Length)
        End Function

        Private Function CompareToObject(obj As Object) As Integer Implements IComparable.CompareTo
            Return CompareTo(TryCast(obj, Oid))
        End Function

        Public Overloads Function Equals(other As Oid) As Boolean Implements IEquatable(Of Oid).Equals
            Return other IsNot Nothing AndAlso CompareTo(other) = 0
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, Oid))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim h As Long = 17
            For Each a As UInteger In _arcs
                h = (h * 31 + a) Mod 2147483647L
            Next
            Return CInt(h)
        End Function
    End Class

End Namespace
