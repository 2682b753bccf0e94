' Sends the mail open in Outlook's active inspector to a remote CRM server as a conversation,
' driven by a ribbon button that first checks for a network connection.
' Access_Form_Regions_ByInspector reads the inspector's form region, validates its category
' fields, then searches the server for a conversation whose subject matches the mail's. If one
' exists it is updated: account and opportunity links are replaced, a reply adds a comment, and
' attachments are linked. Otherwise a new conversation is posted, each recipient is resolved to a
' user or contact, and attachments are linked to it. Every request carries the session id and
' token kept in GlobalVariables, and FormValue percent-encodes the free-text form values.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Ribbon
Imports Newtonsoft.Json

Partial Public Class Ribbon1

    Private Sub Ribbon1_Load(sender As Object, e As RibbonUIEventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Percent-encodes a value for a form body, treating Nothing as an empty string, so
    ''' FormValue(Nothing) returns "". The text is escaped in chunks of at most 30000 characters
    ''' because Uri.EscapeDataString rejects very long strings on older frameworks. Escaping works
    ''' per character, so the joined chunks match escaping the whole text. For example, 65000
    ''' characters are escaped as chunks of 30000, 30000 and 5000.
    ''' </summary>
    Private Shared Function FormValue(value As Object) As String
        Dim text As String = If(value Is Nothing, "", value.ToString())
        Dim sb As New StringBuilder()
        Dim i As Integer = 0
        While i < text.Length
            Dim len As Integer = Math.Min(30000, text.Length - i)
            ' A chunk may not end on the first half of a surrogate pair, since escaping half a
            ' pair fails. If the character at index i+29999 is a high surrogate, the chunk shrinks
            ' to 29999 and the pair starts the next chunk. The last chunk is never shortened,
            ' because len then equals the remaining length.
            If len < text.Length - i AndAlso Char.IsHighSurrogate(text(i + len - 1)) Then len -= 1
            sb.Append(Uri.EscapeDataString(text.Substring(i, len)))
            i += len
        End While
        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Shows the subject and EntryID of the item in the active inspector when that item is a mail;
    ''' any other item type makes TryCast return Nothing, and nothing is shown.
    ''' </summary>
    Public Sub test123()
        Dim myInspector As Outlook.Inspector = Globals.ThisAddIn.Application.ActiveInspector()
        Dim myItem As Outlook.MailItem = TryCast(myInspector.CurrentItem, Outlook.MailItem)
        If Not myItem Is Nothing Then
            MsgBox("1: " & myItem.Subject & " - " & myItem.EntryID)
        End If
    End Sub
    ''' <summary>
    ''' Returns the sender address of the item open in the active inspector, and only when the
    ''' active window is an inspector and the sender is not an Exchange user. In every other case it
    ''' returns Nothing.
    ''' </summary>
    Public Function GetCurrentItem() As Object
        Dim objApp As Outlook.Application
        Dim objNS As Outlook.NameSpace
        Dim objMsg As Object

        ' Outlook runs as a single instance, so New Outlook.Application reaches the running
        ' session whose active window is tested below.
        objApp = New Outlook.Application
        objNS = objApp.Session

        ' TypeName gives the COM class name of the window, so "Inspector" means a single item is
        ' open rather than the main explorer.
        If TypeName(objApp.ActiveWindow) = "Inspector" Then
            objMsg = objApp.ActiveInspector.CurrentItem
            If TypeName(objMsg) = "MailItem" Then
                ' Check for Exchange
                If objMsg.SenderEmailType = "EX" Then
                    MsgBox(objMsg.Sender.GetExchangeUser().PrimarySmtpAddress)
                Else
                    GetCurrentItem = objMsg.SenderEmailAddress
                    Exit Function
                End If
            Else
                MsgBox("No items selected (OR) Selected item not a MailItem.")
            End If
            objMsg = Nothing
        End If
    End Function
    ''' <summary>
    ''' Validates the form region, then creates or updates a conversation on the server for the
    ''' inspector's mail and closes that mail's window. Each request is a blocking HTTP call, and
    ''' HttpWebRequest.GetResponse throws on an error status, so one failed call stops every step
    ''' after it.
    ''' </summary>
    Private Sub Access_Form_Regions_ByInspector()
        Dim regs As WindowFormRegionCollection
        regs = Globals.FormRegions(Globals.ThisAddIn.Application.ActiveInspector)
        ' The Client and Opportunity combo boxes are required only when CheckBox1 is ticked; with
        ' it clear, both may be empty and the method goes on.
        If regs.FormRegion3.CheckBox1.Checked = True Then
            If regs.FormRegion3.ComboBox1.Text = "" And regs.FormRegion3.ComboBox2.Text = "" Then
                MsgBox("Following category fields are mandatory" & vbCrLf & "1. Client" & vbCrLf & "2. Opportunity")
                Exit Sub
            ElseIf regs.FormRegion3.ComboBox1.Text = "" Then
                MsgBox("Following category field(s) are mandatory" & vbCrLf & "1. Client")
                Exit Sub
            ElseIf regs.FormRegion3.ComboBox2.Text = "" Then
                MsgBox("Following category field(s) are mandatory" & vbCrLf & "2. Opportunity")
                Exit Sub
            End If
        End If
        ' Button1 is hidden only after validation passes, so a rejected form keeps it visible for
        ' another try.
        regs.FormRegion3.Button1.Visible = False
        Dim message As Object
        message = ThisAddIn.SendMail()
        Dim objApp As Outlook.Application
        Dim objNS As Outlook.NameSpace
        Dim objMsg As Object


        ' As in GetCurrentItem, this reaches the running Outlook session, so ActiveWindow below is
        ' the window the user is working in.
        objApp = New Outlook.Application
        objNS = objApp.Session

        ' The session id and token are read once and added as headers to every server request this
        ' method makes.
        Dim session_id As Object = GlobalVariables.session_id
        Dim token As Object = GlobalVariables.token

        If TypeName(objApp.ActiveWindow) = "Inspector" Then
            objMsg = objApp.ActiveInspector.CurrentItem
            Dim subject As Object = objMsg.Subject
            Dim body As Object = objMsg.Body
            Dim reciever As Object = objMsg.To
            Dim current_user As Object = GlobalVariables.get_current_user_details()
            ' When no user details are stored, the sender address from GetCurrentItem is used
            ' instead; for an Exchange sender that call returns Nothing.
            If current_user = "" Then
                current_user = GetCurrentItem()
            End If
            ' Every "&" becomes "and" before archiving, so the archived text and the subject used
            ' in the search below both carry the replacement.
            body = body.Replace("&", "and")
            subject = subject.Replace("&", "and")
            Dim attachments As Object = objMsg.Attachments
            Dim Recipients As Object = objMsg.Recipients
            ' Archiving gets the subject before any "RE" prefix is removed, so it sees the subject
            ' as the mail shows it.
            GlobalVariables.create_email_archiving(Recipients, body, subject, current_user, attachments)
            ' For a reply subject such as "RE: Budget", the first element is "RE" and the second,
            ' " Budget", is trimmed to "Budget". The match is made against "RE" exactly as
            ' written.
            Dim splitted_subject As Object = subject.Split(": ")
            Dim comment_id As Object
            If splitted_subject(0) = "RE" Then
                subject = splitted_subject(1)
                subject = Trim(subject)
                Dim subject_prefix As Object = splitted_subject(0)
                ' comment_id is set only on the reply path, and only the reply update below
                ' uses it.
                comment_id = GlobalVariables.get_comment_id(body)
            Else
                Dim subject_prefix As Object = splitted_subject(0)
            End If

            ' Searches conversations whose subject equals the mail's subject, asking for page 1
            ' with up to 100 results. Only the subject value is user text, so it alone goes
            ' through FormValue.
            Dim post As Object = "data[search][modelClassName]=Conversation&data[search][searchAttributeData][clauses][1][attributeName]=subject&data[search][searchAttributeData][clauses][1][operatorType]=equals&data[search][searchAttributeData][clauses][1][value]=" & FormValue(subject) & "&data[search][searchAttributeData][structure]=1&data[pagination][page]=1&data[pagination][pageSize]=100"
            Dim headers3 = New WebHeaderCollection()
            headers3.Clear()
            headers3.Add("ZURMO_SESSION_ID: " & session_id)
            headers3.Add("ZURMO_TOKEN: " & token)
            headers3.Add("ZURMO_API_REQUEST_TYPE: REST")
            Dim url = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/search/filter/"
            Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Headers = headers3
            request.Method = "POST"
            request.Accept = "application/json"
            Dim postBytes As Byte() = Encoding.UTF8.GetBytes(post)
            request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength is the UTF-8 byte count, not the character count; a subject holding
            ' "é" adds two bytes for that one character.
            request.ContentLength = postBytes.Length
            Dim stream As Stream = request.GetRequestStream()
            stream.Write(postBytes, 0, postBytes.Length)
            stream.Close()
            Dim responses As WebResponse = request.GetResponse()
            stream = responses.GetResponseStream
            Dim reader = New System.IO.StreamReader(stream)
            Dim response_cont = reader.ReadToEnd()
            responses.Close()
            ' Without a target type, JsonConvert returns a JSON object, which is indexed by late
            ' binding here. data.totalCount then decides below between updating and creating.
            Dim conversation_search_result = JsonConvert.DeserializeObject(response_cont)
            Dim con_total As Object = conversation_search_result("data")("totalCount")
            Dim client_status As String = regs.FormRegion3.ComboBox1.Text
            Dim opportunity_status As String = regs.FormRegion3.ComboBox2.Text
            Dim pipeline_storage As String = regs.FormRegion3.ComboBox3.Text
            Dim sales_territory As String = regs.FormRegion3.ComboBox4.Text
            Dim timeframe As String = regs.FormRegion3.ComboBox5.Text
            Dim account_id As Object
            Dim opportunities_id As Object
            ' Account and opportunity ids are taken only when the Client box does not read "Not
            ' Accessible" and CheckBox1 is ticked. In any other case both stay Nothing, and they
            ' are concatenated as empty text.
            If client_status <> "Not Accessible" Then
                If regs.FormRegion3.CheckBox1.Checked = True Then
                    account_id = regs.FormRegion3.ComboBox1.SelectedItem.Value
                    opportunities_id = regs.FormRegion3.ComboBox2.SelectedItem.Value
                End If

            End If
            Dim post1 As String = ""
            Dim url1 As String = ""
            Dim update As Integer = 0
            ' A positive total means a conversation with this subject already exists, and it is
            ' updated; zero leads to creating a new one.
            If con_total > 0 Then
                ' With several matches, the first item in the server's order is the one updated.
                Dim conv_id = conversation_search_result("data")("items")(0)("id")
                Dim existing_client_id As Object
                Dim existing_opportunity_id As Object
                If client_status <> "Not Accessible" Then
                    If regs.FormRegion3.CheckBox1.Checked = True Then
                        existing_client_id = GlobalVariables.get_conversation_account(conv_id)
                        existing_opportunity_id = GlobalVariables.get_conversation_opportunity(conv_id)
                    End If
                End If

                ' When the existing links were not read, existing_client_id stays Nothing, and VB
                ' treats Nothing as equal to "", so the removal is skipped.
                If Not existing_client_id = "" Then
                    ' Removes the conversation's current Account and Opportunity links, using the
                    ' ids read from the server above.
                    post1 = "data[0][id]=" & conv_id & "&data[0][modelRelations][conversationItems][0][action]=remove&data[0][modelRelations][conversationItems][0][modelId]=" & existing_client_id & "&data[0][modelRelations][conversationItems][0][modelClassName]=Account&data[0][modelRelations][conversationItems][1][action]=remove&data[0][modelRelations][conversationItems][1][modelId]=" & existing_opportunity_id & "&data[0][modelRelations][conversationItems][1][modelClassName]=Opportunity"
                    url1 = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"
                    ' Adds the new Account and Opportunity links together with the body and the
                    ' three detail fields. On the reply path this value is replaced before it is
                    ' sent.
                    post = "data[0][id]=" & conv_id & "&data[0][description]=" & FormValue(body) & "&data[0][pipelineStorage]=" & FormValue(pipeline_storage) & "&data[0][salesTerritory]=" & FormValue(sales_territory) & "&data[0][timeframe]=" & FormValue(timeframe) & "&data[0][modelRelations][conversationItems][0][action]=add&data[0][modelRelations][conversationItems][0][modelId]=" & account_id & "&data[0][modelRelations][conversationItems][0][modelClassName]=Account&data[0][modelRelations][conversationItems][1][action]=add&data[0][modelRelations][conversationItems][1][modelId]=" & opportunities_id & "&data[0][modelRelations][conversationItems][1][modelClassName]=Opportunity"
                    ' The removal is sent first, so the add that follows does not leave old and
                    ' new links side by side.
                    FormRegion3.create_outlook_email_in_mavincrm_as_conversation_delete(session_id, token, post1, url1, update)
                End If
                ' A reply adds its comment, found from the body above, to the conversation along
                ' with the detail fields. The account and opportunity links are added again only
                ' when CheckBox1 is ticked.
                If splitted_subject(0) = "RE" Then
                    url1 = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"
                    If regs.FormRegion3.CheckBox1.Checked = True Then
                        post = "data[0][id]=" & conv_id & "&data[0][modelRelations][comments][0][action]=add&data[0][modelRelations][comments][0][modelId]=" & comment_id & "&data[0][modelRelations][comments][0][modelClassName]=Comment&data[0][pipelineStorage]=" & FormValue(pipeline_storage) & "&data[0][salesTerritory]=" & FormValue(sales_territory) & "&data[0][timeframe]=" & FormValue(timeframe) & "&data[0][modelRelations][conversationItems][0][action]=add&data[0][modelRelations][conversationItems][0][modelId]=" & account_id & "&data[0][modelRelations][conversationItems][0][modelClassName]=Account&data[0][modelRelations][conversationItems][1][action]=add&data[0][modelRelations][conversationItems][1][modelId]=" & opportunities_id & "&data[0][modelRelations][conversationItems][1][modelClassName]=Opportunity"
                    Else
                        post = "data[0][id]=" & conv_id & "&data[0][modelRelations][comments][0][action]=add&data[0][modelRelations][comments][0][modelId]=" & comment_id & "&data[0][modelRelations][comments][0][modelClassName]=Comment&data[0][pipelineStorage]=" & FormValue(pipeline_storage) & "&data[0][salesTerritory]=" & FormValue(sales_territory) & "&data[0][timeframe]=" & FormValue(timeframe) & ""
                    End If
                    FormRegion3.create_outlook_email_in_mavincrm_as_conversation_with_attachment(session_id, token, post, url1, update)
                ElseIf Not existing_client_id = "" Then
                    ' A new mail with a stored subject sends the update built beside the removal above.
                    FormRegion3.create_outlook_email_in_mavincrm_as_conversation_with_attachment(session_id, token, post, url1, update)
                End If
                ' Each attachment is uploaded through form_upload_crm using its file name with
                ' every space removed. The returned file id is then linked to the conversation in
                ' its own update request.
                For Each file As Object In objMsg.Attachments
                    Dim folder_path_attachments As String = "C:\Mavincrm_outlook_attachments"
                    If Not System.IO.Directory.Exists(folder_path_attachments) Then
                        System.IO.Directory.CreateDirectory(folder_path_attachments)
                    End If
                    Dim filename As Object = file.FileName
                    filename = filename.Replace(" ", "")
                    Dim displayname As Object = file.DisplayName
                    Dim file_id As Object = ThisAddIn.form_upload_crm(folder_path_attachments, filename)
                    url1 = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"
                    post = "data[0][id]=" & conv_id & "&data[0][modelRelations][files][0][action]=add&data[0][modelRelations][files][0][modelId]=" & file_id & "&data[0][modelRelations][files][0][modelClassName]=FileModel"
                    FormRegion3.create_outlook_email_in_mavincrm_as_conversation_with_attachment(session_id, token, post, url1, update)

                Next
            Else
                ' emailstring starts as Nothing, so FormValue sends an empty contacted value with
                ' the first post. The value is filled in by the recipient loop and sent
                ' afterwards.
                Dim emailstring As Object
                post = ""
                url1 = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomPost/"
                update = 0
                ' The combo boxes are read again here so the new conversation carries their
                ' current values.
                client_status = regs.FormRegion3.ComboBox1.Text
                opportunity_status = regs.FormRegion3.ComboBox2.Text
                pipeline_storage = regs.FormRegion3.ComboBox3.Text
                sales_territory = regs.FormRegion3.ComboBox4.Text
                timeframe = regs.FormRegion3.ComboBox5.Text
                If regs.FormRegion3.CheckBox1.Checked = True Then
                    account_id = regs.FormRegion3.ComboBox1.SelectedItem.Value
                    opportunities_id = regs.FormRegion3.ComboBox2.SelectedItem.Value
                    post = "data[0][subject]=" & FormValue(subject) & "&data[0][description]=" & FormValue(body) & "&data[0][pipelineStorage]=" & FormValue(pipeline_storage) & "&data[0][salesTerritory]=" & FormValue(sales_territory) & "&data[0][timeframe]=" & FormValue(timeframe) & "&data[0][contacted]=" & FormValue(emailstring) & "&data[0][modelRelations][conversationItems][0][action]=add&data[0][modelRelations][conversationItems][0][modelId]=" & account_id & "&data[0][modelRelations][conversationItems][0][modelClassName]=Account&data[0][modelRelations][conversationItems][1][action]=add&data[0][modelRelations][conversationItems][1][modelId]=" & opportunities_id & "&data[0][modelRelations][conversationItems][1][modelClassName]=Opportunity"
                Else
                    post = "data[0][subject]=" & FormValue(subject) & "&data[0][description]=" & FormValue(body) & "&data[0][contacted]=" & FormValue(emailstring) & ""
                End If

                ' The new conversation's id comes back from this call, and every later request in
                ' this branch updates that id.
                Dim cur_id = FormRegion3.create_outlook_email_in_mavincrm_as_conversation_new(session_id, token, post, url1, update)
                ' Each recipient is first looked up as a user by email. A user found becomes a
                ' participant of the new conversation. Otherwise the address is looked up as a
                ' contact and recorded in emailstring.
                For Each recepi As Object In Recipients
                    Dim recepi_email = recepi.Address
                    Dim recepi_type = recepi.Type
                    Dim post3 As String = ""
                    post3 = "data[emails][value]=" & FormValue(recepi_email) & ""
                    Dim headers5 = New WebHeaderCollection()
                    headers5.Clear()
                    headers5.Add("ZURMO_SESSION_ID: " & session_id)
                    headers5.Add("ZURMO_TOKEN: " & token)
                    headers5.Add("ZURMO_API_REQUEST_TYPE: REST")
                    Dim url5 = My.Settings.ServerUrl & "/app/index.php/users/user/api/SearchUsersByEmails"
                    Dim request1 = DirectCast(WebRequest.Create(url5), HttpWebRequest)
                    request1.Headers = headers5
                    request1.Method = "POST"
                    request1.Accept = "application/json"
                    Dim postBytes1 = Encoding.UTF8.GetBytes(post3)
                    request1.ContentType = "application/x-www-form-urlencoded"
                    request1.ContentLength = postBytes1.Length
                    Dim stream1 As Stream = request1.GetRequestStream()
                    stream1.Write(postBytes1, 0, postBytes1.Length)
                    stream1.Close()
                    Dim responses2 As WebResponse = request1.GetResponse()
                    stream1 = responses2.GetResponseStream
                    Dim reader1 = New System.IO.StreamReader(stream1)
                    Dim response_cont1 = reader1.ReadToEnd()
                    responses2.Close()
                    Dim user_search_result = JsonConvert.DeserializeObject(response_cont1)
                    ' Only the first matching user is used when an email matches several.
                    If user_search_result("data")("users").count > 0 Then
                        Dim user_id = user_search_result("data")("users")(0)("id")
                        ' The participant call takes the user id and the new conversation id as
                        ' plain form values, with no escaping.
                        Dim post4 As String = "data[id]=" & user_id & "&data[con_id]=" & cur_id
                        Dim headers8 = New WebHeaderCollection()
                        headers8.Clear()
                        headers8.Add("ZURMO_SESSION_ID: " & session_id)
                        headers8.Add("ZURMO_TOKEN: " & token)
                        headers8.Add("ZURMO_API_REQUEST_TYPE: REST")
                        Dim url8 = My.Settings.ServerUrl & "/app/index.php/api/Commentmodel/api/CustomParticipantGet/"
                        Dim request4 = DirectCast(WebRequest.Create(url8), HttpWebRequest)
                        request4.Headers = headers8
                        request4.Method = "POST"
                        request4.Accept = "application/json"
                        Dim postBytes4 = Encoding.UTF8.GetBytes(post4)
                        request4.ContentType = "application/x-www-form-urlencoded"
                        request4.ContentLength = postBytes4.Length
                        Dim stream4 As Stream = request4.GetRequestStream()
                        stream4.Write(postBytes4, 0, postBytes4.Length)
                        stream4.Close()
                        Dim responses4 As WebResponse = request4.GetResponse()
                        stream4 = responses4.GetResponseStream
                        ' The participant response is closed unread; only a failure, which makes
                        ' GetResponse throw, affects the flow.
                        responses4.Close()
                    Else
                        Dim post5 As String = ""
                        ' The contact filter is sent as a query string, so the email is escaped
                        ' and results are sorted by first name descending.
                        post5 = ("search[primaryEmail][emailAddress]=" & (FormValue(recepi_email) + "&sort=firstName.desc"))
                        Dim headers6 = New WebHeaderCollection()
                        headers6.Clear()
                        headers6.Add("ZURMO_SESSION_ID: " & session_id)
                        headers6.Add("ZURMO_TOKEN: " & token)
                        headers6.Add("ZURMO_API_REQUEST_TYPE: REST")
                        ' post5 begins with "search[", so it is appended straight after the
                        ' "filter/" path segment.
                        Dim url6 = My.Settings.ServerUrl & "/app/index.php/contacts/contact/api/list/filter/" & post5
                        Dim request2 = DirectCast(WebRequest.Create(url6), HttpWebRequest)
                        request2.Headers = headers6
                        request2.Method = "GET"
                        request2.Accept = "application/json"
                        Dim request_response_c = DirectCast(request2.GetResponse, HttpWebResponse)
                        Dim request_reader As String = ""
                        Using sr As New StreamReader(request_response_c.GetResponseStream())
                            request_reader = sr.ReadToEnd()
                        End Using
                        Dim contact_search_result = JsonConvert.DeserializeObject(request_reader)
                        Dim count = contact_search_result("data")("totalCount")
                        ' A matched contact is recorded as "first*last*id" and an unmatched
                        ' recipient as the raw address, joined by ";". A contact First Last with
                        ' id 7 plus one unknown recipient gives "First*Last*7;" followed by that
                        ' address.
                        If count > 0 Then

                            Dim firstname As Object = contact_search_result("data")("items")(0)("firstName")
                            Dim lastname As Object = contact_search_result("data")("items")(0)("lastName")
                            Dim contact_id As Object = contact_search_result("data")("items")(0)("id")
                            Dim contact_entry As Object = firstname & "*" & lastname & "*" & contact_id
                            ' On the first entry emailstring is still Nothing, which VB compares
                            ' equal to "", so no leading ";" is added.
                            If emailstring = "" Then
                                emailstring = contact_entry
                            Else
                                emailstring = emailstring & ";" & contact_entry
                            End If
                        Else
                            If emailstring = "" Then
                                emailstring = recepi.Address
                            Else
                                emailstring = emailstring & ";" & recepi.Address
                            End If
                        End If
                    End If
                Next
                url1 = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"
                ' The full contacted string is sent once, after every recipient has been resolved,
                ' to the conversation created above.
                post = "data[0][id]=" & cur_id & "&data[0][contacted]=" & FormValue(emailstring) & ""
                FormRegion3.create_outlook_email_in_mavincrm_as_conversation_with_attachment(session_id, token, post, url1, update)
                Dim ccstring As Object
                Dim bccstring As Object

                If Not objMsg.CC Is Nothing Then
                    ccstring = objMsg.CC
                End If
                If Not objMsg.BCC Is Nothing Then
                    bccstring = objMsg.BCC
                End If
                Dim totalstring = reciever & "; " & ccstring & "; " & bccstring
                Dim post_crm_file_name As String = ""
                Dim uploaded_file_name As String = ""
                Dim attach_file_id As String = ""
                Dim all_attachments As Object = objMsg.Attachments

                ' Each attachment is uploaded and linked to the new conversation. Each link
                ' request resends the contacted string, so the field holds the same value after
                ' every update.
                For Each file As Outlook.Attachment In objMsg.Attachments
                    Dim folder_path_attachments As String = "C:\Mavincrm_outlook_attachments"
                    If Not System.IO.Directory.Exists(folder_path_attachments) Then
                        System.IO.Directory.CreateDirectory(folder_path_attachments)
                    End If
                    ' Unlike the update branch, the file name is passed as Outlook reports it,
                    ' spaces included.
                    uploaded_file_name = file.FileName
                    post_crm_file_name = file.DisplayName
                    attach_file_id = ThisAddIn.form_upload_crm(folder_path_attachments, uploaded_file_name)
                    url1 = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"
                    post = "data[0][id]=" & cur_id & "&data[0][modelRelations][files][0][action]=add&data[0][modelRelations][files][0][modelId]=" & attach_file_id & "&data[0][modelRelations][files][0][modelClassName]=FileModel&data[0][contacted]=" & FormValue(emailstring) & ""
                    FormRegion3.create_outlook_email_in_mavincrm_as_conversation_with_attachment(session_id, token, post, url1, update)
                Next
            End If
        Else
            ' With no inspector open, only the first selected explorer item is read; Outlook
            ' collections start at 1. Its type is reported in a message box, and nothing is sent
            ' to the server.
            MsgBox("Explorer")
            objMsg = objApp.ActiveExplorer.Selection.Item(1)
            If TypeOf objMsg Is Outlook.MailItem Then
                Dim myMail As Outlook.MailItem = TryCast(objMsg, Outlook.MailItem)
                MsgBox("Mail Item's Subject" & myMail.Subject)
            ElseIf TypeOf objMsg Is Outlook.ContactItem Then
                Dim myContact As Outlook.ContactItem = TryCast(objMsg, Outlook.ContactItem)
                MsgBox("Contact Item's Subject" & myContact.Subject)
            ElseIf TypeOf objMsg Is Outlook.AppointmentItem Then
                Dim myAppointment As Outlook.AppointmentItem = TryCast(objMsg, Outlook.AppointmentItem)
                MsgBox("Appointment Item's Subject" & myAppointment.Subject)
            ElseIf TypeOf objMsg Is Outlook.TaskItem Then
                Dim myTask As Outlook.TaskItem = TryCast(objMsg, Outlook.TaskItem)
                MsgBox("Task Item's Body" & myTask.Body)
            ElseIf TypeOf objMsg Is Outlook.MeetingItem Then
                Dim myMeeting As Outlook.MeetingItem = TryCast(objMsg, Outlook.MeetingItem)
                MsgBox("Meeting Item's subject" & myMeeting.Subject)
            End If
        End If
        objMsg = Nothing
        MsgBox("Conversation Created or updated")
        ' False is passed as the close mode. It converts to 0, the value of olSave. Only a mail's
        ' window is closed: the explorer is Outlook's main window, and its Close takes no mode.
        If TypeName(objApp.ActiveWindow) = "Inspector" Then objApp.ActiveWindow.Close(False)
    End Sub

    ''' <summary>
    ''' The network check runs before any form or server work, so an offline click only shows a
    ''' message and leaves the form untouched.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RibbonControlEventArgs) Handles Button1.Click

        Dim connected As Boolean = ThisAddIn.CheckForInternetConnection()
        If connected = True Then

            Access_Form_Regions_ByInspector()
        Else
            MsgBox("Please check your network connection & Try Again")
        End If
    End Sub
End Class
