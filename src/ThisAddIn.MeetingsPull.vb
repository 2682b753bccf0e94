' Fetches meetings changed since the last appointment sync from a server's REST search API and
' passes each one to FindMeetingEmailByName. The method builds a form-encoded search query, posts
' it with session and token headers, and parses the JSON reply without a fixed type. It then turns
' each item's fields into strings. The configured hour offset is subtracted from the sync time on
' the way out and added back to each meeting's times on the way in. Only the first page, of at
' most 100 results, is handled.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Outlook
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop.Outlook.OlItemType
Imports System
Imports System.Security.Principal
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports System.Text
<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 Global.System.Security.Permissions.PermissionSet(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.Outlook.OutlookAddInBase

    Public Sub get_mavincrm_meetings(ByVal session_id As String, ByVal token As String)
        ' LastappointmentSync must parse as a date, or DateTime.Parse throws before any request is
        ' sent.
        Dim start_date As DateTime = DateTime.Parse(My.Settings.LastappointmentSync)
        Dim addhours As Decimal = My.Settings.addhours
        ' With addhours 3, a sync time of 10:00 is queried as 07:00, shifting local time to the
        ' server's clock.
        start_date = start_date.AddHours(-addhours)
        Dim start_date_format As String = Strings.Format(start_date, "yyyy-MM-dd HH:mm:ss")
        ' The single filter clause has index 1, which is the clause that structure=1 refers to;
        ' the page size of 100 caps the result set.
        Dim postData As String = "data[search][modelClassName]=Meeting&data[search][searchAttributeData][clauses][1][attributeName]=modifiedDateTime&data[search][searchAttributeData][clauses][1][operatorType]=greaterThan&data[search][searchAttributeData][clauses][1][value]=" & start_date_format & "&data[search][searchAttributeData][structure]=1&data[pagination][page]=1&data[pagination][pageSize]=100"
        Dim header = New WebHeaderCollection()
        header.Clear()

        header.Add("ZURMO_SESSION_ID: " & session_id)
        header.Add("ZURMO_TOKEN: " & token)
        header.Add("ZURMO_API_REQUEST_TYPE: REST")
        Dim url As String = My.Settings.ServerUrl + "/app/index.php/meetings/meeting/api/search/filter/"

        Dim httpRequest As HttpWebRequest = CType(HttpWebRequest.Create(url), HttpWebRequest)
        httpRequest.Headers = header
        httpRequest.Method = "POST"
        httpRequest.Accept = "application/json"

        Dim bytes As Byte() = Encoding.UTF8.GetBytes(postData)
        httpRequest.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength is the UTF-8 byte count, not the string length, because non-ASCII
        ' characters take more than one byte.
        httpRequest.ContentLength = bytes.Length

        Dim stream As Stream = httpRequest.GetRequestStream()
        stream.Write(bytes, 0, bytes.Length)
        stream.Close()

        ' GetResponse throws a WebException on an error status, and nothing here catches it.
        Dim Response As System.Net.WebResponse = httpRequest.GetResponse()
        stream = Response.GetResponseStream()
        Dim reader As New StreamReader(stream)
        Dim responseFromServer As String = reader.ReadToEnd()
        ' With no target type, the result is a JSON token tree, and the ! member accesses below
        ' resolve through late binding.
        Dim jsonObjectMeet = Newtonsoft.Json.JsonConvert.DeserializeObject(responseFromServer)
        Dim meeting_title As String
        Dim meeting_description As String
        Dim meeting_location As String
        Dim startDateTime As Object
        Dim startDate As DateTime
        Dim endDateTime As Object
        Dim endDate As DateTime
        Dim enddateTimeStr As String
        Dim startDateTimeStr As String
        Dim attendeesUserName As String
        Dim totalCount = jsonObjectMeet!data!totalCount
        ' totalCount counts every match, but only the first page of 100 is returned.
        If totalCount > 100 Then
            totalCount = 100
        End If
        ' When nothing matches, the loop is skipped and only the cleanup runs.
        If totalCount > 0 Then
            For i As Integer = 0 To totalCount - 1
                meeting_title = jsonObjectMeet!data!items(i)!name.ToString
                meeting_description = jsonObjectMeet!data!items(i)!description.ToString
                meeting_location = jsonObjectMeet!data!items(i)!location.ToString
                startDateTime = jsonObjectMeet!data!items(i)!startDateTime

                startDate = DateTime.Parse(startDateTime)
                ' Reverses the outgoing shift, so with addhours 3 a server time of 07:00 becomes
                ' 10:00.
                startDate = startDate.AddHours(addhours)
                startDateTimeStr = startDate.ToString("yyyy-MM-dd HH:mm:ss")
                ' An all-zero end date cannot be parsed, so the meeting falls back to its start
                ' time and has zero length.
                If jsonObjectMeet!data!items(i)!endDateTime = "0000-00-00 00:00:00" Then
                    endDateTime = jsonObjectMeet!data!items(i)!startDateTime
                Else
                    endDateTime = jsonObjectMeet!data!items(i)!endDateTime
                End If

                endDate = DateTime.Parse(endDateTime)
                endDate = endDate.AddHours(addhours)
                enddateTimeStr = endDate.ToString("yyyy-MM-dd HH:mm:ss")
                ' Reset for each meeting so one meeting's attendees do not carry over to the next.
                attendeesUserName = ""
                If Not jsonObjectMeet!data!items(i)!attendees Is Nothing Then
                    If jsonObjectMeet!data!items(i)!attendees.count > 0 Then
                        ' Only attendees listed under Contact are collected; any other attendee
                        ' groups are ignored.
                        If Not jsonObjectMeet!data!items(i)!attendees!Contact Is Nothing Then
                            For Each attendee In jsonObjectMeet!data!items(i)!attendees!Contact
                                Dim attendeesemail = attendee!email
                                Dim attendeesfirstName = attendee!firstName
                                Dim attendeeslastName = attendee!lastName
                                ' Each contact appends "First Last (email) ;" to the accumulated
                                ' string.
                                attendeesUserName = attendeesUserName & attendeesfirstName & " " & attendeeslastName & " " & "(" & attendeesemail & ") ;"

                            Next
                        End If

                    End If
                End If
                ' Called once per meeting with the shifted, formatted start and end strings.
                FindMeetingEmailByName(meeting_title, meeting_description, meeting_location, startDateTimeStr, enddateTimeStr, attendeesUserName)

            Next

        End If

        ' The reader, stream and response are closed only after every meeting has been processed.
        reader.Close()
        stream.Close()
        Response.Close()
    End Sub
End Class
