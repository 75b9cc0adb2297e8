' Cloud stand-in (a stand-in for the vendor's cloud services, answering from memory): reading the JSON
' the library sends. The library serializes with DefaultValueHandling.Ignore and StringEnumConverter, so
' a property holding its type's default (0, False, Guid.Empty, the enum's zero member such as
' TonerTypes.Black or JobCounterTypes.Copy) is left out, and enums arrive as member names (or as numbers
' for values the enum does not name). The tables below are the library's enum members.

Public Module Json
    Public ReadOnly TonerTypes As String() = {"Black", "Cyan", "Magenta", "Yellow"}    ' NotApplicable = -1
    Public ReadOnly JobColorTypes As String() = {"NULL", "Monochrome", "FullColor", "SingleColor", "DualColor", "TripleColor"}
    Public ReadOnly JobCounterTypes As String() = {"Copy", "Print", "DocFile", "FAXReceivedLine1", "FAXReceivedLine2", "OtherPrint", "Scan"}
    Public ReadOnly Bitnesses As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"Any", 0}, {"X86", 1}, {"AMD64", 2}, {"IOT_ARM32", 4}, {"All", 7}, {"IOT_ARM64", 8}}
    Public ReadOnly RemoteCommandKinds As String() = {"RemoteRegisterCommand", "RemoteDiscoveryCommand", "RemoteFirmwareUpdateCommand", "RemoteSNMPWalkCommand"}

    Public Function Prop(o As JObject, Name As String) As JToken
        If o Is Nothing Then Return Nothing
        Dim t As JToken = o.GetValue(Name, StringComparison.OrdinalIgnoreCase)
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
        Return t
    End Function

    Public Function Str(o As JObject, Name As String) As String
        Dim t As JToken = Prop(o, Name)
        Return If(t Is Nothing, Nothing, t.ToString())
    End Function

    Public Function GuidOf(o As JObject, Name As String) As Guid
        Dim g As Guid
        Return If(Guid.TryParse(Str(o, Name), g), g, Guid.Empty)
    End Function

    Public Function IntOf(o As JObject, Name As String) As Integer
        Dim t As JToken = Prop(o, Name)
        If t Is Nothing Then Return 0
        If t.Type = JTokenType.Integer OrElse t.Type = JTokenType.Float Then Return CInt(CDbl(t))
        Dim i As Integer
        Return If(Integer.TryParse(t.ToString(), i), i, 0)
    End Function

    Public Function BoolOf(o As JObject, Name As String) As Boolean
        Dim t As JToken = Prop(o, Name)
        Return t IsNot Nothing AndAlso t.Type = JTokenType.Boolean AndAlso CBool(t)
    End Function

    Public Function DateOf(o As JObject, Name As String) As Date?
        Dim t As JToken = Prop(o, Name)
        If t Is Nothing Then Return Nothing
        If t.Type = JTokenType.Date Then Return CDate(t)
        Dim d As DateTimeOffset
        If DateTimeOffset.TryParse(t.ToString(), d) Then Return d.LocalDateTime
        Return Nothing
    End Function

    ''' <summary>An enum property: missing means the zero member; a name is looked up in Names (its
    ''' index is its value); a number is taken as it is.</summary>
    Public Function EnumOf(o As JObject, Name As String, Names As String()) As Integer
        Dim t As JToken = Prop(o, Name)
        If t Is Nothing Then Return 0
        Dim i As Integer = Array.FindIndex(Names, Function(n) String.Equals(n, t.ToString(), StringComparison.OrdinalIgnoreCase))
        If i >= 0 Then Return i
        If String.Equals(t.ToString(), "NotApplicable", StringComparison.OrdinalIgnoreCase) Then Return -1
        Dim v As Integer
        Return If(Integer.TryParse(t.ToString(), v), v, 0)
    End Function

    Public Function EnumValue(Text As String, Names As Dictionary(Of String, Integer)) As Integer
        Dim v As Integer
        If Names.TryGetValue(Text.Trim(), v) Then Return v
        If Integer.TryParse(Text, v) Then Return v
        Throw New ArgumentException("unknown value " & Text & " (one of " & String.Join(", ", Names.Keys) & ")")
    End Function

    Public Function EnumName(Value As Integer, Names As String()) As JToken
        If Value >= 0 AndAlso Value < Names.Length Then Return Names(Value)
        Return Value
    End Function

    ''' <summary>Version text as the library writes it (Globals.ToLongString): 3.5.0 gives "03.05.00".</summary>
    Public Function LongVersion(v As Version) As String
        Return v.Major.ToString("00") & "." & v.Minor.ToString("00") & "." & Math.Max(v.Build, 0).ToString("00")
    End Function

    Public Function ParseVersion(Text As String) As Version
        Dim v As Version = Nothing
        If Text Is Nothing OrElse Not Version.TryParse(Text.Trim(), v) Then Return New Version(0, 0, 0)
        Return v
    End Function
End Module
