Imports System.Data
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System
Imports System.Text
Public Class GlobalVariables
    ''' <summary>
    ''' Session id sent as the session header by every data call; nothing in this class assigns it,
    ''' so it has to be filled from a login method's ByRef result.
    ''' </summary>
    Public Shared session_id
    Public Shared token
    ''' <summary>
    ''' Holds the dictionary built by mavincrm_accounts; both securable-id lookups also replace it
    ''' with a new empty dictionary, so read it before calling them.
    ''' </summary>
    Public Shared mavincrmAccounts
    Public Shared mavincrmOppertunities
    ''' <summary>
    ''' Returns "1" when the server's status is SUCCESS, "0" for any other status, and Nothing when
    ''' any exception occurs, because Exit Function leaves the return value unset. On entry
    ''' sessionid and token carry the user name and password; on success they are overwritten with
    ''' the session id and token.
    ''' </summary>
    Public Shared Function login_credentials_verify(ByRef sessionid, ByRef token, ByRef server_url)
        Dim datas As Object
        Dim login_status As String
        Dim responseString As String
        Dim response As HttpWebResponse
        Dim result As Object
        Dim URL As String
        Dim url_value As Object
        Dim header_collection As New WebHeaderCollection
        ' The path is appended as it stands, so a server_url that ends in a slash produces a
        ' double slash in the URL.
        url_value = server_url & "/app/index.php/zurmo/api/login"

        header_collection.Clear()
        ' Add(String) splits each entry at the first colon into a header name and value.
        header_collection.Add("ZURMO_AUTH_USERNAME: " & sessionid)
        header_collection.Add("ZURMO_AUTH_PASSWORD: " & token)
        header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
        URL = url_value
        Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
        ' Assigning Headers replaces the whole collection, so Accept has to be set afterwards or
        ' it would be lost.
        request.Headers = header_collection
        request.Method = "POST"
        request.Accept = "application/json"

        login_status = ""

        Try
            response = request.GetResponse
            If response.StatusCode = HttpStatusCode.OK Then
            Else
                MsgBox("Enter a valid URL")
            End If
            responseString = ""
            Using sr As New StreamReader((response.GetResponseStream))
                responseString = sr.ReadToEnd
            End Using

            ' With no target type, DeserializeObject returns a JObject, and Item is resolved
            ' late-bound at run time.
            datas = JsonConvert.DeserializeObject(responseString)
            result = datas.Item("status")
            If result = "SUCCESS" Then

                MsgBox("Logged In Successfully, Click Ok to Save")
                sessionid = datas.Item("data").Item("sessionId")
                token = datas.Item("data").Item("token")
                ' login_status is a String, so the integer becomes "1"; the failure branch
                ' likewise sets "0".
                login_status = 1


            Else
                MsgBox("Please Verify your Account.The credentials you entered may be wrong.Check Once and try again")
                login_status = 0
            End If


        Catch ex As Exception
            MsgBox("Entered Server Link may be Wrong..Please Enter correct and try again")
            ' This catch also covers a reply whose body is not JSON or that lacks the data,
            ' sessionId or token keys.
            Exit Function
        End Try
        Return login_status
    End Function

    ''' <summary>
    ''' Uses the saved ServerUrl, UserName and Password. It leaves sessionid and token untouched
    ''' when no URL is saved, when the server can't be reached, or when the status is not SUCCESS,
    ''' so callers must check them afterwards instead of relying on an exception. A body that is not
    ''' JSON still throws.
    ''' </summary>
    Public Shared Sub login_credentials(ByRef sessionid, ByRef token)
        Dim datas As Object
        Dim responseString As String
        Dim response As HttpWebResponse
        Dim result As Object
        Dim URL As String
        Dim url_value As String
        Dim server_url As String

        Dim header_collection As New WebHeaderCollection
        If My.Settings.ServerUrl = "" Then
            Dim setting_obj As New Form2()
            setting_obj.Show()
            ' The location is set after Show, so the form appears first and is then moved to the
            ' fixed point.
            setting_obj.Location = New Point(350, 200)
        Else
            Dim Password As String
            Dim UserName As String
            url_value = My.Settings.ServerUrl & "/app/index.php/zurmo/api/login"
            server_url = url_value
            UserName = My.Settings.UserName
            Password = My.Settings.Password
            header_collection.Clear()
            header_collection.Add("ZURMO_AUTH_USERNAME: " & UserName)
            header_collection.Add("ZURMO_AUTH_PASSWORD: " & Password)
            header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
            URL = server_url
            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            request.Headers = header_collection
            request.Method = "POST"
            request.Accept = "application/json"

            Try
                response = request.GetResponse
            Catch ex As WebException
                ' A server out of reach gives no session, as a refused login does.
                Exit Sub
            End Try

            responseString = ""
            Using sr As New StreamReader((response.GetResponseStream))
                responseString = sr.ReadToEnd
            End Using
            datas = JsonConvert.DeserializeObject(responseString)
            result = datas.Item("status")
            If Not result = "SUCCESS" Then


            Else
                sessionid = datas.Item("data").Item("sessionId")
                token = datas.Item("data").Item("token")
            End If


        End If
    End Sub


    ''' <summary>
    ''' Same exchange as login_credentials, but with fixed credentials, no empty-URL check and no
    ''' catch, so any web or JSON error reaches the caller.
    ''' </summary>
    Public Shared Sub login_credentials_user(ByRef sessionid, ByRef token)
        Dim datas As Object
        Dim responseString As String
        Dim response As HttpWebResponse
        Dim result As Object
        Dim URL As String
        Dim url_value As String
        Dim server_url As String
        Dim Password As String
        Dim UserName As String
        Dim header_collection As New WebHeaderCollection
        url_value = My.Settings.ServerUrl & "/app/index.php/zurmo/api/login"
        server_url = url_value
        UserName = "super"
        Password = "YOUR_PASSWORD_HERE"

        header_collection.Clear()
        header_collection.Add("ZURMO_AUTH_USERNAME: " & UserName)
        header_collection.Add("ZURMO_AUTH_PASSWORD: " & Password)
        header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
        URL = server_url
        Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
        request.Headers = header_collection
        request.Method = "POST"
        request.Accept = "application/json"

        response = request.GetResponse

        responseString = ""
        Using sr As New StreamReader((response.GetResponseStream))
            responseString = sr.ReadToEnd
        End Using
        datas = JsonConvert.DeserializeObject(responseString)
        result = datas.Item("status")
        If Not result = "SUCCESS" Then


        Else
            sessionid = datas.Item("data").Item("sessionId")
            token = datas.Item("data").Item("token")
        End If
    End Sub


    ''' <summary>
    ''' Records how far the local clock is ahead of the server clock. Example: local 14:30 and
    ''' server 12:00 give 9000 s / 3600 = 2.5, so addhours becomes 2.5; if the server is ahead, the
    ''' value is negative.
    ''' </summary>
    Public Shared Sub getdatetimeserver()
        Dim resultString As String
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Dim session_id_datetime As Object
        Dim token_datetime As Object
        Dim URL As String
        Dim url_time As String
        Dim date_coming_data As Date
        Dim currentDateTime As Date
        Dim dateDifference As TimeSpan
        Dim totalHoursDifference As Double
        If My.Settings.ServerUrl = "" Then

        Else
            ' This endpoint gets the session headers too, so a login has to come first.
            session_id_datetime = GlobalVariables.session_id
            token_datetime = GlobalVariables.token

            Dim header_collection As New WebHeaderCollection
            header_collection.Clear()
            header_collection.Add("ZURMO_SESSION_ID: " & session_id_datetime)
            header_collection.Add("ZURMO_TOKEN: " & token_datetime)
            header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
            url_time = My.Settings.ServerUrl & "/datetime.php"
            URL = url_time
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            request.Headers = header_collection
            request.Method = "GET"
            request.Accept = "application/json"

            response = request.GetResponse
            ' Get the response stream into a reader.
            resultString = ""
            Using sr As New StreamReader(response.GetResponseStream)

                resultString = sr.ReadToEnd
            End Using
            ' Date.Parse reads the body with the current culture and throws FormatException if the
            ' text is not a date.
            date_coming_data = Date.Parse(resultString)
            currentDateTime = DateTime.Now
            dateDifference = currentDateTime - date_coming_data
            ' Dividing TotalSeconds by 3600 gives the same value as TotalHours.
            totalHoursDifference = dateDifference.TotalSeconds / 3600
            ' Math.Round defaults to rounding half to even, so 2.25 becomes 2.2 and 2.35 becomes
            ' 2.4.
            totalHoursDifference = Math.Round(totalHoursDifference, 1)
            My.Settings.addhours = totalHoursDifference
            ' Save persists addhours, so later runs of the program see the offset too.
            My.Settings.Save()
        End If

    End Sub

    ''' <summary>
    ''' Builds a COM Scripting.Dictionary that maps each account id (as a String) to its name and
    ''' returns it. When ServerUrl is empty, the argument is returned unchanged.
    ''' </summary>
    Public Shared Function mavincrm_accounts(ByRef mavincrmAccounts)
        Dim datas As Object
        Dim senddata As String
        Dim responseString As String
        Dim result, result_count As Object
        Dim response As HttpWebResponse
        Dim URL, URL_value As String
        Dim session_id_account, token_account As Object

        Dim account_id, account_name As Object
        Dim i As Integer

        If My.Settings.ServerUrl = "" Then
        Else

            session_id_account = GlobalVariables.session_id
            token_account = GlobalVariables.token
            ' The dictionary is created late-bound through COM, so it is replaced on every call
            ' and Add is not checked by the compiler.
            mavincrmAccounts = CreateObject("Scripting.Dictionary")

            ' The pagination pairs are appended to the filter path itself, with the brackets left
            ' unescaped.
            senddata = "pagination[page]=1" & "&pagination[pageSize]=100"
            Dim header_collection As New WebHeaderCollection
            header_collection.Clear()
            header_collection.Add("ZURMO_SESSION_ID: " & session_id_account)
            header_collection.Add("ZURMO_TOKEN: " & token_account)
            header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
            URL_value = My.Settings.ServerUrl + "/app/index.php/accounts/account/api/list/filter/" & senddata
            URL = URL_value
            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            request.Headers = header_collection
            request.Method = "GET"
            request.Accept = "application/json"

            response = request.GetResponse
            ' Get the response stream into a reader.
            responseString = ""
            Using sr As New StreamReader(response.GetResponseStream)

                responseString = sr.ReadToEnd
            End Using
            datas = JsonConvert.DeserializeObject(responseString)
            result_count = datas.Item("data").Item("totalCount")
            ' totalCount counts matches over all pages, while items holds only this page. Example:
            ' a totalCount of 250 is capped to 100, so the loop reads items 0 to 99.
            If result_count > 0 Then
                result = datas.Item("data").Item("totalCount")
                ' Only the first page of 100 accounts is returned.
                If result > 100 Then result = 100

                For i = 0 To result - 1
                    account_id = datas.item("data").item("items").item(i).item("id")
                    account_name = datas.item("data").item("items").item(i).item("name")
                    ' Accounts with an empty name are left out, so the dictionary can hold fewer
                    ' entries than the loop visits.
                    If account_name <> "" Then
                        ' Scripting.Dictionary.Add raises an error if the same key is added twice.
                        mavincrmAccounts.Add(CStr(account_id), account_name)
                    End If
                Next

            End If



        End If
        Return mavincrmAccounts

    End Function

    ''' <summary>
    ''' Maps each opportunity id to an array of {id, name, account id}. Every item has to carry an
    ''' account object with an id, or the late-bound lookup throws.
    ''' </summary>
    Public Shared Function mavincrm_oppertunities(ByRef mavincrmOppertunities)
        Dim datas As Object
        Dim senddata As String
        Dim responseString As String
        Dim result, result_count As Object
        Dim response As HttpWebResponse
        Dim URL, URL_value As String
        Dim session_id_opp, token_opp As Object

        Dim opp_id, opp_name, opp_account_id As Object
        Dim i As Integer

        If My.Settings.ServerUrl = "" Then

        Else

            session_id_opp = GlobalVariables.session_id
            token_opp = GlobalVariables.token
            mavincrmOppertunities = CreateObject("Scripting.Dictionary")
            senddata = "pagination[page]=1" & "&pagination[pageSize]=100"
            Dim header_collection As New WebHeaderCollection
            header_collection.Clear()
            header_collection.Add("ZURMO_SESSION_ID: " & session_id_opp)
            header_collection.Add("ZURMO_TOKEN: " & token_opp)
            header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
            URL_value = My.Settings.ServerUrl + "/app/index.php/opportunities/opportunity/api/list/filter/" & senddata
            URL = URL_value
            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            request.Headers = header_collection
            request.Method = "GET"

            request.Accept = "application/json"
            response = request.GetResponse
            responseString = ""
            Using sr As New StreamReader(response.GetResponseStream)

                responseString = sr.ReadToEnd
            End Using
            datas = JsonConvert.DeserializeObject(responseString)
            result_count = datas.Item("data").Item("totalCount")

            If result_count > 0 Then
                result = datas.Item("data").Item("totalCount")
                ' Only the first page of 100 opportunities is returned.
                If result > 100 Then result = 100

                For i = 0 To result - 1
                    opp_id = datas.item("data").item("items").item(i).item("id")
                    opp_name = datas.item("data").item("items").item(i).item("name")
                    opp_account_id = datas.item("data").item("items").item(i).item("account").item("id")
                    Dim opp_fields() As Object = {opp_id, opp_name, opp_account_id}
                    ' Keys are Integers here but Strings in the account dictionary, so callers
                    ' must look entries up with the matching key type.
                    mavincrmOppertunities.Add(CInt(opp_id), opp_fields)

                Next

            End If

        End If
        Return mavincrmOppertunities
    End Function

    ''' <summary>
    ''' Posts the account id as a form field and returns item_id from the last element of the reply,
    ''' which has to be a JSON array. An empty array leaves securable_id unset, so the method
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function get_mavincrm_account_securable_id(ByVal selectedAccountid As Integer)
        Dim token_account As Object
        Dim session_id_account As Object
        Dim postData As String
        Dim server_url As String
        session_id_account = GlobalVariables.session_id
        token_account = GlobalVariables.token
        mavincrmAccounts = CreateObject("Scripting.Dictionary")
        ' selectedAccountid is an Integer, so its text is plain digits and needs no escaping.
        postData = "data[id]=" & selectedAccountid
        Dim header_collection As New WebHeaderCollection
        header_collection.Clear()
        header_collection.Add("ZURMO_SESSION_ID: " & session_id_account)
        header_collection.Add("ZURMO_TOKEN: " & token_account)
        header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
        server_url = My.Settings.ServerUrl + "/app/index.php/accounts/account/api/CustomGet/"
        Dim objRequest As HttpWebRequest
        objRequest = DirectCast(HttpWebRequest.Create(server_url), HttpWebRequest)
        objRequest.Headers = header_collection
        objRequest.Method = "POST"

        objRequest.Accept = "application/json"
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
        objRequest.ContentType = "application/x-www-form-urlencoded"

        ' ContentLength must be set before GetRequestStream and counts UTF-8 bytes, not
        ' characters.
        objRequest.ContentLength = bytes.Length
        Dim os As IO.Stream = objRequest.GetRequestStream
        os.Write(bytes, 0, bytes.Length)
        ' Closing the request stream finishes the body, which GetResponse needs before it can
        ' complete.
        os.Close()
        Dim objResponse As WebResponse = objRequest.GetResponse
        Dim objStream As IO.Stream = objResponse.GetResponseStream
        Dim Reader As New IO.StreamReader(objStream)
        Dim sResponse As String = Reader.ReadToEnd()
        Dim jsonResult As Object = JsonConvert.DeserializeObject(sResponse)
        Dim securable_id As Object
        ' When the array has several elements, each pass overwrites securable_id, so only the last
        ' item_id is kept.
        For Each Item As Object In jsonResult
            securable_id = Item.Item("item_id")

        Next
        Reader.Close()
        objStream.Close()
        objResponse.Close()
        Return securable_id
    End Function

    ''' <summary>
    ''' Same lookup against the opportunity endpoint. Like the account version, it resets
    ''' mavincrmAccounts, not mavincrmOppertunities.
    ''' </summary>
    Public Shared Function get_mavincrm_oppertunity_securable_id(ByVal selectedOppertunityid As Integer)
        Dim token_account As Object
        Dim session_id_account As Object
        Dim postData As String
        Dim server_url As String
        session_id_account = GlobalVariables.session_id
        token_account = GlobalVariables.token
        mavincrmAccounts = CreateObject("Scripting.Dictionary")
        postData = "data[id]=" & selectedOppertunityid
        Dim header_collection As New WebHeaderCollection
        header_collection.Clear()
        header_collection.Add("ZURMO_SESSION_ID: " & session_id_account)
        header_collection.Add("ZURMO_TOKEN: " & token_account)
        header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
        server_url = My.Settings.ServerUrl + "/app/index.php/opportunities/opportunity/api/CustomGet/"
        Dim objRequest As HttpWebRequest
        objRequest = DirectCast(HttpWebRequest.Create(server_url), HttpWebRequest)
        objRequest.Headers = header_collection
        objRequest.Method = "POST"

        objRequest.Accept = "application/json"
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
        objRequest.ContentType = "application/x-www-form-urlencoded"

        objRequest.ContentLength = bytes.Length
        Dim os As IO.Stream = objRequest.GetRequestStream
        os.Write(bytes, 0, bytes.Length)
        os.Close()
        Dim objResponse As WebResponse = objRequest.GetResponse
        Dim objStream As IO.Stream = objResponse.GetResponseStream
        Dim Reader As New IO.StreamReader(objStream)
        Dim sResponse As String = Reader.ReadToEnd()
        Dim jsonResult As Object = JsonConvert.DeserializeObject(sResponse)
        Dim securable_id As Object
        For Each Item As Object In jsonResult
            securable_id = Item.Item("item_id")

        Next
        Reader.Close()
        objStream.Close()
        objResponse.Close()
        Return securable_id
    End Function


    ''' <summary>
    ''' Returns the id of the first account the server matches to the conversation id, or "" when
    ''' the reply array is empty or that id is empty.
    ''' </summary>
    Public Shared Function get_conversation_account(ByVal conversation_id As String)
        Dim session_id_account As Object
        Dim token_account As Object
        Dim postData As String
        Dim header_collection As New WebHeaderCollection
        Dim URL_value As String

        session_id_account = GlobalVariables.session_id
        token_account = GlobalVariables.token


        ' The conversation id is free text, so it is percent-escaped before going into the form
        ' body.
        postData = "data[id]=" & FormEncode(conversation_id)
        header_collection.Clear()
        header_collection.Add("ZURMO_SESSION_ID: " & session_id_account)
        header_collection.Add("ZURMO_TOKEN: " & token_account)
        header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
        URL_value = My.Settings.ServerUrl + "/app/index.php/accounts/account/api/CustomAccountGet"
        Dim objRequest As HttpWebRequest
        objRequest = DirectCast(HttpWebRequest.Create(URL_value), HttpWebRequest)
        objRequest.Headers = header_collection
        objRequest.Method = "POST"

        objRequest.Accept = "application/json"
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
        objRequest.ContentType = "application/x-www-form-urlencoded"

        objRequest.ContentLength = bytes.Length
        Dim os As IO.Stream = objRequest.GetRequestStream
        os.Write(bytes, 0, bytes.Length)
        os.Close()
        Dim account_id As String
        Dim objResponse As WebResponse = objRequest.GetResponse
        Dim objStream As IO.Stream = objResponse.GetResponseStream
        Dim Reader As New IO.StreamReader(objStream)
        Dim sResponse As String = Reader.ReadToEnd()
        ' The body is already in sResponse, so the response can be closed before the JSON is
        ' parsed.
        objResponse.Close()
        Dim jsonResult As Object = JsonConvert.DeserializeObject(sResponse)
        account_id = ""
        If jsonResult.count > 0 Then
            ' The check reads only element 0; any further matches are ignored.
            If Not jsonResult(0).item("id") = "" Then
                account_id = jsonResult(0).item("id")

                Reader.Close()
                objStream.Close()
                objResponse.Close()
                Return account_id
            Else
                Return account_id
            End If
        Else
            Return account_id
        End If

    End Function

    ''' <summary>
    ''' Opportunity counterpart of get_conversation_account. It returns the first match's id, or ""
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function get_conversation_opportunity(ByVal conversation_id As String)
        Dim session_id_opportunity As Object
        Dim token_opportunity As Object
        Dim postData As String
        Dim header_collection As New WebHeaderCollection
        Dim URL_value As String

        session_id_opportunity = GlobalVariables.session_id
        token_opportunity = GlobalVariables.token


        postData = "data[id]=" & FormEncode(conversation_id)
        header_collection.Clear()
        header_collection.Add("ZURMO_SESSION_ID: " & session_id_opportunity)
        header_collection.Add("ZURMO_TOKEN: " & token_opportunity)
        header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
        URL_value = My.Settings.ServerUrl + "/app/index.php/opportunities/opportunity/api/CustomOpportunityGet"
        Dim objRequest As HttpWebRequest
        objRequest = DirectCast(HttpWebRequest.Create(URL_value), HttpWebRequest)
        objRequest.Headers = header_collection
        objRequest.Method = "POST"

        objRequest.Accept = "application/json"
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
        objRequest.ContentType = "application/x-www-form-urlencoded"

        objRequest.ContentLength = bytes.Length
        Dim os As IO.Stream = objRequest.GetRequestStream
        os.Write(bytes, 0, bytes.Length)
        os.Close()
        Dim opportunity_id As String
        Dim objResponse As WebResponse = objRequest.GetResponse
        Dim objStream As IO.Stream = objResponse.GetResponseStream
        Dim Reader As New IO.StreamReader(objStream)
        Dim sResponse As String = Reader.ReadToEnd()
        objResponse.Close()
        Dim jsonResult As Object = JsonConvert.DeserializeObject(sResponse)
        opportunity_id = ""
        If jsonResult.count > 0 Then
            If Not jsonResult(0).item("id") = "" Then
                opportunity_id = jsonResult(0).item("id")

                Reader.Close()
                objStream.Close()
                objResponse.Close()
                Return opportunity_id
            Else
                Return opportunity_id
            End If
        Else
            Return opportunity_id
        End If

    End Function


    ''' <summary>
    ''' Creates a comment whose description is mailBody and returns the new record's id. Unlike the
    ''' lookups, this reply is an object with a data key, not an array.
    ''' </summary>
    Public Shared Function get_comment_id(ByVal mailBody As String)
        Dim session_id_comment As Object
        Dim jsonResult As Object
        Dim token_comment As Object
        Dim postData As String
        Dim header_collection As New WebHeaderCollection

        Dim comment_id As Object
        Dim server_url As String
        session_id_comment = GlobalVariables.session_id
        token_comment = GlobalVariables.token


        ' FormEncode keeps characters such as &, = and + in the body from breaking or changing the
        ' form fields.
        postData = "data[0][description]=" & FormEncode(mailBody)


        header_collection.Clear()
        header_collection.Add("ZURMO_SESSION_ID: " & session_id_comment)
        header_collection.Add("ZURMO_TOKEN: " & token_comment)
        header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
        server_url = My.Settings.ServerUrl + "/app/index.php/api/Commentmodel/api/CustomPost/"
        Dim objRequest As HttpWebRequest
        objRequest = DirectCast(HttpWebRequest.Create(server_url), HttpWebRequest)
        objRequest.Headers = header_collection
        objRequest.Method = "POST"
        objRequest.Accept = "application/json"
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
        objRequest.ContentType = "application/x-www-form-urlencoded"

        objRequest.ContentLength = bytes.Length
        Dim os As IO.Stream = objRequest.GetRequestStream
        os.Write(bytes, 0, bytes.Length)
        os.Close()
        Dim objResponse As WebResponse = objRequest.GetResponse
        Dim objStream As IO.Stream = objResponse.GetResponseStream
        Dim Reader As New IO.StreamReader(objStream)
        Dim sResponse As String = Reader.ReadToEnd()
        objResponse.Close()

        jsonResult = JsonConvert.DeserializeObject(sResponse)

        comment_id = jsonResult.item("data").item("id")

        Return comment_id

    End Function

    Public Shared Function Open(ByVal path As String, ByVal mode As IO.FileMode, ByVal access As IO.FileAccess, ByVal share As IO.FileShare) As IO.FileStream
    End Function

    ''' <summary>
    ''' Turns any value into form-safe text; Nothing and empty text both give "". Spaces become %20
    ''' and + becomes %2B, so the server's form decoding gives back the original text.
    ''' </summary>
    Private Shared Function FormEncode(ByVal value As Object) As String
        Dim text As String = Convert.ToString(value)
        If String.IsNullOrEmpty(text) Then Return ""
        Dim builder As New StringBuilder()
        Dim index As Integer = 0
        While index < text.Length
            ' Uri.EscapeDataString can reject very long strings, so the text is escaped in pieces
            ' of at most 30000 characters.
            Dim length As Integer = Math.Min(30000, text.Length - index)
            ' Stops a piece from ending between the two halves of a surrogate pair. Example: with
            ' 30001 characters and a high surrogate at index 29999, the first piece is shortened
            ' to 29999 characters and the second piece holds the pair. The last piece ends at the
            ' end of the text, so it is not checked.
            If length < text.Length - index AndAlso Char.IsHighSurrogate(text(index + length - 1)) Then length -= 1
            builder.Append(Uri.EscapeDataString(text.Substring(index, length)))
            index += length
        End While
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Posts an e-mail archive record (subject, body, sender, recipients and attachments) as one
    ''' form-encoded request. The reply is read and discarded, so server-side failures only show up
    ''' as a WebException from GetResponse.
    ''' </summary>
    Public Overloads Shared Sub create_email_archiving(ByVal recipients As Object, ByVal mailBody As String, ByVal mailSubject As String, ByVal sender_email_address As String, ByVal mailattachemnts As Object)
        Dim bytes As Byte()
        Dim recipientCount = 0
        Dim recpLists As String = ""
        Dim recpLists_email As String = ""
        Dim recipient_email As Object, type As Object, recipient_name As Object
        Dim Tostack_email As Object
        Dim Ccstack_email As Object
        Dim Bccstack_email As Object
        ' Outlook recipient types are 1 for To, 2 for Cc and 3 for Bcc.
        For Each r In recipients
            recipient_email = r.Address
            type = r.Type

            recipient_name = r.name
            ' recipientCount goes up for every recipient, whatever its type, so the indices within
            ' each list have gaps. Example: To, Cc, To gives to[0], cc[1] and to[2]. Recipients of
            ' any other type are skipped but still use up an index.
            If type = 1 Then
                Tostack_email = Tostack_email & ";" & r.Address
                ' Names and addresses build up in separate strings, so every name field comes
                ' before every e-mail field in the body. The order does not matter, because the
                ' bracketed keys pair them up.
                recpLists = recpLists & "&data[0][recipients][to][" & CStr(recipientCount) & "][name]=" & FormEncode(recipient_name) & ""
                recpLists_email = recpLists_email & "&data[0][recipients][to][" & CStr(recipientCount) & "][email]=" & FormEncode(recipient_email) & ""
            ElseIf type = 2 Then
                Ccstack_email = Ccstack_email & ";" & r.Address
                recpLists = recpLists & "&data[0][recipients][cc][" & CStr(recipientCount) & "][name]=" & FormEncode(recipient_name) & ""
                recpLists_email = recpLists_email & "&data[0][recipients][cc][" & CStr(recipientCount) & "][email]=" & FormEncode(recipient_email) & ""
            ElseIf type = 3 Then
                Bccstack_email = Bccstack_email & ";" & r.Address

                recpLists = recpLists & "&data[0][recipients][bcc][" & CStr(recipientCount) & "][name]=" & FormEncode(recipient_name) & ""
                recpLists_email = recpLists_email & "&data[0][recipients][bcc][" & CStr(recipientCount) & "][email]=" & FormEncode(recipient_email) & ""

            End If
            recipientCount += 1


        Next

        Dim response_service As WebResponse

        Dim objStream As IO.Stream
        Dim os As IO.Stream
        Dim fileName As Object
        Dim fileData_data As Object

        Dim allAttachNames As Object
        Dim allAttachBody As Object
        Dim file_name_now As Object
        Dim attachCount = 0
        Dim currentAttachment As Microsoft.Office.Interop.Outlook.Attachment


        ' The attachment is not saved here; the file must already be in the fixed folder under its
        ' name with spaces removed. Example: "My Report.pdf" is read from MyReport.pdf, and a
        ' missing file makes ReadAllBytes throw.
        For Each currentAttachment In mailattachemnts
            Dim filedirectory As String
            filedirectory = "C:\Mavincrm_outlook_attachments"
            If (Not System.IO.Directory.Exists(filedirectory)) Then
                System.IO.Directory.CreateDirectory(filedirectory)
            End If
            fileName = currentAttachment.FileName
            fileName = fileName.Replace(" ", "")
            file_name_now = "C:\Mavincrm_outlook_attachments" & "\" & fileName
            ' Base64 output is about 4/3 the size of the file (a 3 MB file becomes 4 MB of text),
            ' and its +, / and = characters still need the escaping applied below.
            fileData_data = Convert.ToBase64String(System.IO.File.ReadAllBytes(file_name_now))
            allAttachNames = allAttachNames & "&data[0][attachments][" & attachCount & "][filename]=" & FormEncode(fileName)
            allAttachBody = allAttachBody & "&data[0][attachments][" & attachCount & "][attachment]=" & FormEncode(fileData_data)

            attachCount += 1
        Next

        ' Send email (mail headers and mail body)
        Dim requestUrl = My.Settings.ServerUrl + "/app/index.php/emailMessages/emailMessage/api/create/"
        ' When there are no attachments, allAttachNames and allAttachBody stay Nothing, and &
        ' turns them into empty text. Here + binds tighter than &, and since every operand it
        ' joins is a String, the result is the same.
        Dim postData = "data[0][subject]=" + FormEncode(mailSubject) + "&data[0][textContent]=" + FormEncode(mailBody) + "&data[0][sentFrom][email]=" & FormEncode(sender_email_address) + recpLists + recpLists_email & allAttachNames & allAttachBody & ""


        Dim httpReq As HttpWebRequest
        Dim parts_string As String

        Dim reader As System.IO.StreamReader


        Dim header_collection_mail As New WebHeaderCollection
        header_collection_mail.Clear()
        ' This method reads the shared fields directly instead of copying them into locals.
        header_collection_mail.Add("ZURMO_SESSION_ID: " & session_id)
        header_collection_mail.Add("ZURMO_TOKEN: " & token)
        header_collection_mail.Add("ZURMO_API_REQUEST_TYPE: REST")
        httpReq = DirectCast(HttpWebRequest.Create(requestUrl), HttpWebRequest)
        httpReq.Headers = header_collection_mail
        httpReq.Method = "POST"
        httpReq.Accept = "application/json"
        bytes = System.Text.UTF8Encoding.UTF8.GetBytes(postData)
        httpReq.ContentType = "application/x-www-form-urlencoded"
        httpReq.ContentLength = bytes.Length
        os = httpReq.GetRequestStream()
        os.Write(bytes, 0, bytes.Length)
        os.Close()
        ' GetResponse throws a WebException for error status codes, and that exception goes to the
        ' caller.
        response_service = httpReq.GetResponse()
        objStream = response_service.GetResponseStream()
        reader = New IO.StreamReader(objStream)
        parts_string = reader.ReadToEnd()

        reader.Close()
        objStream.Close()
        response_service.Close()
        Return

    End Sub

    ''' <summary>
    ''' Asks the server for the user tied to the current session and returns
    ''' data.primaryEmail.emailAddress. If the reply lacks any of these keys, the late-bound lookup
    ''' throws.
    ''' </summary>
    Public Shared Function get_current_user_details()
        Dim datas As Object
        Dim responseString As String
        Dim session_id_account_email As Object
        Dim token_account_email As Object
        Dim header_collection As New WebHeaderCollection
        Dim URL As String
        Dim url_value As String
        Dim response As HttpWebResponse
        Dim email_address As Object
        session_id_account_email = GlobalVariables.session_id
        token_account_email = GlobalVariables.token
        header_collection.Clear()
        header_collection.Add("ZURMO_SESSION_ID: " & session_id_account_email)
        header_collection.Add("ZURMO_TOKEN: " & token_account_email)
        header_collection.Add("ZURMO_API_REQUEST_TYPE: REST")
        url_value = My.Settings.ServerUrl + "/app/index.php/users/user/api/GetAuthenticatedUser"
        URL = url_value
        Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
        request.Headers = header_collection
        request.Method = "GET"
        request.Accept = "application/json"

        ' GetResponse throws a WebException for error status codes, such as when the session is no
        ' longer valid.
        response = request.GetResponse
        ' Get the response stream into a reader.
        responseString = ""
        Using sr As New StreamReader(response.GetResponseStream)

            responseString = sr.ReadToEnd
        End Using
        datas = JsonConvert.DeserializeObject(responseString)
        email_address = datas.item("data").item("primaryEmail").item("emailAddress")
        Return email_address
    End Function
End Class
