Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports OutlookAddIn2
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class MailTests

    ''' <summary>
    ''' A fresh GUID text per test-class instance. Its UTF-8 bytes, Base64-encoded, are the data of
    ''' every attachment LoadWithMail writes, so decoding any file or attachment read back and
    ''' comparing it with this value proves the bytes came from this test's mail.
    ''' </summary>
    Private ReadOnly offer As String = "Offer " & Guid.NewGuid().ToString()

    ''' <summary>
    ''' The add-in started over a store holding one mail in the folder (Drafts: being written; Inbox:
    ''' received), with its attachments ("file|display name;..." of the offer), to a CRM user and a CRM
    ''' contact, copied to a stranger.
    ''' </summary>
    Private Function LoadWithMail(ByVal folder As String, ByVal subject As String, Optional ByVal attachments As String = "Offer.txt|Offer.txt") As ThisAddIn
        ' Each call writes its own store under a new GUID name in the temp folder, so every load
        ' in a test gets a separate file.
        Dim storePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".json")
        ' The store text uses unquoted keys and single-quoted strings, with folder and subject
        ' placed between the quotes as given, so neither may contain a single quote. Sent is true
        ' only for Inbox, and recipient Types 1 and 2 are Outlook's To and CC. The attachments
        ' text is split on semicolons, empty parts dropped, then each part on the bar into
        ' FileName and DisplayName: "Offer.txt|Offer.txt;Terms.txt|Terms and conditions" gives two
        ' entries, "" gives an empty list, and a part without a bar throws.
        File.WriteAllText(storePath, "{Folders: {'" & folder & "': [{Type: 'MailItem', Subject: '" & subject & "', Body: 'Dear all, the offer is attached.', " &
            "Sent: " & (folder = "Inbox").ToString().ToLower() & ", SenderEmailAddress: 'john.smith@acme.example.com', SenderEmailType: 'SMTP', " &
            "Recipients: [{Name: 'Sam Super', Address: 'super@example.com', Type: 1}, {Name: 'John Smith', Address: 'john.smith@acme.example.com', Type: 1}, " &
            "{Name: 'stranger@example.net', Address: 'stranger@example.net', Type: 2}], " &
            "Attachments: [" & String.Join(", ", attachments.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(a) "{FileName: '" & a.Split("|"c)(0) & "', DisplayName: '" & a.Split("|"c)(1) & "', " &
            "Data: '" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(offer)) & "'}")) & "]}]}}")
        Dim addIn As ThisAddIn = Load(storePath)
        ' Clearing what start-up recorded means each later Assert.Empty(Host.Host.Errors) only
        ' covers the steps the test takes after loading.
        Host.Host.Errors.Clear()
        Return addIn
    End Function

    Private Function Folder(ByVal name As String) As List(Of Outlook.MailItem)
        ' A new Application is asked on every call, so the list reflects the store after the last
        ' action, such as a copy just put in Sent Items; Cast throws if the folder holds anything
        ' but mail.
        Return New Outlook.Application().Session.Folders(name).Items.Cast(Of Outlook.MailItem)().ToList()
    End Function

    ''' <summary>The folder's first mail opened in the host's inspector window, shown; its form region.</summary>
    Private Function Open(ByVal addIn As ThisAddIn, ByVal folderName As String, ByRef region As FormRegion3) As Form
        ' Index 0 throws when the folder is empty; CObj binds the call to the Object overload
        ' below rather than this String one.
        Return Open(addIn, CObj(Folder(folderName)(0)), region)
    End Function

    ''' <summary>The item opened in the host's inspector window, shown; its form region.</summary>
    Private Function Open(ByVal addIn As ThisAddIn, ByVal item As Object, ByRef region As FormRegion3) As Form
        Dim window As Form = Host.Host.OpenInspector(addIn, item)
        ' Shown before anything else, since PerformClick only clicks a control that can be
        ' selected, which a hidden form's buttons cannot be.
        window.Show()
        ' Single fails the test unless the window holds exactly one FormRegion3 among its direct
        ' controls; the region reaches the caller through the ByRef parameter alongside the
        ' returned window.
        region = window.Controls.OfType(Of FormRegion3)().Single()
        Return window
    End Function

    ''' <summary>"Send and Add to Calnobex CRM" in the window's ribbon.</summary>
    Private Function SendButton(ByVal window As Form) As Button
        ' Single on both levels: the window must hold one FlowLayoutPanel, and that panel exactly
        ' one Button.
        Return window.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single()
    End Function

    ''' <summary>Ticks the region's box and picks the client and the opportunity.</summary>
    Private Sub Pick(ByVal region As FormRegion3, ByVal client As String, ByVal opportunity As String)
        ' Ticked first, because the region keeps its boxes disabled until this box is ticked.
        Find(Of CheckBox)(region, "CheckBox1").Checked = True
        Dim clients As ComboBox = Find(Of ComboBox)(region, "ComboBox1")
        ' FindStringExact gives -1 for a name that is not listed, and index -1 leaves the box
        ' without a selection instead of throwing.
        clients.SelectedIndex = clients.FindStringExact(client)
        ' Set after the client, since picking a client refills this list with that client's
        ' opportunities only.
        Dim opportunities As ComboBox = Find(Of ComboBox)(region, "ComboBox2")
        opportunities.SelectedIndex = opportunities.FindStringExact(opportunity)
    End Sub

    Private Function Links(ByVal conversation As JToken) As String()
        ' Each linked record becomes "class id" in the CRM's order; an Account with modelId 3
        ' gives "Account 3".
        Return conversation("conversationItems").Select(Function(l) CStr(l("modelClassName")) & " " & CStr(l("modelId"))).ToArray()
    End Function

    Private Function FileContents(ByVal crm As Crm, ByVal conversation As JToken) As String()
        ' Each file entry's modelId is looked up in the files collection, which must hold exactly
        ' one record of that id; its Base64 content is decoded as UTF-8 so it compares directly
        ' with offer.
        Return conversation("files").Select(Function(l) Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(crm.Records("files", "id", CStr(l("modelId"))).Single()("content"))))).ToArray()
    End Function

    <Fact>
    Public Sub SendArchivesTheMailCreatesTheConversationAndClosesTheWindow()
        Using crm As New Crm()
            SignIn(crm)
            Dim addIn As ThisAddIn = LoadWithMail("Drafts", "Globex rollout offer")
            Dim region As FormRegion3 = Nothing
            Dim window As Form = Open(addIn, "Drafts", region)
            Pick(region, "Globex Ltd", "Globex CRM rollout")
            Dim send As Button = SendButton(window)
            ' The click must produce exactly this one message and no other.
            Assert.Equal({"Conversation Created or updated"}, Answer(AddressOf send.PerformClick))
            Assert.Empty(Host.Host.Errors)
            ' A successful send closes and disposes the window.
            Assert.True(window.IsDisposed)
            Dim message As JToken = crm.Records("emailMessages", "subject", "Globex rollout offer").Single()
            ' To lists both Type 1 recipients in store order; the Type 2 recipient is checked
            ' separately as CC.
            Assert.Equal({"super@example.com", "john.smith@acme.example.com"}, message("recipients")("to").Select(Function(r) CStr(r("email"))))
            Assert.Equal("stranger@example.net", CStr(message("recipients")("cc").Single()("email")))
            ' sentFrom is expected to be the CRM user's address, not the SenderEmailAddress
            ' written into the store.
            Assert.Equal("super@example.com", CStr(message("sentFrom")("email")))
            ' The single attachment's Base64 data decodes to offer, so the file's bytes reached
            ' the CRM unchanged.
            Assert.Equal(offer, Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(message("attachments").Single()("attachment")))))
            Dim conversation As JToken = crm.Records("conversations", "subject", "Globex rollout offer").Single()
            ' The picked client and opportunity become the conversation's two links, client first.
            Assert.Equal({"Account 3", "Opportunity 6"}, Links(conversation))
            Assert.Equal({"1"}, conversation("participants").Select(Function(p) CStr(p)))
            ' A recipient known to the CRM appears as first name, last name and contact id joined
            ' by asterisks, and an unknown address appears as itself. Entries are joined by a
            ' semicolon, and the CRM user among the To recipients is not listed.
            Assert.Equal("John*Smith*7;stranger@example.net", CStr(conversation("contacted")))
            ' The conversation also carries the attachment as exactly one file record holding
            ' offer.
            Assert.Equal({offer}, FileContents(crm, conversation))
            Dim copy As Outlook.MailItem = Folder("Sent Items").Single()
            ' Sent Items gets exactly one copy with the same subject, tagged with the sync
            ' category.
            Assert.Equal({"Globex rollout offer", "Sync To Mavincrm"}, {copy.Subject, copy.Categories})
            ' The copy keeps the attachment's file name.
            Assert.Equal("Offer.txt", copy.Attachments.Cast(Of Outlook.Attachment)().Single().FileName)
        End Using
    End Sub

    <Fact>
    Public Sub SendMailCopiesEachAttachmentUnderItsOwnNameAndSendsNothingWithoutAnOpenMail()
        Using crm As New Crm()
            SignIn(crm)
            ' Two attachments, the second with a display name that differs from its file name.
            Dim addIn As ThisAddIn = LoadWithMail("Drafts", "Globex rollout offer", "Offer.txt|Offer.txt;Terms.txt|Terms and conditions")
            ' No inspector is open yet, so this call must leave Sent Items empty.
            ThisAddIn.SendMail()
            Assert.Empty(Folder("Sent Items"))
            Dim region As FormRegion3 = Nothing
            Dim window As Form = Open(addIn, "Drafts", region)
            ' With a mail now open, SendMail is called directly, without ticking or picking
            ' anything in the region.
            ThisAddIn.SendMail()
            ' The copy keeps each attachment's DisplayName, in order, rather than only its file
            ' name.
            Assert.Equal({"Offer.txt", "Terms and conditions"}, Folder("Sent Items").Single().Attachments.Cast(Of Outlook.Attachment)().Select(Function(a) a.DisplayName))
            window.Close()
        End Using
    End Sub

    <Fact>
    Public Sub StoredSubjectRelinksTheConversationAndAReplyAddsTheComment()
        Using crm As New Crm()
            SignIn(crm)
            ' Each entry is "subject|client|opportunity"; the second subject is the first with
            ' "RE: " ahead of it and picks another client.
            For Each mail In {"Website relaunch offer|Globex Ltd|Globex CRM rollout", "RE: Website relaunch offer|Acme Corporation|Acme support contract"}
                Dim choice As String() = mail.Split("|"c)
                Dim region As FormRegion3 = Nothing
                ' Every pass starts a fresh add-in over its own store, so only the CRM carries
                ' state from the first send to the reply.
                Dim window As Form = Open(LoadWithMail("Drafts", choice(0)), "Drafts", region)
                Pick(region, choice(1), choice(2))
                Dim send As Button = SendButton(window)
                Assert.Equal({"Conversation Created or updated"}, Answer(AddressOf send.PerformClick))
                Assert.Empty(Host.Host.Errors)
            Next
            ' Conversation 14 is the CRM's record for this subject; both sends attach their file
            ' to it, as the two offers below show.
            Dim conversation As JToken = crm.Records("conversations", "id", "14").Single()
            ' It holds the links of the reply's pick, so the later send replaced those of the
            ' earlier one.
            Assert.Equal({"Account 2", "Opportunity 5"}, Links(conversation))
            ' The reply adds exactly one comment, whose description is the mail body.
            Dim comment As JToken = crm.Records("comments", "id", CStr(conversation("comments").Single()("modelId"))).Single()
            Assert.Equal("Dear all, the offer is attached.", CStr(comment("description")))
            Assert.Equal({offer, offer}, FileContents(crm, conversation))
        End Using
    End Sub

    <Fact>
    Public Sub TickedBoxWithoutClientShowsTheMandatoryFieldsAndSendsNothing()
        Using crm As New Crm()
            SignIn(crm)
            Dim addIn As ThisAddIn = LoadWithMail("Drafts", "Globex rollout offer")
            Dim region As FormRegion3 = Nothing
            Dim window As Form = Open(addIn, "Drafts", region)
            ' Only the box is ticked; no client or opportunity is picked.
            Find(Of CheckBox)(region, "CheckBox1").Checked = True
            Dim send As Button = SendButton(window)
            ' The single message lists both missing fields, numbered and on separate lines.
            Assert.Equal({"Following category fields are mandatory" & vbCrLf & "1. Client" & vbCrLf & "2. Opportunity"}, Answer(AddressOf send.PerformClick))
            Assert.Empty(Folder("Sent Items"))
            ' Nothing reaches the CRM either, and the window stays open afterwards.
            Assert.Empty(crm.Data()("emailMessages"))
            Assert.False(window.IsDisposed)
            window.Close()
        End Using
    End Sub

    <Fact>
    Public Sub RegionPreselectsTheStoredConversationAndListsThePickedClientsOpportunities()
        Using crm As New Crm()
            SignIn(crm)
            ' An Inbox mail whose subject matches a conversation the CRM already holds.
            Dim addIn As ThisAddIn = LoadWithMail("Inbox", "Website relaunch offer")
            Dim region As FormRegion3 = Nothing
            Dim window As Form = Open(addIn, "Inbox", region)
            Assert.Empty(Host.Host.Errors)
            ' Label9 shows the mail's LastModificationTime through CStr, so both sides use the
            ' current culture's format.
            Assert.Equal(CStr(Folder("Inbox")(0).LastModificationTime), Find(Of Label)(region, "Label9").Text)
            Dim boxes = {1, 2, 3, 4, 5}.Select(Function(n) Find(Of ComboBox)(region, "ComboBox" & n)).ToArray()
            ' All five boxes are filled from the stored conversation before anything is touched.
            Assert.Equal({"Acme Corporation", "Acme website relaunch", "Proposal", "Europe/Middle East", "3-6 months"}, boxes.Select(Function(b) b.Text))
            ' They stay disabled while the box is unticked.
            Assert.All(boxes, Sub(b) Assert.False(b.Enabled))
            Find(Of CheckBox)(region, "CheckBox1").Checked = True
            Assert.True(boxes(0).Enabled)
            ' Picking another client replaces the opportunity list with that client's
            ' opportunities only.
            boxes(0).SelectedIndex = boxes(0).FindStringExact("Globex Ltd")
            Assert.Equal({"Globex CRM rollout"}, boxes(1).Items.Cast(Of Object)().Select(Function(o) o.ToString()))
            window.Close()
            ' A task opened next shows nothing of the mail before it.
            Dim task As Outlook.TaskItem = New Outlook.Application().CreateItem(Outlook.OlItemType.olTaskItem)
            task.Subject = "Call John"
            task.Save()
            window = Open(addIn, task, region)
            Assert.Equal({"", ""}, {Find(Of Label)(region, "Label9").Text, Find(Of ComboBox)(region, "ComboBox1").Text})
            window.Close()
        End Using
    End Sub

    <Fact>
    Public Sub StoredConversationOfAClientWithNoOpportunityOpensAndUploads()
        ' The hook adds account 50, which has no opportunity, and makes it the only link of the
        ' first stored conversation (checked below as id 14).
        Using crm As New Crm(Sub(data)
                                 data("accounts").Last.AddAfterSelf(New JObject(New JProperty("id", "50"), New JProperty("name", "Lonely Ltd")))
                                 data("conversations")(0)("conversationItems") = New JArray(New JObject(New JProperty("modelClassName", "Account"), New JProperty("modelId", "50")))
                             End Sub)
            SignIn(crm)
            Dim region As FormRegion3 = Nothing
            Dim window As Form = Open(LoadWithMail("Inbox", "Website relaunch offer"), "Inbox", region)
            Assert.Empty(Host.Host.Errors)
            ' The client box shows that account and the opportunity box stays empty, with no error
            ' recorded.
            Assert.Equal({"Lonely Ltd", ""}, {Find(Of ComboBox)(region, "ComboBox1").Text, Find(Of ComboBox)(region, "ComboBox2").Text})
            Pick(region, "Globex Ltd", "Globex CRM rollout")
            Dim upload As Button = Find(Of Button)(region, "Button1")
            ' Button1 answers with one message and relinks that same conversation to the new pick.
            Assert.Equal({"Conversation updated"}, Answer(AddressOf upload.PerformClick))
            Assert.Empty(Host.Host.Errors)
            Assert.Equal({"Account 3", "Opportunity 6"}, Links(crm.Records("conversations", "id", "14").Single()))
        End Using
    End Sub

    <Fact>
    Public Sub UploadCreatesTheConversationWithTheFileAndRelinksAnExistingOne()
        Using crm As New Crm()
            SignIn(crm)
            Dim addIn As ThisAddIn = LoadWithMail("Inbox", "Globex rollout offer")
            Dim region As FormRegion3 = Nothing
            Dim window As Form = Open(addIn, "Inbox", region)
            Pick(region, "Globex Ltd", "Globex CRM rollout")
            ' Button1 in the region uploads the mail without sending it.
            Dim upload As Button = Find(Of Button)(region, "Button1")
            Assert.Equal({"Conversation updated"}, Answer(AddressOf upload.PerformClick))
            Assert.Empty(Host.Host.Errors)
            ' The upload also closes the window.
            Assert.True(window.IsDisposed)
            ' No conversation had this subject before, so exactly one is created, linked to the
            ' pick and given the file.
            Dim conversation As JToken = crm.Records("conversations", "subject", "Globex rollout offer").Single()
            Assert.Equal({"Account 3", "Opportunity 6"}, Links(conversation))
            Assert.Equal({offer}, FileContents(crm, conversation))

            ' A second add-in over a new store, this time with the subject of the stored
            ' conversation 14.
            addIn = LoadWithMail("Inbox", "Website relaunch offer")
            window = Open(addIn, "Inbox", region)
            Pick(region, "Globex Ltd", "Globex CRM rollout")
            upload = Find(Of Button)(region, "Button1")
            Assert.Equal({"Conversation updated"}, Answer(AddressOf upload.PerformClick))
            Assert.Empty(Host.Host.Errors)
            ' Uploading relinks conversation 14 rather than creating another.
            Assert.Equal({"Account 3", "Opportunity 6"}, Links(crm.Records("conversations", "id", "14").Single()))

            ' An empty attachments text gives a mail with no attachments; the upload still creates
            ' exactly one conversation.
            window = Open(LoadWithMail("Inbox", "Globex kickoff", ""), "Inbox", region)
            Pick(region, "Globex Ltd", "Globex CRM rollout")
            upload = Find(Of Button)(region, "Button1")
            Assert.Equal({"Conversation updated"}, Answer(AddressOf upload.PerformClick))
            Assert.Single(crm.Records("conversations", "subject", "Globex kickoff"))
            ' Every request closed what it opened: the server still answers.
            Assert.True(ThisAddIn.CheckForInternetConnection())
        End Using
    End Sub
    <Fact>
    Public Sub SecurableIdsOfAnAccountAndAnOpportunity()
        Using crm As New Crm()
            SignIn(crm)
            ' The lookups below run after the add-in has been loaded over a new store.
            Load(NewStore())
            ' Account 2 gives "102" and opportunity 6 gives "106", while id 99 gives Nothing
            ' rather than an error.
            Assert.Equal("102", GlobalVariables.get_mavincrm_account_securable_id(2))
            Assert.Equal("106", GlobalVariables.get_mavincrm_oppertunity_securable_id(6))
            Assert.Null(GlobalVariables.get_mavincrm_account_securable_id(99))
        End Using
    End Sub

    <Fact>
    Public Sub RibbonShowsTheMailsSubjectAndEntryIdAndGivesTheSelectionsSender()
        Using crm As New Crm()
            SignIn(crm)
            Dim addIn As ThisAddIn = LoadWithMail("Inbox", "Globex rollout offer")
            Dim region As FormRegion3 = Nothing
            Dim window As Form = Open(addIn, "Inbox", region)
            ' CreateRibbonObjects must yield exactly one Ribbon1.
            Dim ribbon As Ribbon1 = addIn.CreateRibbonObjects().OfType(Of Ribbon1)().Single()
            ' test123 answers one message built from 1, the open mail's subject and its EntryID as
            ' read back from the store.
            Assert.Equal({"1: Globex rollout offer - " & Folder("Inbox")(0).EntryID}, Answer(AddressOf ribbon.test123))
            ' GetCurrentItem gives the sender address of the mail, not the address of a recipient.
            Assert.Equal("john.smith@acme.example.com", ribbon.GetCurrentItem())
            window.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ButtonsWithTheServerUnreachableAskToRetryAndSendNothing()
        Using crm As New Crm()
            SignIn(crm)
            Dim region As FormRegion3 = Nothing
            Dim window As Form = Open(LoadWithMail("Drafts", "Globex rollout offer"), "Drafts", region)
            Pick(region, "Globex Ltd", "Globex CRM rollout")
            ' Set after the region was filled and picked from the live server, so only the clicks
            ' meet the unreachable address.
            Settings("ServerUrl") = "http://127.0.0.1:" & Crm.FreePort()
            Dim send As Button = SendButton(window), upload As Button = Find(Of Button)(region, "Button1")
            ' Each click answers with the same retry message, the send first and then the upload.
            Assert.Equal({"Please check your network connection & Try Again", "Please check your network connection & Try Again"}, Answer(Sub()
                                                                                                                                          send.PerformClick()
                                                                                                                                          upload.PerformClick()
                                                                                                                                      End Sub))
            Assert.Empty(Folder("Sent Items"))
            Assert.Empty(crm.Data()("emailMessages"))
            ' Only the conversation the CRM already held remains, so the upload created none.
            Assert.Single(crm.Data()("conversations"))
            ' The window stays open after both failures.
            Assert.False(window.IsDisposed)
            window.Close()
        End Using
    End Sub
End Class
