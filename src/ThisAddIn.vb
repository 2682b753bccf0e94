' Starts the add-in: it creates the account and opportunity dictionaries, logs in to the CRM
' server, loads server data when that gives a session, and opens Form2. Acess_category_contacts
' takes the Outlook contacts in the category "Sync To Mavincrm" and asks the server, by email
' address, whether each one already exists. It then sorts them into a create batch or, when
' changed since the saved last sync time, an update batch. Each batch is built as form-encoded
' data[n][field] pairs, escaped through FormValue, and handed with the session id and token to the
' create or update helper. CheckForInternetConnection probes the saved server URL separately.
Imports System.Windows.Forms
Imports System.IO
Imports System.Net
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Newtonsoft.Json

Partial Public Class ThisAddIn

    ''' <summary>The add-in's window: settings, the sync buttons and the status line Label8.</summary>
    Public frm2 As Form2

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        ' Both dictionaries are created before the login, so they exist even when no session
        ' results and the two loaders below never run.
        GlobalVariables.mavincrmAccounts = CreateObject("Scripting.Dictionary")
        GlobalVariables.mavincrmOppertunities = CreateObject("Scripting.Dictionary")
        GlobalVariables.login_credentials(GlobalVariables.session_id, GlobalVariables.token)
        ' A refused login, or a server out of reach, leaves no session; the server is asked again once
        ' Form2 saves a good login.
        If GlobalVariables.session_id <> "" Then
            GlobalVariables.getdatetimeserver()
            GlobalVariables.mavincrm_accounts(GlobalVariables.mavincrmAccounts)
            GlobalVariables.mavincrm_oppertunities(GlobalVariables.mavincrmOppertunities)
        End If
        ' Category ids are listed whether or not the login gave a session.
        ListCategoryIDs()
        frm2 = New Form2()
        ' With no server saved, login_credentials has opened the settings window already.
        If My.Settings.ServerUrl <> "" Then frm2.Show()
    End Sub

    ''' <summary>
    ''' True when the CRM server at the saved URL answers at all, even with an error status; False
    ''' when it cannot be reached.
    ''' </summary>
    Public Shared Function CheckForInternetConnection() As Boolean
        Try
            ' WebRequest.Create throws on an empty or malformed ServerUrl, and a non-HTTP scheme
            ' fails the CType; both land in the last Catch and give False.
            Dim request As HttpWebRequest = CType(WebRequest.Create(My.Settings.ServerUrl), HttpWebRequest)
            ' Timeout is in milliseconds, so a server silent for 10 seconds counts as unreachable.
            request.Timeout = 10000
            request.GetResponse().Close()
            Return True
        Catch ex As WebException When ex.Response IsNot Nothing
            ex.Response.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Syncs one way, from Outlook to the CRM: one list request per contact, then at most one
    ''' create request and one update request for the whole batch. The token is taken ByRef but only
    ''' read here.
    ''' </summary>
    Sub Acess_category_contacts(ByVal session_id As String, ByRef token As String)

        Dim oApp As Microsoft.Office.Interop.Outlook._Application = New Microsoft.Office.Interop.Outlook.Application()
        Dim oNS As Microsoft.Office.Interop.Outlook._NameSpace = oApp.Session
        Dim oFolder As Outlook.MAPIFolder = oNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
        Dim oItems As Outlook._Items = oFolder.Items

        Dim oCustomerItems As Object
        Dim oFilterString As String = "[Categories] = 'Sync To Mavincrm'"
        oCustomerItems = oItems.Restrict(oFilterString)

        ' Each create_ and update_ string collects one field across all queued contacts, as
        ' &data[n][field]=value pieces where n is the contact's place in its batch.
        Dim create_firstname As String = ""
        Dim create_lastname As String = ""
        Dim create_email As String = ""
        Dim create_mobilephone As String = ""
        Dim create_officephone As String = ""
        Dim create_street As String = ""
        Dim create_city As String = ""
        Dim create_state As String = ""
        Dim create_company As String = ""
        Dim create_title As String = ""
        Dim create_description As String = ""
        Dim create_jobposition As String = ""
        Dim create_website As String = ""
        Dim create_postal_code As String = ""
        Dim create_country As String = ""
        Dim create_fax As String = ""
        Dim create_ownerid As String = ""

        ' The counters give each queued contact its index n, and at the end they decide whether a
        ' batch is sent at all.
        Dim create_count As Integer = 0
        Dim update_count As Integer = 0

        Dim update_firstname As String = ""
        Dim update_lastname As String = ""
        Dim update_email As String = ""
        Dim update_mobilephone As String = ""
        Dim update_officephone As String = ""
        Dim update_street As String = ""
        Dim update_city As String = ""
        Dim update_state As String = ""
        Dim update_company As String = ""
        Dim update_title As String = ""
        Dim update_description As String = ""
        Dim update_jobposition As String = ""
        Dim update_id As String = ""
        Dim update_state_id As String = ""
        Dim create_state_id As String = ""
        Dim update_website As String = ""
        Dim update_postal_code As String = ""
        Dim update_country As String = ""
        Dim update_fax As String = ""
        Dim update_ownerid As String = ""


        ' Read once before the loop, so every contact is compared with the same time.
        Dim lastSyncTime As Date = My.Settings.LastSyncTime

        For Each item In oCustomerItems
            ' A distribution list in the category is no contact, and is skipped.
            If Not TypeOf item Is Outlook.ContactItem Then Continue For

            ' item is late bound, so these property reads resolve at run time against ContactItem.
            Dim outlook_firstname As String = item.FirstName
            Dim outlook_lastname As String = item.LastName
            Dim outlook_email As String = item.Email1Address
            Dim outlook_customerid As String = item.CustomerID
            Dim outlook_mobilephone = item.MobileTelephoneNumber
            Dim outlook_officephone = item.BusinessTelephoneNumber
            Dim outlook_street As String = item.MailingAddressStreet
            Dim outlook_city As String = item.MailingAddressCity
            Dim outlook_state As String = item.MailingAddressState
            Dim outlook_LastModifedTime As Date = item.LastModificationTime
            Dim outlook_company As String = item.CompanyName
            Dim outlook_webpage As String = item.WebPage
            Dim outlook_fax As String = item.HomeFaxNumber
            Dim outlook_postal_code As String = item.MailingAddressPostalCode
            Dim outlook_country As String = item.MailingAddressCountry
            Dim outlook_title As String = item.Title
            Dim outlook_description As String = item.Body
            Dim outlook_position As String = item.JobTitle


            Dim outlook_searchString As String = ""
            ' The email is escaped so characters such as & or + in it cannot break the filter
            ' query. The sort decides which match ends up as items(0) further down.
            outlook_searchString = "search[primaryEmail][emailAddress]=" & FormValue(outlook_email) & "&sort=firstName.desc"

            'First check whether contact is created in mavincrm or not
            Dim headers As New WebHeaderCollection
            headers.Clear()
            ' WebHeaderCollection.Add(String) splits each "name: value" line at the colon.
            headers.Add("ZURMO_SESSION_ID: " & session_id)
            headers.Add("ZURMO_TOKEN: " & token)
            headers.Add("ZURMO_API_REQUEST_TYPE: REST")

            Dim contact_list_url As String
            contact_list_url = My.Settings.ServerUrl & "/app/index.php/contacts/contact/api/list/filter/" & outlook_searchString
            Dim MyWebRequest As HttpWebRequest = CType(WebRequest.Create(contact_list_url), HttpWebRequest)
            MyWebRequest.Headers = headers

            MyWebRequest.Method = "GET"
            MyWebRequest.Accept = "application/json"

            ' An error status makes GetResponse throw WebException, which is not caught here, so
            ' the method stops and neither batch is sent.
            Dim MyWebResponse As HttpWebResponse = CType(MyWebRequest.GetResponse(), HttpWebResponse)
            Dim MyResponseString As String = ""
            Using sr As StreamReader = New StreamReader(MyWebResponse.GetResponseStream())
                MyResponseString = sr.ReadToEnd()
            End Using
            Dim result_find As Object = JsonConvert.DeserializeObject(MyResponseString)

            ' totalCount is the number of CRM contacts with this primary email; it is compared
            ' late bound below.
            Dim totalCount_find As Object = result_find("data")("totalCount")

            'Create
            If totalCount_find < 1 Then
                create_state_id = create_state_id & "&data[" & create_count & "][state][id]=5"
                create_firstname = create_firstname & "&data[" & create_count & "][firstName]=" & FormValue(outlook_firstname)
                create_lastname = create_lastname & "&data[" & create_count & "][lastName]=" & FormValue(outlook_lastname)
                create_email = create_email & "&data[" & create_count & "][primaryEmail][emailAddress]=" & FormValue(outlook_email)
                create_mobilephone = create_mobilephone & "&data[" & create_count & "][mobilePhone]=" & FormValue(outlook_mobilephone)
                create_officephone = create_officephone & "&data[" & create_count & "][officePhone]=" & FormValue(outlook_officephone)
                create_street = create_street & "&data[" & create_count & "][primaryAddress][street1]=" & FormValue(outlook_street)
                create_city = create_city & "&data[" & create_count & "][primaryAddress][city]=" & FormValue(outlook_city)
                create_state = create_state & "&data[" & create_count & "][primaryAddress][state]=" & FormValue(outlook_state)
                create_company = create_company & "&data[" & create_count & "][companyName]=" & FormValue(outlook_company)
                create_title = create_title & "&data[" & create_count & "][title][value]=" & FormValue(outlook_title)
                create_description = create_description & "&data[" & create_count & "][description]=" & FormValue(outlook_description)
                create_jobposition = create_jobposition & "&data[" & create_count & "][jobTitle]=" & FormValue(outlook_position)
                create_website = create_website & "&data[" & create_count & "][website]=" & FormValue(outlook_webpage)
                create_postal_code = create_postal_code & "&data[" & create_count & "][primaryAddress][postalCode]=" & FormValue(outlook_postal_code)
                create_country = create_country & "&data[" & create_count & "][primaryAddress][country]=" & FormValue(outlook_country)
                create_fax = create_fax & "&data[" & create_count & "][officeFax]=" & FormValue(outlook_fax)
                ' The permissions type is sent with an empty value.
                create_ownerid = create_ownerid & "&data[" & create_count & "][explicitReadWriteModelPermissions][type]="
                create_count = create_count + 1
            Else
                'Update
                If lastSyncTime <= outlook_LastModifedTime Then
                    update_state_id = update_state_id & "&data[" & update_count & "][state][id]=5"
                    ' Only the first listed match is updated; any other CRM contacts with the same
                    ' email are left as they are.
                    Dim contact_id As Object = result_find("data")("items")(0)("id")
                    update_id = update_id & "&data[" & update_count & "][id]=" & contact_id
                    update_firstname = update_firstname & "&data[" & update_count & "][firstName]=" & FormValue(outlook_firstname)
                    update_lastname = update_lastname & "&data[" & update_count & "][lastName]=" & FormValue(outlook_lastname)
                    update_email = update_email & "&data[" & update_count & "][primaryEmail][emailAddress]=" & FormValue(outlook_email)
                    update_mobilephone = update_mobilephone & "&data[" & update_count & "][mobilePhone]=" & FormValue(outlook_mobilephone)
                    update_officephone = update_officephone & "&data[" & update_count & "][officePhone]=" & FormValue(outlook_officephone)
                    update_street = update_street & "&data[" & update_count & "][primaryAddress][street1]=" & FormValue(outlook_street)
                    update_city = update_city & "&data[" & update_count & "][primaryAddress][city]=" & FormValue(outlook_city)
                    update_state = update_state & "&data[" & update_count & "][primaryAddress][state]=" & FormValue(outlook_state)
                    update_company = update_company & "&data[" & update_count & "][companyName]=" & FormValue(outlook_company)
                    update_title = update_title & "&data[" & update_count & "][title][value]=" & FormValue(outlook_title)
                    update_description = update_description & "&data[" & update_count & "][description]=" & FormValue(outlook_description)
                    update_jobposition = update_jobposition & "&data[" & update_count & "][jobTitle]=" & FormValue(outlook_position)
                    update_website = update_website & "&data[" & update_count & "][website]=" & FormValue(outlook_webpage)
                    update_country = update_country & "&data[" & update_count & "][primaryAddress][country]=" & FormValue(outlook_country)
                    update_postal_code = update_postal_code & "&data[" & update_count & "][primaryAddress][postalCode]=" & FormValue(outlook_postal_code)
                    update_fax = update_fax & "&data[" & update_count & "][officeFax]=" & FormValue(outlook_fax)

                    update_ownerid = update_ownerid & "&data[" & update_count & "][explicitReadWriteModelPermissions][type]="
                    update_count = update_count + 1
                End If

            End If
        Next

        Dim create_body As String = ""
        Dim url_contact_create As String
        url_contact_create = My.Settings.ServerUrl & "/app/index.php/contacts/contact/api/create/"

        ' Joining the field strings end to end gives a body that starts with & and lists all first
        ' names, then all last names, and so on, with each key carrying its contact's index.
        create_body = create_firstname & create_lastname & create_email & create_mobilephone & create_officephone & create_street & create_city & create_state & create_company & create_title & create_description & create_jobposition & create_state_id & create_website & create_postal_code & create_country & create_fax & create_ownerid

        Dim update_body As String = ""
        Dim url_contact_update As String
        url_contact_update = My.Settings.ServerUrl & "/app/index.php/contacts/contact/api/update/"

        ' update_id leads the body, followed by the same field groups as the create body.
        update_body = update_id & update_firstname & update_lastname & update_email & update_mobilephone & update_officephone & update_street & update_city & update_state & update_company & update_title & update_description & update_jobposition & update_state_id & update_website & update_postal_code & update_country & update_fax & update_ownerid


        ' A batch is sent only when it holds at least one contact, so a run with nothing new or
        ' changed makes no create or update request.
        If Not create_count = 0 Then
            create_outlook_contact_in_mavincrm(session_id, token, create_body, url_contact_create, create_count)
        End If

        If Not update_count = 0 Then
            update_outlook_contact_in_mavincrm(session_id, token, update_body, url_contact_update, update_count)
        End If

    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string and percent-escapes everything else with
    ''' Uri.EscapeDataString, working in pieces of at most 32000 characters.
    ''' </summary>
    Private Shared Function FormValue(ByVal value As Object) As String
        Dim text As String = If(value Is Nothing, "", value.ToString())
        Dim sb As New System.Text.StringBuilder()
        Dim i As Integer = 0
        While i < text.Length
            Dim n As Integer = Math.Min(32000, text.Length - i)
            ' A piece may not end on a high surrogate, so a surrogate pair is never split between
            ' two escape calls. Example: with 32001 characters and a high surrogate at index
            ' 31999, n drops from 32000 to 31999, and the next piece starts with the whole pair.
            If n < text.Length - i AndAlso Char.IsHighSurrogate(text(i + n - 1)) Then n -= 1
            ' Joining the escaped pieces equals escaping the whole text at once, because each
            ' character or surrogate pair is escaped on its own.
            sb.Append(Uri.EscapeDataString(text.Substring(i, n)))
            i += n
        End While
        Return sb.ToString()
    End Function

End Class
