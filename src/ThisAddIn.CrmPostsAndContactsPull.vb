' Copies contact data between a CRM server and Outlook's default Contacts folder, and posts
' caller-built records back to that server. get_mavincrm_contacts pulls up to 100 contacts changed
' since the stored last-sync time. It maps each JSON item to sixteen Outlook fields and passes
' them to FindContactEmailByName, which overwrites an existing Outlook contact found by
' Email1Address. FindContactEmailByName_create makes the opposite choice and adds a contact
' through AddContact only when no match exists. The five shared methods each send one form-encoded
' body, with session id and token headers, to a URL the caller supplies; they read the reply to
' its end and return nothing from it.
Imports Outlook = Microsoft.Office.Interop.Outlook

Imports System.Net


Imports System.Text


<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ''' <summary>
    ''' Creates and saves a new Outlook contact from the sixteen values without checking whether one
    ''' already has the address. FindContactEmailByName_create calls it only after its lookup finds
    ''' no match, but a direct caller can add a second contact with the same Email1Address.
    ''' </summary>
    Sub AddContact(ByVal firstName As String, ByVal lastName As String, ByVal email1address As String, ByVal MobileTelephoneNumber As String, ByVal BusinessTelephoneNumber As String, ByVal MailingAddressStreet As String, ByVal MailingAddressCity As String, ByVal MailingAddressState As String, ByVal CompanyName As String, ByVal WebPage As String, ByVal HomeFaxNumber As String, ByVal MailingAddressPostalCode As String, ByVal MailingAddressCountry As String, ByVal Title As String, ByVal Body As String, ByVal JobTitle As String)
        Dim contactItem As Outlook.ContactItem

        ' CreateItem returns an unsaved contact item, and nothing is stored until Save runs below.
        contactItem = DirectCast(Application.CreateItem(Outlook.OlItemType.olContactItem), Outlook.ContactItem)


        ' Any exception from filling fields, saving or setting the label is caught and discarded,
        ' so the caller gets no sign of a failure.
        Try
            With contactItem
                .FirstName = firstName
                .LastName = lastName
                .Email1Address = email1address
                .MobileTelephoneNumber = MobileTelephoneNumber
                .BusinessTelephoneNumber = BusinessTelephoneNumber
                .MailingAddressStreet = MailingAddressStreet
                .MailingAddressCity = MailingAddressCity
                .MailingAddressState = MailingAddressState
                .CompanyName = CompanyName
                .WebPage = WebPage
                .HomeFaxNumber = HomeFaxNumber
                .MailingAddressPostalCode = MailingAddressPostalCode
                .MailingAddressCountry = MailingAddressCountry
                .JobTitle = JobTitle
                .Body = Body
                .Title = Title
                .Save()


                ' Reached only when Save returned without throwing, so the label changes only
                ' after a successful creation.
                frm2.Label8.Text = "Mavincrm Contact created to Outlook"
            End With
        Catch
        End Try

    End Sub


    Public Sub FindContactEmailByName(ByVal firstName As String, ByVal lastName As String, ByVal email1address As String, ByVal MobileTelephoneNumber As String, ByVal BusinessTelephoneNumber As String, ByVal MailingAddressStreet As String, ByVal MailingAddressCity As String, ByVal MailingAddressState As String, ByVal CompanyName As String, ByVal WebPage As String, ByVal HomeFaxNumber As String, ByVal MailingAddressPostalCode As String, ByVal MailingAddressCountry As String, ByVal Title As String, ByVal Body As String, ByVal JobTitle As String)

        '-Variable for Outlook
        Dim outlookNamespace As Outlook.NameSpace
        Dim contactFolder As Outlook.MAPIFolder
        Dim contactItem As Outlook.ContactItem

        '-Item of Find
        Dim objItems As Outlook.Items
        'Set outlook.
        outlookNamespace = Application.GetNamespace("MAPI")

        '-Get the Contact folder.
        contactFolder = outlookNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)


        email1address = email1address.Replace(".", ".")

        'Get the Item of the select Folder.
        objItems = contactFolder.Items

        '-Search the contact item.
        contactItem = objItems.Find(String.Format("[Email1Address]={0}", Chr(34) & email1address & Chr(34)))

        '-Check the check the contactItem is not nothing. 
        If Not contactItem Is Nothing Then

            'Set text.
            With contactItem
                ' Every field is replaced, empty strings included, so a value that is blank in the
                ' CRM clears the one stored in Outlook.
                .FirstName = firstName
                .LastName = lastName
                .Email1Address = email1address
                .MobileTelephoneNumber = MobileTelephoneNumber
                .BusinessTelephoneNumber = BusinessTelephoneNumber
                .MailingAddressStreet = MailingAddressStreet
                .MailingAddressCity = MailingAddressCity
                .MailingAddressState = MailingAddressState
                .CompanyName = CompanyName
                .WebPage = WebPage
                .HomeFaxNumber = HomeFaxNumber
                .MailingAddressPostalCode = MailingAddressPostalCode
                .MailingAddressCountry = MailingAddressCountry
                .Title = Title
                .Body = Body
                .JobTitle = JobTitle
                ' Save writes the changes back to the matched item in place; no new item is
                ' created.
                .Save()
            End With


            ' Set only after the matched contact was saved; the no-match branch below leaves the
            ' label as it was.
            frm2.Label8.Text = "Mavincrm Contact updated to Outlook"
        Else

            '-Contact was not found
        End If

    End Sub

    ''' <summary>
    ''' Create-only counterpart of FindContactEmailByName. It runs the same Email1Address lookup in
    ''' the default Contacts folder. If a contact already has the address, that contact is left
    ''' unchanged. Otherwise all sixteen values go unchanged to AddContact, so existing Outlook data
    ''' always takes precedence over the incoming values here.
    ''' </summary>
    Public Sub FindContactEmailByName_create(ByVal firstName As String, ByVal lastName As String, ByVal email1address As String, ByVal MobileTelephoneNumber As String, ByVal BusinessTelephoneNumber As String, ByVal MailingAddressStreet As String, ByVal MailingAddressCity As String, ByVal MailingAddressState As String, ByVal CompanyName As String, ByVal WebPage As String, ByVal HomeFaxNumber As String, ByVal MailingAddressPostalCode As String, ByVal MailingAddressCountry As String, ByVal Title As String, ByVal Body As String, ByVal JobTitle As String)

        '-Variable for Outlook
        Dim outlookNamespace As Outlook.NameSpace
        Dim contactFolder As Outlook.MAPIFolder
        Dim contactItem As Outlook.ContactItem

        '-Item of Find
        Dim objItems As Outlook.Items
        'Set outlook.
        outlookNamespace = Application.GetNamespace("MAPI")

        '-Get the Contact folder.
        contactFolder = outlookNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)


        email1address = email1address.Replace(".", ".")

        'Get the Item of the select Folder.
        objItems = contactFolder.Items

        '-Search the contact item.
        contactItem = objItems.Find(String.Format("[Email1Address]={0}", Chr(34) & email1address & Chr(34)))

        '-Check the check the contactItem is not nothing. 
        If Not contactItem Is Nothing Then

            ' After a contact with this address has been saved, later calls with the same address
            ' add nothing.
            Return

        Else

            '-Contact was not found
            AddContact(firstName, lastName, email1address, MobileTelephoneNumber, BusinessTelephoneNumber, MailingAddressStreet, MailingAddressCity, MailingAddressState, CompanyName, WebPage, HomeFaxNumber, MailingAddressPostalCode, MailingAddressCountry, Title, Body, JobTitle)

        End If

    End Sub


    ''' <summary>
    ''' Sends postData_update as a POST to sUrl_create_update with the session and token headers,
    ''' then waits for the reply. The URL and body alone decide what the server changes, since this
    ''' method adds nothing to them and encodes nothing.
    ''' </summary>
    Public Shared Sub update_outlook_contact_in_mavincrm(ByVal session_id As String, token As String, ByVal postData_update As String, ByVal sUrl_create_update As String, ByVal counter_update As String)

        Dim request_update As Net.HttpWebRequest
        Dim data_update As Byte()
        Dim stream_update As IO.Stream
        Dim responseReader_update As IO.StreamReader
        Dim objResp_update As Net.WebResponse
        Dim apidataResponse_update As String

        ' The three custom headers go into a fresh collection that replaces the request's own
        ' below; the session id and token are sent exactly as given.
        Dim requestHeaders_update As New Net.WebHeaderCollection
        requestHeaders_update.Clear()
        requestHeaders_update.Add("ZURMO_SESSION_ID: " & session_id)
        requestHeaders_update.Add("ZURMO_TOKEN: " & token)
        requestHeaders_update.Add("ZURMO_API_REQUEST_TYPE: REST")


        request_update = Net.WebRequest.Create(sUrl_create_update)
        ' Headers must be assigned before Accept and ContentType are set, because those setters
        ' write into the current collection; assigning the collection afterwards would drop them.
        request_update.Headers = requestHeaders_update
        request_update.Method = "POST"
        request_update.Accept = "application/json"
        ' ContentLength must be the UTF-8 byte count, not the string length; for example "n=é" is
        ' 3 characters but 4 bytes.
        data_update = System.Text.Encoding.UTF8.GetBytes(postData_update)
        request_update.ContentType = "application/x-www-form-urlencoded"
        request_update.ContentLength = data_update.Length
        ' Get the request stream.
        stream_update = request_update.GetRequestStream()
        ' Write the data to the request stream.
        stream_update.Write(data_update, 0, data_update.Length)
        ' Close the Stream object.
        stream_update.Close()
        '-Response
        objResp_update = request_update.GetResponse()
        ' Reached only if GetResponse did not throw. With HttpWebRequest, an error status such as
        ' 404 or 500 raises WebException, and this method lets that exception pass to its caller.
        stream_update = objResp_update.GetResponseStream()
        responseReader_update = New IO.StreamReader(stream_update)
        ' The reply is kept only in this local, so the caller learns nothing from it beyond the
        ' absence of an exception.
        apidataResponse_update = responseReader_update.ReadToEnd()
        responseReader_update.Close()
        stream_update.Close()
        ' Closing the response after the reader and stream releases the connection on the success
        ' path.
        objResp_update.Close()
    End Sub

    ''' <summary>
    ''' Follows the same POST sequence as update_outlook_contact_in_mavincrm, aimed at sUrl_create
    ''' with postData_create; the caller's body decides what the server creates.
    ''' </summary>
    Public Shared Sub create_outlook_appointments_in_mavincrm(ByVal session_id As String, token As String, ByVal postData_create As String, ByVal sUrl_create As String, ByVal counter_insert As String)
        Dim request As Net.HttpWebRequest
        Dim data As Byte()
        Dim stream As IO.Stream
        Dim responseReader As IO.StreamReader
        Dim objResp As Net.WebResponse
        Dim apidataResponse As String

        Dim requestHeaders As New Net.WebHeaderCollection
        requestHeaders.Clear()
        requestHeaders.Add("ZURMO_SESSION_ID: " & session_id)
        requestHeaders.Add("ZURMO_TOKEN: " & token)
        requestHeaders.Add("ZURMO_API_REQUEST_TYPE: REST")


        '*****create meeting************
        request = Net.WebRequest.Create(sUrl_create)
        ' The same ordering rule holds as in the contact update: the header collection is set
        ' first, then Accept and ContentType.
        request.Headers = requestHeaders
        request.Method = "POST"
        request.Accept = "application/json"
        data = System.Text.Encoding.UTF8.GetBytes(postData_create)
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = data.Length
        ' Get the request stream.
        stream = request.GetRequestStream()
        ' Write the data to the request stream.
        stream.Write(data, 0, data.Length)
        ' Close the Stream object.
        stream.Close()
        '-Response
        objResp = request.GetResponse()
        ' An error status from the server throws at GetResponse, so this read runs only for a
        ' successful reply.
        stream = objResp.GetResponseStream()
        responseReader = New IO.StreamReader(stream)
        apidataResponse = responseReader.ReadToEnd()
        responseReader.Close()
        stream.Close()
        objResp.Close()
    End Sub

    ''' <summary>
    ''' Has the same steps as update_outlook_contact_in_mavincrm; only the URL and body the caller
    ''' passes make it an appointment update.
    ''' </summary>
    Public Shared Sub update_outlook_appointments_in_mavincrm(ByVal session_id As String, token As String, ByVal postData_update As String, ByVal sUrl_create_update As String, ByVal counter_update As String)

        Dim request_update As Net.HttpWebRequest
        Dim data_update As Byte()
        Dim stream_update As IO.Stream
        Dim responseReader_update As IO.StreamReader
        Dim objResp_update As Net.WebResponse
        Dim apidataResponse_update As String

        Dim requestHeaders_update As New Net.WebHeaderCollection
        requestHeaders_update.Clear()
        requestHeaders_update.Add("ZURMO_SESSION_ID: " & session_id)
        requestHeaders_update.Add("ZURMO_TOKEN: " & token)
        requestHeaders_update.Add("ZURMO_API_REQUEST_TYPE: REST")


        request_update = Net.WebRequest.Create(sUrl_create_update)
        request_update.Headers = requestHeaders_update
        request_update.Method = "POST"
        request_update.Accept = "application/json"
        data_update = System.Text.Encoding.UTF8.GetBytes(postData_update)
        request_update.ContentType = "application/x-www-form-urlencoded"
        ' The length is taken from the encoded bytes, so non-ASCII text in the body is counted
        ' correctly.
        request_update.ContentLength = data_update.Length
        ' Get the request stream.
        stream_update = request_update.GetRequestStream()
        ' Write the data to the request stream.
        stream_update.Write(data_update, 0, data_update.Length)
        ' Close the Stream object.
        stream_update.Close()
        '-Response
        objResp_update = request_update.GetResponse()
        stream_update = objResp_update.GetResponseStream()
        responseReader_update = New IO.StreamReader(stream_update)
        apidataResponse_update = responseReader_update.ReadToEnd()
        responseReader_update.Close()
        stream_update.Close()
        objResp_update.Close()
    End Sub


    '**********************Tasks********************************************************
    Public Shared Sub create_outlook_tasks_in_mavincrm(ByVal session_id As String, token As String, ByVal postData_create As String, ByVal sUrl_create As String, ByVal counter_insert As String)
        Dim request As Net.HttpWebRequest
        Dim data As Byte()
        Dim stream As IO.Stream
        Dim responseReader As IO.StreamReader
        Dim objResp As Net.WebResponse
        Dim apidataResponse As String

        Dim requestHeaders As New Net.WebHeaderCollection
        requestHeaders.Clear()
        requestHeaders.Add("ZURMO_SESSION_ID: " & session_id)
        requestHeaders.Add("ZURMO_TOKEN: " & token)
        requestHeaders.Add("ZURMO_API_REQUEST_TYPE: REST")


        ' Posts postData_create unchanged to sUrl_create, as the appointment methods do; an
        ' exception from GetResponse ends the method before the reply is read.
        request = Net.WebRequest.Create(sUrl_create)
        request.Headers = requestHeaders
        request.Method = "POST"
        request.Accept = "application/json"
        data = System.Text.Encoding.UTF8.GetBytes(postData_create)
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = data.Length
        ' Get the request stream.
        stream = request.GetRequestStream()
        ' Write the data to the request stream.
        stream.Write(data, 0, data.Length)
        ' Close the Stream object.
        stream.Close()
        '-Response
        objResp = request.GetResponse()
        stream = objResp.GetResponseStream()
        responseReader = New IO.StreamReader(stream)
        apidataResponse = responseReader.ReadToEnd()
        responseReader.Close()
        stream.Close()
        objResp.Close()
    End Sub

    ''' <summary>
    ''' Sends the task update POST with the same steps as the other shared senders. It relies on the
    ''' caller for the URL and for a body that is already form-encoded, since nothing here escapes
    ''' it.
    ''' </summary>
    Public Shared Sub update_outlook_tasks_in_mavincrm(ByVal session_id As String, token As String, ByVal postData_update As String, ByVal sUrl_create_update As String, ByVal counter_update As String)

        Dim request_update As Net.HttpWebRequest
        Dim data_update As Byte()
        Dim stream_update As IO.Stream
        Dim responseReader_update As IO.StreamReader
        Dim objResp_update As Net.WebResponse
        Dim apidataResponse_update As String

        Dim requestHeaders_update As New Net.WebHeaderCollection
        requestHeaders_update.Clear()
        requestHeaders_update.Add("ZURMO_SESSION_ID: " & session_id)
        requestHeaders_update.Add("ZURMO_TOKEN: " & token)
        requestHeaders_update.Add("ZURMO_API_REQUEST_TYPE: REST")


        request_update = Net.WebRequest.Create(sUrl_create_update)
        request_update.Headers = requestHeaders_update
        request_update.Method = "POST"
        request_update.Accept = "application/json"
        data_update = System.Text.Encoding.UTF8.GetBytes(postData_update)
        request_update.ContentType = "application/x-www-form-urlencoded"
        request_update.ContentLength = data_update.Length
        ' Get the request stream.
        stream_update = request_update.GetRequestStream()
        ' Write the data to the request stream.
        stream_update.Write(data_update, 0, data_update.Length)
        ' Close the Stream object.
        stream_update.Close()
        '-Response
        objResp_update = request_update.GetResponse()
        stream_update = objResp_update.GetResponseStream()
        responseReader_update = New IO.StreamReader(stream_update)
        apidataResponse_update = responseReader_update.ReadToEnd()
        responseReader_update.Close()
        stream_update.Close()
        objResp_update.Close()
    End Sub

    ''' <summary>
    ''' Pulls CRM contacts changed since the stored last sync, up to the first 100, and applies each
    ''' one to the Outlook contact with the same email address. It does not create Outlook contacts
    ''' and does not write My.Settings.LastSyncTime, so the start of the window stays whatever the
    ''' settings hold.
    ''' </summary>
    Public Sub get_mavincrm_contacts(ByVal session_id As String, token As String)


        ' DateTime.Parse uses the current culture, so the stored text must be in a form that
        ' culture reads; otherwise FormatException is thrown before any request is made.
        Dim last_sync_times As DateTime = DateTime.Parse(My.Settings.LastSyncTime)
        Dim add_hours_db As Decimal = My.Settings.addhours
        ' The cutoff moves back by addhours. For example, a stored 14:00 with addhours 2 asks for
        ' changes after 12:00, and a value of 1.5 moves it back 90 minutes.
        last_sync_times = last_sync_times.AddHours(-add_hours_db)
        ' The cutoff is written as 24-hour yyyy-MM-dd HH:mm:ss, the text placed into the
        ' modifiedDateTime clause.
        Dim last_sync_times1 As String = Format(last_sync_times, "yyyy-MM-dd HH:mm:ss")
        Dim request As Net.HttpWebRequest
        Dim data As Byte()
        Dim stream As IO.Stream
        Dim responseReader As IO.StreamReader
        Dim objResp As Net.WebResponse
        Dim apidataResponse As String

        ' Clause 1 requires the related state's id to equal 5, and clause 2 requires
        ' modifiedDateTime later than the cutoff. The structure 1+AND+2, where + decodes to a
        ' space, joins the two clauses. Only page 1 with pageSize 100 is requested, which the cap
        ' on cnt below relies on.
        Dim postData_create As String = "data[search][modelClassName]=Contact&data[search][searchAttributeData][clauses][1][attributeName]=state&data[search][searchAttributeData][clauses][1][relatedAttributeName]=id&data[search][searchAttributeData][clauses][1][operatorType]=equals&data[search][searchAttributeData][clauses][1][value]=5&data[search][modelClassName]=Contact&data[search][searchAttributeData][clauses][2][attributeName]=modifiedDateTime&data[search][searchAttributeData][clauses][2][operatorType]=greaterThan&data[search][searchAttributeData][clauses][2][value]=" & last_sync_times1 & "&data[search][searchAttributeData][structure]=1+AND+2&data[pagination][page]=1&data[pagination][pageSize]=100"
        Dim requestHeaders As New Net.WebHeaderCollection
        requestHeaders.Clear()
        requestHeaders.Add("ZURMO_SESSION_ID: " & session_id)
        requestHeaders.Add("ZURMO_TOKEN: " & token)
        requestHeaders.Add("ZURMO_API_REQUEST_TYPE: REST")

        Dim data_url As String
        ' ServerUrl is joined to the search path as stored, so a trailing slash in the setting
        ' produces a doubled slash in the URL.
        data_url = My.Settings.ServerUrl & "/app/index.php/contacts/contact/api/search/filter/"

        request = Net.WebRequest.Create(data_url)
        request.Headers = requestHeaders
        request.Method = "POST"
        request.Accept = "application/json"
        data = System.Text.Encoding.UTF8.GetBytes(postData_create)
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = data.Length
        ' Get the request stream.
        stream = request.GetRequestStream()
        ' Write the data to the request stream.
        stream.Write(data, 0, data.Length)
        ' Close the Stream object.
        stream.Close()
        'Response
        objResp = request.GetResponse()
        ' An error status throws at GetResponse, ending the method before anything in Outlook is
        ' touched.
        stream = objResp.GetResponseStream()
        responseReader = New IO.StreamReader(stream)
        apidataResponse = responseReader.ReadToEnd()

        ' Without a target type, DeserializeObject returns an Object that is read below through
        ' late binding; the code expects data.totalCount and data.items in the reply.
        Dim contactsResult = Newtonsoft.Json.JsonConvert.DeserializeObject(apidataResponse)
        Dim cnt
        ' cnt is the server's total match count, which can be larger than the number of items on
        ' this page.
        cnt = contactsResult("data")("totalCount")
        ' A count of 0 skips the loop, and the reader and response are still closed at the end.
        If cnt > 0 Then
            Dim firstName As String
            Dim lastName As String
            Dim email1address As String
            Dim MobileTelephoneNumber As String
            Dim BusinessTelephoneNumber As String
            Dim MailingAddressStreet As String
            Dim MailingAddressCity As String
            Dim MailingAddressState As String
            Dim CompanyName As String
            Dim WebPage As String
            Dim HomeFaxNumber As String
            Dim MailingAddressPostalCode As String
            Dim MailingAddressCountry As String
            Dim Title As String
            Dim Body As String
            Dim JobTitle As String
            ' Only the first page of results is returned by the request
            If cnt > 100 Then
                ' For example, a totalCount of 250 becomes 100, so items 0 to 99 are read; a count
                ' of 30 reads items 0 to 29.
                cnt = 100
            End If
            For i As Integer = 0 To cnt - 1


                ' primaryEmail, primaryAddress and title are nested objects, read by path: one that
                ' is missing or null gives empty values.
                email1address = contactsResult("data")("items")(i).SelectToken("primaryEmail.emailAddress") & ""

                ' These direct reads, unlike the SelectToken ones, need the key to be present: a
                ' JSON null becomes an empty string, but a missing key gives Nothing and ToString
                ' then throws.
                firstName = contactsResult("data")("items")(i)("firstName").ToString()
                lastName = contactsResult("data")("items")(i)("lastName").ToString()

                MobileTelephoneNumber = contactsResult("data")("items")(i)("mobilePhone").ToString()
                BusinessTelephoneNumber = contactsResult("data")("items")(i)("officePhone").ToString()

                MailingAddressStreet = contactsResult("data")("items")(i).SelectToken("primaryAddress.street1") & ""
                MailingAddressCity = contactsResult("data")("items")(i).SelectToken("primaryAddress.city") & ""
                MailingAddressState = contactsResult("data")("items")(i).SelectToken("primaryAddress.state") & ""

                CompanyName = contactsResult("data")("items")(i)("companyName").ToString()
                WebPage = contactsResult("data")("items")(i)("website").ToString()
                ' The CRM's officeFax value is stored in Outlook's HomeFaxNumber field.
                HomeFaxNumber = contactsResult("data")("items")(i)("officeFax").ToString()
                MailingAddressPostalCode = contactsResult("data")("items")(i).SelectToken("primaryAddress.postalCode") & ""
                MailingAddressCountry = contactsResult("data")("items")(i).SelectToken("primaryAddress.country") & ""
                ' Only the value inside the title object is taken; for example, {"value":"Dr."}
                ' gives Dr.
                Title = contactsResult("data")("items")(i).SelectToken("title.value") & ""
                Body = contactsResult("data")("items")(i)("description").ToString()
                JobTitle = contactsResult("data")("items")(i)("jobTitle").ToString()

                '***search contact in outlook by email address and update it
                FindContactEmailByName(firstName, lastName, email1address, MobileTelephoneNumber, BusinessTelephoneNumber, MailingAddressStreet, MailingAddressCity, MailingAddressState, CompanyName, WebPage, HomeFaxNumber, MailingAddressPostalCode, MailingAddressCountry, Title, Body, JobTitle)

            Next
        End If

        ' These are closed only after every item has been applied, so the response stays open for
        ' the whole Outlook update loop.
        responseReader.Close()
        stream.Close()
        objResp.Close()
    End Sub


End Class
