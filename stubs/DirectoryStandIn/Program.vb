' Directory stand-in: a plain stand-in for the cloud directory (sign-in) service that the OSA accounting
' service (003 EventService.asmx.vb, GetJumpcloudResult) asks for users, answering from the users given on
' its command line. One HttpListener on 127.0.0.1:<port>:
'   GET  /api/systemusers          -> {"totalCount": n, "results": [every user]}
'   POST /api/search/systemusers   body {"filter":{"and":{FIELD:{"$eq"|"$regex": VALUE}, ...}}} ("and" may
'                                  also be an array of such objects) -> the users matching every condition
' A user is {"email","username","firstname","lastname","attributes":[{"name","value"}]}. FIELD is one of
' those four properties or else an attribute name (cardid, AuthorityGroup, LimitGroup ...; the attribute
' name is matched ignoring case, as JumpcloudUser.GetAttribute does). "$eq" compares exactly, "$regex" is a
' .NET regular expression. Every request needs the x-api-key header given as --api-key, else 401; any
' other path is 404. It keeps nothing it is sent.
'
'   DirectoryStandIn.exe --port N --api-key KEY [--user USERNAME:FIRSTNAME:LASTNAME:EMAIL[:ATTR=VALUE,ATTR=VALUE...]]...
'                        [--quiet]
Imports System.Text.RegularExpressions

