Imports System.Collections
Imports System.Windows.Forms
Imports OutlookAddIn2

Public Class StartTests

    <Fact>
    Public Sub StartUpLogsInLoadsAccountsAndCreatesTheCategoryOnce()
        Using crm As New Crm()
            SignIn(crm)
            Dim store As String = NewStore()
            Load(store)
            ' After one load the session id is set, and the account list holds the CRM's two
            ' accounts by name.
            Assert.NotEqual("", GlobalVariables.session_id)
            Assert.Equal({"Acme Corporation", "Globex Ltd"}, CType(GlobalVariables.mavincrmAccounts.Items(), IEnumerable).Cast(Of Object)().Select(Function(name) name.ToString()))
            Assert.Equal(3, GlobalVariables.mavincrmOppertunities.Count)
            ' Loading the same store again must not add the category a second time.
            Load(store)
            ' Read straight from the store's file, so exactly one category must have been written
            ' there.
            Dim categories = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(store))("Categories")
            Assert.Equal({"Sync To Mavincrm"}, categories.Select(Function(c) CStr(c("Name"))))
            ' A password changed on the server: the add-in still starts, with no session.
            Settings("Password") = "wrong"
            ' Cleared first, so a session from the earlier loads cannot satisfy the check.
            GlobalVariables.session_id = Nothing
            Load(store)
            Assert.Null(GlobalVariables.session_id)
            ' Started with the server out of reach: the same.
            Settings("ServerUrl") = "http://127.0.0.1:" & Crm.FreePort()
            ' Same store again: loading still completes without an exception and without a
            ' session.
            Load(store)
            Assert.Null(GlobalVariables.session_id)
        End Using
    End Sub

    <Fact>
    Public Sub SaveStoresTheSettingsOnlyWhenTheServerAcceptsTheLogin()
        Using crm As New Crm()
            SignIn(crm)
            ' Emptied, so the check after the failed logins can tell whether Save wrote the URL.
            Settings("ServerUrl") = ""
            Dim form As New Form2()
            form.Show()
            ' TextBox1 holds the server address, TextBox2 the user and TextBox3 the password.
            Find(Of TextBox)(form, "TextBox1").Text = "http://127.0.0.1:" & Crm.FreePort()
            Find(Of TextBox)(form, "TextBox2").Text = "super"
            Find(Of TextBox)(form, "TextBox3").Text = "super123"
            Dim save As Button = Find(Of Button)(form, "Button1")
            ' A server that does not answer gives the wrong-link message.
            Assert.Equal({"Entered Server Link may be Wrong..Please Enter correct and try again"}, Answer(AddressOf save.PerformClick))
            Find(Of TextBox)(form, "TextBox1").Text = crm.Url
            Find(Of TextBox)(form, "TextBox3").Text = "wrong"
            ' A reachable server with a wrong password gives the credentials message, and
            ' ServerUrl stays empty: nothing is saved on a failed login.
            Assert.Equal({"Please Verify your Account.The credentials you entered may be wrong.Check Once and try again"}, Answer(AddressOf save.PerformClick))
            Assert.Equal("", Settings("ServerUrl"))
            Find(Of TextBox)(form, "TextBox3").Text = "super123"
            Assert.Equal({"Logged In Successfully, Click Ok to Save"}, Answer(AddressOf save.PerformClick))
            ' Reload rereads the saved settings, so the values checked next are those that were
            ' saved, not only those set in memory.
            Settings.Reload()
            Assert.Equal(crm.Url, Settings("ServerUrl"))
            Assert.Equal("super123", Settings("Password"))
            ' A successful login also loads the accounts, two here.
            Assert.Equal(2, GlobalVariables.mavincrmAccounts.Count)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionCheckTellsWhetherTheServerAnswers()
        Using crm As New Crm()
            SignIn(crm)
            ' The answer follows ServerUrl: the live server gives True, and a port with nothing
            ' listening on it gives False.
            Assert.True(ThisAddIn.CheckForInternetConnection())
            Settings("ServerUrl") = "http://127.0.0.1:" & Crm.FreePort()
            Assert.False(ThisAddIn.CheckForInternetConnection())
        End Using
    End Sub

    <Fact>
    Public Sub RepliesParseIntoTypedModels()
        ' Numeric fields in the reply, such as id 7 and state id 5, are compared below as text,
        ' along with the nested e-mail, city and title values.
        Dim contact = Convert_to_Json.Convert_contact_To_Json("{""status"":""SUCCESS"",""data"":{""totalCount"":3,""items"":[{""id"":7,""firstName"":""Ann"",""primaryEmail"":{""emailAddress"":""ann@x.org""},""primaryAddress"":{""city"":""Pune""},""title"":{""value"":""Ms.""},""state"":{""id"":5}}]}}")
        Assert.Equal("SUCCESS", contact.status)
        Assert.Equal(3, contact.data.totalCount)
        Dim ann = contact.data.items.Single()
        Assert.Equal({"7", "Ann", "ann@x.org", "Pune", "Ms.", "5"}, {ann.id, ann.firstName, ann.primaryEmail.emailAddress, ann.primaryAddress.city, ann.title.value, ann.state.id})
        ' The end time comes through as the same text it was sent as, not parsed into a date.
        Dim meeting = Convert_to_Json.Convert_Appointment_To_Json("{""status"":""SUCCESS"",""data"":{""totalCount"":1,""items"":[{""name"":""Review"",""startDateTime"":""2026-01-02 10:00:00"",""endDateTime"":""0000-00-00 00:00:00"",""attendees"":{""Contact"":[{""email"":""ann@x.org"",""firstName"":""Ann"",""lastName"":""Lee""}]},""category"":{""value"":""Meeting""}}]}}").data.items.Single()
        Assert.Equal({"Review", "2026-01-02 10:00:00", "0000-00-00 00:00:00", "ann@x.org", "Lee", "Meeting"}, {meeting.name, meeting.startDateTime, meeting.endDateTime, meeting.attendees.Contact.Single().email, meeting.attendees.Contact.Single().lastName, meeting.category.value})
        ' The numeric task status 3 is read back as the text "3".
        Dim task = Convert_to_Json.Convert_Task_To_Json("{""status"":""SUCCESS"",""data"":{""totalCount"":1,""items"":[{""name"":""Call"",""description"":""Ask"",""dueDateTime"":""2026-01-05 09:00:00"",""status"":3}]}}").data.items.Single()
        Assert.Equal({"Call", "Ask", "2026-01-05 09:00:00", "3"}, {task.name, task.description, task.dueDateTime, task.status})
        ' Truncated JSON makes the converter throw a JsonException or an exception derived from
        ' it.
        Assert.ThrowsAny(Of Newtonsoft.Json.JsonException)(Sub() Convert_to_Json.Convert_Task_To_Json("{""status"":"))
    End Sub
End Class
