' Pushes the default Outlook calendar and task folders to a CRM server over its REST API, one
' folder per method. For each item the code looks up a CRM record by name with a GET request. No
' match queues the item for creation. A match queues an update of the first result's id, but only
' when the Outlook item changed at or after the last sync time stored in settings. Queued items
' become indexed form fields data[n][field], gathered into one create batch and one update batch
' that are each posted once after the scan, and EncodeFormValue percent-encodes free-text values
' before they enter a URL or form body.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Microsoft.Office.Tools.Outlook
Imports Newtonsoft.Json

<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ''' <summary>
    ''' Scans every appointment in the default calendar, links each to CRM contacts that match its
    ''' recipients' addresses, and sends at most one create and one update request for the whole
    ''' folder. counter_insert and counter_update start at 0 and give the data[n] index of the next
    ''' new and the next changed meeting, so the two batches are numbered independently.
    ''' </summary>
    Sub AccessItemsCalendar(session_id As String, ByRef token As String)

        Dim oCal As Microsoft.Office.Interop.Outlook.MAPIFolder = Me.Application.ActiveExplorer.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar)
        frm2.Label8.Text = ""

        frm2.Label8.Text = "Outlook Calender Items Sync to Mavincrm"

        Dim OutlookItems As Microsoft.Office.Interop.Outlook.Items = oCal.Items

        ' Only read here. A meeting already in the CRM is re-sent only if its LastModificationTime
        ' is at or after this value, while a new meeting is created whatever its modification
        ' time.
        Dim lastSyncTime As Date = My.Settings.LastappointmentSync

        Dim item_StartTime As String
        Dim item_EndTime As String
        Dim timehours As String


        Dim counter_insert As Integer
        Dim counter_update As Integer
        Dim postData_create = ""
        Dim post_create_startDTM = ""
        Dim post_create_endDTM = ""
        Dim post_create_location = ""
        Dim post_create_Name = ""
        Dim post_create_description = ""
        Dim postData_update = ""
        Dim post_update_startDTM = ""
        Dim post_update_endDTM = ""
        Dim post_update_location = ""
        Dim post_update_Name = ""
        Dim post_update_description = ""
        Dim post_update_itemid = ""
        ' These accumulators are declared without a value, so they start as Nothing; in Visual
        ' Basic, Nothing & s gives s, so the first append needs no special case.
        Dim post_modeltype As String
        Dim post_modeltype_update As String

        Dim post_create_useraccess As String
        Dim post_update_useraccess As String
        Dim post_update_contactid As String
        Dim post_create_contactid As String

        Dim sUrl_create As String
        Dim sUrl_update As String



        ' Any exception inside the loop ends the scan here, but the meetings gathered up to that
        ' point are still posted below, and the exception is then passed on to the caller.
        Dim scan_failure As Exception
        Try
            ' An item of another type in the folder is skipped.
            For Each entry As Object In OutlookItems
                Dim item As Microsoft.Office.Interop.Outlook.AppointmentItem = TryCast(entry, Microsoft.Office.Interop.Outlook.AppointmentItem)
                If item Is Nothing Then Continue For

                Dim item_start As Date = item.Start
                Dim item_end As Date = item.End
                Dim item_location_ As String = item.Location
                Dim item_subject_ As String = item.Subject
                Dim item_body_ As String = item.Body
                Dim item_modificationTimeappointment As Date = item.LastModificationTime
                Dim item_recipients As Microsoft.Office.Interop.Outlook.Recipients = item.Recipients
                Dim item_alldayevent As String = item.AllDayEvent

                Dim newstartdate As Date
                Dim newenddate As Date
                ' Start and end are shifted back by the addhours setting, a string converted to a
                ' number when negated, and then written as 24-hour text. With addhours = 5, a
                ' 14:30 start is sent as 09:30:00, and a 03:00 start moves to 22:00:00 on the
                ' previous day.
                Dim first_value1 As Date = Date.Parse(item_start)
                timehours = My.Settings.addhours
                newstartdate = first_value1.AddHours(-timehours)
                item_StartTime = newstartdate.ToString("yyyy-MM-dd HH:mm:ss")
                Dim first_value2 As Date = Date.Parse(item_end)
                newenddate = first_value2.AddHours(-timehours)
                item_EndTime = newenddate.ToString("yyyy-MM-dd HH:mm:ss")

                ' The subject is the only lookup key, so an existing record is matched by name
                ' alone. A subject such as Q&A is encoded to Q%26A so that its ampersand does not
                ' split the filter.
                Dim post_meetingdata As String = "search[name]=" & EncodeFormValue(item_subject_) & "&sort=name.desc"

                Dim sUrl_checkmeeting As Object
                Dim meetingItems As Object
                Dim responseText_checkmeeting As String = ""

                Dim myWebHeaderCollection2 As New WebHeaderCollection()

                myWebHeaderCollection2.Clear()

                ' Every request in this code carries the same three headers: the session id and
                ' token passed in, plus the REST request type.
                myWebHeaderCollection2.Add("ZURMO_SESSION_ID: " & session_id)
                myWebHeaderCollection2.Add("ZURMO_TOKEN: " & token)
                myWebHeaderCollection2.Add("ZURMO_API_REQUEST_TYPE: REST")

                sUrl_checkmeeting = My.Settings.ServerUrl & "/app/index.php/meetings/meeting/api/list/filter/" & post_meetingdata
                'create the request object

                Dim oRequest_checkmeeting As HttpWebRequest = DirectCast(WebRequest.Create(sUrl_checkmeeting), HttpWebRequest)
                'Attach the Header collection to request object
                oRequest_checkmeeting.Headers = myWebHeaderCollection2
                'specify method GET , POST
                oRequest_checkmeeting.Method = "GET"
                'specify the type of data in ACCEPT header. Not mandatory though for JSON

                oRequest_checkmeeting.Accept = "application/json"
                ' GetResponse throws a WebException for an error status, which ends the scan
                ' through the catch below.
                Dim oResponse_checkmeeting As HttpWebResponse = DirectCast(oRequest_checkmeeting.GetResponse, HttpWebResponse)

                Using oReader_checkmeeting = New StreamReader(oResponse_checkmeeting.GetResponseStream)
                    responseText_checkmeeting = oReader_checkmeeting.ReadToEnd
                End Using

                meetingItems = JsonConvert.DeserializeObject(responseText_checkmeeting)
                ' totalCount is a JSON token from the parsed object and is compared below through
                ' late binding, so a response without data.totalCount fails at this point.
                Dim totalcount_meeting As Object = meetingItems("data")("totalCount")


                Dim itemsId_meeting As String = ""
                ' The links carry the data[n] index of the batch this meeting goes into.
                Dim meeting_index As Integer = If(totalcount_meeting < 1, counter_insert, counter_update)
                If item_recipients IsNot Nothing Then

                    Dim i_contact As Integer = 0

                    ' Each recipient is looked up by address and linked to the first matching
                    ' contact. i_contact grows for every recipient, matched or not, so recipients
                    ' A (found), B (none) and C (found) give links at activityItems[0] and [2].
                    For Each item_contact In item_recipients

                        Dim item_useremails = item_contact.Address
                        Dim post_data_checkcontact As String = ""
                        post_data_checkcontact = "search[primaryEmail][emailAddress]=" & EncodeFormValue(item_useremails) & "&sort=firstName.desc"
                        Dim myWebHeaderCollection4 As New WebHeaderCollection()

                        myWebHeaderCollection4.Clear()

                        myWebHeaderCollection4.Add("ZURMO_SESSION_ID: " & session_id)
                        myWebHeaderCollection4.Add("ZURMO_TOKEN: " & token)
                        myWebHeaderCollection4.Add("ZURMO_API_REQUEST_TYPE: REST")

                        Dim sUrl_checkcontact As String = My.Settings.ServerUrl & "/app/index.php/contacts/contact/api/list/filter/" & post_data_checkcontact
                        'create the request object
                        Dim oRequest_checkcontact As HttpWebRequest = DirectCast(WebRequest.Create(sUrl_checkcontact), HttpWebRequest)
                        'Attach the Header collection to request object
                        oRequest_checkcontact.Headers = myWebHeaderCollection4
                        'specify method GET , POST
                        oRequest_checkcontact.Method = "GET"
                        'specify the type of data in ACCEPT header. Not mandatory though for JSON

                        oRequest_checkcontact.Accept = "application/json"
                        ' A failed contact lookup throws out of the recipient loop and so ends the
                        ' meeting scan as well.
                        Dim oResponse_checkcontact As HttpWebResponse = DirectCast(oRequest_checkcontact.GetResponse, HttpWebResponse)
                        Dim responseText_checkcontact As String = ""
                        Using oReader_checkcontact = New StreamReader(oResponse_checkcontact.GetResponseStream)
                            responseText_checkcontact = oReader_checkcontact.ReadToEnd
                        End Using

                        Dim contactItems = JsonConvert.DeserializeObject(responseText_checkcontact)
                        Dim totalcount_contact As Object = contactItems("data")("totalCount")


                        Dim itemsId As String = ""
                        If totalcount_contact >= 1 Then

                            ' When several contacts share the address, only the first result is
                            ' used, and the sort by firstName descending decides which contact
                            ' comes first.
                            itemsId = contactItems("data")("items")(0)("id")

                        End If
                        If totalcount_contact < 1 Then
                            itemsId_meeting = itemsId_meeting
                        Else


                            ' For meeting index 1, contact id 42 and position 0, this adds
                            ' &data[1][modelRelations][activityItems][0][action]=add followed by
                            ' the matching modelId=42 and modelClassName=Contact.
                            itemsId_meeting = itemsId_meeting & "&data[" & meeting_index & "][modelRelations][activityItems][" & i_contact & "][action]=add&data[" & meeting_index & "][modelRelations][activityItems][" & i_contact & "][modelId]=" & itemsId & "&data[" & meeting_index & "][modelRelations][activityItems][" & i_contact & "][modelClassName]=Contact"

                        End If
                        i_contact += 1

                    Next

                Else


                End If

                ' No meeting with this name exists in the CRM. Each field is appended to its own
                ' create string under data[counter_insert], and the index moves on only after all
                ' of them, so every field of one meeting shares one index.
                If totalcount_meeting < 1 Then

                    post_modeltype = post_modeltype & "&data[" & counter_insert & "][category][call]= Call"
                    post_create_startDTM = post_create_startDTM & "&data[" & counter_insert & "][startDateTime]=" & item_StartTime
                    post_create_endDTM = post_create_endDTM & "&data[" & counter_insert & "][endDateTime]=" & item_EndTime
                    post_create_location = post_create_location & "&data[" & counter_insert & "][location]=" & EncodeFormValue(item_location_)
                    post_create_Name = post_create_Name & "&data[" & counter_insert & "][name]=" & EncodeFormValue(item_subject_)
                    post_create_description = post_create_description & "&data[" & counter_insert & "][description]=" & EncodeFormValue(item_body_)
                    post_create_useraccess = post_create_useraccess & "&data[" & counter_insert & "][explicitReadWriteModelPermissions][type]="
                    post_create_contactid = post_create_contactid & itemsId_meeting

                    counter_insert = counter_insert + 1
                Else
                    ' An existing meeting that is unchanged since the last sync adds nothing, and
                    ' counter_update does not advance.
                    If item_modificationTimeappointment >= lastSyncTime Then

                        ' Of several CRM meetings with this name, the first in descending name
                        ' order is updated, so two Outlook meetings with the same subject both
                        ' update that one record.
                        Dim itemId As Object = meetingItems("data")("items")(0)("id")
                        post_update_itemid = post_update_itemid & "&data[" & counter_update & "][id]=" & itemId
                        post_modeltype_update = post_modeltype_update & "&data[" & counter_update & "][category][call]= Call"
                        post_update_startDTM = post_update_startDTM & "&data[" & counter_update & "][startDateTime]=" & item_StartTime
                        post_update_endDTM = post_update_endDTM & "&data[" & counter_update & "][endDateTime]=" & item_EndTime
                        post_update_location = post_update_location & "&data[" & counter_update & "][location]=" & EncodeFormValue(item_location_)
                        post_update_Name = post_update_Name & "&data[" & counter_update & "][name]=" & EncodeFormValue(item_subject_)
                        post_update_description = post_update_description & "&data[" & counter_update & "][description]=" & EncodeFormValue(item_body_)
                        post_update_useraccess = post_update_useraccess & "&data[" & counter_update & "][explicitReadWriteModelPermissions][type]="
                        post_update_contactid = post_update_contactid & itemsId_meeting

                        counter_update = counter_update + 1
                    Else

                    End If

                End If

            Next
        Catch ex As Exception
            ' The exception is kept rather than rethrown at once, so the batches built so far are
            ' still posted below.
            scan_failure = ex
        End Try

        postData_create = ""
        postData_update = ""

        sUrl_create = My.Settings.ServerUrl & "/app/index.php/meetings/meeting/api/create/"
        ' The create body is grouped by field, not by meeting. With two new meetings it begins
        ' &data[0][startDateTime]=…&data[1][startDateTime]=… and then moves on to the locations.
        ' Each piece starts with &, so the body itself starts with &.
        postData_create = post_create_startDTM & post_create_location & post_create_Name & post_create_endDTM & post_modeltype & post_create_description & post_create_contactid & post_create_useraccess

        sUrl_update = My.Settings.ServerUrl & "/app/index.php/meetings/meeting/api/update/"
        postData_update = post_update_startDTM & post_update_endDTM & post_update_location & post_update_Name & post_modeltype_update & post_update_itemid & post_update_description & post_update_contactid & post_update_useraccess
        ' A batch is posted only when at least one item was queued, and its item count is passed
        ' along with it.
        If counter_insert <> 0 Then
            create_outlook_appointments_in_mavincrm(session_id, token, postData_create, sUrl_create, counter_insert)
        Else

        End If
        If counter_update <> 0 Then
            update_outlook_appointments_in_mavincrm(session_id, token, postData_update, sUrl_update, counter_update)
        Else

        End If
        ' The exception is rethrown only after both batches are sent, and in that case the
        ' completion message below is not shown.
        If scan_failure IsNot Nothing Then Throw scan_failure
        frm2.Label8.Text = ""

        frm2.Label8.Text = "Outlook Calender Meetings created and updated to Mavincrm"

    End Sub

    ''' <summary>
    ''' Does for the default task folder what AccessItemsCalendar does for meetings, without contact
    ''' links and with a CRM status code for each task. Unlike the calendar scan it has no catch, so
    ''' a failed lookup ends the method before either batch is posted.
    ''' </summary>
    Sub AccessItemsTasks(session_id As String, ByRef token As String)


        Dim oTask As Microsoft.Office.Interop.Outlook.MAPIFolder = Me.Application.ActiveExplorer.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)

        frm2.Label8.Text = "Outlook Tasks Sync to Mavincrm"

        Dim OutlookTasksItems As Microsoft.Office.Interop.Outlook.Items
        OutlookTasksItems = oTask.Items
        Dim counter As Integer = 0
        Dim lastSyncTime As Date = My.Settings.Lasttaskssync
        Dim status_Value As String = ""
        Dim postData_create_task = ""
        Dim post_create_startDTM = ""
        Dim post_create_duedate = ""
        Dim post_create_naame = ""
        Dim post_create_description = ""
        Dim post_create_state = ""

        Dim postData_update_task = ""
        Dim post_update_startDTM = ""
        Dim post_update_duedate = ""
        Dim post_update_naame = ""
        Dim post_update_description = ""
        Dim post_update_state = ""
        Dim post_update_itemid = ""
        Dim counter_insert As Integer
        Dim counter_update As Integer

        Dim post_modeltype As String
        Dim post_modeltype_update As String
        Dim post_create_useraccess As String
        Dim post_update_useraccess As String

        ' The loop itself casts every entry to TaskItem, so an item of another type raises an
        ' exception instead of being skipped.
        For Each item As Microsoft.Office.Interop.Outlook.TaskItem In OutlookTasksItems

            Dim item_startdate As Date = item.StartDate
            Dim item_duedate As Date = item.DueDate
            Dim item_subject As String = item.Subject
            Dim item_body As String = item.Body
            Dim item_setreminder As String = item.ReminderSet
            Dim item_remindertime As String = item.ReminderTime
            Dim item_priority As String = item.SchedulePlusPriority
            Dim item_taskmodificationtime As Date = item.LastModificationTime
            Dim item_status As String = item.Status

            ' Outlook's five task states map to CRM status codes: not started 1, in progress 2,
            ' waiting 3, deferred 4 and complete 5. item_status holds the enum as text and is
            ' converted back for each comparison.
            If item_status = Outlook.OlTaskStatus.olTaskNotStarted Then

                status_Value = "1"
            ElseIf item_status = Outlook.OlTaskStatus.olTaskInProgress Then

                status_Value = "2"
            ElseIf item_status = Outlook.OlTaskStatus.olTaskComplete Then
                status_Value = "5"

            ElseIf item_status = Outlook.OlTaskStatus.olTaskWaiting Then
                status_Value = "3"
            ElseIf item_status = Outlook.OlTaskStatus.olTaskDeferred Then
                status_Value = "4"
            End If
            counter = counter + 1
            Dim post_data As String = ""
            ' Dates are cut to the day here, and the time is added when the field is appended
            ' below: 12:00:00 in every case except an updated due date.
            Dim post_startDateTime = item_startdate.ToString("yyyy-MM-dd")
            Dim post_dueDateTime = item_duedate.ToString("yyyy-MM-dd")
            Dim post_remindertime = Format(item_remindertime, "yyyy-MM-dd hh:mm:ss")

            post_data = "search[name]=" & EncodeFormValue(item_subject) & "&sort=name.desc"

            Dim sUrl_checkTask As Object
            Dim allobjects As Object
            Dim responseText_checkTask As String

            Dim myWebHeaderCollection2 As New WebHeaderCollection()

            myWebHeaderCollection2.Clear()

            myWebHeaderCollection2.Add("ZURMO_SESSION_ID: " & session_id)
            myWebHeaderCollection2.Add("ZURMO_TOKEN: " & token)
            myWebHeaderCollection2.Add("ZURMO_API_REQUEST_TYPE: REST")

            sUrl_checkTask = My.Settings.ServerUrl & "/app/index.php/tasks/task/api/list/filter/" & post_data
            'create the request object

            Dim oRequest_checkTask As HttpWebRequest = DirectCast(WebRequest.Create(sUrl_checkTask), HttpWebRequest)
            'Attach the Header collection to request object
            oRequest_checkTask.Headers = myWebHeaderCollection2
            'specify method GET , POST
            oRequest_checkTask.Method = "GET"
            'specify the type of data in ACCEPT header. Not mandatory though for JSON

            oRequest_checkTask.Accept = "application/json"
            Dim oResponse_checkTask As HttpWebResponse = DirectCast(oRequest_checkTask.GetResponse, HttpWebResponse)
            responseText_checkTask = ""
            Using oReader_checkTask = New StreamReader(oResponse_checkTask.GetResponseStream)
                responseText_checkTask = oReader_checkTask.ReadToEnd
            End Using

            allobjects = JsonConvert.DeserializeObject(responseText_checkTask)
            Dim totalcount_Task As Object = allobjects("data")("totalCount")

            ' A new task is created with 12:00:00 on both its start and its due date.
            If totalcount_Task < 1 Then

                post_modeltype = post_modeltype & "&data[" & counter_insert & "][category][call]= Call"
                ' Outlook's "None" date (the year 4501) is sent as no date.
                post_create_startDTM = post_create_startDTM & "&data[" & counter_insert & "][startDateTime]=" & If(item_startdate.Year = 4501, "", post_startDateTime & " 12:00:00")
                post_create_duedate = post_create_duedate & "&data[" & counter_insert & "][dueDateTime]=" & If(item_duedate.Year = 4501, "", post_dueDateTime & " 12:00:00")
                post_create_naame = post_create_naame & "&data[" & counter_insert & "][name]=" & EncodeFormValue(item_subject)
                post_create_description = post_create_description & "&data[" & counter_insert & "][description]=" & EncodeFormValue(item_body)
                post_create_state = post_create_state & "&data[" & counter_insert & "][status]=" & status_Value
                post_create_useraccess = post_create_useraccess & "&data[" & counter_insert & "][explicitReadWriteModelPermissions][type]="

                counter_insert = counter_insert + 1
            Else
                ' As with meetings, a task matched by name is updated only when it changed at or
                ' after the stored task sync time, and the update then uses the first result's id.
                If item_taskmodificationtime >= lastSyncTime Then
                    ' This is the CRM task's existing due date-time. Its time
                    ' part is reused, so an update moves the due date but keeps the time already
                    ' stored in the CRM. For a value ending in " 17:30:00", the Outlook due date
                    ' is sent with 17:30:00.
                    Dim crm_duedatetime As String = allobjects("data")("items")(0)("dueDateTime")
                    ' A CRM task with no due date, or none with a time, gets 12:00:00 as a new
                    ' task does.
                    Dim crm_duedatetime_parts() As String = If(crm_duedatetime, "").Split(" ")
                    Dim crm_duetime As String = If(crm_duedatetime_parts.Length > 1, crm_duedatetime_parts(1), "12:00:00")


                    Dim crm_taskid As String = allobjects("data")("items")(0)("id")
                    post_update_itemid = post_update_itemid & "&data[" & counter_update & "][id]=" & crm_taskid
                    post_modeltype_update = post_modeltype_update & "&data[" & counter_update & "][category][call]= Call"
                    post_update_startDTM = post_update_startDTM & "&data[" & counter_update & "][startDateTime]=" & If(item_startdate.Year = 4501, "", post_startDateTime & " 12:00:00")
                    post_update_duedate = post_update_duedate & "&data[" & counter_update & "][dueDateTime]=" & If(item_duedate.Year = 4501, "", post_dueDateTime & " " & crm_duetime & "")
                    post_update_naame = post_update_naame & "&data[" & counter_update & "][name]=" & EncodeFormValue(item_subject)
                    post_update_description = post_update_description & "&data[" & counter_update & "][description]=" & EncodeFormValue(item_body)
                    post_update_state = post_update_state & "&data[" & counter_update & "][status]=" & status_Value
                    post_update_useraccess = post_update_useraccess & "&data[" & counter_update & "][explicitReadWriteModelPermissions][type]="

                    counter_update = counter_update + 1

                End If
            End If

        Next

        postData_create_task = ""
        Dim sUrl_create As String
        sUrl_create = My.Settings.ServerUrl & "/app/index.php/tasks/task/api/create/"
        ' Both task bodies are grouped by field in the same way as the meeting bodies. The update
        ' body pairs each data[n][id] with the fields at the same n, and the create body carries
        ' no id.
        postData_create_task = post_create_startDTM & post_create_duedate & post_create_naame & post_create_description & post_modeltype & post_create_useraccess & post_create_state

        Dim sUrl_update As String
        postData_update_task = ""
        sUrl_update = My.Settings.ServerUrl & "/app/index.php/tasks/task/api/update/"
        postData_update_task = post_update_startDTM & post_update_duedate & post_update_naame & post_update_description & post_modeltype_update & post_update_itemid & post_update_useraccess & post_update_state
        If counter_insert <> 0 Then
            create_outlook_tasks_in_mavincrm(session_id, token, postData_create_task, sUrl_create, counter_insert)
        Else

        End If
        If counter_update <> 0 Then
            update_outlook_tasks_in_mavincrm(session_id, token, postData_update_task, sUrl_update, counter_update)
        Else

        End If
        frm2.Label8.Text = "Outlook Tasks created and updated to Mavincrm"
    End Sub

    ''' <summary>
    ''' Sends one form-encoded POST with the given body to the given URL, using the same three
    ''' session headers as the lookups, and reads the reply to the end without using it. It is
    ''' Shared, so it needs no add-in instance, and an error status surfaces as a WebException from
    ''' GetResponse.
    ''' </summary>
    Shared Sub create_outlook_contact_in_mavincrm(session_id As String, token As String, postData_create As String, sUrl_create As String, counter_insert As String)
        Dim myWebHeaderCollection1 As New WebHeaderCollection()

        myWebHeaderCollection1.Clear()

        myWebHeaderCollection1.Add("ZURMO_SESSION_ID: " & session_id)
        myWebHeaderCollection1.Add("ZURMO_TOKEN: " & token)
        myWebHeaderCollection1.Add("ZURMO_API_REQUEST_TYPE: REST")


        Dim oRequest_create As HttpWebRequest = DirectCast(WebRequest.Create(sUrl_create), HttpWebRequest)
        'Attach the Header collection to request object
        oRequest_create.Headers = myWebHeaderCollection1
        'specify method GET , POST
        oRequest_create.Method = "POST"
        'specify the type of data in ACCEPT header. Not mandatory though for JSON

        oRequest_create.Accept = "application/json"
        Dim oEncoding_create As Encoding = Encoding.UTF8()
        Dim byteData_create = oEncoding_create.GetBytes(postData_create)
        oRequest_create.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength is the UTF-8 byte count, not the string length, so a character such as é
        ' counts as two bytes.
        oRequest_create.ContentLength = byteData_create.Length
        Dim oRequestStream_create As Stream = oRequest_create.GetRequestStream
        oRequestStream_create.Write(byteData_create, 0, byteData_create.Length)
        ' The request stream is closed before GetResponse, which sends the request and waits for
        ' the reply.
        oRequestStream_create.Close()
        Dim oResponse_create As WebResponse = oRequest_create.GetResponse
        oRequestStream_create = oResponse_create.GetResponseStream()
        Dim oReader_create As New StreamReader(oRequestStream_create)
        Dim responseText_create As String = oReader_create.ReadToEnd
        oReader_create.Close()
        oRequestStream_create.Close()
        oResponse_create.Close()

    End Sub

    ''' <summary>
    ''' Percent-encodes text for a URL query or form body with Uri.EscapeDataString, in pieces of at
    ''' most 32000 characters because that method rejects very long strings. Null and empty both
    ''' give an empty string, so a meeting with no location sends data[n][location]= with nothing
    ''' after it.
    ''' </summary>
    Private Shared Function EncodeFormValue(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim sb As New StringBuilder()
        Dim i As Integer = 0
        While i < value.Length
            Dim len As Integer = Math.Min(32000, value.Length - i)
            ' A piece never ends on a high surrogate, because its low surrogate would start the
            ' next piece and could not be escaped alone. A 70000-character text splits into 32000,
            ' 32000 and 6000, but if index 31999 is a high surrogate the first piece has 31999
            ' characters and the pair goes to the next. The last piece is never shortened, since i
            ' + len then equals the length.
            If i + len < value.Length AndAlso Char.IsHighSurrogate(value(i + len - 1)) Then len -= 1
            sb.Append(Uri.EscapeDataString(value.Substring(i, len)))
            i += len
        End While
        Return sb.ToString()
    End Function

End Class
