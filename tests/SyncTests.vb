Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports OutlookAddIn2
Imports Outlook = Microsoft.Office.Interop.Outlook

' The two-way syncs through Form2's buttons: Button2 contacts, Button3 calendar, Button4
' tasks, the box CheckBox1 choosing the category push. The CRM stand-in keeps UTC; the expected
' times follow the clock offset the add-in read at start (My.Settings.addhours).
Public Class SyncTests

    ''' <summary>A running store with these folders (Outlook's names, dates local), e.g. "{Tasks: [...]}".</summary>
    Private Shared Function StoreOf(ByVal folders As String) As String
        ' Each store gets its own GUID-named file in the temp folder.
        Dim storePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".json")
        File.WriteAllText(storePath, "{Folders: " & folders & "}")
        ' Start runs the store before the add-in is loaded over the returned path.
        Outlook.Application.Start(storePath)
        Return storePath
    End Function

    Private Shared Sub Press(ByVal addIn As ThisAddIn, ByVal button As String, Optional ByVal category As Boolean = False)
        addIn.frm2.Show()   ' a button clicks only while it can be selected
        ' Set on every press, False included, so a tick from an earlier press never carries into
        ' the next one.
        Find(Of CheckBox)(addIn.frm2, "CheckBox1").Checked = category
        Dim target As Button = Find(Of Button)(addIn.frm2, button)
        ' A sync press must produce no message at all.
        Assert.Empty(Answer(AddressOf target.PerformClick))
        ' Hidden again, so each Press begins with the form hidden.
        addIn.frm2.Hide()
    End Sub

    Private Shared Function Items(Of T)(ByVal folder As Outlook.OlDefaultFolders) As List(Of T)
        ' OfType skips items of other kinds, such as a distribution list among the contacts or a
        ' meeting request in the calendar, where Cast would throw.
        Return New Outlook.Application().GetNamespace("MAPI").GetDefaultFolder(folder).Items.OfType(Of T)().ToList()
    End Function

    ''' <summary>A local time as the CRM keeps it: moved back by the clock offset.</summary>
    Private Shared Function ServerTime(ByVal local As Date) As String
        ' The offset is subtracted: with addhours 5.5, a local 10:00:00 becomes 04:30:00 of the
        ' same day in the CRM's text form, while a negative offset moves the time forward.
        Return local.AddHours(-CDbl(Settings("addhours"))).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Private Shared Function Field(ByVal record As JToken, ByVal name As String) As String
        ' SelectToken follows dotted paths, so "state.id" reads the id inside the state object.
        Return CStr(record.SelectToken(name))
    End Function

    <Fact>
    Public Sub ContactsPushCreatesNewOnesAndUpdatesOnlyThoseChangedSinceTheLastSync()
        Using crm As New Crm()
            SignIn(crm)
            ' LastSyncTime falls between the contacts' modification times, and only one contact,
            ' later matched as CRM contact 7, changed after it.
            Settings("LastSyncTime") = New Date(2024, 3, 1)
            ' The distribution list is skipped; only ContactItems sync.
            Dim addIn As ThisAddIn = Load(StoreOf("{Contacts: [{Type: 'DistListItem', DLName: 'Team'}," &
                "{Type: 'ContactItem', FirstName: 'Ann', LastName: 'Lee', Email1Address: 'ann@x.org', MobileTelephoneNumber: '+91 98 1234', Body: 'Met in Pune & Mumbai', LastModificationTime: '2024-01-01T00:00:00'}," &
                "{Type: 'ContactItem', FirstName: 'John', LastName: 'Smith', Email1Address: 'john.smith@acme.example.com', JobTitle: 'Head of Purchasing', LastModificationTime: '2025-01-01T00:00:00'}," &
                "{Type: 'ContactItem', FirstName: 'Mary', LastName: 'Jones', Email1Address: 'mary.jones@globex.example.com', JobTitle: 'CEO', LastModificationTime: '2024-01-01T00:00:00'}]}"))
            Press(addIn, "Button2")
            Dim ann As JToken = crm.Records("contacts", "primaryEmail.emailAddress", "ann@x.org").Single()
            ' The contact new to the CRM is created even though it changed before LastSyncTime,
            ' with its mobile number, its body as description, and state id 5.
            Assert.Equal({"Ann", "Lee", "+91 98 1234", "Met in Pune & Mumbai", "5"}, {"firstName", "lastName", "mobilePhone", "description", "state.id"}.Select(Function(f) Field(ann, f)))
            ' Contact 7 matches by address and changed after the last sync, so its job title is
            ' overwritten.
            Assert.Equal("Head of Purchasing", Field(crm.Records("contacts", "id", "7").Single(), "jobTitle"))
            ' Contact 8 also matches by address but changed before the last sync, so the CRM keeps
            ' its own job title.
            Assert.Equal("CTO", Field(crm.Records("contacts", "id", "8").Single(), "jobTitle"))
        End Using
    End Sub

    <Fact>
    Public Sub TickedBoxPushesOnlyTheCategorizedContact()
        Using crm As New Crm()
            SignIn(crm)
            ' With the box ticked only items in the sync category go, and the distribution list is
            ' skipped even though it is categorized.
            Dim addIn As ThisAddIn = Load(StoreOf("{Contacts: [{Type: 'DistListItem', DLName: 'Team', Categories: 'Sync To Mavincrm'}," &
                "{Type: 'ContactItem', FirstName: 'Ann', LastName: 'Lee', Email1Address: 'ann@x.org', MobileTelephoneNumber: '+91 98 1234', Categories: 'Sync To Mavincrm'}," &
                "{Type: 'ContactItem', FirstName: 'Bob', LastName: 'Ng', Email1Address: 'bob@x.org', Categories: 'Personal'}]}"))
            Press(addIn, "Button2", category:=True)
            Assert.Equal("+91 98 1234", Field(crm.Records("contacts", "primaryEmail.emailAddress", "ann@x.org").Single(), "mobilePhone"))
            ' The uncategorized contact never reaches the CRM.
            Assert.Empty(crm.Records("contacts", "primaryEmail.emailAddress", "bob@x.org"))
        End Using
    End Sub

    <Fact>
    Public Sub ContactsPullUpdatesTheContactOfThatAddressAndCreatesTheMissingOnesOnce()
        ' Nora has no e-mail, address or title: the CRM gives those as null.
        Using crm As New Crm(Sub(data) data("contacts").Last.AddAfterSelf(JObject.Parse("{id: '60', firstName: 'Nora', lastName: 'Null', primaryEmail: null, primaryAddress: null, title: null, state: {id: '5'}, modifiedDateTime: '2025-01-01 08:00:00'}")))
            SignIn(crm)
            ' Set far back, so every CRM record counts as changed since the last sync.
            Settings("LastSyncTime") = New Date(2000, 1, 1)
            ' A fresh profile; John is left out of the push (not in the category), so the CRM's older
            ' change to him comes back.
            Dim addIn As ThisAddIn = Load(StoreOf("{Contacts: [{Type: 'ContactItem', FirstName: 'John', LastName: 'Smith', Email1Address: 'john.smith@acme.example.com', MobileTelephoneNumber: 'old'}]}"))
            ' Pressed twice: the second press must find what the first one created instead of
            ' adding it again.
            Press(addIn, "Button2", category:=True)
            Press(addIn, "Button2", category:=True)
            Dim contacts As List(Of Outlook.ContactItem) = Items(Of Outlook.ContactItem)(Outlook.OlDefaultFolders.olFolderContacts)
            ' After both presses the existing contact comes first, then each of the CRM's others
            ' once; the one with a null e-mail gives an empty address.
            Assert.Equal({"john.smith@acme.example.com", "mary.jones@globex.example.com", "peter.brown@example.org", ""}, contacts.Select(Function(c) c.Email1Address))
            ' The null address and title become empty strings locally.
            Assert.Equal({"Nora", "Null", "", ""}, {contacts(3).FirstName, contacts(3).LastName, contacts(3).MailingAddressCity, contacts(3).Title})
            ' The local mobile number is replaced by the CRM's.
            Assert.Equal("+1 555 0101", contacts(0).MobileTelephoneNumber)
            Assert.Equal({"Mary", "Jones", "London", "Ms.", "CTO"}, {contacts(1).FirstName, contacts(1).LastName, contacts(1).MailingAddressCity, contacts(1).Title, contacts(1).JobTitle})
            ' The CRM still holds four contacts, so nothing was pushed back as a duplicate.
            Assert.Equal(4, crm.Data()("contacts").Count())
        End Using
    End Sub

    ''' <summary>Each meeting's contact ids, in order, by name.</summary>
    Private Shared Function Links(ByVal crm As Crm, ByVal name As String) As String
        ' The modelIds are joined by commas, as in "7,9", or give "" for a meeting with no links;
        ' Single fails unless exactly one meeting has that name.
        Return String.Join(",", crm.Records("meetings", "name", name).Single()("activityItems").Select(Function(l) CStr(l("modelId"))))
    End Function

    <Fact>
    Public Sub OnePressLinksEachUpdatedAndNewMeetingToItsOwnAttendeesContacts()
        Using crm As New Crm()
            SignIn(crm)
            ' The meeting request is skipped; only AppointmentItems sync.
            Dim addIn As ThisAddIn = Load(StoreOf("{Calendar: [{Type: 'MeetingItem', Subject: 'Invitation'}," &
                "{Type: 'AppointmentItem', Subject: 'Demo', Body: 'Show the site', Location: 'Room 2', Start: '2025-03-03T10:00:00', End: '2025-03-03T11:00:00', Recipients: [{Name: 'John Smith', Address: 'john.smith@acme.example.com', Type: 1}, {Name: 'Nobody', Address: 'nobody@none.example', Type: 1}]}," &
                "{Type: 'AppointmentItem', Subject: 'Quarterly review', Start: '2025-03-04T10:00:00', End: '2025-03-04T11:00:00', Recipients: [{Name: 'Mary Jones', Address: 'mary.jones@globex.example.com', Type: 1}]}," &
                "{Type: 'AppointmentItem', Subject: 'Lunch', Start: '2025-03-05T12:00:00', End: '2025-03-05T13:00:00'}]}"))
            Press(addIn, "Button3")
            Dim demo As JToken = crm.Records("meetings", "name", "Demo").Single()
            ' Start and end reach the CRM moved back by the offset, as ServerTime computes.
            Assert.Equal({"Show the site", "Room 2", ServerTime(#3/3/2025 10:00:00 AM#), ServerTime(#3/3/2025 11:00:00 AM#)}, {"description", "location", "startDateTime", "endDateTime"}.Select(Function(f) Field(demo, f)))
            ' Each meeting links only the contacts among its own recipients: the unknown address
            ' adds no link, and a meeting without recipients has none.
            Assert.Equal({"7", "8", ""}, {"Demo", "Quarterly review", "Lunch"}.Select(Function(n) Links(crm, n)))
            ' The second press pulls back what the first one pushed.
            Press(addIn, "Button3")
            Dim calendar As List(Of Outlook.AppointmentItem) = Items(Of Outlook.AppointmentItem)(Outlook.OlDefaultFolders.olFolderCalendar)
            ' Local times are unchanged after the round trip, because the shift back on push and
            ' the shift forward on pull cancel out.
            Assert.Equal({#3/3/2025 10:00:00 AM#, #3/3/2025 11:00:00 AM#}, {calendar(0).Start, calendar(0).End})
            ' Required attendees now come from the CRM's links, so the unknown address is gone.
            Assert.Equal({"John Smith", "Mary Jones", ""}, calendar.Take(3).Select(Function(a) a.RequiredAttendees))
            ' Four meetings in all after two presses, so the second press duplicated none.
            Assert.Equal(4, crm.Data()("meetings").Count())
        End Using
    End Sub

    <Fact>
    Public Sub TickedBoxPushesOnlyTheCategorizedAppointmentsShiftedAndEachLinkedToItsOwnContacts()
        Using crm As New Crm()
            SignIn(crm)
            Dim addIn As ThisAddIn = Load(StoreOf("{Calendar: [" &
                "{Type: 'AppointmentItem', Subject: 'Quarterly review', Start: '2025-03-04T10:00:00', End: '2025-03-04T11:00:00', Categories: 'Sync To Mavincrm', Recipients: [{Name: 'Mary Jones', Address: 'mary.jones@globex.example.com', Type: 1}]}," &
                "{Type: 'AppointmentItem', Subject: 'Demo', Start: '2025-03-03T10:00:00', End: '2025-03-03T11:00:00', Categories: 'Sync To Mavincrm', Recipients: [{Name: 'John Smith', Address: 'john.smith@acme.example.com', Type: 1}, {Name: 'Nobody', Address: 'nobody@none.example', Type: 1}, {Name: 'Peter Brown', Address: 'peter.brown@example.org', Type: 1}]}," &
                "{Type: 'AppointmentItem', Subject: 'Call', Start: '2025-03-05T09:00:00', End: '2025-03-05T09:30:00', Categories: 'Sync To Mavincrm'}," &
                "{Type: 'AppointmentItem', Subject: 'Lunch', Start: '2025-03-03T13:00:00', End: '2025-03-03T14:00:00'}]}"))
            ' With the box ticked only the three categorized appointments go.
            Press(addIn, "Button3", category:=True)
            Dim demo As JToken = crm.Records("meetings", "name", "Demo").Single()
            Assert.Equal({ServerTime(#3/3/2025 10:00:00 AM#), ServerTime(#3/3/2025 11:00:00 AM#)}, {Field(demo, "startDateTime"), Field(demo, "endDateTime")})
            ' Two known recipients give two links in recipient order, "7,9", skipping the unknown
            ' address between them.
            Assert.Equal({"8", "7,9", ""}, {"Quarterly review", "Demo", "Call"}.Select(Function(n) Links(crm, n)))
            ' The uncategorized appointment is not pushed.
            Assert.Empty(crm.Records("meetings", "name", "Lunch"))
            Press(addIn, "Button3", category:=True)
            Assert.Equal(4, crm.Data()("meetings").Count())
            ' Several attendees come back joined by "; ".
            Assert.Equal({"Mary Jones", "John Smith; Peter Brown", ""}, Items(Of Outlook.AppointmentItem)(Outlook.OlDefaultFolders.olFolderCalendar).Take(3).Select(Function(a) a.RequiredAttendees))
        End Using
    End Sub

    <Fact>
    Public Sub CrmMeetingsComeBackShiftedByTheClockOffsetWithTheirAttendees()
        Using crm As New Crm()
            SignIn(crm)
            ' An empty store, so the calendar ends up holding only what the CRM sends.
            Dim addIn As ThisAddIn = Load(StoreOf("{}"))
            Press(addIn, "Button3")
            Dim hours As Double = CDbl(Settings("addhours"))
            Dim calendar As List(Of Outlook.AppointmentItem) = Items(Of Outlook.AppointmentItem)(Outlook.OlDefaultFolders.olFolderCalendar)
            Assert.Equal({"Project kickoff", "Quarterly review"}, calendar.Select(Function(a) a.Subject))
            ' Pulled times are moved forward by the offset, the reverse of ServerTime.
            Assert.Equal({#6/3/2024 9:00:00 AM#.AddHours(hours), #6/3/2024 10:30:00 AM#.AddHours(hours)}, {calendar(0).Start, calendar(0).End})
            ' Body, location and attendee all come from the CRM meeting.
            Assert.Equal({"Kickoff of the website relaunch", "Acme HQ", "John Smith"}, {calendar(0).Body, calendar(0).Location, calendar(0).RequiredAttendees})
            Assert.Equal({#6/10/2024 2:00:00 PM#.AddHours(hours), #6/10/2024 2:00:00 PM#.AddHours(hours)}, {calendar(1).Start, calendar(1).End})
        End Using
    End Sub

    <Fact>
    Public Sub TasksPushMapsTheStatusAndSendsTheBodyAsDescription()
        ' The CRM's "Prepare contract" has no due date.
        Using crm As New Crm(Sub(data) data("tasks")(1)("dueDateTime") = "")
            SignIn(crm)
            Dim addIn As ThisAddIn = Load(StoreOf("{Tasks: [" &
                "{Type: 'TaskItem', Subject: 'Call Ann', Body: 'Ask about the offer', StartDate: '2025-03-03T00:00:00', DueDate: '2025-03-05T00:00:00', Status: 1}," &
                "{Type: 'TaskItem', Subject: 'Undated', Body: 'Some day'}," &
                "{Type: 'TaskItem', Subject: 'Prepare contract', StartDate: '2025-03-03T00:00:00', DueDate: '2025-03-06T00:00:00', Status: 1}," &
                "{Type: 'TaskItem', Subject: 'File report', Body: 'Q1', StartDate: '2025-03-03T00:00:00', DueDate: '2025-03-04T00:00:00', Status: 2}]}"))
            Press(addIn, "Button4")
            Dim callAnn As JToken = crm.Records("tasks", "name", "Call Ann").Single()
            ' Local status 1 goes as "2", and start and due dates go as that day at 12:00:00, so a
            ' midnight DueDate is sent as midday.
            Assert.Equal({"Ask about the offer", "2", "2025-03-03 12:00:00", "2025-03-05 12:00:00"}, {"description", "status", "startDateTime", "dueDateTime"}.Select(Function(f) Field(callAnn, f)))
            ' Local status 2 goes as "5".
            Assert.Equal("5", Field(crm.Records("tasks", "name", "File report").Single(), "status"))
            ' Outlook's "None" dates go as no date, and come back as none.
            Assert.Equal({"", ""}, {"startDateTime", "dueDateTime"}.Select(Function(f) Field(crm.Records("tasks", "name", "Undated").Single(), f)))
            Assert.Equal(#1/1/4501#, Items(Of Outlook.TaskItem)(Outlook.OlDefaultFolders.olFolderTasks)(1).DueDate)
            ' The pushed task updates the CRM's task 13, which had no due date, with its own due
            ' day at noon.
            Assert.Equal("2025-03-06 12:00:00", Field(crm.Records("tasks", "id", "13").Single(), "dueDateTime"))
        End Using
    End Sub

    <Fact>
    Public Sub TickedBoxPushesOnlyTheCategorizedTasksAsWritten()
        Using crm As New Crm(Sub(data) data("tasks")(1)("dueDateTime") = "")
            SignIn(crm)
            Dim addIn As ThisAddIn = Load(StoreOf("{Tasks: [" &
                "{Type: 'TaskItem', Subject: 'Call Ann', Body: 'Ask about the offer', StartDate: '2025-03-03T00:00:00', DueDate: '2025-03-05T00:00:00', Status: 3, Categories: 'Sync To Mavincrm'}," &
                "{Type: 'TaskItem', Subject: 'R&D #1 = plan', Body: '50% done & more', Categories: 'Sync To Mavincrm'}," &
                "{Type: 'TaskItem', Subject: 'Prepare contract', StartDate: '2025-03-03T00:00:00', DueDate: '2025-03-06T00:00:00', Status: 1, Categories: 'Sync To Mavincrm'}," &
                "{Type: 'TaskItem', Subject: 'Buy milk', StartDate: '2025-03-03T00:00:00', DueDate: '2025-03-03T00:00:00'}]}"))
            Press(addIn, "Button4", category:=True)
            Dim callAnn As JToken = crm.Records("tasks", "name", "Call Ann").Single()
            ' With the box ticked, status 3 goes through as "3", unmapped.
            Assert.Equal({"Ask about the offer", "3", "2025-03-05 12:00:00"}, {"description", "status", "dueDateTime"}.Select(Function(f) Field(callAnn, f)))
            ' Ampersand, hash, equals and percent signs in the subject and body arrive intact, and
            ' a task with no dates sends empty dates.
            Assert.Equal({"50% done & more", "", ""}, {"description", "startDateTime", "dueDateTime"}.Select(Function(f) Field(crm.Records("tasks", "name", "R&D #1 = plan").Single(), f)))
            Assert.Equal("2025-03-06 12:00:00", Field(crm.Records("tasks", "id", "13").Single(), "dueDateTime"))
            ' The task outside the category is not pushed.
            Assert.Empty(crm.Records("tasks", "name", "Buy milk"))
        End Using
    End Sub

    <Fact>
    Public Sub CrmTasksComeBackWithTheirStatusAndAnUpdatedTaskKeepsItsTimeOfDay()
        Using crm As New Crm()
            SignIn(crm)
            Dim addIn As ThisAddIn = Load(StoreOf("{Tasks: [{Type: 'TaskItem', Subject: 'Send proposal', StartDate: '2024-05-06T00:00:00', DueDate: '2024-05-12T00:00:00', Status: 0}]}"))
            ' The first press pushes the local task, and the second pulls the CRM's tasks back.
            Press(addIn, "Button4")
            Press(addIn, "Button4")
            ' The push updated CRM task 12, which keeps its own time of day, 17:00:00, rather than
            ' taking noon.
            Assert.Equal("2024-05-12 17:00:00", Field(crm.Records("tasks", "id", "12").Single(), "dueDateTime"))
            Dim tasks As List(Of Outlook.TaskItem) = Items(Of Outlook.TaskItem)(Outlook.OlDefaultFolders.olFolderTasks)
            ' Two tasks locally, the local one first, each only once.
            Assert.Equal({"Send proposal", "Prepare contract"}, tasks.Select(Function(t) t.Subject))
            ' The pull brings that 17:00 time back into the local due date.
            Assert.Equal(#5/12/2024 5:00:00 PM#, tasks(0).DueDate)
            ' The local task keeps NotStarted, and the CRM's pulled task arrives as InProgress.
            Assert.Equal({Outlook.OlTaskStatus.olTaskNotStarted, Outlook.OlTaskStatus.olTaskInProgress}, tasks.Select(Function(t) t.Status).ToArray())
            ' The pulled task's description becomes its body, and its due time is noon.
            Assert.Equal({"Support contract draft", "2024-05-20 12:00"}, {tasks(1).Body, tasks(1).DueDate.ToString("yyyy-MM-dd HH:mm")})
            ' The CRM still holds two tasks, so the push updated a record rather than adding one.
            Assert.Equal(2, crm.Data()("tasks").Count())
        End Using
    End Sub

    ' 101 more of each kind than the sample: start-up and the pulls read the one page of 100 they ask for.
    <Fact>
    Public Sub MoreThanAPageOfRecordsLoadsAndPullsTheFirstPage()
        ' The hook adds 101 records of each kind, numbered from 1001, 2001, 3001, 4001 and 5001,
        ' with every opportunity tied to the account of the same n.
        Using crm As New Crm(Sub(data)
                                 For n As Integer = 1 To 101
                                     Dim stamp = {New JProperty("createdDateTime", "2025-01-01 08:00:00"), New JProperty("modifiedDateTime", "2025-01-01 08:00:00")}
                                     data("accounts").Last.AddAfterSelf(New JObject(New JProperty("id", CStr(1000 + n)), New JProperty("name", "Account " & n)))
                                     data("opportunities").Last.AddAfterSelf(New JObject(New JProperty("id", CStr(2000 + n)), New JProperty("name", "Deal " & n), New JProperty("account", New JObject(New JProperty("id", CStr(1000 + n))))))
                                     data("contacts").Last.AddAfterSelf(New JObject(New JProperty("id", CStr(3000 + n)), New JProperty("lastName", "Bulk " & n), New JProperty("primaryEmail", New JObject(New JProperty("emailAddress", "c" & n & "@bulk.example"))), New JProperty("state", New JObject(New JProperty("id", "5"))), stamp))
                                     data("meetings").Last.AddAfterSelf(New JObject(New JProperty("id", CStr(4000 + n)), New JProperty("name", "Meeting " & n), New JProperty("startDateTime", "2025-01-01 10:00:00"), New JProperty("endDateTime", "2025-01-01 11:00:00"), New JProperty("category", New JObject(New JProperty("value", "Meeting"))), stamp))
                                     data("tasks").Last.AddAfterSelf(New JObject(New JProperty("id", CStr(5000 + n)), New JProperty("name", "Task " & n), New JProperty("dueDateTime", "2025-01-02 10:00:00"), New JProperty("status", "1"), stamp))
                                 Next
                             End Sub)
            SignIn(crm)
            Dim addIn As ThisAddIn = Load(StoreOf("{}"))
            ' Only 100 accounts and 100 opportunities load at start: a single page.
            Assert.Equal({100, 100}, {GlobalVariables.mavincrmAccounts.Count, GlobalVariables.mavincrmOppertunities.Count})
            Press(addIn, "Button2")
            Press(addIn, "Button3")
            Press(addIn, "Button4")
            ' Each pull brings exactly 100 items, one page, though the CRM holds more.
            Assert.Equal(100, Items(Of Outlook.ContactItem)(Outlook.OlDefaultFolders.olFolderContacts).Count)
            Assert.Equal(100, Items(Of Outlook.AppointmentItem)(Outlook.OlDefaultFolders.olFolderCalendar).Count)
            Assert.Equal(100, Items(Of Outlook.TaskItem)(Outlook.OlDefaultFolders.olFolderTasks).Count)
        End Using
    End Sub
End Class
