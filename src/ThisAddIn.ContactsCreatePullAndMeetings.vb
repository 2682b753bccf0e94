' Pulls contacts from a CRM REST search endpoint and passes each one to a contact-creation
' routine, and writes meetings into the Outlook default calendar. The contact pull posts one
' form-encoded search request, reads the first page of results, and hands each item's fields to
' FindContactEmailByName_create. The two meeting methods look up an appointment by exact subject.
' The update path overwrites the fields of the appointment it finds, while the create path calls
' AddMeeting only when no appointment matches. Status messages for the user are written to
' frm2.Label8.
Imports System.Net
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook

<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0)>
<Global.System.Security.Permissions.PermissionSet(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ''' <summary>
    ''' Sends one POST carrying the caller's session id and token in the headers, and processes only
    ''' the page of results that comes back.
    ''' </summary>
    Public Sub get_mavincrm_contacts_create(ByVal session_id As String, ByVal token As String)
        Dim match_count As Object

        Dim lastSyncTime As Date = Date.Parse(My.Settings.LastSyncTime)
        Dim addhour As Decimal = My.Settings.addhours
        ' Moves the stored sync time back by the addhours setting, so 10:00 with addhours 2
        ' becomes 08:00.
        lastSyncTime = lastSyncTime.AddHours(-addhour)

        Dim lastSync = Format(lastSyncTime, "yyyy-MM-dd HH:mm:ss")

        ' Three clauses each test state.id for equality with 5, 6 and 7, and the structure string
        ' joins them as 1 OR 2 OR 3. Page 1 with page size 100 means this call never reaches
        ' contacts beyond the first 100 matches.
        Dim postData As String = "data[search][modelClassName]=Contact" _
            & "&data[search][searchAttributeData][clauses][1][attributeName]=state" _
            & "&data[search][searchAttributeData][clauses][1][relatedAttributeName]=id" _
            & "&data[search][searchAttributeData][clauses][1][operatorType]=equals" _
            & "&data[search][searchAttributeData][clauses][1][value]=5" _
            & "&data[search][searchAttributeData][clauses][2][attributeName]=state" _
            & "&data[search][searchAttributeData][clauses][2][relatedAttributeName]=id" _
            & "&data[search][searchAttributeData][clauses][2][operatorType]=equals" _
            & "&data[search][searchAttributeData][clauses][2][value]=6" _
             & "&data[search][searchAttributeData][clauses][3][attributeName]=state" _
            & "&data[search][searchAttributeData][clauses][3][relatedAttributeName]=id" _
            & "&data[search][searchAttributeData][clauses][3][operatorType]=equals" _
            & "&data[search][searchAttributeData][clauses][3][value]=7" _
            & "&data[search][searchAttributeData][structure]=1+OR+2+OR+3" _
            & "&data[pagination][page]=1" _
            & "&data[pagination][pageSize]=100"


        Dim postBytes As Byte() = Encoding.UTF8.GetBytes(postData)
        Dim request As HttpWebRequest
        Dim responseStream As Stream
        Dim requestStream As Stream 'gets or sets stream to send with requst
        Dim reader As StreamReader 'to read the response stream
        Dim response As WebResponse
        Dim responseJSON As String
        Dim json_ As Object

        Dim headers = New WebHeaderCollection From {
                  "ZURMO_SESSION_ID: " & session_id,
                  "ZURMO_TOKEN: " & token,
                  "ZURMO_API_REQUEST_TYPE: REST"
                  }

        ' The endpoint is built from the ServerUrl setting, so that setting must not end with a
        ' slash that would double the path separator.
        Dim uri As String = My.Settings.ServerUrl & "/app/index.php/contacts/contact/api/search/filter/"
        'create the web requst and reponse
        request = WebRequest.Create(uri)
        request.Headers = headers
        request.Method = "POST"
        request.Accept = "application/json"

        request.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength must equal the number of bytes written below, which is the UTF-8 byte
        ' count and not the string length.
        request.ContentLength = postBytes.Length

        requestStream = request.GetRequestStream()
        requestStream.Write(postBytes, 0, postBytes.Length)
        requestStream.Close()
        'send the  web request and get the response
        response = request.GetResponse()
        responseStream = response.GetResponseStream()
        reader = New StreamReader(responseStream)
        responseJSON = reader.ReadToEnd()
        ' With no target type, the result is a Json.NET token, and the indexing that follows is
        ' resolved by late binding at run time.
        json_ = JsonConvert.DeserializeObject(responseJSON)

        ' totalCount is the server's count of all matches, not the number of items returned on
        ' this page, so it is capped at the page size of 100.
        match_count = json_("data")("totalCount")
        ' For example, a totalCount of 250 loops CI from 0 to 99, and a totalCount of 0 skips the
        ' loop.
        If match_count > 100 Then
            match_count = 100
        End If


        If match_count > 0 Then

            For CI As Integer = 0 To match_count - 1


                Dim email_ As String
                Dim first_name As String
                Dim last_name As String

                ' SelectToken returns Nothing for a missing path, and appending an empty string
                ' turns that into an empty string. Fields read with direct indexing plus ToString
                ' instead need the property to be present in the item.
                email_ = json_("data")("items")(CI).SelectToken("primaryEmail.emailAddress") & ""
                first_name = json_("data")("items")(CI)("firstName").ToString
                last_name = json_("data")("items")(CI)("lastName").ToString
                Dim cell_phone = json_("data")("items")(CI)("mobilePhone").ToString
                Dim office_phone = json_("data")("items")(CI)("officePhone").ToString
                Dim address_cont1 = json_("data")("items")(CI).SelectToken("primaryAddress.street1") & ""
                Dim city = json_("data")("items")(CI).SelectToken("primaryAddress.city") & ""
                Dim state = json_("data")("items")(CI).SelectToken("primaryAddress.state") & ""
                Dim accountName = json_("data")("items")(CI)("companyName").ToString
                Dim website = json_("data")("items")(CI)("website").ToString
                Dim fax = json_("data")("items")(CI)("officeFax").ToString
                Dim postal_code = json_("data")("items")(CI).SelectToken("primaryAddress.postalCode") & ""
                Dim country = json_("data")("items")(CI).SelectToken("primaryAddress.country") & ""


                Dim title = json_("data")("items")(CI).SelectToken("title.value") & ""

                Dim description = json_("data")("items")(CI)("description").ToString

                Dim job_title = json_("data")("items")(CI)("jobTitle").ToString

                ' Arguments are positional, so their order must match the parameter list of
                ' FindContactEmailByName_create.
                Call FindContactEmailByName_create(first_name, last_name, email_, cell_phone, office_phone, address_cont1, city, state, accountName, website, fax, postal_code, country, title, description, job_title)


            Next


        End If

        reader.Close()
        responseStream.Close()
        response.Close()

    End Sub


    ''' <summary>
    ''' Creates a new appointment, fills it, and saves it. Saving stores the item but does not send
    ''' invitations to the attendees in contact_attendees.
    ''' </summary>
    Public Sub AddMeeting(ByVal name As String, ByVal description As String, ByVal location As String, ByVal startDateTime As Date, ByVal endDateTime As Date, ByVal contact_attendees As String)

        Dim objNewItem1 As Outlook.AppointmentItem = CType(Application.CreateItem(Outlook.OlItemType.olAppointmentItem), Outlook.AppointmentItem)

        With objNewItem1
            .Subject = name
            .Body = description
            .Location = location
            .Start = startDateTime
            .End = endDateTime
            .RequiredAttendees = contact_attendees
            .Save()

        End With
        frm2.Label8.Text = "Mavincrm Meeting Created to Outlook"


    End Sub

    ''' <summary>
    ''' Updates the first calendar appointment whose subject equals name exactly. If no appointment
    ''' matches, nothing changes and no status is shown. The start and end strings are converted to
    ''' dates when they are assigned.
    ''' </summary>
    Public Sub FindMeetingEmailByName(ByVal name As String, ByVal description As String, ByVal location As String, ByVal startDateTime As String, ByVal endDateTime As String, ByVal contact_attendees As String)
        Dim appt As Outlook.AppointmentItem
        Dim [NameSpace] As Outlook.NameSpace = Application.GetNamespace("MAPI")
        Dim calFolder As Outlook.MAPIFolder = [NameSpace].GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        Dim items As Outlook.Items = calFolder.Items
        ' Single quotes in name are doubled so the filter string stays valid, so "Bob's call"
        ' becomes [Subject]='Bob''s call'.
        appt = CType(items.Find(String.Format("[Subject]='{0}'", Replace(name, "'", "''"))), Outlook.AppointmentItem)
        If appt IsNot Nothing Then
            With appt
                .Subject = name
                .Body = description
                .Location = location
                .Start = startDateTime
                .End = endDateTime
                .RequiredAttendees = contact_attendees
                .Save()
            End With
            frm2.Label8.Text = "Mavincrm Meeting Updated to Outlook"
        Else


        End If

    End Sub
    ''' <summary>
    ''' Creates the meeting only when no appointment with this subject exists. An existing
    ''' appointment with the same subject blocks creation even when its times differ. The string
    ''' dates are converted to Date when passed to AddMeeting.
    ''' </summary>
    Public Sub FindMeetingEmailByName_create(ByVal name As String, ByVal description As String, ByVal location As String, ByVal startDateTime As String, ByVal endDateTime As String, ByVal contact_attendees As String)
        Dim appt As Outlook.AppointmentItem
        Dim [NameSpace] As Outlook.NameSpace = Application.GetNamespace("MAPI")
        Dim calFolder As Outlook.MAPIFolder = [NameSpace].GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        Dim items As Outlook.Items = calFolder.Items
        appt = CType(items.Find(String.Format("[Subject]='{0}'", Replace(name, "'", "''"))), Outlook.AppointmentItem)
        If appt IsNot Nothing Then
            Exit Sub

        Else
            Call AddMeeting(name, description, location, startDateTime, endDateTime, contact_attendees)
        End If

    End Sub

End Class
