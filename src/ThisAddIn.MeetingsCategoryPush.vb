' Pushes Outlook calendar appointments that carry a sync category to a server's meetings REST API.
' For each tagged appointment it searches the server for a meeting with the same subject and looks
' up each recipient as a contact by email address. It then appends indexed form fields to either a
' create batch or an update batch. After the loop, each batch is sent once, and only if it is
' non-empty, through helpers that receive the parameter string, URL and entry count. EncodeValue
' percent-encodes every user-entered value put into query strings and form fields.
Imports System.Windows.Forms
Imports Newtonsoft.Json.JsonConvert
Imports System.IO
Imports Outlook = Microsoft.Office.Interop.Outlook


Partial Public Class ThisAddIn

    Public Sub Acess_category_meetings(ByVal session_id As String, ByRef token As String)

        Dim objOL As Outlook.Application = New Outlook.Application

        Dim objNs As Outlook.NameSpace = objOL.Session

        Dim objFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        objFolder = objNs.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar)
        Dim objitems As Outlook.Items = objFolder.Items
        ' Restrict narrows the default calendar's items to those tagged with the sync category, so
        ' untagged appointments are never sent.
        Dim data = "[Categories] = 'Sync To Mavincrm'"
        Dim category_items As Object = objitems.Restrict(data)


        ' This is the timestamp of the previous sync. A meeting that already exists is updated
        ' only when its appointment was modified at or after this time.
        Dim LastappointmentSync = My.Settings.LastappointmentSync


        ' Each create_/update_ string collects one field for every appointment in its batch, keyed
        ' by data[i] or data[j]. Values of one field sit together in the string, and the shared
        ' index ties the fields of one meeting back together.
        Dim create_param_starttime As String = ""
        Dim update_param_starttime As String = ""
        Dim create_param_category As String = ""
        Dim update_param_category As String = ""

        Dim create_param_location As String = ""
        Dim create_param_endtime As String = ""
        Dim update_param_location As String = ""
        Dim update_param_endtime As String = ""
        Dim create_param_name As String = ""
        Dim create_param_desc As String = ""
        Dim update_param_name As String = ""

        Dim create_explicitReadWriteModelPermissions As String = ""
        Dim update_explicitReadWriteModelPermissions As String = ""


        Dim update_param_id As String = ""
        Dim update_param_desc As String = ""

        Dim create_recipient_contactid As String = ""

        Dim update_recipient_contactid As String = ""

        Dim recipient_activity As Object

        ' i counts appointments queued for creation and j those queued for update. Each is the
        ' next free data[] index in its batch, and after the loop it is that batch's entry count.
        Dim i As Integer = 0
        Dim j As Integer = 0
        For Each oitem In category_items
            Dim starttime As Date = oitem.Start
            Dim endtime As Date = oitem.End
            Dim location As String = oitem.Location
            Dim name As String = oitem.Subject
            Dim desc As String = oitem.Body
            Dim lastmodifieddate As Date = oitem.LastModificationTime
            Dim recipients As Object = oitem.Recipients
            Dim AllDayEvent1 As String = oitem.AllDayEvent
            Dim sdate As Date = Date.Parse(starttime)

            ' This shifts the local time back by the server's clock offset (addhours) before
            ' formatting. With addhours 5.5, 15:30 is sent as 10:00.
            sdate = sdate.AddHours(-My.Settings.addhours)
            Dim appointed_sdate = sdate.ToString("yyyy-MM-dd HH:mm:ss")
            Dim edate As Date = Date.Parse(endtime)
            edate = edate.AddHours(-My.Settings.addhours)
            Dim appointed_edate = edate.ToString("yyyy-MM-dd HH:mm:ss")

            ' Meetings are matched by subject only, so the subject alone decides between create
            ' and update.
            Dim searchstring As Object = "search[name]=" & EncodeValue(name) & "&sort=name.desc"
            Dim auth_header As New System.Net.WebHeaderCollection()
            auth_header.Clear()
            ' The session id and token go on every request. A new header collection is built for
            ' each call.
            auth_header.Add("ZURMO_SESSION_ID: " & session_id)
            auth_header.Add("ZURMO_TOKEN: " & token)
            auth_header.Add("ZURMO_API_REQUEST_TYPE: REST")

            Dim url_meetings_search As String = My.Settings.ServerUrl & "/app/index.php/meetings/meeting/api/list/filter/" + searchstring
            Dim request_meetings_search As Net.HttpWebRequest = Net.HttpWebRequest.Create(url_meetings_search)
            request_meetings_search.Headers = auth_header
            request_meetings_search.Method = "GET"
            request_meetings_search.Accept = "application/json"
            Dim response_meetings_search As Net.HttpWebResponse = request_meetings_search.GetResponse()

            Dim strResponse As String = ""
            Using sr As New StreamReader(response_meetings_search.GetResponseStream())
                strResponse = sr.ReadToEnd
            End Using


            Dim responseObj_meetings_search = DeserializeObject(strResponse)
            Dim list_meetings As Object


            ' A totalCount below 1 means no meeting with this subject exists, which leads to a
            ' create. Otherwise the first returned item is the update target.
            list_meetings = responseObj_meetings_search("data")("totalCount")


            ' Each appointment's links carry the data[n] index of the batch it goes into.
            recipient_activity = ""
            ' n is the index the appointment will get: i if it will be created, j otherwise. For
            ' example, with two appointments already queued for creation (i = 2), a new one gets
            ' data[2]. If the meeting exists but is unchanged, the links built below are thrown
            ' away.
            Dim n As Integer = If(list_meetings < 1, i, j)
            If Not recipients Is Nothing Then
                Dim k As Integer = 0

                ' Each recipient's address is searched as a contact's primary email. k numbers the
                ' activity-item links within this one appointment.
                For Each orecipient In recipients
                    Dim myString As String
                    Dim emailfilter As Object
                    emailfilter = orecipient.Address
                    myString = ""

                    myString = "search[primaryEmail][emailAddress]=" & EncodeValue(CStr(emailfilter)) + "&sort=firstName.desc"


                    Dim auth_header_contact As New System.Net.WebHeaderCollection()
                    auth_header_contact.Clear()
                    auth_header_contact.Add("ZURMO_SESSION_ID: " & session_id)
                    auth_header_contact.Add("ZURMO_TOKEN: " & token)
                    auth_header_contact.Add("ZURMO_API_REQUEST_TYPE: REST")

                    Dim url_contact As String = My.Settings.ServerUrl + "/app/index.php/contacts/contact/api/list/filter/" + myString
                    Dim request_contact As Net.HttpWebRequest = Net.HttpWebRequest.Create(url_contact)


                    request_contact.Headers = auth_header_contact
                    request_contact.Method = "GET"
                    request_contact.Accept = "application/json"
                    Dim response_contact As Net.HttpWebResponse = request_contact.GetResponse()

                    Dim strResponse_contact As String = ""
                    Using sr_contact As New StreamReader(response_contact.GetResponseStream())
                        strResponse_contact = sr_contact.ReadToEnd
                    End Using


                    Dim responseObj_contact = DeserializeObject(strResponse_contact)
                    Dim list_contacts As Object

                    list_contacts = responseObj_contact("data")("totalCount")
                    Dim contactIds As String = ""
                    ' When several contacts match, only the id of the first returned item is used.
                    If list_contacts >= 1 Then
                        contactIds = responseObj_contact("data")("items")(0)("id")

                    End If


                    ' A recipient with no matching contact adds nothing. For n = 0, k = 1 and
                    ' contact id 42, this appends
                    ' data[0][modelRelations][activityItems][1][action]=add, then [modelId]=42,
                    ' then [modelClassName]=Contact.
                    recipient_activity = If(list_contacts < 1, recipient_activity, recipient_activity & "&data[" & n & "][modelRelations][activityItems][" & k & "][action]=add&data[" & n & "][modelRelations][activityItems][" & k & "][modelId]=" & contactIds & "&data[" & n & "][modelRelations][activityItems][" & k & "][modelClassName]=Contact")

                    ' k advances for every recipient, whether or not a contact was found.
                    k = k + 1

                Next
            End If

            ' No server meeting has this subject, so every field goes into the create batch under
            ' index i.
            If list_meetings < 1 Then
                create_param_category = create_param_category & "&data[" & i & "][category][call]= Call"
                create_param_starttime += "&data[" & i & "][startDateTime]=" & appointed_sdate
                create_param_endtime += "&data[" & i & "][endDateTime]=" & appointed_edate
                create_param_location = create_param_location & "&data[" & i & "][location]=" & EncodeValue(location)
                create_param_name = create_param_name & "&data[" & i & "][name]=" & EncodeValue(name)
                create_param_desc = create_param_desc & "&data[" & i & "][description]=" & EncodeValue(desc)
                create_explicitReadWriteModelPermissions = create_explicitReadWriteModelPermissions & "&data[" & i & "][explicitReadWriteModelPermissions][type]="
                create_recipient_contactid = create_recipient_contactid & recipient_activity
                i = i + 1
            ElseIf LastappointmentSync <= lastmodifieddate Then
                Dim meeting_id As String
                ' The id of the first search hit makes this entry an update of that server
                ' meeting.
                meeting_id = responseObj_meetings_search("data")("items")(0)("id")
                update_param_id = update_param_id & "&data[" & j & "][id]=" & meeting_id

                update_param_category = update_param_category & "&data[" & j & "][category][call]= Call"
                update_param_starttime += "&data[" & j & "][startDateTime]=" & appointed_sdate
                update_param_endtime += "&data[" & j & "][endDateTime]=" & appointed_edate
                update_param_location = update_param_location & "&data[" & j & "][location]=" & EncodeValue(location)
                update_param_name = update_param_name & "&data[" & j & "][name]=" & EncodeValue(name)
                update_param_desc = update_param_desc & "&data[" & j & "][description]=" & EncodeValue(desc)
                update_explicitReadWriteModelPermissions = update_explicitReadWriteModelPermissions & "&data[" & j & "][explicitReadWriteModelPermissions][type]="
                update_recipient_contactid = update_recipient_contactid & recipient_activity
                j = j + 1


            End If

        Next

        Dim create_final_parameters As String = ""

        Dim create_appointments_url As String = My.Settings.ServerUrl + "/app/index.php/meetings/meeting/api/create/"

        ' The field groups are joined into one form string that starts with "&". The data[]
        ' indices, not the order of the groups, decide which meeting each value belongs to.
        create_final_parameters = create_param_starttime & create_param_location & create_param_name & create_param_endtime & create_param_category & create_param_desc & create_recipient_contactid & create_explicitReadWriteModelPermissions
        Dim update_final_parameters As String = ""

        Dim update_appointments_url As String = My.Settings.ServerUrl + "/app/index.php/meetings/meeting/api/update/"

        update_final_parameters = update_param_starttime + update_param_endtime + update_param_location + update_param_name + update_param_category + update_param_id + update_param_desc + update_recipient_contactid + update_explicitReadWriteModelPermissions


        ' A helper is called only when its batch holds at least one appointment, and its count is
        ' passed along with it.
        If Not (i = 0) Then
            create_outlook_appointments_in_mavincrm(session_id, token, create_final_parameters, create_appointments_url, i)
        End If
        If Not (j = 0) Then
            update_outlook_appointments_in_mavincrm(session_id, token, update_final_parameters, update_appointments_url, j)
        End If


    End Sub

    ''' <summary>
    ''' Percent-encodes a value with Uri.EscapeDataString in chunks of at most 32000 characters,
    ''' which keeps each call below that method's input length limit. Null or empty input returns an
    ''' empty string.
    ''' </summary>
    Private Shared Function EncodeValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim sb As New System.Text.StringBuilder()
        Dim pos As Integer = 0
        While pos < value.Length
            ' Each chunk takes the remaining length, capped at 32000. With 40000 characters the
            ' chunks are 32000 and 8000, or 31999 and 8001 if the split would fall inside a
            ' surrogate pair.
            Dim len As Integer = Math.Min(32000, value.Length - pos)
            ' If a chunk would end on a high surrogate, it is shortened by one. This keeps the
            ' pair together in the next chunk, because a lone surrogate cannot be escaped.
            If pos + len < value.Length AndAlso Char.IsHighSurrogate(value(pos + len - 1)) Then len -= 1
            sb.Append(Uri.EscapeDataString(value.Substring(pos, len)))
            pos += len
        End While
        Return sb.ToString()
    End Function

End Class
