' Pushes the Outlook tasks carrying the "Sync To Mavincrm" category from the default Tasks folder
' to the CRM's REST task API. For each task it first asks the CRM list endpoint for tasks with the
' same name. With no match, the task's fields are queued for creation. With a match, the task is
' queued as an update of the first match, but only if it changed since the stored last sync date.
' Queued fields build up in one form string per field kind, and after the loop these are joined
' and passed once to create_outlook_tasks_in_mavincrm and once to
' update_outlook_tasks_in_mavincrm.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ''' <summary>
    ''' session_id and token are sent as the ZURMO_SESSION_ID and ZURMO_TOKEN headers on every list
    ''' lookup, and are passed on to the create and update calls.
    ''' </summary>
    Public Sub Access_category_tasks(ByVal session_id As String, ByRef token As String)


        Dim OLApp As Outlook.Application
        Dim OLNamespace As Outlook._NameSpace
        Dim tasksFolder As Outlook.MAPIFolder
        Dim allTasksFolderItems As Outlook._Items
        Dim categoryTasks As Object

        OLApp = New Outlook.Application
        OLNamespace = OLApp.Session
        tasksFolder = OLNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        allTasksFolderItems = tasksFolder.Items
        Dim restrictionString As String = "[Categories] = 'Sync To Mavincrm'"
        categoryTasks = allTasksFolderItems.Restrict(restrictionString)

        frm2.Label8.Text = "Outlook Tasks Sync to Mavincrm"

        Dim last_sync_Date As Date
        ' A task that already exists in the CRM is sent as an update only when its
        ' LastModificationTime is at or after this stored value.
        last_sync_Date = My.Settings.Lasttaskssync


        ''Create tasks''
        Dim createstartdate As String = ""
        ' Each create string gathers one field for all new tasks as "&data[i][field]=value" pairs.
        ' The shared index i keeps the fields of one task together across the separate strings.
        Dim createduedate As String = ""
        Dim createsubject As String = ""
        Dim createbody As String = ""
        Dim createcategory As String = ""
        Dim createstatus As String = ""
        Dim createpermissiongrant As String = ""
        ' This counts queued creations and is the index for the next one, so new tasks are
        ' numbered 0, 1, 2 and so on.
        Dim create_count_i As Integer = 0

        ''Update tasks''
        Dim update_category As String = ""
        ' These update strings work like the create strings, with their own index update_count_i
        ' and an extra id field that names the CRM task to change.
        Dim update_due_date_Time As String = ""
        Dim update_startdate As String = ""
        Dim update_duedate As String = ""
        Dim update_subject_call As String = ""
        Dim update_body_call As String = ""
        Dim update_status As String = ""
        Dim update_status_call As String = ""
        Dim update_permission_grant As String = ""
        Dim update_count_i As Integer = 0
        Dim update_id As String = ""
        Dim task_i As Integer = 0


        For Each task_item As Outlook.TaskItem In categoryTasks
            Dim taskstart As Date = task_item.StartDate
            Dim taskdue As Date = task_item.DueDate
            Dim tasksubject As String = task_item.Subject
            Dim taskbody As String = task_item.Body
            Dim reminderset As String = task_item.ReminderSet
            Dim remindertime As String = task_item.ReminderTime
            Dim part As String = ""
            Dim priority_for_status As String = task_item.SchedulePlusPriority
            Dim taskmodified = task_item.LastModificationTime
            Dim taskstatus As String = task_item.Status
            ' The Outlook status is mapped to the CRM status code: not started 1, in progress 2,
            ' waiting 3, deferred 4, complete 5.
            Select Case taskstatus
                Case Outlook.OlTaskStatus.olTaskNotStarted
                    update_status = "1"
                Case Outlook.OlTaskStatus.olTaskInProgress
                    update_status = "2"
                Case Outlook.OlTaskStatus.olTaskComplete
                    update_status = "5"
                Case Outlook.OlTaskStatus.olTaskWaiting
                    update_status = "3"
                Case Outlook.OlTaskStatus.olTaskDeferred
                    update_status = "4"
            End Select

            task_i = task_i + 1


            part = ""

            Dim startday As String = taskstart.ToString("yyyy-MM-dd")
            Dim duedate As String = taskdue.ToString("yyyy-MM-dd")
            Dim strdueTime As String = Format(remindertime, "yyyy-MM-dd hh:mm:ss")
            ' Results are sorted by name descending, and the update path always takes item 0. The
            ' subject is escaped so that "&", "#" or "=" in it cannot cut or split the query.
            part = "search[name]=" + EncodeFormValue(tasksubject) + "&sort=name.desc"
            Dim headers As New WebHeaderCollection

            headers.Clear()
            headers.Add("ZURMO_SESSION_ID: " & session_id)
            headers.Add("ZURMO_TOKEN: " & token)
            headers.Add("ZURMO_API_REQUEST_TYPE: REST")
            ' The escaped query is appended after "filter/", giving a URL such as ServerUrl +
            ' "/app/index.php/tasks/task/api/list/filter/search[name]=...&sort=name.desc".
            Dim url = My.Settings.ServerUrl & "/app/index.php/tasks/task/api/list/" & "filter/" & part

            Dim request As HttpWebRequest = WebRequest.Create(url)
            request.Headers = headers
            request.Method = "GET"
            request.Accept = "application/json"
            ' GetResponse throws a WebException for an error status or a failed connection. That
            ' ends the whole method before anything is created or updated.
            Dim response As HttpWebResponse = request.GetResponse()
            Dim jsonString As String = ""


            Using reader As New StreamReader(response.GetResponseStream())
                jsonString = reader.ReadToEnd()
            End Using


            ' Without a target type, the JSON becomes a Json.NET token tree, which is read below
            ' through late-bound string indexing.
            Dim jsonResponse As Object = JsonConvert.DeserializeObject(jsonString)

            Dim tasks_count As Object = jsonResponse("data")("totalCount")
            ' A totalCount of 0 means no CRM task has this name, so the task is queued for
            ' creation. Any higher count takes the update path.
            If tasks_count < 1 Then

                ' The category is always sent as "Call", whatever categories the Outlook task has.
                createcategory += "&data[" & create_count_i & "][category][call]= Call"
                ' Outlook's "None" date (the year 4501) is sent as no date.
                createstartdate += "&data[" & create_count_i & "][startDateTime]=" & If(taskstart.Year = 4501, "", startday + " 12:00:00")
                createduedate += "&data[" & create_count_i & "][dueDateTime]=" & If(taskdue.Year = 4501, "", duedate + " 12:00:00")
                createsubject += "&data[" & create_count_i & "][name]=" + EncodeFormValue(tasksubject) + ""
                createbody += "&data[" & create_count_i & "][description]=" + EncodeFormValue(taskbody) + ""
                createstatus += "&data[" & create_count_i & "][status]=" + update_status + ""
                createpermissiongrant += "&data[" & create_count_i & "][explicitReadWriteModelPermissions][type]="
                create_count_i = create_count_i + 1
            Else
                ' A task that has a CRM match but has not changed since the last sync is skipped
                ' and is not queued at all.
                If (last_sync_Date <= taskmodified) Then
                    update_due_date_Time = jsonResponse("data")("items")(0)("dueDateTime")
                    Dim utcString As String = update_due_date_Time

                    ' The time part after the space in the CRM due date is reused, so updates
                    ' change only the date. A CRM task with no due date, or none with a time,
                    ' gets 12:00:00 as a new task does.
                    Dim utcstr() = If(utcString, "").Split(" ")
                    ' For a CRM value like "yyyy-MM-dd 09:30:00", the split gives "09:30:00",
                    ' which is then joined to the Outlook due date.
                    Dim timestr As String = If(utcstr.Length > 1, utcstr(1), "12:00:00")
                    Dim task_id As String = jsonResponse("data")("items")(0)("id")


                    ' The id of the first returned item decides which CRM task gets updated. With
                    ' several same-named matches, that is the first in descending name order.
                    update_id += "&data[" & update_count_i & "][id]=" + task_id + ""
                    update_category += "&data[" & update_count_i & "][category][call]= Call"
                    update_startdate += "&data[" & update_count_i & "][startDateTime]=" & If(taskstart.Year = 4501, "", startday + " 12:00:00")
                    update_duedate += "&data[" & update_count_i & "][dueDateTime]=" & If(taskdue.Year = 4501, "", duedate + " " & timestr + "")
                    update_subject_call += "&data[" & update_count_i & "][name]=" + EncodeFormValue(tasksubject) + ""
                    update_body_call += "&data[" & update_count_i & "][description]=" + EncodeFormValue(taskbody) + ""
                    update_status_call += "&data[" & update_count_i & "][status]=" + update_status + ""

                    update_permission_grant += "&data[" & update_count_i & "][explicitReadWriteModelPermissions][type]="
                    update_count_i = update_count_i + 1
                End If

            End If

        Next
        Dim sendstring = ""
        Dim create_url = My.Settings.ServerUrl & "/app/index.php/tasks/task/api/create/"
        ' Every pair starts with "&" and carries its own index, so the order in which the field
        ' strings are joined does not pair fields with the wrong task.
        sendstring = createstartdate + createduedate + createsubject + createbody + createcategory + createpermissiongrant + createstatus

        Dim updatestring = ""
        Dim update_url = My.Settings.ServerUrl & "/app/index.php/tasks/task/api/update/"
        updatestring = update_startdate + update_duedate + update_subject_call + update_body_call + update_category + update_id + update_permission_grant + update_status_call

        ' A batch is sent only when at least one task was queued for it, so an empty create or
        ' update request is never made.
        If create_count_i <> 0 Then
            create_outlook_tasks_in_mavincrm(session_id, token, sendstring, create_url, create_count_i)
        End If

        If update_count_i <> 0 Then
            update_outlook_tasks_in_mavincrm(session_id, token, updatestring, update_url, update_count_i)
        End If

        frm2.Label8.Text = "Outlook Tasks created and updated to Mavincrm"
    End Sub
End Class