Public Module Program
    Private ReadOnly Users As New List(Of JObject)
    Private ApiKey As String
    Private mQuiet As Boolean

    Public Function Main(args As String()) As Integer
        Dim port As Integer = 0
        Try
            Dim i As Integer = 0
            While i < args.Length
                Dim name As String = args(i).ToLowerInvariant()
                Dim value As Func(Of String) = Function()
                                                   i += 1
                                                   If i >= args.Length Then Throw New ArgumentException(name & " needs a value")
                                                   Return args(i)
                                               End Function
                Select Case name
                    Case "--port" : port = Integer.Parse(value())
                    Case "--api-key" : ApiKey = value()
                    Case "--user" : Users.Add(ParseUser(value()))
                    Case "--quiet", "-q" : mQuiet = True
                    Case "--help", "-h", "/?"
                        Usage()
                        Return 0
                    Case Else
                        Throw New ArgumentException("unknown option " & args(i))
                End Select
                i += 1
            End While
            If port <= 0 OrElse port > 65535 Then Throw New ArgumentException("--port N is required")
            If String.IsNullOrEmpty(ApiKey) Then Throw New ArgumentException("--api-key KEY is required")
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            Console.Error.WriteLine("DirectoryStandIn: " & ex.Message)
            Usage()
            Return 2
        End Try

        Return StandInListener.Listen("DirectoryStandIn", port,
            Sub()
                Console.WriteLine("DirectoryStandIn: listening on http://127.0.0.1:{0}/ (/api/systemusers, /api/search/systemusers)", port)
                For Each u As JObject In Users
                    Console.WriteLine("  user {0}", u.ToString(Newtonsoft.Json.Formatting.None))
                Next
            End Sub, AddressOf Serve)
    End Function

    ''' <summary>USERNAME:FIRSTNAME:LASTNAME:EMAIL[:ATTR=VALUE,ATTR=VALUE...]</summary>
    Private Function ParseUser(spec As String) As JObject
        Dim f As String() = spec.Split(New Char() {":"c}, 5)
        If f.Length < 4 OrElse f(0).Trim() = "" Then Throw New ArgumentException("--user USERNAME:FIRSTNAME:LASTNAME:EMAIL[:ATTR=VALUE,ATTR=VALUE...]")
        Dim attributes As New JArray()
        If f.Length > 4 Then
            For Each pair As String In f(4).Split(","c)
                If pair.Trim() = "" Then Continue For
                Dim eq As Integer = pair.IndexOf("="c)
                If eq <= 0 Then Throw New ArgumentException("user " & f(0) & ": attribute " & pair & " is not ATTR=VALUE")
                attributes.Add(New JObject From {{"name", pair.Substring(0, eq).Trim()}, {"value", pair.Substring(eq + 1)}})
            Next
        End If
        Return New JObject From {{"email", f(3)}, {"username", f(0).Trim()}, {"firstname", f(1)}, {"lastname", f(2)}, {"attributes", attributes}}
    End Function

    Private Sub Serve(ctx As HttpListenerContext)
        Dim status As Integer
        Try
            status = Answer(ctx)
        Catch ex As Exception
            Console.WriteLine("DirectoryStandIn: {0} {1}: {2}", ctx.Request.HttpMethod, ctx.Request.RawUrl, ex)
            status = 500
            Try
                Send(ctx, 500, New JObject From {{"message", ex.Message}})
            Catch
            End Try
        End Try
        If Not mQuiet Then Console.WriteLine("{0:HH:mm:ss} {1} {2} -> {3}", Now, ctx.Request.HttpMethod, ctx.Request.RawUrl, status)
    End Sub

    Private Function Answer(ctx As HttpListenerContext) As Integer
        Dim path As String = ctx.Request.Url.AbsolutePath.TrimEnd("/"c)
        Dim search As Boolean
        If String.Equals(path, "/api/systemusers", StringComparison.OrdinalIgnoreCase) Then
            search = False
        ElseIf String.Equals(path, "/api/search/systemusers", StringComparison.OrdinalIgnoreCase) Then
            search = True
        Else
            Return Send(ctx, 404, New JObject From {{"message", "Not found: " & ctx.Request.Url.AbsolutePath}})
        End If
        If Not String.Equals(ctx.Request.Headers("x-api-key"), ApiKey, StringComparison.Ordinal) Then
            Return Send(ctx, 401, New JObject From {{"message", "Unauthorized: missing or wrong x-api-key"}})
        End If
        If ctx.Request.HttpMethod <> If(search, "POST", "GET") Then
            Return Send(ctx, 405, New JObject From {{"message", ctx.Request.HttpMethod & " is not allowed here; use " & If(search, "POST", "GET")}})
        End If
        Dim matching As IEnumerable(Of JObject) = Users
        If search Then
            Dim conditions As List(Of KeyValuePair(Of String, JToken))
            Try
                Dim body As JObject
                Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = JObject.Parse(reader.ReadToEnd())
                End Using
                conditions = ReadFilter(body("filter"))
            Catch ex As Exception When TypeOf ex Is Newtonsoft.Json.JsonException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                Return Send(ctx, 400, New JObject From {{"message", "Bad request: " & ex.Message}})
            End Try
            matching = Users.Where(Function(u) conditions.All(Function(c) Matches(u, c.Key, c.Value))).ToList()
        End If
        ' Every match comes back in one answer, and totalCount counts them all: paging parameters
        ' such as limit and skip, which the service honours, are ignored here. Each user has only
        ' the five properties ParseUser builds, without the service's further fields such as an
        ' id.
        Return Send(ctx, 200, New JObject From {{"totalCount", matching.Count()}, {"results", New JArray(matching.Select(Function(u) u.DeepClone()))}})
    End Function

    ''' <summary>The (field, comparison) pairs of {"and": {...}} or {"and": [{...}, ...]}; no filter: none.</summary>
    Private Function ReadFilter(filter As JToken) As List(Of KeyValuePair(Of String, JToken))
        Dim conditions As New List(Of KeyValuePair(Of String, JToken))
        If filter Is Nothing OrElse filter.Type = JTokenType.Null Then Return conditions
        If filter.Type <> JTokenType.Object Then Throw New FormatException("filter is not an object")
        For Each op As JProperty In DirectCast(filter, JObject).Properties()
            If op.Name <> "and" Then Throw New FormatException("filter operator " & op.Name & " is not supported (only ""and"")")
            Dim parts As IEnumerable(Of JToken) = If(op.Value.Type = JTokenType.Array, op.Value.Children().ToList(), New List(Of JToken) From {op.Value})
            For Each part As JToken In parts
                If part.Type <> JTokenType.Object Then Throw New FormatException("""and"" holds something other than an object")
                For Each field As JProperty In DirectCast(part, JObject).Properties()
                    conditions.Add(New KeyValuePair(Of String, JToken)(field.Name, field.Value))
                Next
            Next
        Next
        Return conditions
    End Function

    ''' <summary>One condition: a plain value means "$eq"; else every "$eq"/"$regex" in it must hold.</summary>
    Private Function Matches(user As JObject, field As String, comparison As JToken) As Boolean
        Dim actual As String = FieldValue(user, field)
        If comparison.Type <> JTokenType.Object Then Return actual IsNot Nothing AndAlso actual = comparison.ToString()
        For Each c As JProperty In DirectCast(comparison, JObject).Properties()
            Select Case c.Name
                Case "$eq" : If actual Is Nothing OrElse actual <> c.Value.ToString() Then Return False
                Case "$regex" : If actual Is Nothing OrElse Not Regex.IsMatch(actual, c.Value.ToString()) Then Return False
                Case Else : Throw New FormatException("comparison " & c.Name & " is not supported (only $eq, $regex)")
            End Select
        Next
        Return True
    End Function

    Private Function FieldValue(user As JObject, field As String) As String
        If {"email", "username", "firstname", "lastname"}.Contains(field) Then Return CStr(user(field))
        Dim attribute As JToken = user("attributes").FirstOrDefault(Function(a) String.Equals(CStr(a("name")), field, StringComparison.OrdinalIgnoreCase))
        Return If(attribute Is Nothing, Nothing, CStr(attribute("value")))
    End Function

    Private Function Send(ctx As HttpListenerContext, status As Integer, body As JObject) As Integer
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body.ToString(Newtonsoft.Json.Formatting.None))
        With ctx.Response
            .StatusCode = status
            .ContentType = "application/json; charset=utf-8"
            .ContentLength64 = bytes.Length
            .OutputStream.Write(bytes, 0, bytes.Length)
            .OutputStream.Close()
        End With
        Return status
    End Function

    Private Sub Usage()
        Console.WriteLine("usage: DirectoryStandIn.exe --port N --api-key KEY [--user USERNAME:FIRSTNAME:LASTNAME:EMAIL[:ATTR=VALUE,...]]... [--quiet]")
        Console.WriteLine("  Serves http://127.0.0.1:N/api/systemusers (GET) and /api/search/systemusers (POST, filter ""and"" with")
        Console.WriteLine("  $eq or $regex on email, username, firstname, lastname or an attribute such as cardid) to callers")
        Console.WriteLine("  sending x-api-key: KEY. Attributes: e.g. cardid=0123,AuthorityGroup=Staff,LimitGroup=Default.")
    End Sub
End Module
