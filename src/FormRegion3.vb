' Files the Outlook item shown in a form region as a CRM conversation linked to one client account
' and one opportunity. When the region shows, it searches the server for a conversation whose
' subject equals the mail's subject, without a "RE" prefix. A match fills the client, opportunity
' and three category boxes, and all five stay locked until CheckBox1 is ticked. Picking a client
' refills the opportunity box from the shared opportunity list. Button1 either relinks the
' existing conversation or creates one and uploads each attachment. It does this through the
' create_* helpers, which all post form-encoded bodies with the global session id and token.
Imports OutlookAddIn2.GlobalVariables
Imports System.Net
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Outlook = Microsoft.Office.Interop.Outlook



Partial Public Class FormRegion3

    ''' <summary>
    ''' Shared by every open region. IsDisplayedForItem raises FormRegionInitializing for each item
    ''' Outlook checks, so a region that is shown sets them again from its own item.
    ''' </summary>
    Public Shared new_subject As Object
    Public Shared last_modi As Object
    Public Shared new_id As Object

#Region "Form Region Factory"

    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.Note")> _
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.contact.Contoso")> _
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.Post")> _
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.Task")> _
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.Appointment")> _
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.Contact")> _
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.Activity")> _
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.DistList")> _
    <Microsoft.Office.Tools.Outlook.FormRegionMessageClass("IPM.Post.Rss")> _
    <Microsoft.Office.Tools.Outlook.FormRegionName("SyncToCalnobexCRM.FormRegion3")> _
    Partial Public Class FormRegion3Factory

        ' Occurs before the form region is initialized.
        ' To prevent the form region from appearing, set e.Cancel to true.
        ' Use e.OutlookItem to get a reference to the current Outlook item.
        Private Sub FormRegion3Factory_FormRegionInitializing(ByVal sender As Object, ByVal e As Microsoft.Office.Tools.Outlook.FormRegionInitializingEventArgs) Handles Me.FormRegionInitializing
            ' Only a mail item sets the shared values; for the other message classes listed above,
            ' the fields keep whatever an earlier item left, so the Showing handler resets them
            ' from its own item.
            Dim mailItem As Outlook.MailItem = TryCast(e.OutlookItem, Outlook.MailItem)
            If mailItem IsNot Nothing Then
                FormRegion3.new_subject = mailItem.Subject
                Dim entryId As String = mailItem.EntryID
                FormRegion3.last_modi = mailItem.LastModificationTime
            End If
        End Sub

    End Class

