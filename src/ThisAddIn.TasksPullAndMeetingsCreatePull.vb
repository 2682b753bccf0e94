' Pulls tasks and meetings from the CRM's REST search API and mirrors them into the user's default
' Outlook folders. get_mavincrm_tasks asks for tasks modified since the last task sync time,
' pulled back by the addhours setting. It maps each task's CRM status to an Outlook task status
' and passes the task to FindTaskEmailByName, which updates the Outlook task with the same
' subject. FindTaskEmailByName_create is the create path: through AddTasks it adds a task only
' when no task has that subject. get_mavincrm_meetings_create fetches meetings whose category is
' Meeting, shifts their times forward by addhours, builds an attendee string and hands each
' meeting to FindMeetingEmailByName_create.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports VB = Microsoft.VisualBasic

Partial Public Class ThisAddIn

    ''' <summary>
    ''' Creates a new Outlook task item, fills it from the arguments and saves it, then reports
    ''' success on frm2.Label8. status is stored as Outlook's task status number, so it must be one
    ''' of the values produced by the mapping in get_mavincrm_tasks.
    ''' </summary>
    Public Sub AddTasks(ByVal name As String, ByVal description As String, ByVal startDateTime As Date, ByVal endDateTime As Date, ByVal status As Integer)
        Dim task As Outlook.TaskItem
        task = Me.Application.CreateItem(Outlook.OlItemType.olTaskItem)
        Dim sdate As Date = Date.Parse(startDateTime)
        Dim edate As Date = Date.Parse(endDateTime)

        Dim item As Outlook.TaskItem = task

        item.Subject = name
        item.Body = description
        item.StartDate = sdate
        item.DueDate = edate
        item.Status = status

        ' Until Save runs, the created item is not stored in any folder.
        item.Save()
        frm2.Label8.Text = "Mavincrm task Created to Outlook"
        item = Nothing
    End Sub

    ''' <summary>
    ''' Update-only path: it changes the first task whose subject exactly equals name and does
    ''' nothing when there is no such task. startDateTime must parse as a date, or Date.Parse throws
    ''' before any lookup result is used.
    ''' </summary>
    Public Sub FindTaskEmailByName(ByVal name As String, ByVal description As String, ByVal startDateTime As String, ByVal endDateTime As String, ByVal status As Integer)
        Dim [nameSpace] As Outlook.NameSpace
        Dim root As Outlook.MAPIFolder
        Dim items As Outlook.Items
        Dim oItem As Outlook.TaskItem 'ContactItem

        [nameSpace] = Me.Application.GetNamespace("MAPI")
        root = [nameSpace].GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        items = root.Items

        ' Single quotes are doubled so the name fits inside the quoted filter, so Bob's call
        ' becomes 'Bob''s call'. Find returns only the first match, so with duplicate subjects
        ' only one task is updated.
        oItem = items.Find(String.Format("[Subject]='{0}'", Replace(name, "'", "''")))
        Dim sdate As Date = Date.Parse(startDateTime)
        ' A CRM task with no due date gets Outlook's "None" date.
        Dim edate As Date = If(endDateTime = "", #1/1/4501#, Date.Parse(endDateTime))

        If (Not oItem Is Nothing) Then
            oItem.Subject = name
            oItem.Body = description
            oItem.StartDate = sdate
            oItem.Status = status
            oItem.DueDate = edate
            oItem.Save()
            frm2.Label8.Text = "Mavincrm task Updated to Outlook"
        Else
        End If

    End Sub

    ''' <summary>
    ''' Create-only counterpart of FindTaskEmailByName: an existing task with the same subject is
    ''' left untouched, and otherwise AddTasks creates one from the already parsed dates.
    ''' </summary>
    Public Sub FindTaskEmailByName_create(ByVal name As String, ByVal description As String, ByVal startDateTime As String, ByVal endDateTime As String, status As Integer)
        Dim [nameSpace] As Outlook.NameSpace
        Dim root As Outlook.MAPIFolder
        Dim items As Outlook.Items
        Dim oItem As Outlook.TaskItem 'ContactItem

        [nameSpace] = Me.Application.GetNamespace("MAPI")
        root = [nameSpace].GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        items = root.Items

        oItem = items.Find(String.Format("[Subject]='{0}'", Replace(name, "'", "''")))
        Dim sdate As Date = Date.Parse(startDateTime)
        ' A CRM task with no due date gets Outlook's "None" date.
        Dim edate As Date = If(endDateTime = "", #1/1/4501#, Date.Parse(endDateTime))

        If Not (oItem Is Nothing) Then
        Else
            AddTasks(name, description, sdate, edate, status)


        End If

    End Sub

    'get project
    Public Sub get_mavincrm_tasks(ByVal session_id As String, ByVal token As String)

        ' The saved last-sync string must parse as a date, or the sync stops here with an
        ' exception.
        Dim dateString As String = My.Settings.Lasttaskssync()
        Dim LastSyncDate As Date = Date.Parse(dateString)

        Dim hours As Decimal = My.Settings.addhours
        ' Moving the cutoff back by addhours widens the window, so with a last sync at 10:00 and
        ' addhours 2 the search asks for tasks modified after 08:00.
        LastSyncDate = LastSyncDate.AddHours(-hours)
        Dim FormattedDate As [String] = Format(LastSyncDate, "yyyy-MM-dd HH:mm:ss")

        'api CRM
        Dim postData As String = "data[search][modelClassName]=Task&data[search][searchAttributeData][clauses][1][attributeName]=modifiedDateTime&data[search][searchAttributeData][clauses][1][operatorType]=greaterThan&data[search][searchAttributeData][clauses][1][value]=" & FormattedDate & "&data[search][searchAttributeData][structure]=1&data[pagination][page]=1&data[pagination][pageSize]=100"

        ' These three headers carry the session and token from the caller and ask for the REST
        ' form of the API. The request depends on them.
        Dim headers As New Net.WebHeaderCollection
        headers.Clear()
        headers.Add("ZURMO_SESSION_ID: " & session_id)
        headers.Add("ZURMO_TOKEN: " & token)
        headers.Add("ZURMO_API_REQUEST_TYPE: REST")

        Dim requestUri As String = (My.Settings.ServerUrl & "/app/index.php/tasks/task/api/search/filter/")
        Dim request As Net.HttpWebRequest = Net.WebRequest.Create(requestUri)
        request.Headers = headers
        request.Method = "POST"
        request.Accept = "application/json"
        ' ContentLength must be the byte count of the UTF-8 encoded body, not its character count,
        ' because the two differ for non-ASCII text.
        Dim postBytes As Byte() = Text.Encoding.UTF8.GetBytes(postData)
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = postBytes.Length
        Dim stream As IO.Stream = request.GetRequestStream()
        stream.Write(postBytes, 0, postBytes.Length)
        stream.Close()

        'checking response
        Dim response As Net.WebResponse = request.GetResponse()

        stream = response.GetResponseStream()
        Dim sr As New IO.StreamReader(stream)
        'get response from CRM
        Dim responseMessage As String = sr.ReadToEnd()

        'converting json response to object
        Dim objResponse As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(responseMessage)

        ' dataCount is late bound from the parsed JSON, so the comparison and subtraction below
        ' rely on runtime conversion of the JSON number.
        Dim dataCount = (objResponse("data")("totalCount"))
        Dim Description As String
        Dim created As String
        Dim DueDateTime As String
        Dim statu_id As String = ""

        ' totalCount counts every match, but only the first page of 100 is returned. When it is 0,
        ' finalcout is -1 and the loop body never runs.
        If dataCount > 100 Then
            dataCount = 100
        End If
        Dim finalcout As Integer = dataCount - 1
        Dim i As Integer
        For i = 0 To finalcout

            ' Each field is read by key and converted with ToString, so an item without one of
            ' these keys raises an error and ends the loop.
            Dim Name As String = (objResponse("data")("items")(i)("name").ToString)
            Description = (objResponse("data")("items")(i)("description").ToString)
            created = (objResponse("data")("items")(i)("createdDateTime").ToString)
            DueDateTime = (objResponse("data")("items")(i)("dueDateTime").ToString)

            ' CRM statuses 1 to 5 become Outlook's OlTaskStatus values: 1 gives 0 (not started), 2
            ' gives 1 (in progress), 3 gives 3 (waiting), 4 gives 4 (deferred) and 5 gives 2
            ' (complete). Any other value leaves statu_id as it was for the previous item.
            Dim status = (objResponse("data")("items")(i)("status"))
            If (status = 1) Then
                statu_id = "0"
            ElseIf (status = 2) Then
                statu_id = "1"
            ElseIf (status = 3) Then
                statu_id = "3"
            ElseIf (status = 4) Then
                statu_id = "4"
            ElseIf (status = 5) Then
                statu_id = "2"
            End If
            ' The CRM creation time is passed as the Outlook start date, and the string status is
            ' converted to the Integer parameter.
            FindTaskEmailByName(Name, Description, created, DueDateTime, statu_id)
        Next
        ' The reader, the stream and the response are closed only after every item has been
        ' processed, so an exception in the loop leaves them open.
        sr.Close()
        stream.Close()
        response.Close()

    End Sub
    ''' <summary>
    ''' Unlike the task pull, the search body filters only on the category value Meeting, so every
    ''' call returns the same first 100 meetings whatever the last sync time is.
    ''' </summary>
    Public Sub get_mavincrm_meetings_create(ByVal session_id As String, ByVal token As String)

        ' LastappointmentSync must hold a parseable date. Its shifted value is computed but does
        ' not reach the request body.
        Dim dateString As String = My.Settings.LastappointmentSync()
        Dim LastSyncDate As Date = Date.Parse(dateString)

        Dim hours As Decimal = My.Settings.addhours
        LastSyncDate = LastSyncDate.AddHours(-hours)
        Dim FormattedDate As [String] = Format(LastSyncDate, "yyyy-MM-dd HH:mm:ss")

        'api CRM
        Dim postData As String = "data[search][modelClassName]=Meeting&data[search][searchAttributeData][clauses][1][attributeName]=category&data[search][searchAttributeData][clauses][1][relatedAttributeName]=value&data[search][searchAttributeData][clauses][1][operatorType]=equals&data[search][searchAttributeData][clauses][1][value]=Meeting&data[search][searchAttributeData][structure]=1&data[pagination][page]=1&data[pagination][pageSize]=100"

        Dim headers As New Net.WebHeaderCollection
        headers.Clear()
        headers.Add("ZURMO_SESSION_ID: " & session_id)
        headers.Add("ZURMO_TOKEN: " & token)
        headers.Add("ZURMO_API_REQUEST_TYPE: REST")

        Dim requestUri As String = (My.Settings.ServerUrl & "/app/index.php/meetings/meeting/api/search/filter/")
        Dim request As Net.HttpWebRequest = Net.WebRequest.Create(requestUri)
        request.Headers = headers
        request.Method = "POST"
        request.Accept = "application/json"
        Dim postBytes As Byte() = Text.Encoding.UTF8.GetBytes(postData)
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = postBytes.Length
        Dim stream As IO.Stream = request.GetRequestStream()
        stream.Write(postBytes, 0, postBytes.Length)
        stream.Close()

        'checking response
        Dim response As Net.WebResponse = request.GetResponse()

        stream = response.GetResponseStream()
        Dim sr As New IO.StreamReader(stream)
        'get response from CRM
        Dim responseMessage As String = sr.ReadToEnd()

        'converting json response to object
        Dim objResponse As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(responseMessage)

        ' As in the task pull, totalCount is capped to the 100 items that one page returns.
        Dim dataCount = (objResponse("data")("totalCount"))
        Dim description As String
        Dim location As String
        Dim start As String
        Dim Name As String
        Dim End_date As String
        Dim start_date As Object
        Dim end_date_value As Object
        ' Only the first page of 100 is returned.
        If dataCount > 100 Then
            dataCount = 100
        End If
        Dim finalcout As Integer = dataCount - 1
        Dim i As Integer
        Dim current As Object
        Dim attendees As String
        For i = 0 To finalcout

            Name = (objResponse("data")("items")(i)("name").ToString) 'meeting name
            description = (objResponse("data")("items")(i)("description").ToString) 'description
            location = (objResponse("data")("items")(i)("location").ToString) 'location
            ' The CRM times are shifted forward by the same addhours, so a start of 14:00 with
            ' addhours 2 is passed on as 16:00, in yyyy-MM-dd HH:mm:ss form.
            start_date = (objResponse("data")("items")(i)("startDateTime")) 'start date
            Dim start_dateObj As Date = Date.Parse(start_date) 'start date
            start_dateObj = start_dateObj.AddHours(hours)
            start = start_dateObj.ToString("yyyy-MM-dd HH:mm:ss")

            ' An all-zero end time marks a meeting with no end, so the start time is used instead
            ' and the meeting gets zero length.
            If ((objResponse("data")("items")(i)("endDateTime") = "0000-00-00 00:00:00")) Then
                end_date_value = (objResponse("data")("items")(i)("startDateTime"))
            Else
                end_date_value = (objResponse("data")("items")(i)("endDateTime"))
            End If

            Dim End_dateObj As Date = Date.Parse(end_date_value)
            End_dateObj = End_dateObj.AddHours(hours)
            End_date = End_dateObj.ToString("yyyy-MM-dd HH:mm:ss")


            ' Resetting the string per meeting keeps attendees from one meeting out of the next.
            attendees = ""
            If Not (objResponse("data")("items")(i)("attendees") Is Nothing) Then
                If (objResponse("data")("items")(i)("attendees").count > 0) Then
                    ' Only attendees listed under Contact are collected. Each adds text shaped
                    ' like First Last (email) ; with a trailing separator.
                    If Not (objResponse("data")("items")(i)("attendees")("Contact") Is Nothing) Then

                        For Each current In objResponse("data")("items")(i)("attendees")("Contact")
                            Dim email As Object
                            email = current("email")
                            Dim fname As Object
                            fname = current("firstName")
                            Dim lname As Object
                            lname = current("lastName")

                            attendees = attendees & fname & " " & lname & " " & "(" & email & ") ;"
                        Next
                    End If
                End If
            End If
            ' Meetings are passed on with both times as shifted strings and attendees as one
            ' string, which is empty when no Contact attendees exist.
            FindMeetingEmailByName_create(Name, description, location, start, End_date, attendees)


        Next
        ' Cleanup happens only after all meetings succeed, so any parse failure above skips it.
        sr.Close()
        stream.Close()
        response.Close()

    End Sub

End Class
