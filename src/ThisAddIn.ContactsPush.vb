' Pushes contacts from the default Outlook Contacts folder to a CRM server over its REST API,
' batching them into one payload of new contacts and one of changed contacts. For each contact
' item, AccessContacts reads its fields and sends one GET to the server's list endpoint, filtered
' on the primary email. The returned totalCount decides the contact's batch: with no match it goes
' into the create batch, and with a match it goes into the update batch, but only if it changed
' since the saved last-sync time. Each batch is built as parallel strings, one per field, that
' share a running index counter, and the strings are joined only after the loop. The session id
' and token passed in go into the headers of every lookup and are handed on to the create and
' update routines, which are called only when their batch is non-empty.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json

<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObject(0)>
<Global.System.Security.Permissions.PermissionSet(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ''' <summary>
    ''' Needs a valid session id and token before it is called, and every contact costs one blocking
    ''' lookup request, so run time grows with the folder size. The status label text is set at the
    ''' start and at the end, giving the caller a coarse progress display.
    ''' </summary>
    Public Sub AccessContacts(session_id As String, ByRef token As String) 'This routine accesses Outlook Contacts
        frm2.Label8.Text = "" 'Form2 Label8 text changes to this msg. Outlook contact sync to mavincrm
        frm2.Label8.Text = "Outlook Contacts Sync to Mavincrm"
        ' ctr1 counts contacts queued for creation and ctr2 those queued for update. Each also
        ' serves as the next index written into the data[n] keys, so entries run 0, 1, 2 with no
        ' gaps.
        Dim ctr1, ctr2 As Integer
        Dim CustomerContactsFolder As Outlook.MAPIFolder
        ' Per-contact values, overwritten on each pass of the loop.
        Dim strFirstName, strLastName, strEmailAddress, strCustomerID, strMobileNumber, strBusinessTelePhoneNumber, strMailingAddressStreet, strMailingAddressCity, strMailingAddressState As String
        Dim strcompanyName, strMailingAddressPostalCode, strMailingAddressCountry, strJobTitle, strTitle, strUrl, strBody, strWebpage, strMailingFaxNumber As String

        'values of contacts to be created
        Dim strFirstName1, strLastName1, strEmailAddress1, strMobileNumber1, strBusinessTelePhoneNumber1, strMailingAddressStreet1, strMailingAddressCity1, strMailingAddressState1 As String
        ' Create-batch accumulators: one string per field, each growing by one
        ' &data[n][field]=value segment per new contact.
        Dim strcompanyName1, strMailingAddressPostalCode1, strMailingAddressCountry1, strJobTitle1, strTitle1, strBody1, strWebsite1, strMailingFaxNumber1, strPermissions1, strState1 As String

        'values of contacts to be updated
        Dim strFirstName2, strLastName2, strEmailAddress2, strCustomerID1, strState2, strMobileNumber2, strBusinessTelePhoneNumber2, strMailingAddressStreet2, strMailingAddressCity2, strMailingAddressState2 As String
        ' Update-batch accumulators built the same way, plus strCustomerID1, which carries the
        ' server-side id of each matched record.
        Dim strcompanyName2, strMailingAddressPostalCode2, strMailingAddressCountry2, strJobTitle2, strTitle2, strBody2, strWebsite2, strPermissions2, strMailingFaxNumber2 As String

        Dim strCreateUrl, strUpdateUrl As String
        Dim contactId As Object
        Dim lastModified As Date

        ' The cutoff is read once, so every contact in this run is compared against the same time.
        Dim LastSyncTime As Date = My.Settings.LastSyncTime
        Dim outlookContact As Outlook.ContactItem

        CustomerContactsFolder = Application.ActiveExplorer.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
        'CustomerContactsFolder is an instance of object MAPIFolder
        Dim myItems As Outlook.Items = CustomerContactsFolder.Items
        'myItems is an instance of object Items that holds MAPIFolder item
        strFirstName1 = ""
        ' Every accumulator starts empty because later steps only concatenate onto it, so the
        ' joined payloads at the end consist exactly of the appended segments.
        strLastName1 = ""
        strEmailAddress1 = ""
        strMobileNumber1 = ""
        strBusinessTelePhoneNumber1 = ""
        strMailingAddressStreet1 = ""
        strMailingAddressCity1 = ""
        strMailingAddressState1 = ""
        strcompanyName1 = ""
        strTitle1 = ""
        strBody1 = ""
        strJobTitle1 = ""
        strWebsite1 = ""
        strMailingAddressPostalCode1 = ""
        strMailingAddressCountry1 = ""
        strMailingFaxNumber1 = ""
        strPermissions1 = ""

        ' Both counters start at zero, so the first queued contact of each batch is written as
        ' data[0].
        ctr1 = 0 : ctr2 = 0


        strFirstName2 = ""
        strLastName2 = ""
        strEmailAddress2 = ""
        strMobileNumber2 = ""
        strBusinessTelePhoneNumber2 = ""
        strMailingAddressStreet2 = ""
        strMailingAddressCity2 = ""
        strMailingAddressState2 = ""
        strcompanyName2 = ""
        strTitle2 = ""
        strBody2 = ""
        strJobTitle2 = ""
        strCustomerID1 = ""
        strState2 = ""
        strState1 = ""
        strWebsite2 = ""
        strMailingAddressPostalCode2 = ""
        strMailingAddressCountry2 = ""
        strMailingFaxNumber2 = ""
        strPermissions2 = ""

        ' Each item in the folder is taken as a ContactItem; an item of another type, such as a
        ' distribution list, is skipped.
        For Each entry As Object In myItems
            outlookContact = TryCast(entry, Outlook.ContactItem)
            If outlookContact Is Nothing Then Continue For
            'Contacts iterator. looping all mapifolder items
            'getting contacts properties and assigning to variables.
            strFirstName = ""
            strLastName = ""
            strFirstName = outlookContact.FirstName
            strLastName = outlookContact.LastName
            ' When a contact has only a first name, that name is sent as the last name and the
            ' first name is left empty; e.g. FirstName "Ann" with no LastName yields lastName=Ann
            ' and an empty firstName.
            If (strLastName = "") Then
                strLastName = FormValue(outlookContact.FirstName)
                strFirstName = ""
            Else
                strLastName = FormValue(outlookContact.LastName)
                strFirstName = FormValue(outlookContact.FirstName)
            End If
            strEmailAddress = FormValue(outlookContact.Email1Address)
            strCustomerID = outlookContact.CustomerID
            strMobileNumber = FormValue(outlookContact.MobileTelephoneNumber)
            strBusinessTelePhoneNumber = FormValue(outlookContact.BusinessTelephoneNumber)
            strMailingAddressStreet = FormValue(outlookContact.MailingAddressStreet)
            strMailingAddressCity = FormValue(outlookContact.MailingAddressCity)
            strMailingAddressState = FormValue(outlookContact.MailingAddressState)
            ' The modification time is kept for the update check against LastSyncTime below.
            lastModified = outlookContact.LastModificationTime
            strcompanyName = FormValue(outlookContact.CompanyName)
            strWebpage = FormValue(outlookContact.WebPage)
            ' The home fax number is what is sent as the office fax field.
            strMailingFaxNumber = FormValue(outlookContact.HomeFaxNumber)
            strMailingAddressPostalCode = FormValue(outlookContact.MailingAddressPostalCode)
            strMailingAddressCountry = FormValue(outlookContact.MailingAddressCountry)
            strTitle = FormValue(outlookContact.Title)
            strBody = FormValue(outlookContact.Body)
            strJobTitle = FormValue(outlookContact.JobTitle)

            '*************************************************************************************
            'Check if Contact exists in Mavincrm using the Outlook Contacts primaryEmail.emailAddress.

            strUrl = ""
            ' The lookup filter matches on the primary email and asks for results sorted by first
            ' name descending, which decides which match comes first when several records share
            ' the email.
            strUrl = "search[primaryEmail][emailAddress]=" & strEmailAddress + "&sort=firstName.desc"

            Dim _Url As String
            Dim _request As HttpWebRequest
            ' A fresh header collection is built for every request, carrying the session id, the
            ' token and the request type.
            Dim headerlist As New WebHeaderCollection
            headerlist.Clear()
            'Session_ID is sent in the header
            headerlist.Add("ZURMO_SESSION_ID: " & session_id)
            headerlist.Add("ZURMO_TOKEN: " & token)
            headerlist.Add("ZURMO_API_REQUEST_TYPE: REST")

            ' The filter text is appended directly to the list endpoint path.
            _Url = My.Settings.ServerUrl + "/app/index.php/contacts/contact/api/list/filter/" + strUrl
            _request = WebRequest.Create(_Url)
            _request.Headers = headerlist
            _request.Method = "GET"
            _request.Accept = "application/json" 'mavincrm uses json format.

            Dim _httpResponse As HttpWebResponse
            ' The call blocks until the server answers, and the loop does not move on to the next
            ' contact until this response is read and parsed.
            _httpResponse = _request.GetResponse()

            Dim json As String = ""
            Using _httpResponseStream = New StreamReader(_httpResponse.GetResponseStream())
                'response data is assigned to json as a string.
                json = _httpResponseStream.ReadToEnd()
            End Using

            ' Deserializing without a target type yields a JSON tree, so data, totalCount, items
            ' and id are reached by key through late binding at run time.
            Dim result As Object = JsonConvert.DeserializeObject(json)
            'the string returned is converted json object for easy processing

            Select Case result("data")("totalCount")
                ' A totalCount below one means no record has this email, so the contact is queued
                ' for creation at index ctr1; e.g. the third new contact writes
                ' &data[2][firstName]=... and leaves ctr1 at 3.
                Case Is < 1 'if totalCount is less than one ie zero, then append the below to enable create
                    strState1 = strState1 & "&data[" & ctr1 & "][state][id]=5"
                    'all the below are appending newly created record values.
                    strFirstName1 = strFirstName1 & "&data[" & ctr1 & "][firstName]=" & strFirstName
                    strLastName1 = strLastName1 & "&data[" & ctr1 & "][lastName]=" & strLastName
                    strEmailAddress1 = strEmailAddress1 & "&data[" & ctr1 & "][primaryEmail][emailAddress]=" & strEmailAddress
                    strMobileNumber1 = strMobileNumber1 & "&data[" & ctr1 & "][mobilePhone]=" & strMobileNumber
                    strBusinessTelePhoneNumber1 = strBusinessTelePhoneNumber1 & "&data[" & ctr1 & "][officePhone]=" & strBusinessTelePhoneNumber
                    strMailingAddressStreet1 = strMailingAddressStreet1 & "&data[" & ctr1 & "][primaryAddress][street1]=" & strMailingAddressStreet
                    strMailingAddressCity1 = strMailingAddressCity1 & "&data[" & ctr1 & "][primaryAddress][city]=" & strMailingAddressCity
                    strMailingAddressState1 = strMailingAddressState1 & "&data[" & ctr1 & "][primaryAddress][state]=" & strMailingAddressState
                    strcompanyName1 = strcompanyName1 & "&data[" & ctr1 & "][companyName]=" & strcompanyName
                    strTitle1 = strTitle1 & "&data[" & ctr1 & "][title][value]=" & strTitle
                    strBody1 = strBody1 & "&data[" & ctr1 & "][description]=" & strBody
                    strJobTitle1 = strJobTitle1 & "&data[" & ctr1 & "][jobTitle]=" & strJobTitle
                    strWebsite1 = strWebsite1 & "&data[" & ctr1 & "][website]=" & strWebpage
                    strMailingAddressPostalCode1 = strMailingAddressPostalCode1 & "&data[" & ctr1 & "][primaryAddress][postalCode]=" & strMailingAddressPostalCode
                    strMailingAddressCountry1 = strMailingAddressCountry1 & "&data[" & ctr1 & "][primaryAddress][country]=" & strMailingAddressCountry
                    strMailingFaxNumber1 = strMailingFaxNumber1 & "&data[" & ctr1 & "][officeFax]=" & strMailingFaxNumber
                    ' The permission type key is sent with no value.
                    strPermissions1 = strPermissions1 & "&data[" & ctr1 & "][explicitReadWriteModelPermissions][type]="
                    ctr1 = ctr1 + 1
                Case Else
                    'only update when the Outlook contact changed since the last sync
                    ' the below lines will update records if they already exist in Mavincrm
                    If Date.Compare(LastSyncTime, lastModified) <= 0 Then
                        strState2 = strState2 & "&data[" & ctr2 & "][state][id]=5"
                        ' The first item of the lookup is taken as the record to update, so when
                        ' several records share the email, the sort order requested above picks
                        ' it.
                        contactId = result("data")("items")(0)("id")
                        ' The id segment ties the update fields at index ctr2 to that server
                        ' record.
                        strCustomerID1 = strCustomerID1 & "&data[" & ctr2 & "][id]=" & contactId
                        strFirstName2 = strFirstName2 & "&data[" & ctr2 & "][firstName]=" & strFirstName
                        strLastName2 = strLastName2 & "&data[" & ctr2 & "][lastName]=" & strLastName
                        strEmailAddress2 = strEmailAddress2 & "&data[" & ctr2 & "][primaryEmail][emailAddress]=" & strEmailAddress
                        strMobileNumber2 = strMobileNumber2 & "&data[" & ctr2 & "][mobilePhone]=" & strMobileNumber
                        strBusinessTelePhoneNumber2 = strBusinessTelePhoneNumber2 & "&data[" & ctr2 & "][officePhone]=" & strBusinessTelePhoneNumber
                        strMailingAddressStreet2 = strMailingAddressStreet2 & "&data[" & ctr2 & "][primaryAddress][street1]=" & strMailingAddressStreet
                        strMailingAddressCity2 = strMailingAddressCity2 & "&data[" & ctr2 & "][primaryAddress][city]=" & strMailingAddressCity
                        strMailingAddressState2 = strMailingAddressState2 & "&data[" & ctr2 & "][primaryAddress][state]=" & strMailingAddressState
                        strcompanyName2 = strcompanyName2 & "&data[" & ctr2 & "][companyName]=" & strcompanyName
                        strTitle2 = strTitle2 & "&data[" & ctr2 & "][title][value]=" & strTitle
                        strBody2 = strBody2 & "&data[" & ctr2 & "][description]=" & strBody
                        strJobTitle2 = strJobTitle2 & "&data[" & ctr2 & "][jobTitle]=" & strJobTitle
                        strWebsite2 = strWebsite2 & "&data[" & ctr2 & "][website]=" & strWebpage
                        strMailingAddressCountry2 = strMailingAddressCountry2 & "&data[" & ctr2 & "][primaryAddress][country]=" & strMailingAddressCountry
                        strMailingAddressPostalCode2 = strMailingAddressPostalCode2 & "&data[" & ctr2 & "][primaryAddress][postalCode]=" & strMailingAddressPostalCode
                        strMailingFaxNumber2 = strMailingFaxNumber2 & "&data[" & ctr2 & "][officeFax]=" & strMailingFaxNumber
                        strPermissions2 = strPermissions2 & "&data[" & ctr2 & "][explicitReadWriteModelPermissions][type]="
                        ctr2 = ctr2 + 1
                    End If
            End Select
        Next entry

        Dim strCreateData As String = ""
        strCreateUrl = My.Settings.ServerUrl + "/app/index.php/contacts/contact/api/create/"

        ' Segments are grouped by field, not by contact: all firstName entries come first, then
        ' all lastName entries, and so on. The server can pair them again only through the shared
        ' data[n] index.
        strCreateData = strFirstName1 & strLastName1 & strEmailAddress1 & strMobileNumber1 & strBusinessTelePhoneNumber1 & strMailingAddressStreet1 & strMailingAddressCity1 _
        & strMailingAddressState1 & strcompanyName1 & strTitle1 & strBody1 & strJobTitle1 & strState1 & strWebsite1 & strMailingAddressPostalCode1 & strMailingAddressCountry1 _
        & strMailingFaxNumber1 & strPermissions1

        Dim strUpdateData As String = ""
        strUpdateUrl = My.Settings.ServerUrl + "/app/index.php/contacts/contact/api/update/"

        ' The update payload starts with the id segments and otherwise mirrors the create
        ' payload's field order.
        strUpdateData = strCustomerID1 & strFirstName2 & strLastName2 & strEmailAddress2 & strMobileNumber2 & strBusinessTelePhoneNumber2 & strMailingAddressStreet2 & strMailingAddressCity2 _
        & strMailingAddressState2 & strcompanyName2 & strTitle2 & strBody2 & strJobTitle2 & strState2 & strWebsite2 & strMailingAddressPostalCode2 & strMailingAddressCountry2 _
        & strMailingFaxNumber2 & strPermissions2

        'The below routines access the Mavincrm API to create and update records
        If Not ctr1 = 0 Then
            ' The count is passed along with the payload; a zero count means no contact was queued
            ' and no create request is made.
            create_outlook_contact_in_mavincrm(session_id, token, strCreateData, strCreateUrl, ctr1)

        End If

        ' Updates are sent after creates, and only if at least one matched contact changed since
        ' the cutoff.
        If Not ctr2 = 0 Then
            update_outlook_contact_in_mavincrm(session_id, token, strUpdateData, strUpdateUrl, ctr2)
        End If

        ' The final status text is set only after both batches have been handed off.
        frm2.Label8.Text = "" 'form2 label 8 text = empty string
        frm2.Label8.Text = "Outlook Contacts created and updated to Mavincrm" 'change the text to this message.
        'This is how progress is managed.


    End Sub
End Class
