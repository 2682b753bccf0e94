' Stands in for the CRM server's REST API, which cannot be had here. It serves the calls the
' add-in makes on the loopback address at <port>, and keeps its records in a JSON data file that is
' read at start and written back after each change.
' Usage: mono CrmServer.exe <port> <data.json>
' HTTP is served on a TcpListener, not HttpListener: the add-in logs in with a POST that has no
' body, which Mono's HttpWebRequest sends without Content-Length and Mono's HttpListener refuses
' (411) before any handler sees it. One request per connection ("Connection: close").
' Replies are {"status":"SUCCESS"|"FAILURE","data":...,"message":...} with HTTP 200, except: a call
' without the session of an earlier login gets 401, an unknown path 404, an unexpected error 500.
' Times are the server's clock in UTC, "yyyy-MM-dd HH:mm:ss". Ids are strings.
Module Program
    Private Const Root As String = "/app/index.php/"
    Private Store As JObject
    Private DataPath As String
    Private NextId As Integer = 1
    ' Session id -> {token, user id}; sessions last as long as the process.
    Private ReadOnly Sessions As New Dictionary(Of String, String())

    ' The part of the path before "/api/" -> the collection of the data file it works on.
    Private ReadOnly Modules As New Dictionary(Of String, String) From {
        {"contacts/contact", "contacts"}, {"meetings/meeting", "meetings"}, {"tasks/task", "tasks"},
        {"accounts/account", "accounts"}, {"opportunities/opportunity", "opportunities"},
        {"api/Conversation", "conversations"}, {"api/Commentmodel", "comments"}, {"api/Filemodel", "files"},
        {"emailMessages/emailMessage", "emailMessages"}, {"users/user", "users"}}

    ' modelClassName of a modelRelations entry -> the collection holding that model.
    Private ReadOnly Classes As New Dictionary(Of String, String) From {
        {"Contact", "contacts"}, {"Account", "accounts"}, {"Opportunity", "opportunities"},
        {"FileModel", "files"}, {"Comment", "comments"}}

    ' The fields every record of a collection has (empty when unset), besides id,
    ' createdDateTime and modifiedDateTime: the add-in reads them late-bound.
    Private ReadOnly Templates As JObject = JObject.Parse("{
        users: {username: '', password: '', firstName: '', lastName: '', primaryEmail: {emailAddress: ''}},
        accounts: {name: '', item_id: ''},
        opportunities: {name: '', account: {id: ''}, item_id: ''},
        contacts: {firstName: '', lastName: '', primaryEmail: {emailAddress: ''}, mobilePhone: '', officePhone: '',
            primaryAddress: {street1: '', city: '', state: '', postalCode: '', country: ''}, companyName: '',
            website: '', officeFax: '', title: {value: ''}, description: '', jobTitle: '', state: {id: ''}},
        meetings: {name: '', description: '', location: '', startDateTime: '', endDateTime: '0000-00-00 00:00:00',
            category: {value: ''}, activityItems: []},
        tasks: {name: '', description: '', startDateTime: '', dueDateTime: '', status: ''},
        conversations: {subject: '', description: '', pipelineStorage: '', salesTerritory: '', timeframe: '',
            contacted: '', conversationItems: [], files: [], comments: [], participants: []},
        comments: {description: ''},
        files: {name: '', size: 0, content: ''},
        emailMessages: {subject: '', textContent: '', sentFrom: {email: ''}, recipients: {to: [], cc: [], bcc: []},
            attachments: []}}")
    Private ReadOnly Common As JObject = JObject.Parse("{id: '', createdDateTime: '', modifiedDateTime: ''}")

    Private ReadOnly Gate As New Object()

    Private Class Request
        Public Method, Target As String
        Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Body As Byte() = {}

        Public Function Header(name As String) As String
            Dim value As String = Nothing
            Headers.TryGetValue(name, value)
            Return value
        End Function
    End Class

    Private Class Answer
        Public Code As Integer
        Public Type, Body As String
    End Class

    Sub Main(args As String())
        DataPath = args(1)
        Load()
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("CRM stand-in on http://" & listener.LocalEndpoint.ToString() & "/ with " & DataPath)
        Do
            Dim client = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    ' Reads one request, answers it (one at a time, so the store needs no other locking), closes.
    Private Sub Serve(client As Sockets.TcpClient)
        Using client
            Try
                Dim stream = client.GetStream()
                Dim req = Receive(stream)
                If req Is Nothing Then Return
                Dim res As Answer
                SyncLock Gate
                    Try
                        res = Handle(req)
                    Catch ex As Exception
                        res = Json(500, Failure(ex.Message))
                    End Try
                End SyncLock
                Console.WriteLine(req.Method & " " & req.Target & " " & res.Code)
                Dim body = Encoding.UTF8.GetBytes(res.Body)
                Dim head = Encoding.ASCII.GetBytes("HTTP/1.1 " & res.Code & " " & CType(res.Code, HttpStatusCode).ToString() & vbCrLf &
                    "Content-Type: " & res.Type & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Request line and headers up to the blank line, then Content-Length bytes of body (none when
    ' the header is missing).
    Private Function Receive(stream As Stream) As Request
        Dim head As New List(Of Byte)
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return Nothing
            head.Add(CByte(b))
        Loop Until head.Count >= 4 AndAlso head(head.Count - 4) = 13 AndAlso head(head.Count - 3) = 10 AndAlso head(head.Count - 2) = 13 AndAlso head(head.Count - 1) = 10
        Dim lines = Encoding.UTF8.GetString(head.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim first = lines(0).Split(" "c)
        Dim req As New Request With {.Method = first(0), .Target = first(1)}
        For Each line In lines.Skip(1)
            Dim colon = line.IndexOf(":"c)
            If colon > 0 Then req.Headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Next
        If String.Equals(req.Header("Expect"), "100-continue", StringComparison.OrdinalIgnoreCase) Then
            Dim goOn = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            stream.Write(goOn, 0, goOn.Length)
        End If
        ' Only Content-Length framing is read here. A body sent with Transfer-Encoding: chunked
        ' and no Content-Length is left unread, and the request is handled with an empty body,
        ' whereas an HTTP/1.1 server has to decode chunked request bodies.
        req.Body = New Byte(CInt(If(req.Header("Content-Length"), "0")) - 1) {}
        Dim done = 0
        While done < req.Body.Length
            Dim n = stream.Read(req.Body, done, req.Body.Length - done)
            If n <= 0 Then Throw New IOException("The request body ended early.")
            done += n
        End While
        Return req
    End Function

    Private Function Handle(req As Request) As Answer
        Dim path = req.Target
        If path.TrimEnd("/"c) = Root & "zurmo/api/login" Then Return Login(req)
        Dim user = SignedInUser(req)
        If user Is Nothing Then Return Json(401, Failure("Sign in required."))
        If path = "/datetime.php" Then Return New Answer With {.Code = 200, .Type = "text/plain; charset=utf-8", .Body = ServerTime()}

        Dim cut = If(path.StartsWith(Root), path.IndexOf("/api/", Root.Length), -1)
        If cut < 0 OrElse Not Modules.ContainsKey(path.Substring(Root.Length, cut - Root.Length)) Then
            Return Json(404, Failure("No such API: " & path))
        End If
        Dim coll = Modules(path.Substring(Root.Length, cut - Root.Length))
        Dim action = path.Substring(cut + "/api/".Length)
        ' The list query sits in the path itself, after "filter/".
        If action.StartsWith("list/filter/") Then Return Json(200, List(coll, ParseForm(action.Substring("list/filter/".Length), False)))
        action = action.TrimEnd("/"c)
        If coll = "files" AndAlso action = "CustomPost" Then Return Json(200, Upload(req))

        Dim form = ParseForm(Encoding.UTF8.GetString(req.Body), True)
        Dim data = If(TryCast(form("data"), JObject), New JObject())
        Dim errors As New List(Of String)
        Dim body As JToken
        Select Case action
            Case "search/filter"
                body = Search(coll, data)
            Case "create", "update"
                Dim done = Upsert(coll, data, action = "update", errors)
                body = Reply(New JObject(New JProperty("totalCount", done.Count), New JProperty("items", New JArray(done.Select(Function(r) View(r))))), errors)
            Case "CustomPost", "CustomUpdate"
                Dim done = Upsert(coll, data, action = "CustomUpdate", errors)
                body = Reply(If(done.Count > 0, View(done(0)), New JObject()), errors)
            Case "CustomAccountGet"
                body = Linked(Text(data("id")), "Account")
            Case "CustomOpportunityGet"
                body = Linked(Text(data("id")), "Opportunity")
            Case "CustomGet"
                ' The securable item id of an account or opportunity.
                Dim rec = Find(coll, Text(data("id")))
                Dim ids As New JArray()
                If rec IsNot Nothing Then ids.Add(New JObject(New JProperty("item_id", Text(rec("item_id")))))
                body = ids
            Case "CustomParticipantGet"
                body = Participate(Find("users", Text(data("id"))), Find("conversations", Text(data("con_id"))))
            Case "GetAuthenticatedUser"
                body = Ok(View(user))
            Case "SearchUsersByEmails"
                Dim email = Text(Lookup(data, {"emails", "value"}))
                body = Ok(New JObject(New JProperty("users", New JArray(Records("users").
                    Where(Function(u) email <> "" AndAlso String.Equals(Text(Lookup(u, {"primaryEmail", "emailAddress"})), email, StringComparison.OrdinalIgnoreCase)).
                    Select(Function(u) View(u))))))
            Case Else
                Return Json(404, Failure("No such API: " & path))
        End Select
        Return Json(200, body)
    End Function

    ' --- sessions ---

    Private Function Login(req As Request) As Answer
        Dim name = req.Header("ZURMO_AUTH_USERNAME"), password = req.Header("ZURMO_AUTH_PASSWORD")
        Dim user = Records("users").FirstOrDefault(Function(u) name IsNot Nothing AndAlso password IsNot Nothing AndAlso
            Text(u("username")) = name AndAlso Text(u("password")) = password)
        If user Is Nothing Then Return Json(200, Failure("Invalid username or password."))
        Dim session = Guid.NewGuid().ToString("N"), token = Guid.NewGuid().ToString("N")
        Sessions(session) = {token, Text(user("id"))}
        Return Json(200, Ok(New JObject(New JProperty("sessionId", session), New JProperty("token", token))))
    End Function

    Private Function SignedInUser(req As Request) As JObject
        Dim entry As String() = Nothing
        If Not Sessions.TryGetValue(If(req.Header("ZURMO_SESSION_ID"), ""), entry) OrElse entry(0) <> req.Header("ZURMO_TOKEN") Then Return Nothing
        Return Find("users", entry(1))
    End Function

    ' --- reading ---

    ' GET list/filter: search[a][b]=v (equality), sort=field.asc|desc, pagination[page|pageSize].
    Private Function List(coll As String, query As JObject) As JObject
        Dim found = Records(coll).ToList()
        Dim search = TryCast(query("search"), JObject)
        If search IsNot Nothing Then
            For Each leaf In search.Descendants().OfType(Of JValue)()
                Dim names = leaf.Ancestors().OfType(Of JProperty)().TakeWhile(Function(p) p.Value IsNot search).Select(Function(p) p.Name).Reverse().ToArray()
                Dim want = Text(leaf)
                found = found.Where(Function(r) String.Equals(Text(Lookup(r, names)), want, StringComparison.OrdinalIgnoreCase)).ToList()
            Next
        End If
        Dim sort = Text(query("sort"))
        If sort <> "" Then
            Dim dot = sort.LastIndexOf("."c)
            Dim field = If(dot < 0, sort, sort.Substring(0, dot)).Split("."c)
            Dim key As Func(Of JObject, String) = Function(r) Text(Lookup(r, field))
            found = If(dot >= 0 AndAlso sort.Substring(dot + 1).ToLowerInvariant() = "desc",
                found.OrderByDescending(key, StringComparer.OrdinalIgnoreCase), found.OrderBy(key, StringComparer.OrdinalIgnoreCase)).ToList()
        End If
        Return Page(found, query("pagination"))
    End Function

    ' POST search/filter: data[search][searchAttributeData][clauses][k][attributeName|
    ' relatedAttributeName|operatorType|value], [structure] such as "1", "1 AND 2" or "1 OR 2 OR 3"
    ' (the add-in never mixes AND with OR), data[pagination].
    Private Function Search(coll As String, data As JObject) As JObject
        Dim attributes = Lookup(data, {"search", "searchAttributeData"})
        Dim clauses = If(TryCast(Lookup(attributes, {"clauses"}), JObject), New JObject())
        Dim expression = Text(Lookup(attributes, {"structure"}))
        If expression = "" Then expression = String.Join(" AND ", clauses.Properties().Select(Function(p) p.Name))
        Dim numbers = Regex.Matches(expression, "\d+").Cast(Of Match)().Select(Function(m) m.Value).ToList()
        ' Any OR anywhere in the structure makes every numbered clause an alternative, and
        ' parentheses are dropped along with all other non-digits. So "(1 AND 2) OR 3" is read
        ' here as "1 OR 2 OR 3", while the CRM evaluates the structure as a grouped boolean
        ' expression.
        Dim anyOne = Regex.IsMatch(expression, "\bOR\b", RegexOptions.IgnoreCase)
        Dim found = Records(coll).Where(Function(r) numbers.Count = 0 OrElse
            If(anyOne, numbers.Any(Function(n) Matches(n, r, clauses)), numbers.All(Function(n) Matches(n, r, clauses)))).ToList()
        Return Page(found, data("pagination"))
    End Function

    Private Function Matches(token As String, rec As JObject, clauses As JObject) As Boolean
        Dim clause = TryCast(clauses(token), JObject)
        If clause Is Nothing Then Throw New ArgumentException("The structure names clause " & token & ", which is not given.")
        Dim path As New List(Of String) From {Text(clause("attributeName"))}
        If Text(clause("relatedAttributeName")) <> "" Then path.Add(Text(clause("relatedAttributeName")))
        Dim have = Text(Lookup(rec, path)), want = Text(clause("value"))
        ' Only equals and greaterThan are recognised. Any other operatorType throws, and Serve
        ' turns that into a 500 reply, whereas the CRM's search also accepts other operators such
        ' as lessThan, startsWith and contains.
        Select Case Text(clause("operatorType"))
            Case "equals" : Return String.Equals(have, want, StringComparison.OrdinalIgnoreCase)
            Case "greaterThan" : Return Compare(have, want) > 0
        End Select
        Throw New ArgumentException("operatorType " & Text(clause("operatorType")) & " is not supported.")
    End Function

    ' Dates compare as dates, numbers as numbers, anything else as text.
    Private Function Compare(a As String, b As String) As Integer
        Dim formats = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"}
        Dim da, db As DateTime
        If DateTime.TryParseExact(a, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, da) AndAlso
           DateTime.TryParseExact(b, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, db) Then Return da.CompareTo(db)
        Dim na, nb As Double
        If Double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, na) AndAlso
           Double.TryParse(b, NumberStyles.Float, CultureInfo.InvariantCulture, nb) Then Return na.CompareTo(nb)
        Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    ' totalCount counts all matches; items holds the asked page (all matches when no pageSize).
    Private Function Page(found As List(Of JObject), pagination As JToken) As JObject
        Dim number = If(Text(Lookup(pagination, {"page"})) = "", 1, Math.Max(1, CInt(Text(Lookup(pagination, {"page"})))))
        Dim size = If(Text(Lookup(pagination, {"pageSize"})) = "", found.Count, CInt(Text(Lookup(pagination, {"pageSize"}))))
        Return Ok(New JObject(New JProperty("totalCount", found.Count), New JProperty("currentPage", number),
            New JProperty("items", New JArray(found.Skip((number - 1) * size).Take(size).Select(Function(r) View(r))))))
    End Function

    ' The records of the given class linked to a conversation, as a bare JSON array.
    Private Function Linked(conversationId As String, modelClass As String) As JArray
        Dim conversation = Find("conversations", conversationId)
        If conversation Is Nothing Then Return New JArray()
        Return New JArray(conversation("conversationItems").Where(Function(l) Text(l("modelClassName")) = modelClass).
            Select(Function(l) Find(Classes(modelClass), Text(l("modelId")))).Where(Function(r) r IsNot Nothing).Select(Function(r) View(r)))
    End Function

    ' A record as listed: no password or file bytes; meetings' linked contacts as attendees.Contact[].
    Private Function View(rec As JObject) As JObject
        Dim shown = CType(rec.DeepClone(), JObject)
        shown.Remove("password")
        shown.Remove("content")
        Dim links = TryCast(rec("activityItems"), JArray)
        If links IsNot Nothing Then
            Dim contacts = links.Where(Function(l) Text(l("modelClassName")) = "Contact").
                Select(Function(l) Find("contacts", Text(l("modelId")))).Where(Function(c) c IsNot Nothing).
                Select(Function(c) New JObject(New JProperty("id", Text(c("id"))),
                    New JProperty("email", Text(Lookup(c, {"primaryEmail", "emailAddress"}))),
                    New JProperty("firstName", Text(c("firstName"))), New JProperty("lastName", Text(c("lastName")))))
            shown("attendees") = New JObject(New JProperty("Contact", New JArray(contacts)))
        End If
        Return shown
    End Function

    ' --- writing ---

    ' data[n][field][sub]=v, one record per index n; data[n][id] names the record to update;
    ' data[n][modelRelations][relation][k][action|modelId|modelClassName] adds or removes links.
    Private Function Upsert(coll As String, data As JObject, update As Boolean, errors As List(Of String)) As List(Of JObject)
        Dim done As New List(Of JObject)
        For Each entry In data.Properties().Where(Function(p) Regex.IsMatch(p.Name, "^\d+$") AndAlso TypeOf p.Value Is JObject).OrderBy(Function(p) CInt(p.Name)).ToList()
            Dim posted = CType(entry.Value, JObject)
            Dim relations = TryCast(posted("modelRelations"), JObject)
            posted.Remove("modelRelations")
            Dim rec As JObject
            If update Then
                rec = Find(coll, Text(posted("id")))
                If rec Is Nothing Then
                    errors.Add("No " & coll & " record with id '" & Text(posted("id")) & "'.")
                    Continue For
                End If
            Else
                rec = New JObject(New JProperty("id", CStr(NextId)), New JProperty("createdDateTime", ServerTime()))
                NextId += 1
                Fill(rec, CType(Templates(coll), JObject))
                CType(Store(coll), JArray).Add(rec)
            End If
            posted.Remove("id")
            Merge(rec, CType(Arrayed(posted), JObject))
            Relate(rec, relations, errors)
            If coll = "emailMessages" Then
                For Each attachment In rec("attachments").OfType(Of JObject)()
                    Dim bytes = Convert.FromBase64String(Text(attachment("attachment")))
                    attachment("attachment") = Convert.ToBase64String(bytes)
                    attachment("size") = bytes.Length
                Next
            End If
            rec("modifiedDateTime") = ServerTime()
            done.Add(rec)
        Next
        If done.Count > 0 Then Persist()
        Return done
    End Function

    Private Sub Relate(rec As JObject, relations As JObject, errors As List(Of String))
        If relations Is Nothing Then Return
        For Each relation In relations.Properties().Where(Function(p) TypeOf p.Value Is JObject)
            Dim links = TryCast(rec(relation.Name), JArray)
            If links Is Nothing Then
                links = New JArray()
                rec(relation.Name) = links
            End If
            For Each change In relation.Value.Children(Of JProperty)().Select(Function(p) p.Value).OfType(Of JObject)()
                Dim modelClass = Text(change("modelClassName")), id = Text(change("modelId"))
                Dim link = links.FirstOrDefault(Function(l) Text(l("modelClassName")) = modelClass AndAlso Text(l("modelId")) = id)
                If Text(change("action")) = "remove" Then
                    If link IsNot Nothing Then link.Remove()
                ElseIf Not Classes.ContainsKey(modelClass) OrElse Find(Classes(modelClass), id) Is Nothing Then
                    errors.Add(relation.Name & ": no " & modelClass & " with id '" & id & "'.")
                ElseIf link Is Nothing Then
                    links.Add(New JObject(New JProperty("modelClassName", modelClass), New JProperty("modelId", id)))
                End If
            Next
        Next
    End Sub

    Private Function Participate(user As JObject, conversation As JObject) As JObject
        If user Is Nothing OrElse conversation Is Nothing Then Return Failure("No such user or conversation.")
        Dim people = CType(conversation("participants"), JArray)
        If Not people.Any(Function(p) Text(p) = Text(user("id"))) Then people.Add(Text(user("id")))
        conversation("modifiedDateTime") = ServerTime()
        Persist()
        Return Ok(View(conversation))
    End Function

    ' multipart/form-data with a part "file_contents"; the reply carries the new id at top level.
    Private Function Upload(req As Request) As JObject
        Dim latin = Encoding.GetEncoding(28591)   ' one char per byte, so the file bytes pass unchanged
        Dim body = latin.GetString(req.Body)
        Dim delimiter = "--" & Regex.Match(If(req.Header("Content-Type"), ""), "boundary=""?([^"";]+)").Groups(1).Value
        For Each part In body.Split({delimiter}, StringSplitOptions.None).Skip(1)
            ' Header lines end in CRLF, or in LF where the sender's AppendLine writes LF.
            Dim headEnd = part.IndexOf(vbCrLf & vbCrLf), gap = 4
            Dim lfEnd = part.IndexOf(vbLf & vbLf)
            If headEnd < 0 OrElse (lfEnd >= 0 AndAlso lfEnd < headEnd) Then
                headEnd = lfEnd
                gap = 2
            End If
            If headEnd < 0 Then Continue For
            Dim head = Encoding.UTF8.GetString(latin.GetBytes(part.Substring(0, headEnd)))
            If Regex.Match(head, "\bname=""?([^"";\r\n]*)").Groups(1).Value <> "file_contents" Then Continue For
            Dim content = part.Substring(headEnd + gap)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            Dim bytes = latin.GetBytes(content)
            Dim rec = New JObject(New JProperty("id", CStr(NextId)), New JProperty("createdDateTime", ServerTime()), New JProperty("modifiedDateTime", ServerTime()),
                New JProperty("name", Regex.Match(head, "filename=""?([^"";\r\n]*)").Groups(1).Value),
                New JProperty("size", bytes.Length), New JProperty("content", Convert.ToBase64String(bytes)))
            NextId += 1
            CType(Store("files"), JArray).Add(rec)
            Persist()
            Dim answer = Ok(View(rec))
            answer("id") = rec("id").DeepClone()
            Return answer
        Next
        Return Failure("No file_contents part in the upload.")
    End Function

    ' --- store ---

    Private Sub Load()
        Store = If(File.Exists(DataPath), JsonConvert.DeserializeObject(Of JObject)(File.ReadAllText(DataPath),
            New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}), New JObject())
        For Each template In Templates.Properties()
            If Not TypeOf Store(template.Name) Is JArray Then Store(template.Name) = New JArray()
            For Each rec In Records(template.Name)
                Fill(rec, Common)
                Fill(rec, CType(template.Value, JObject))
                rec("id") = Text(rec("id"))
                Dim id As Integer
                If Integer.TryParse(Text(rec("id")), id) Then NextId = Math.Max(NextId, id + 1)
            Next
        Next
        If Not File.Exists(DataPath) Then Persist()
    End Sub

    Private Sub Persist()
        File.WriteAllText(DataPath, Store.ToString(Formatting.Indented))
    End Sub

    Private Function Records(coll As String) As IEnumerable(Of JObject)
        Return CType(Store(coll), JArray).OfType(Of JObject)()
    End Function

    Private Function Find(coll As String, id As String) As JObject
        Return Records(coll).FirstOrDefault(Function(r) id <> "" AndAlso Text(r("id")) = id)
    End Function

    ' --- JSON and form helpers ---

    ' a=1&b[c][d]=2 -> {a: "1", b: {c: {d: "2"}}}. Form bodies decode "+" as a space; the list
    ' query in the path does not.
    Private Function ParseForm(text As String, plusIsSpace As Boolean) As JObject
        Dim result As New JObject()
        For Each pair In text.Split("&"c).Where(Function(p) p <> "")
            Dim eq = pair.IndexOf("="c)
            Dim key = Unescape(If(eq < 0, pair, pair.Substring(0, eq)), plusIsSpace)
            Dim names = Regex.Matches(key, "^[^\[]+|(?<=\[)[^\]]*(?=\])").Cast(Of Match)().Select(Function(m) m.Value).ToList()
            If names.Count = 0 Then Continue For
            Dim node = result
            For Each name In names.Take(names.Count - 1)
                If Not TypeOf node(name) Is JObject Then node(name) = New JObject()
                node = CType(node(name), JObject)
            Next
            node(names.Last()) = If(eq < 0, "", Unescape(pair.Substring(eq + 1), plusIsSpace))
        Next
        Return result
    End Function

    Private Function Unescape(text As String, plusIsSpace As Boolean) As String
        Return If(plusIsSpace, WebUtility.UrlDecode(text), Uri.UnescapeDataString(text))
    End Function

    ' Objects whose keys are all numbers (recipients, attachments) become arrays in key order.
    Private Function Arrayed(token As JToken) As JToken
        Dim obj = TryCast(token, JObject)
        If obj Is Nothing Then Return token
        For Each p In obj.Properties().ToList()
            p.Value = Arrayed(p.Value)
        Next
        If obj.Count = 0 OrElse Not obj.Properties().All(Function(p) Regex.IsMatch(p.Name, "^\d+$")) Then Return obj
        Return New JArray(obj.Properties().OrderBy(Function(p) CInt(p.Name)).Select(Function(p) p.Value))
    End Function

    Private Sub Merge(target As JObject, source As JObject)
        For Each p In source.Properties()
            If TypeOf p.Value Is JObject AndAlso TypeOf target(p.Name) Is JObject Then
                Merge(CType(target(p.Name), JObject), CType(p.Value, JObject))
            Else
                target(p.Name) = p.Value.DeepClone()
            End If
        Next
    End Sub

    Private Sub Fill(target As JObject, defaults As JObject)
        For Each p In defaults.Properties()
            If target(p.Name) Is Nothing Then
                target(p.Name) = p.Value.DeepClone()
            ElseIf TypeOf p.Value Is JObject AndAlso TypeOf target(p.Name) Is JObject Then
                Fill(CType(target(p.Name), JObject), CType(p.Value, JObject))
            End If
        Next
    End Sub

    Private Function Lookup(token As JToken, path As IEnumerable(Of String)) As JToken
        For Each name In path
            Dim obj = TryCast(token, JObject)
            If obj Is Nothing Then Return Nothing
            token = obj(name)
        Next
        Return token
    End Function

    Private Function Text(token As JToken) As String
        If token Is Nothing OrElse token.Type = JTokenType.Null Then Return ""
        If TypeOf token Is JValue Then Return Convert.ToString(CType(token, JValue).Value, CultureInfo.InvariantCulture)
        Return token.ToString(Formatting.None)
    End Function

    Private Function ServerTime() As String
        Return DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ' --- replies ---

    Private Function Reply(data As JToken, errors As List(Of String)) As JObject
        Return New JObject(New JProperty("status", If(errors.Count = 0, "SUCCESS", "FAILURE")),
            New JProperty("data", data), New JProperty("message", String.Join(" ", errors)))
    End Function

    Private Function Ok(data As JToken) As JObject
        Return Reply(data, New List(Of String))
    End Function

    Private Function Failure(message As String) As JObject
        Return Reply(New JObject(), New List(Of String) From {message})
    End Function

    Private Function Json(code As Integer, body As JToken) As Answer
        Return New Answer With {.Code = code, .Type = "application/json; charset=utf-8", .Body = body.ToString(Formatting.None)}
    End Function
End Module
