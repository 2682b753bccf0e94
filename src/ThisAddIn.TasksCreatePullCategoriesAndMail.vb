' Connects Outlook to a remote CRM web API over HTTP, sending session and token headers with each
' request. A task search pulls one page of recently modified tasks, maps each item's numeric
' status to a new code and passes its fields to FindTaskEmailByName_create. A dark purple sync
' category is created when no category with that name exists. A copy of the mail in the active
' inspector is then sent with that category, its recipients, its body and its attachments.
' Attachments are first saved to a folder on C: with spaces removed from their names, which is the
' same naming form_upload_crm applies before it posts a file as multipart form data and returns
' the id from the JSON reply.
Imports System.Net
Imports System.Text
Imports System.IO
Imports Newtonsoft.Json
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook

<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), Global.System.Security.Permissions.PermissionSet(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Partial Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.Outlook.OutlookAddInBase


    ''' <summary>
    ''' Needs a session id and token from an earlier login, and sends both as headers on the search
    ''' request. Fields of the reply are read by late-bound indexing into the parsed JSON.
    ''' </summary>
    Sub get_mavincrm_tasks_create(ByVal session_id As String, ByVal token As String)

        ' Lasttaskssync must parse as a date, or Date.Parse throws before any request is made. The
        ' time is moved back by addhours: a last sync at 10:00 with addhours 2 gives 08:00.
        Dim lastsync As Date = Date.Parse(My.Settings.Lasttaskssync)
        Dim addhours As Decimal = My.Settings.addhours
        lastsync = lastsync.AddHours(-addhours)

        Dim formattedd As String = ""

        formattedd = Format(lastsync, "yyyy-MM-dd HH:mm:ss")


        Dim data As Byte()
        ' Form-encoded search body with one clause, on modifiedDateTime with operator greaterThan.
        ' Structure 1 refers to that clause, and the pagination asks for a single page of 100
        ' items.
        Dim datas As String = "data[search][modelClassName]=Task&data[search][searchAttributeData][clauses][1][attributeName]=modifiedDateTime&data[search][searchAttributeData][clauses][1][operatorType]=greaterThan&data[search][searchAttributeData][clauses][1][value]=" & "2014-08-25" & "&data[search][searchAttributeData][structure]=1&data[pagination][page]=1&data[pagination][pageSize]=100"
        'Adding the request header fields
        Dim headerCollection As WebHeaderCollection = New WebHeaderCollection()
        headerCollection.Clear()
        headerCollection.Add("ZURMO_SESSION_ID: " + session_id)
        headerCollection.Add("ZURMO_TOKEN: " + token)
        headerCollection.Add("ZURMO_API_REQUEST_TYPE: REST")
        Dim requestUri As String = My.Settings.ServerUrl & "/app/index.php/tasks/task/api/search/filter/"

        Dim request3 As HttpWebRequest = CType(WebRequest.Create(requestUri), HttpWebRequest)
        ' Assigning the collection replaces any headers set before it. Accept and ContentType are
        ' set afterwards through their own properties.
        request3.Headers = headerCollection
        request3.Method = "POST"
        request3.Accept = "application/json"
        data = System.Text.Encoding.UTF8.GetBytes(datas)
        request3.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength must equal the UTF-8 byte count written next, not the length of the
        ' string.
        request3.ContentLength = data.Length
        Dim stream3 As Stream = request3.GetRequestStream()
        stream3.Write(data, 0, data.Length)
        stream3.Close()
        Dim response3 As WebResponse = request3.GetResponse()
        stream3 = response3.GetResponseStream()
        Dim sr3 As StreamReader = New StreamReader(stream3)
        Dim data2 As String = sr3.ReadToEnd()
        Dim jsonresponsetask = JsonConvert.DeserializeObject(data2)
        Dim taskCount = jsonresponsetask("data")("totalCount")
        Dim newstatus As String = ""
        ' totalCount counts every match, but only the first page of 100 is returned.
        If taskCount > 100 Then
            taskCount = 100
        End If

        ' With taskCount 0 the loop body never runs, and j indexes items within the returned page.
        For j As Integer = 0 To taskCount - 1


            Dim taskname = jsonresponsetask("data")("items")(j)("name").ToString


            Dim desctask = jsonresponsetask("data")("items")(j)("description").ToString
            Dim createdata = jsonresponsetask("data")("items")(j)("createdDateTime").ToString
            Dim duedate = jsonresponsetask("data")("items")(j)("dueDateTime").ToString
            Dim status = jsonresponsetask("data")("items")(j)("status")
            ' Remaps status codes 1, 2, 3, 4 and 5 to "0", "1", "3", "4" and "2". Any other value
            ' leaves newstatus as it was set for the previous item, or empty for the first item,
            ' because the variable is declared outside the loop.
            If status = 1 Then
                newstatus = "0"
            ElseIf status = 2 Then
                newstatus = "1"
            ElseIf status = 3 Then
                newstatus = "3"
            ElseIf status = 4 Then
                newstatus = "4"
            ElseIf status = 5 Then
                newstatus = "2"
            End If
            ' Each item is passed on as strings, and its dates keep the text form the server
            ' returned.
            FindTaskEmailByName_create(taskname, desctask, createdata, duedate, newstatus)

        Next
        'Close the Stream
        sr3.Close()
        stream3.Close()
        response3.Close()


    End Sub


    ''' <summary>
    ''' Adds the sync category to the current profile in dark purple with no shortcut key.
    ''' ListCategoryIDs calls this only when it finds no category with that name.
    ''' </summary>
    Private Sub CreateCategory()

        Dim OutlookNs As Object = Application.GetNamespace("MAPI")
        Dim NewCategory As Object = OutlookNs.Categories.Add("Sync To Mavincrm",
OlCategoryColor.olCategoryColorDarkPurple, OlCategoryShortcutKey.olCategoryShortcutKeyNone)
        NewCategory = Nothing
        OutlookNs = Nothing

    End Sub
    ''' <summary>
    ''' Makes sure the category used to tag sent mail exists. counter counts categories whose name
    ''' is exactly "Sync To Mavincrm". When there are none, or no categories at all, CreateCategory
    ''' runs once.
    ''' </summary>
    Private Sub ListCategoryIDs()

        Dim OutlookNs As Object = Application.GetNamespace("MAPI")
        Dim Category As Object
        Dim Catstring As String
        Dim counter As Integer


        counter = 0
        If OutlookNs.Categories.Count > 0 Then
            For Each Category In OutlookNs.Categories
                If Category.Name = "Sync To Mavincrm" Then
                    Catstring = Catstring & Category.Name & ": " _
                & Category.CategoryID & vbCrLf
                    counter = counter + 1


                End If

            Next
        End If
        If counter = 0 Then
            CreateCategory()
        End If

        Category = Nothing
        OutlookNs = Nothing
    End Sub

    Public Shared Function SendMail()

        Dim missing As Object = System.Type.Missing
        Dim app As Outlook.Application = Nothing
        Dim nspace As Outlook.NameSpace = Nothing
        Dim MyMail As MailItem = Nothing
        Dim olApp As Outlook.Application
        Dim olNs As Outlook.NameSpace
        Dim fromAdd As String
        Dim ToCopy As String
        Dim oldsubject, oldbody, olAttachmentName, olAttachmentdisplayename As String
        Dim recipients As Object
        Dim olInsp As Object
        Dim oRes As Object
        Dim entryidsend As Object
        Dim nocc As String
        Dim nbcc As String
        Dim f As Outlook.Attachment
        Dim r As Object
        Dim att As Object

        ' A new Application object is used only to read the active window. The current item of the
        ' inspector is the mail being copied.
        olApp = New Outlook.Application
        olNs = olApp.Session

        oldsubject = ""
        oldbody = ""
        fromAdd = ""
        ToCopy = ""
        olAttachmentdisplayename = ""
        olAttachmentName = ""
        nocc = ""
        nbcc = ""
        ' TypeName is "Inspector" only when an item window is active. Otherwise recipients stays
        ' Nothing and the function returns early.
        If TypeName(olApp.ActiveWindow) = "Inspector" Then
            olInsp = olApp.ActiveInspector.CurrentItem
            oldsubject = olInsp.Subject
            oldbody = olInsp.HTMLBody
            recipients = olInsp.Recipients
            entryidsend = olInsp.EntryID

            For Each f In olInsp.Attachments
                ' The folder is created the first time it is needed. Saved names lose their
                ' spaces, so "my report.pdf" is stored as "myreport.pdf".
                Dim attachmentfolder As String = "C:\" & "Mavincrm_outlook_attachments"
                If Not System.IO.Directory.Exists(attachmentfolder) Then
                    System.IO.Directory.CreateDirectory(attachmentfolder)
                End If
                olAttachmentName = f.FileName
                olAttachmentName = System.IO.Path.GetFileName(olAttachmentName.Replace(" ", ""))
                olAttachmentdisplayename = f.DisplayName

                f.SaveAsFile("C:\" & "Mavincrm_outlook_attachments" & "\" & olAttachmentName)


            Next


        End If

        ' With no mail open there is nothing to copy, and nothing is sent.
        If recipients Is Nothing Then Return oRes

        app = New Outlook.Application
        nspace = app.GetNamespace("MAPI")
        ' Logs on without showing a dialog and without starting a new session, so the running
        ' profile is used.
        nspace.Logon(missing, missing, False, False)

        MyMail = app.CreateItem(Outlook.OlItemType.olMailItem)


        ' Recipient Type 1, 2 and 3 are To, CC and BCC. Each address is appended after a
        ' semicolon, so To recipients A and B give ";A;B".
        For Each r In recipients

            Dim complete_ad = r.Address
            Dim recipient_type = r.Type

            If recipient_type = 1 Then
                ToCopy = ToCopy & ";" & r.Address

            ElseIf recipient_type = 2 Then
                nocc = nocc & ";" & r.Address

            ElseIf recipient_type = 3 Then
                nbcc = nbcc & ";" & r.Address
            End If

        Next

        With MyMail
            .To = ToCopy
            .Subject = oldsubject
            .HTMLBody = oldbody
            .BodyFormat = Outlook.OlBodyFormat.olFormatHTML
            .CC = nocc
            .BCC = nbcc
            ' The category name matches the one that ListCategoryIDs makes sure exists.
            .Categories = "Sync To Mavincrm"
        End With

        ' Reads the attachments again and attaches the files saved earlier. The file name must be
        ' derived exactly as in the first loop, or the path will not point to a saved file.
        ' Attachments with an empty display name are skipped.
        If TypeName(olApp.ActiveWindow) = "Inspector" Then
            olInsp = olApp.ActiveInspector.CurrentItem
            entryidsend = olInsp.EntryID

            For Each att In olInsp.Attachments
                If Not att.DisplayName = "" Then
                    olAttachmentName = att.FileName
                    olAttachmentName = System.IO.Path.GetFileName(olAttachmentName.Replace(" ", ""))
                    Dim oFile As String = "C:\" & "Mavincrm_outlook_attachments" & "\" & olAttachmentName
                    Dim oDispName As String = att.DisplayName

                    ' Position is one past the length of the plain-text body, which places each
                    ' attachment after the body text.
                    Dim oPosition As String = MyMail.Body.Length
                    Dim oAttachs As Outlook.Attachments = MyMail.Attachments
                    oAttachs.Add(oFile, , oPosition + 1, oDispName)
                End If

            Next


        End If

        ' Only the new copy is submitted. This code neither sends nor closes the item open in the
        ' inspector.
        MyMail.Send()




        app = Nothing

        olInsp = Nothing
        MyMail = Nothing
        ' oRes is never assigned, so the function returns Nothing on both paths.
        Return oRes
    End Function

    ''' <summary>
    ''' Both arguments are ByRef, so the caller's filename also loses its spaces. The file at
    ''' path\filename must exist, because its size sets ContentLength before the file is read.
    ''' </summary>
    Public Shared Function form_upload_crm(ByRef path As String, ByRef filename As String)
        filename = filename.Replace(" ", "")
        Dim filepath As String = path & "\" & filename

        Dim upload_url As String = My.Settings.ServerUrl & "/app/index.php/api/Filemodel/api/CustomPost/"
        Dim session_id As Object = GlobalVariables.session_id
        Dim token As Object = GlobalVariables.token
        Dim datastream As Stream
        Dim obj As Object
        Dim headerbytes() As Byte
        Dim trailingbytes() As Byte
        Dim fileBytes() As Byte


        Dim webheadernew1 As WebHeaderCollection = New WebHeaderCollection()

        webheadernew1.Clear()
        webheadernew1.Add("ZURMO_SESSION_ID: " & session_id)
        webheadernew1.Add("ZURMO_TOKEN: " & token)
        webheadernew1.Add("ZURMO_API_REQUEST_TYPE: REST")

        ' A random file name serves as a boundary string that is unlikely to occur in the file
        ' bytes.
        Dim boundary As String = System.IO.Path.GetRandomFileName()

        Dim postheader_customupload_image As StringBuilder = New StringBuilder()
        postheader_customupload_image.AppendLine("--" & boundary)
        postheader_customupload_image.Append("Content-Disposition: form-data; name=""file_contents"";")
        ' The filename follows the disposition without quotes, and removing spaces keeps it a
        ' single token.
        postheader_customupload_image.AppendFormat("filename={0}", filename)
        postheader_customupload_image.AppendLine()
        postheader_customupload_image.AppendLine("Content-Type: application/octet-stream")
        postheader_customupload_image.AppendLine()
        headerbytes = _
    System.Text.Encoding.UTF8.GetBytes(postheader_customupload_image.ToString())

        trailingbytes = _
 System.Text.Encoding.ASCII.GetBytes(vbCrLf + "--" & boundary + "--" & vbCrLf)

        Dim request2 As HttpWebRequest = CType(WebRequest.Create(upload_url), HttpWebRequest)
        request2.Headers = webheadernew1
        request2.ContentType = "multipart/form-data; boundary=" & boundary
        ' ContentLength must equal the combined length of the three writes below: header, file
        ' bytes and closing boundary.
        request2.ContentLength = headerbytes.Length + _
             (New System.IO.FileInfo(filepath)).Length + _
             trailingbytes.Length

        request2.Method = "POST"

        request2.Accept = "application/json"

        datastream = request2.GetRequestStream()
        datastream.Write(headerbytes, 0, headerbytes.Length)

        ' The whole file is read into memory in a single call.
        fileBytes = My.Computer.FileSystem.ReadAllBytes(filepath)
        datastream.Write(fileBytes, 0, fileBytes.Length)

        datastream.Write(trailingbytes, 0, trailingbytes.Length)

        datastream.Close()

        Dim response2 As HttpWebResponse = CType(request2.GetResponse(), HttpWebResponse)
        Dim datastream2 As Stream = response2.GetResponseStream()
        Dim reader2 As StreamReader = New StreamReader(datastream2)
        Dim responseText As String = reader2.ReadToEnd()
        response2.Close()

        obj = JsonConvert.DeserializeObject(responseText)

        ' The result is the id field of the JSON reply, read by late binding.
        form_upload_crm = obj("id")

    End Function


    Public Sub AddUserProperty()

    End Sub
End Class