#End Region

    ''' <summary>
    ''' Runs each time the region is shown: loads the account list if needed, fills ComboBox1, looks
    ''' up an existing conversation through DisplayInfo, fills the three fixed category lists, then
    ''' locks every box until CheckBox1 is ticked.
    ''' </summary>
    Private Sub FormRegion3_FormRegionShowing(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FormRegionShowing

        ' The values are this region's own mail's; another item has none.
        Dim mailItem As Outlook.MailItem = TryCast(OutlookItem, Outlook.MailItem)
        new_subject = Nothing
        last_modi = Nothing
        If mailItem IsNot Nothing Then
            new_subject = mailItem.Subject
            last_modi = mailItem.LastModificationTime
        End If
        ' For a non-mail item last_modi is Nothing, so the label shows empty text.
        Label9.Text = last_modi
        ' The account list is shared, so it is fetched only while it is empty, and later regions
        ' reuse it.
        If mavincrmAccounts.count = 0 Then
            mavincrmAccounts = mavincrm_accounts(mavincrmAccounts)
        End If

        ' Keys serve as account ids and items as display names; each MyListItem shows the name and
        ' carries the id, which DisplayInfo compares with a conversation's account and
        ' Button1_Click posts.
        Dim mavincrmAccountKey = mavincrmAccounts.keys()
        Dim mavincrmAccountitem = mavincrmAccounts.Items()

        ' keys() and Items() are read at the same index, so entry i pairs the i-th key with the
        ' i-th name.
        For mavincrmAccountIndex As Object = 0 To mavincrmAccounts.Count - 1
            ComboBox1.Items.Add(New MyListItem(mavincrmAccountitem(mavincrmAccountIndex), mavincrmAccountKey(mavincrmAccountIndex)))
        Next

        If Not new_subject Is Nothing Then
            ' A reply subject such as "RE: Budget" gives "RE" as its first piece, so the trimmed
            ' text after it, "Budget", is what gets searched. Only an uppercase "RE" matches, so
            ' subjects starting "Re:" or "FW:" are searched whole. A reply also hides Button1, so
            ' the region can show its conversation but not send it.
            Dim result = new_subject.Split(": ")
            If result(0) = "RE" Then
                Button1.Visible = False
                ' Only the piece after the first separator is kept, so "RE: Q3: Plan" is searched
                ' as "Q3".
                new_subject = result(1)
                new_subject = Trim(new_subject)
            End If
            DisplayInfo(new_subject, new_id)
        Else
            ' Without a mail subject there is nothing to file, so the send button is hidden.
            Button1.Visible = False
        End If


        ' The category lists are fixed, with text and value set to the same string; Button1_Click
        ' posts the boxes' Text, so these strings are what the server receives.
        ComboBox3.Items.Add(New MyListItem("Application of Initial Fit Cretiria", "Application of Initial Fit Cretiria"))
        ComboBox3.Items.Add(New MyListItem("Closing", "Closing"))
        ComboBox3.Items.Add(New MyListItem("Deal Transaction", "Deal Transaction"))
        ComboBox3.Items.Add(New MyListItem("Initial Contact", "Initial Contact"))
        ComboBox3.Items.Add(New MyListItem("Negotiation", "Negotiation"))
        ComboBox3.Items.Add(New MyListItem("Proposal", "Proposal"))
        ComboBox3.Items.Add(New MyListItem("Quilified procepect", "Quilified procepect"))
        ComboBox3.Items.Add(New MyListItem("Sales lead", "Sales lead"))

        ComboBox4.Items.Add(New MyListItem("Africa", "Africa"))
        ComboBox4.Items.Add(New MyListItem("Asia", "Asia"))
        ComboBox4.Items.Add(New MyListItem("australia/New zealand", "australia/New zealand"))
        ComboBox4.Items.Add(New MyListItem("Europe/Middle East", "Europe/Middle East"))
        ComboBox4.Items.Add(New MyListItem("Latin America", "Latin America"))
        ComboBox4.Items.Add(New MyListItem("North America", "North America"))


        ComboBox5.Items.Add(New MyListItem("3-6 months", "3-6 months"))
        ComboBox5.Items.Add(New MyListItem("6-12 months", "6-12 months"))
        ComboBox5.Items.Add(New MyListItem("Less than 3 months", "Less than 3 months"))

        ' These run after DisplayInfo, so they also lock ComboBox2 again after DisplayInfo's
        ' client selection enabled it through ComboBox1_SelectedIndexChanged.
        ComboBox1.Enabled = False
        ComboBox2.Enabled = False
        ComboBox3.Enabled = False
        ComboBox4.Enabled = False
        ComboBox5.Enabled = False


    End Sub

    ''' <summary>
    ''' Searches the server for a conversation whose subject equals new_subject and, on a match,
    ''' fills the form from the first result. It sets the category texts, selects the linked client
    ''' found by get_conversation_account and selects the linked opportunity found by
    ''' get_conversation_opportunity.
    ''' </summary>
    Sub DisplayInfo(ByVal new_subject As String, ByVal new_id As String)
        Dim session_id = GlobalVariables.session_id
        Dim token = GlobalVariables.token

        Dim counter_insert As Integer
        Dim counter_update As Integer
        Dim counter

        ' The search body holds one clause, "subject equals value", with structure "1" naming that
        ' clause, and asks for one page of up to 1000 results. Only the subject goes through
        ' FormValue because it is the only free text in the body.
        Dim postData As String = "data[search][modelClassName]=Conversation&data[search][searchAttributeData][clauses][1]" +
         "[attributeName]=subject&data[search][searchAttributeData][clauses][1][operatorType]=equals&data[search][searchAtt" +
         "ributeData][clauses][1][value]=" + FormValue(new_subject) + "&data[search][searchAttributeData][structure]=1&data[paginatio" +
         "n][page]=1&data[pagination][pageSize]=1000"
        ' WebHeaderCollection.Add parses each "name: value" string into a header; these three
        ' carry the session id, token and request type that every call in this file sends.
        Dim header As New WebHeaderCollection
        header.Clear()
        header.Add("ZURMO_SESSION_ID: " & session_id)
        header.Add("ZURMO_TOKEN: " & token)
        header.Add("ZURMO_API_REQUEST_TYPE: REST")
        Dim sUrl_search As String = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/search/filter/"

        Dim request = DirectCast(HttpWebRequest.Create(sUrl_search), HttpWebRequest)
        ' Assigning Headers replaces the request's whole collection, so Accept and ContentType are
        ' set through their properties afterwards.
        request.Headers = header
        request.Method = "POST"
        request.Accept = "application/json"

        ' ContentLength must equal the bytes written, so it comes from the UTF-8 byte array rather
        ' than the string length, and it is set before GetRequestStream.
        Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(postData)
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = byteData.Length

        Dim postStream As Stream = request.GetRequestStream()
        postStream.Write(byteData, 0, byteData.Length)
        postStream.Close()

        ' An error status makes GetResponse throw WebException, which leaves this method before
        ' any box is filled.
        Dim response = request.GetResponse()
        postStream = response.GetResponseStream()

        Dim reader As StreamReader = New StreamReader(postStream)
        Dim readToEnd As String = reader.ReadToEnd()
        response.Close()

        ' DeserializeObject without a type yields JSON.NET token objects, and the late-bound
        ' indexing below walks them by name: data.totalCount, then the fields of data.items[0].
        Dim resp As Object = JsonConvert.DeserializeObject(readToEnd)

        counter = resp("data")("totalCount")


        ' Only the first matching item is used, even when several conversations share the subject.
        If counter > 0 Then


            Dim id As Object = resp("data")("items")(0)("id")

            Dim pipelineStorage As Object = resp("data")("items")(0)("pipelineStorage")
            Dim salesTerritory As Object = resp("data")("items")(0)("salesTerritory")
            Dim timeframe As Object = resp("data")("items")(0)("timeframe")

            ' An empty account id means the conversation has no client link, so the client and
            ' opportunity boxes stay locked and the category texts are not filled.
            Dim account_id = get_conversation_account(id)
            If account_id = "" Then
                ComboBox1.Enabled = False
                ComboBox2.Enabled = False
            Else
                Dim opportunity_id = get_conversation_opportunity(id)


                ' SelectedText writes each stored value into the box's text without choosing a
                ' list entry, and that text is what Button1_Click later posts.
                ComboBox3.SelectedText = pipelineStorage
                ComboBox4.SelectedText = salesTerritory
                ComboBox5.SelectedText = timeframe

                ' The list is rebuilt so the matching account's position can be recorded while
                ' adding; clearing it first keeps Showing's earlier fill from being doubled.
                ComboBox1.Items.Clear()
                Dim mavincrmAccountKey = mavincrmAccounts.keys()
                Dim mavincrmAccountitem = mavincrmAccounts.Items()
                Dim selected_index As Integer
                Dim selected_index_cmbx2 As Integer
                For mavincrmAccountIndex As Object = 0 To mavincrmAccounts.Count - 1
                    ' If no key matches account_id, selected_index stays 0 and the first account
                    ' is selected.
                    If mavincrmAccountKey(mavincrmAccountIndex) = account_id Then
                        selected_index = mavincrmAccountIndex
                    End If
                    ComboBox1.Items.Add(New MyListItem(mavincrmAccountitem(mavincrmAccountIndex), mavincrmAccountKey(mavincrmAccountIndex)))
                Next

                ' Setting the index raises ComboBox1_SelectedIndexChanged, which fills and enables
                ' ComboBox2. The clear below discards that fill so the list can be rebuilt while
                ' tracking the saved opportunity's position.
                ComboBox1.SelectedIndex = selected_index
                ComboBox2.Items.Clear()
                Dim account_id_search = account_id
                Dim opportunity_id_search = opportunity_id

                counter_update = 0
                ' counter_update counts the opportunities added to ComboBox2, so it equals the
                ' index each one gets, and selected_index_cmbx2 takes that index for the
                ' conversation's own opportunity. For example, if the saved opportunity is the
                ' account's third listed one, it is added at counter_update 2 and index 2 is
                ' selected.
                For Each opportunity_key As Object In mavincrmOppertunities.keys
                    Dim connection_account_name As Object
                    Dim connection_opportunity_name As Object
                    Dim connection_opportunity_id As Integer
                    counter_insert = 0
                    ' Each entry is walked element by element: element 0 becomes the opportunity
                    ' id (converted to Integer), element 1 its name, and element 2 the owning
                    ' account id. An entry is checked only when element 2 is reached, so entries
                    ' with fewer than three elements are never listed. For example, (17,
                    ' "Renewal", 5) with account 5 adds "Renewal" carrying value "17".
                    For Each prop As Object In mavincrmOppertunities(opportunity_key)
                        If counter_insert = 0 Then
                            connection_account_name = prop
                        End If
                        If counter_insert = 1 Then
                            connection_opportunity_name = prop
                        End If
                        Dim correct_account As Integer = 0
                        If counter_insert = 0 Then
                            connection_opportunity_id = prop
                        End If
                        If counter_insert = 2 Then
                            correct_account = prop
                            If correct_account = account_id_search Then
                                If connection_opportunity_id = opportunity_id_search Then
                                    selected_index_cmbx2 = counter_update
                                End If
                                ComboBox2.Items.Add(New MyListItem(connection_opportunity_name, connection_opportunity_id))

                                counter_update = counter_update + 1
                            End If
                        End If
                        counter_insert = counter_insert + 1
                    Next
                Next
                ' An account with no opportunity in the list leaves nothing to select.
                If ComboBox2.Items.Count > 0 Then
                    ComboBox2.SelectedIndex = selected_index_cmbx2
                End If
            End If
        End If

    End Sub

    ' Occurs when the form region is closed.
    Private Sub FormRegion3_FormRegionClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FormRegionClosed

    End Sub

    ''' <summary>
    ''' Ticking unlocks the client and category boxes; ComboBox2 opens only once a client is picked,
    ''' through ComboBox1_SelectedIndexChanged. Unticking locks all five again.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            ' A client box whose selected text reads "Not Accessible" stays locked.
            If ComboBox1.SelectedText <> "Not Accessible" Then
                ComboBox1.Enabled = True
            End If

            ComboBox3.Enabled = True
            ComboBox4.Enabled = True
            ComboBox5.Enabled = True

        ElseIf CheckBox1.Checked = False Then
            ComboBox1.Enabled = False
            ComboBox2.Enabled = False
            ComboBox3.Enabled = False
            ComboBox4.Enabled = False
            ComboBox5.Enabled = False

        End If
    End Sub

    ''' <summary>
    ''' Refills ComboBox2 with every opportunity whose element 2 equals the chosen client's id,
    ''' using the same element layout DisplayInfo reads; nothing is preselected. DisplayInfo also
    ''' raises this handler when it sets ComboBox1.SelectedIndex.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        ComboBox2.Enabled = True
        ComboBox2.Items.Clear()

        ' SelectedItem is read late-bound as a MyListItem, so Value is the account id stored as a
        ' string.
        Dim search_id = ComboBox1.SelectedItem.Value

        Dim counter_insert As Integer
        Dim connection_account_name As Object
        For Each opportunity_key As Object In mavincrmOppertunities.keys
            Dim connection_opportunity_name As Object
            Dim connection_opportunity_id As Integer
            counter_insert = 0

            For Each prop As Object In mavincrmOppertunities(opportunity_key)
                If counter_insert = 0 Then
                    connection_account_name = prop
                End If
                If counter_insert = 1 Then
                    connection_opportunity_name = prop
                End If
                Dim correct_account As Integer = 0
                If counter_insert = 0 Then
                    connection_opportunity_id = prop
                End If
                If counter_insert = 2 Then
                    correct_account = prop
                    ' correct_account is an Integer, so the string id is converted and compared as
                    ' a number: "5" matches 5.
                    If correct_account = search_id Then
                        ComboBox2.Items.Add(New MyListItem(connection_opportunity_name, connection_opportunity_id))
                    End If
                End If
                counter_insert = counter_insert + 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sends the chosen client, opportunity and categories for the item in the active window. An
    ''' existing conversation with the same subject is relinked; otherwise a new one is created with
    ''' the item's body and attachments.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Without a connection nothing is validated or sent; only the retry message at the end is
        ' shown.
        Dim connected = ThisAddIn.CheckForInternetConnection()
        If connected = True Then
            ' Client and opportunity must both have text, while the category boxes may stay empty.
            If ComboBox1.Text = "" And ComboBox2.Text = "" Then
                MsgBox("Following category fields are mandatory" + vbCrLf + "1. Client" + vbCrLf + "2. Opportunity")
            ElseIf ComboBox1.Text = "" Then
                MsgBox("Following category field(s) are mandatory" + vbCrLf + "1. Client")
            ElseIf ComboBox2.Text = "" Then
                MsgBox("Following category field(s) are mandatory" + vbCrLf + "2. Opportunity")
            Else
                Dim oApp As Outlook.Application
                oApp = New Outlook.Application
                Dim oNS As Outlook.NameSpace = oApp.Session

                Dim id
                Dim subject
                Dim entryid
                Dim body
                Dim OutlookItem
                ' The item comes from the active window, not from this region: an open inspector's
                ' current item, or the first item selected in the explorer, since Selection is
                ' 1-based. With any other active window nothing is sent.
                If TypeName(oApp.ActiveWindow) = "Inspector" Or TypeName(oApp.ActiveWindow) = "Explorer" Then
                    If TypeName(oApp.ActiveWindow()) = "Inspector" Then
                        OutlookItem = oApp.ActiveInspector().CurrentItem
                    Else
                        OutlookItem = oApp.ActiveExplorer.Selection(1)
                    End If


                    subject = OutlookItem.Subject
                    entryid = OutlookItem.EntryID
                    body = OutlookItem.Body

                    ' This is the same "RE" handling as when showing, so a reply is matched to the
                    ' conversation of its original subject.
                    Dim result = subject.Split(": ")
                    If result(0) = "RE" Then
                        subject = result(1)
                        subject = Trim(subject)
                        id = get_comment_id(body)
                    Else
                        id = result(0)

                    End If

                    Dim session_id = GlobalVariables.session_id
                    Dim token = GlobalVariables.token


                    ' This is the same subject search as DisplayInfo but with a page of up to 100
                    ' items; only the first hit decides between update and create.
                    Dim postData = "data[search][modelClassName]=Conversation&data[search][searchAttributeData]" +
                "[clauses][1][attributeName]=subject&data[search][searchAttributeData][clauses][1][opera" +
                "torType]=equals&data[search][searchAttributeData][clauses][1][value]=" & FormValue(subject) &
                "&data[search][searchAttributeData][structure]=1&data[pagination][page]=1&data[paginatio" +
                "n][pageSize]=100"

                    Dim header As New WebHeaderCollection
                    header.Clear()
                    header.Add("ZURMO_SESSION_ID: " & session_id)
                    header.Add("ZURMO_TOKEN: " & token)
                    header.Add("ZURMO_API_REQUEST_TYPE: REST")
                    Dim sUrl_search As String = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/search/filter/"

                    Dim request = DirectCast(HttpWebRequest.Create(sUrl_search), HttpWebRequest)
                    request.Headers = header
                    request.Method = "POST"
                    request.Accept = "application/json"
                    Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(postData)
                    request.ContentType = "application/x-www-form-urlencoded"
                    request.ContentLength = byteData.Length

                    Dim postStream As Stream = request.GetRequestStream()
                    postStream.Write(byteData, 0, byteData.Length)
                    postStream.Close()

                    Dim response = request.GetResponse()
                    postStream = response.GetResponseStream()

                    Dim reader As StreamReader = New StreamReader(postStream)
                    Dim readToEnd As String = reader.ReadToEnd()
                    response.Close()

                    Dim resp As Object = JsonConvert.DeserializeObject(readToEnd)
                    Dim counter As Object = resp("data")("totalCount")
                    Dim account_name As String = ComboBox1.Text
                    Dim opportunity_name As String = ComboBox2.Text
                    Dim pipelineStorage As String = ComboBox3.Text
                    Dim salesTerritory As String = ComboBox4.Text
                    Dim timeframe As String = ComboBox5.Text
                    ' These are the ids held by the selected MyListItems; they go into the bodies
                    ' unescaped, while the category texts pass through FormValue.
                    Dim account_id = ComboBox1.SelectedItem.Value
                    Dim opportunity_id = ComboBox2.SelectedItem.Value
                    Dim sUrl_conversation As String = ""
                    Dim postData_conversation As String = ""
                    Dim counter_insert As Integer = 0
                    ' On the update path, two CustomUpdate posts go to the first hit's id: the
                    ' first removes its current Account and Opportunity links, and the second
                    ' writes the category texts and adds the chosen links. Each post waits for its
                    ' response, so the removal completes before the additions are sent.
                    If counter > 0 Then
                        Dim id_delete As Object = resp("data")("items")(0)("id")
                        Dim account_d As Object = get_conversation_account(id_delete)
                        Dim opportunity_d As Object = get_conversation_opportunity(id_delete)

                        ' In the removal body, index 0 is the Account and index 1 the Opportunity;
                        ' the ids come from the existing links read just before.
                        postData_conversation = "data[0][id]=" & id_delete & "&data[0][modelRelations][conversationItem" +
                        "s][0][action]=remove&data[0][modelRelations][conversationItems][0][modelId]=" & account_d &
                        "&data[0][modelRelations][conversationItems][0][modelClassName]=Account&data[0][modelRela" +
                        "tions][conversationItems][1][action]=remove&data[0][modelRelations][conversationItems][" +
                        "1][modelId]=" & opportunity_d & "&data[0][modelRelations][conversationItems][1][modelCla" +
                        "ssName]=Opportunity"
                        sUrl_conversation = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"
                        create_outlook_email_in_mavincrm_as_conversation_delete(session_id, token, postData_conversation, sUrl_conversation, counter_insert)

                        ' The add body uses the same indexing with action add, carrying the newly
                        ' chosen account and opportunity ids plus the three category texts.
                        postData_conversation = "data[0][id]=" & id_delete & "&data[0][pipelineStorage]=" & FormValue(pipelineStorage) & "&data[0][salesTerritory]=" & FormValue(salesTerritory) & "&data[0][timeframe]=" & FormValue(timeframe) &
                        "&data[0][modelRelations][conversationItems][0][action]=add" &
                       "&data[0][modelRelations][conversationItems][0][modelId]=" & account_id &
                       "&data[0][modelRelations][conversationItems][0][modelClassName]=Account" &
                       "&data[0][modelRelations][conversationItems][1][action]=add" &
                       "&data[0][modelRelations][conversationItems][1][modelId]=" & opportunity_id &
                       "&data[0][modelRelations][conversationItems][1][modelClassName]=Opportunity"
                        sUrl_conversation = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"

                        create_outlook_email_in_mavincrm_as_conversation_with_attachment(session_id, token, postData_conversation, sUrl_conversation, counter_insert)

                    Else
                        ' On the create path, CustomPost sends the subject, the body as
                        ' description, the categories and both links; the reply's data.id becomes
                        ' the target for the file links below.
                        sUrl_conversation = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomPost/"
                        postData_conversation = "data[0][subject]=" & FormValue(subject) & "&data[0][description]=" & FormValue(body) & "&data[0][pipelineStorage]=" & FormValue(pipelineStorage) & "&data[0][salesTerritory]=" & FormValue(salesTerritory) & "&data[0][timeframe]=" & FormValue(timeframe) &
                        "&data[0][modelRelations][conversationItems][0][action]=add" &
                       "&data[0][modelRelations][conversationItems][0][modelId]=" & account_id &
                       "&data[0][modelRelations][conversationItems][0][modelClassName]=Account" &
                       "&data[0][modelRelations][conversationItems][1][action]=add" &
                       "&data[0][modelRelations][conversationItems][1][modelId]=" & opportunity_id &
                       "&data[0][modelRelations][conversationItems][1][modelClassName]=Opportunity"

                        Dim inserted_id = create_outlook_email_in_mavincrm_as_conversation_new(session_id, token, postData_conversation, sUrl_conversation, counter_insert)

                        ' Each attachment is saved to a fixed local folder, created if absent, and
                        ' uploaded with form_upload_crm. The returned file id is then linked to
                        ' the new conversation as a FileModel in its own CustomUpdate post.
                        For Each attachment As Outlook.Attachment In OutlookItem.Attachments
                            Dim toSavePath As String = "C:\Mavincrm_outlook_attachments"
                            If Directory.Exists(toSavePath) = False Then
                                Directory.CreateDirectory(toSavePath)
                            End If
                            Dim fname As String = attachment.FileName
                            ' Spaces are removed from the saved name, so "Q3 Report.pdf" is saved
                            ' and uploaded as "Q3Report.pdf".
                            fname = fname.Replace(" ", "")
                            attachment.SaveAsFile(toSavePath & "\" & fname)
                            Dim attachmentname As String = attachment.DisplayName

                            Dim fileid = ThisAddIn.form_upload_crm(toSavePath, fname)

                            sUrl_conversation = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"
                            postData_conversation = "data[0][id]=" & inserted_id & "&data[0][modelRelations]" +
                        "[files][0][action]=add&data[0][modelRelations][files][0][modelId]=" & fileid &
                        "&data[0][modelRelations][files][0][modelClassName]=FileModel"


                            create_outlook_email_in_mavincrm_as_conversation_with_attachment(session_id, token, postData_conversation, sUrl_conversation, counter_insert)

                        Next
                        ' The closing post below goes to the new conversation itself, so it neither
                        ' creates it again nor links its last file twice.
                        sUrl_conversation = My.Settings.ServerUrl & "/app/index.php/api/Conversation/api/CustomUpdate/"
                        postData_conversation = "data[0][id]=" & inserted_id

                    End If
                    ' On the update path this sends the add-links body a second time; on the
                    ' create path it posts only the new id. Either way it shows the "Conversation
                    ' updated" message.
                    create_outlook_email_in_mavincrm_as_conversation(session_id, token, postData_conversation, sUrl_conversation, counter_insert)
                End If
                OutlookItem = Nothing

                ' Only an inspector is closed; an explorer window and its selection stay as they
                ' were.
                If TypeName(oApp.ActiveWindow) = "Inspector" Then
                    oApp.ActiveWindow().Close(False)
                End If

            End If
        Else
            MsgBox("Please check your network connection & Try Again")
        End If
    End Sub

    ''' <summary>
    ''' The session and token arguments are overwritten with the global values, so callers' values
    ''' have no effect. Returns an empty string; the response is closed unread.
    ''' </summary>
    Public Shared Function create_outlook_email_in_mavincrm_as_conversation(ByVal session_id As String, ByVal token As String, ByVal postData_create As String, ByVal sUrl_create As String, ByVal counter_insert As String)

        session_id = GlobalVariables.session_id
        token = GlobalVariables.token

        Dim header As New WebHeaderCollection
        header.Clear()
        header.Add("ZURMO_SESSION_ID: " & session_id)
        header.Add("ZURMO_TOKEN: " & token)
        header.Add("ZURMO_API_REQUEST_TYPE: REST")

        Dim requestcampaign = DirectCast(HttpWebRequest.Create(sUrl_create), HttpWebRequest)
        requestcampaign.Headers = header
        requestcampaign.Method = "POST"
        requestcampaign.Accept = "application/json"
        Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(postData_create)
        requestcampaign.ContentType = "application/x-www-form-urlencoded"
        requestcampaign.ContentLength = byteData.Length
        Dim postStreamcampaign As Stream = requestcampaign.GetRequestStream()
        postStreamcampaign.Write(byteData, 0, byteData.Length)
        postStreamcampaign.Close()
        ' Closing the response releases the connection before the message box blocks the handler.
        requestcampaign.GetResponse().Close()
        MsgBox("Conversation updated")
        Return ""
    End Function

    ''' <summary>
    ''' Posts a create request and returns the new record's id from data.id in the JSON reply; the
    ''' caller links attachments to that id. It ignores its session, token and counter arguments and
    ''' uses the global session and token instead.
    ''' </summary>
    Public Shared Function create_outlook_email_in_mavincrm_as_conversation_new(ByVal session_id As String, ByVal token As String, ByVal postData_create As String, ByVal sUrl_create As String, ByVal counter_insert As String)

        session_id = GlobalVariables.session_id
        token = GlobalVariables.token

        Dim header As New WebHeaderCollection
        header.Clear()
        header.Add("ZURMO_SESSION_ID: " & session_id)
        header.Add("ZURMO_TOKEN: " & token)
        header.Add("ZURMO_API_REQUEST_TYPE: REST")

        Dim requestcampaign = DirectCast(HttpWebRequest.Create(sUrl_create), HttpWebRequest)
        requestcampaign.Headers = header
        requestcampaign.Method = "POST"
        requestcampaign.Accept = "application/json"
        Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(postData_create)
        requestcampaign.ContentType = "application/x-www-form-urlencoded"
        requestcampaign.ContentLength = byteData.Length
        Dim postStreamcampaign As Stream = requestcampaign.GetRequestStream()
        postStreamcampaign.Write(byteData, 0, byteData.Length)
        postStreamcampaign.Close()
        Dim ro = requestcampaign.GetResponse()
        postStreamcampaign = ro.GetResponseStream()
        Dim readercampaign As StreamReader = New StreamReader(postStreamcampaign)
        Dim readToEndcampaign As String = readercampaign.ReadToEnd()

        Dim inserted_id = ""
        Dim respcampaign As Object = JsonConvert.DeserializeObject(readToEndcampaign)
        inserted_id = respcampaign("data")("id")
        ' The reader, stream and response are closed after parsing, so the connection is released
        ' before the attachment posts start.
        readercampaign.Close()
        postStreamcampaign.Close()
        ro.Close()
        Return inserted_id

    End Function
    ''' <summary>
    ''' Posts a body and closes the response without reading it; Button1_Click uses it for the
    ''' link-removal post.
    ''' </summary>
    Public Shared Sub create_outlook_email_in_mavincrm_as_conversation_delete(ByVal session_id As String, ByVal token As String, ByVal postData_create As String, ByVal sUrl_create As String, ByVal counter_insert As String)

        session_id = GlobalVariables.session_id
        token = GlobalVariables.token

        Dim header As New WebHeaderCollection
        header.Clear()
        header.Add("ZURMO_SESSION_ID: " & session_id)
        header.Add("ZURMO_TOKEN: " & token)
        header.Add("ZURMO_API_REQUEST_TYPE: REST")

        Dim requestcampaign = DirectCast(HttpWebRequest.Create(sUrl_create), HttpWebRequest)
        requestcampaign.Headers = header
        requestcampaign.Method = "POST"
        requestcampaign.Accept = "application/json"
        Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(postData_create)
        requestcampaign.ContentType = "application/x-www-form-urlencoded"
        requestcampaign.ContentLength = byteData.Length
        Dim postStreamcampaign As Stream = requestcampaign.GetRequestStream()
        postStreamcampaign.Write(byteData, 0, byteData.Length)
        postStreamcampaign.Close()
        Dim ro = requestcampaign.GetResponse()
        postStreamcampaign = ro.GetResponseStream()
        Dim readercampaign As StreamReader = New StreamReader(postStreamcampaign)
        ro.Close()

    End Sub

    ''' <summary>
    ''' Posts a body and reads the whole reply before closing, without using it; it serves both the
    ''' add-links update and each attachment's file link.
    ''' </summary>
    Public Shared Sub create_outlook_email_in_mavincrm_as_conversation_with_attachment(ByVal session_id As String, ByVal token As String, ByVal postData_create As String, ByVal sUrl_create As String, ByVal counter_insert As String)
        session_id = GlobalVariables.session_id
        token = GlobalVariables.token

        Dim header As New WebHeaderCollection
        header.Clear()
        header.Add("ZURMO_SESSION_ID: " & session_id)
        header.Add("ZURMO_TOKEN: " & token)
        header.Add("ZURMO_API_REQUEST_TYPE: REST")

        Dim requestcampaign = DirectCast(HttpWebRequest.Create(sUrl_create), HttpWebRequest)
        requestcampaign.Headers = header
        requestcampaign.Method = "POST"
        requestcampaign.Accept = "application/json"
        Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(postData_create)
        requestcampaign.ContentType = "application/x-www-form-urlencoded"
        requestcampaign.ContentLength = byteData.Length
        Dim postStreamcampaign As Stream = requestcampaign.GetRequestStream()
        postStreamcampaign.Write(byteData, 0, byteData.Length)
        postStreamcampaign.Close()
        Dim ro = requestcampaign.GetResponse()
        postStreamcampaign = ro.GetResponseStream()
        Dim readercampaign As StreamReader = New StreamReader(postStreamcampaign)
        Dim readToEndcampaign As String = readercampaign.ReadToEnd()

        readercampaign.Close()
        postStreamcampaign.Close()
        ro.Close()
    End Sub

    ''' <summary>
    ''' Percent-encodes a value for the form bodies so that characters such as "&amp;", "=" and
    ''' spaces cannot split or end a field: "A&amp;B" becomes "A%26B". Nothing becomes an empty
    ''' string, and an empty string skips the loop and also returns empty.
    ''' </summary>
    Private Shared Function FormValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        Dim pos As Integer = 0
        While pos < value.Length
            ' Escaping runs in pieces of at most 30000 characters, and joining the escaped pieces
            ' gives the same text as escaping the whole string at once.
            Dim len As Integer = Math.Min(30000, value.Length - pos)
            ' A piece never ends on a high surrogate when more text follows, so a surrogate pair
            ' is escaped together as one UTF-8 character. For example, 30001 characters with a
            ' high surrogate at index 29999 give a first piece of 29999 characters and a second of
            ' 2.
            If pos + len < value.Length AndAlso Char.IsHighSurrogate(value(pos + len - 1)) Then len -= 1
            sb.Append(Uri.EscapeDataString(value.Substring(pos, len)))
            pos += len
        End While
        Return sb.ToString()
    End Function

    Private Sub ComboBox3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox3.SelectedIndexChanged
        ' When sending, the category is read from ComboBox3.Text in Button1_Click, not from this
        ' handler.
        Dim ColorItem As MyListItem = DirectCast(ComboBox3.SelectedItem, MyListItem)
    End Sub

    Private Sub Label8_Click(sender As Object, e As EventArgs) Handles Label8.Click

    End Sub

    Private Sub Label9_Click(sender As Object, e As EventArgs) Handles Label9.Click

    End Sub

    ''' <summary>
    ''' Pairs a display text with a value for the combo boxes, so a box can show names while
    ''' handlers read ids or category strings through Value.
    ''' </summary>
    Public Class MyListItem
        Private mText As String
        Private mValue As String

        ''' <summary>
        ''' Both values are stored as given; integer ids passed in, such as opportunity ids, become
        ''' strings.
        ''' </summary>
        Public Sub New(ByVal pText As String, ByVal pValue As String)
            mText = pText
            mValue = pValue
        End Sub

        Public ReadOnly Property Text() As String
            Get
                Return mText
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return mValue
            End Get
        End Property

        ''' <summary>
        ''' A ComboBox shows each item by its ToString, and after a choice ComboBox.Text is this
        ''' text, so Button1_Click reads names from Text and ids from Value.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return mText
        End Function
    End Class
End Class
