''' <summary>
''' The add-in's window: the CRM server's URL and account, saved only once they log in, and the
''' buttons that sync contacts, calendar items and tasks both ways.
''' </summary>
Public Class Form2

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBox1.Text = My.Settings.ServerUrl
        TextBox2.Text = My.Settings.UserName
        TextBox3.Text = My.Settings.Password
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The user name and password go in, and come back as the session id and token.
        Dim sessionid As Object = TextBox2.Text
        Dim token As Object = TextBox3.Text
        If GlobalVariables.login_credentials_verify(sessionid, token, TextBox1.Text) = 1 Then
            My.Settings.ServerUrl = TextBox1.Text
            My.Settings.UserName = TextBox2.Text
            My.Settings.Password = TextBox3.Text
            My.Settings.Save()
            GlobalVariables.session_id = sessionid
            GlobalVariables.token = token
            GlobalVariables.getdatetimeserver()
            GlobalVariables.mavincrm_accounts(GlobalVariables.mavincrmAccounts)
            GlobalVariables.mavincrm_oppertunities(GlobalVariables.mavincrmOppertunities)
        End If
    End Sub

    ' Each sync pushes Outlook's items (only the category's when CheckBox1 is ticked), pulls the
    ' CRM's changes, creates what Outlook lacks, then stamps its own last-sync time. The sync
    ' methods write their status on frm2, so the window pressed becomes frm2 (on a fresh profile it
    ' is the settings window that login_credentials opened).
    Private Sub SyncButton_Click(sender As Object, e As EventArgs) Handles Button2.Click, Button3.Click, Button4.Click
        Dim addIn As ThisAddIn = Globals.ThisAddIn
        addIn.frm2 = Me
        Dim session_id As String = GlobalVariables.session_id, token As String = GlobalVariables.token
        If sender Is Button2 Then
            If CheckBox1.Checked Then addIn.Acess_category_contacts(session_id, token) Else addIn.AccessContacts(session_id, token)
            addIn.get_mavincrm_contacts(session_id, token)
            addIn.get_mavincrm_contacts_create(session_id, token)
            My.Settings.LastSyncTime = Now
        ElseIf sender Is Button3 Then
            If CheckBox1.Checked Then addIn.Acess_category_meetings(session_id, token) Else addIn.AccessItemsCalendar(session_id, token)
            addIn.get_mavincrm_meetings(session_id, token)
            addIn.get_mavincrm_meetings_create(session_id, token)
            My.Settings.LastappointmentSync = Now
        Else
            If CheckBox1.Checked Then addIn.Access_category_tasks(session_id, token) Else addIn.AccessItemsTasks(session_id, token)
            addIn.get_mavincrm_tasks(session_id, token)
            addIn.get_mavincrm_tasks_create(session_id, token)
            My.Settings.Lasttaskssync = Now
        End If
        My.Settings.Save()
    End Sub
End Class
