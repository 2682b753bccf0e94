' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): folders, the Items
' collection with its Restrict/Find filters, and the contact, appointment, task, mail and meeting
' items with their recipients and attachments. The real interop assembly is not served by the
' registry here, and a COM Outlook could not run on this machine anyway. Saved items live in the JSON
' store (OutlookStore.vb).
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum OlTaskStatus
        olTaskNotStarted = 0
        olTaskInProgress = 1
        olTaskComplete = 2
        olTaskWaiting = 3
        olTaskDeferred = 4
    End Enum

    Public Class MAPIFolder
        Friend ReadOnly Store As Store
        Friend ReadOnly Contents As New List(Of ItemBase)

        Friend Sub New(ByVal store As Store, ByVal name As String)
            Me.Store = store
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Items As Items
            Get
                Return New Items(Me, Function(item) True)
            End Get
        End Property

        Friend Sub Add(ByVal item As ItemBase)
            item.Folder = Me
            Contents.Add(item)
        End Sub

        Friend Sub Remove(ByVal item As ItemBase)
            Contents.Remove(item)
            item.Folder = Nothing
        End Sub
    End Class

    Public Interface _Items
        Function Restrict(ByVal Filter As String) As Items
    End Interface

    ''' <summary>
    ''' The items of a folder, or those of them that a filter lets through. Filters are Outlook's
    ''' "[Property] = 'value'" (or "value" in double quotes, a quote doubled inside); on Categories
    ''' an item matches when one of its categories is the value.
    ''' </summary>
    Public Class Items
        Implements _Items, IEnumerable

        Private ReadOnly folder As MAPIFolder
        Private ReadOnly condition As Func(Of ItemBase, Boolean)

        Friend Sub New(ByVal folder As MAPIFolder, ByVal condition As Func(Of ItemBase, Boolean))
            Me.folder = folder
            Me.condition = condition
        End Sub

        Private Function Matching() As List(Of ItemBase)
            Return folder.Contents.Where(condition).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Matching().Count
            End Get
        End Property

        ''' <summary>The item at this position, from 1.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
            Get
                Return Matching()(Index - 1)
            End Get
        End Property

        Public Function Restrict(ByVal Filter As String) As Items Implements _Items.Restrict
            Dim test As Func(Of ItemBase, Boolean) = ParseFilter(Filter)
            Return New Items(folder, Function(item) condition(item) AndAlso test(item))
        End Function

        ''' <summary>The first item the filter lets through, or Nothing.</summary>
        Public Function Find(ByVal Filter As String) As Object
            Return Matching().FirstOrDefault(ParseFilter(Filter))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Matching().GetEnumerator()
        End Function

        Private Shared ReadOnly Clause As New Regex("^\s*\[(?<name>[^\]]+)\]\s*=\s*(?:'(?<single>(?:[^']|'')*)'|""(?<double>(?:[^""]|"""")*)"")\s*$")

        Private Shared Function ParseFilter(ByVal filter As String) As Func(Of ItemBase, Boolean)
            Dim m As Match = Clause.Match(If(filter, ""))
            If Not m.Success Then Throw New ArgumentException("Cannot parse condition: " & filter)
            Dim name As String = m.Groups("name").Value
            Dim value As String = If(m.Groups("single").Success, m.Groups("single").Value.Replace("''", "'"), m.Groups("double").Value.Replace("""""", """"))
            Return Function(item)
                       Dim prop = item.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                       ' When the item's class has no property of that name, the item does not
                       ' match. Outlook instead rejects a condition naming a property it does not
                       ' know, with an error.
                       If prop Is Nothing Then Return False
                       ' Every property value is compared as case-insensitive text here, including
                       ' dates and numbers, whereas Outlook compares typed values.
                       Dim actual As String = CStr(prop.GetValue(item))
                       If String.Equals(name, "Categories", StringComparison.OrdinalIgnoreCase) Then
                           Return If(actual, "").Split({","c, ";"c}).Any(Function(c) String.Equals(c.Trim(), value, StringComparison.OrdinalIgnoreCase))
                       End If
                       Return String.Equals(If(actual, ""), value, StringComparison.OrdinalIgnoreCase)
                   End Function
        End Function
    End Class

    ''' <summary>
    ''' What every item has. Save stamps the modification time, gives a new item its entry id, files
    ''' it in its type's default folder and writes the store.
    ''' </summary>
    <JsonObject(MemberSerialization.OptIn)>
    Public MustInherit Class ItemBase
        Friend Store As Store
        Friend Folder As MAPIFolder

        <JsonProperty("EntryID")> Friend entryIdValue As String = ""
        <JsonProperty("LastModificationTime")> Friend lastModified As Date = Now
        <JsonProperty("Subject")> Friend subjectValue As String = ""
        <JsonProperty("Body")> Friend bodyValue As String = ""
        <JsonProperty("Recipients")> Friend recipientList As List(Of Recipient)
        <JsonProperty("Attachments")> Friend attachmentList As List(Of Attachment)

        <JsonProperty> Public Property MessageClass As String
        <JsonProperty> Public Property Categories As String = ""

        Public ReadOnly Property EntryID As String
            Get
                Return entryIdValue
            End Get
        End Property

        Public ReadOnly Property LastModificationTime As Date
            Get
                Return lastModified
            End Get
        End Property

        Public Overridable Property Subject As String
            Get
                Return subjectValue
            End Get
            Set(ByVal value As String)
                subjectValue = value
            End Set
        End Property

        Public Overridable Property Body As String
            Get
                Return bodyValue
            End Get
            Set(ByVal value As String)
                bodyValue = value
            End Set
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                If attachmentList Is Nothing Then attachmentList = New List(Of Attachment)
                Return New Attachments(attachmentList)
            End Get
        End Property

        Friend ReadOnly Property RecipientsOf As Recipients
            Get
                If recipientList Is Nothing Then recipientList = New List(Of Recipient)
                Return New Recipients(recipientList)
            End Get
        End Property

        Friend MustOverride Function DefaultFolder() As OlDefaultFolders

        Public Sub Save()
            lastModified = Now
            If entryIdValue = "" Then entryIdValue = Guid.NewGuid().ToString("N").ToUpperInvariant()
            If Folder Is Nothing Then Store.Folders(DefaultFolder).Add(Me)
            Store.Write()
        End Sub
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Public Class ContactItem
        Inherits ItemBase

        Public Sub New()
            MessageClass = "IPM.Contact"
        End Sub

        Friend Overrides Function DefaultFolder() As OlDefaultFolders
            Return OlDefaultFolders.olFolderContacts
        End Function

        <JsonProperty> Public Property FirstName As String = ""
        <JsonProperty> Public Property LastName As String = ""
        <JsonProperty> Public Property Email1Address As String = ""
        <JsonProperty> Public Property CustomerID As String = ""
        <JsonProperty> Public Property MobileTelephoneNumber As String = ""
        <JsonProperty> Public Property BusinessTelephoneNumber As String = ""
        <JsonProperty> Public Property MailingAddressStreet As String = ""
        <JsonProperty> Public Property MailingAddressCity As String = ""
        <JsonProperty> Public Property MailingAddressState As String = ""
        <JsonProperty> Public Property MailingAddressPostalCode As String = ""
        <JsonProperty> Public Property MailingAddressCountry As String = ""
        <JsonProperty> Public Property CompanyName As String = ""
        <JsonProperty> Public Property WebPage As String = ""
        <JsonProperty> Public Property HomeFaxNumber As String = ""
        <JsonProperty> Public Property Title As String = ""
        <JsonProperty> Public Property JobTitle As String = ""

        ''' <summary>A contact's subject is its full name unless one was set.</summary>
        Public Overrides Property Subject As String
            Get
                If subjectValue <> "" Then Return subjectValue
                Return (FirstName & " " & LastName).Trim()
            End Get
            Set(ByVal value As String)
                subjectValue = value
            End Set
        End Property
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Public Class AppointmentItem
        Inherits ItemBase

        Public Sub New()
            MessageClass = "IPM.Appointment"
            ' A new appointment starts at the next half hour and lasts 30 minutes.
            Dim now As Date = Date.Now
            Start = now.Date.AddMinutes((Math.Floor(now.TimeOfDay.TotalMinutes / 30) + 1) * 30)
            [End] = Start.AddMinutes(30)
        End Sub

        Friend Overrides Function DefaultFolder() As OlDefaultFolders
            Return OlDefaultFolders.olFolderCalendar
        End Function

        <JsonProperty> Public Property Start As Date
        <JsonProperty> Public Property [End] As Date
        <JsonProperty> Public Property Location As String = ""
        <JsonProperty> Public Property AllDayEvent As Boolean

        Public ReadOnly Property Recipients As Recipients
            Get
                Return RecipientsOf
            End Get
        End Property

        ''' <summary>The required attendees (recipients of type 1), "Name (address)" or "Name &lt;address&gt;" entries separated by ";".</summary>
        Public Property RequiredAttendees As String
            Get
                Return RecipientsOf.Names(1)
            End Get
            Set(ByVal value As String)
                RecipientsOf.Replace(1, value)
            End Set
        End Property
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Public Class TaskItem
        Inherits ItemBase

        ' Outlook's "None" date.
        Private Shared ReadOnly NoDate As New Date(4501, 1, 1)

        Public Sub New()
            MessageClass = "IPM.Task"
        End Sub

        Friend Overrides Function DefaultFolder() As OlDefaultFolders
            Return OlDefaultFolders.olFolderTasks
        End Function

        <JsonProperty> Public Property StartDate As Date = NoDate
        <JsonProperty> Public Property DueDate As Date = NoDate
        <JsonProperty> Public Property Status As OlTaskStatus
        <JsonProperty> Public Property ReminderSet As Boolean
        <JsonProperty> Public Property ReminderTime As Date = NoDate
        <JsonProperty> Public Property SchedulePlusPriority As String = ""
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Public Class MailItem
        Inherits ItemBase

        <JsonProperty("HTMLBody")> Private htmlValue As String = ""
        <JsonProperty("Sent")> Private sentValue As Boolean

        Public Sub New()
            MessageClass = "IPM.Note"
        End Sub

        Friend Overrides Function DefaultFolder() As OlDefaultFolders
            Return OlDefaultFolders.olFolderDrafts
        End Function

        <JsonProperty> Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatHTML
        <JsonProperty> Public Property SenderEmailAddress As String = ""
        <JsonProperty> Public Property SenderEmailType As String = ""
        <JsonProperty> Public Property SenderName As String = ""

        Public ReadOnly Property Sent As Boolean
            Get
                Return sentValue
            End Get
        End Property

        Public ReadOnly Property Recipients As Recipients
            Get
                Return RecipientsOf
            End Get
        End Property

        ''' <summary>The To recipients' names; setting it replaces them with the ";"-separated entries.</summary>
        Public Property [To] As String
            Get
                Return RecipientsOf.Names(1)
            End Get
            Set(ByVal value As String)
                RecipientsOf.Replace(1, value)
            End Set
        End Property

        Public Property CC As String
            Get
                Return RecipientsOf.Names(2)
            End Get
            Set(ByVal value As String)
                RecipientsOf.Replace(2, value)
            End Set
        End Property

        Public Property BCC As String
            Get
                Return RecipientsOf.Names(3)
            End Get
            Set(ByVal value As String)
                RecipientsOf.Replace(3, value)
            End Set
        End Property

        ''' <summary>Setting the plain body drops the HTML one, which is then made from the plain text.</summary>
        Public Overrides Property Body As String
            Get
                Return bodyValue
            End Get
            Set(ByVal value As String)
                bodyValue = value
                htmlValue = ""
            End Set
        End Property

        ''' <summary>Setting it also sets the plain body to its text and the format to HTML.</summary>
        Public Property HTMLBody As String
            Get
                If htmlValue <> "" Then Return htmlValue
                Return "<html><body>" & Net.WebUtility.HtmlEncode(If(bodyValue, "")).Replace(vbCrLf, vbLf).Replace(vbLf, "<br>") & "</body></html>"
            End Get
            Set(ByVal value As String)
                htmlValue = value
                bodyValue = HtmlToText(value)
                BodyFormat = OlBodyFormat.olFormatHTML
            End Set
        End Property

        ''' <summary>Moves the mail to Sent Items, marked sent, and writes the store.</summary>
        Public Sub Send()
            ' Outlook submits the mail for transport through the Outbox and refuses to send
            ' without a recipient. This stub checks no recipients and moves the mail straight into
            ' Sent Items, marked sent, then saves it. The object stays usable afterwards.
            If sentValue Then Throw New InvalidOperationException("The item has already been sent.")
            If Folder IsNot Nothing Then Folder.Remove(Me)
            sentValue = True
            Store.Folders(OlDefaultFolders.olFolderSentMail).Add(Me)
            Save()
        End Sub

        Private Shared Function HtmlToText(ByVal html As String) As String
            Dim text As String = Regex.Replace(If(html, ""), "<(head|style|script)[^>]*>.*?</\1>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            text = Regex.Replace(text, "<br\s*/?>|</p>|</div>", vbCrLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<[^>]*>", "")
            Return Net.WebUtility.HtmlDecode(text).Trim()
        End Function
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Public Class MeetingItem
        Inherits ItemBase

        Public Sub New()
            MessageClass = "IPM.Schedule.Meeting.Request"
        End Sub

        Friend Overrides Function DefaultFolder() As OlDefaultFolders
            Return OlDefaultFolders.olFolderInbox
        End Function

        Public ReadOnly Property Recipients As Recipients
            Get
                Return RecipientsOf
            End Get
        End Property
    End Class

    ''' <summary>A distribution list: a named group of addresses kept among the contacts.</summary>
    <JsonObject(MemberSerialization.OptIn)>
    Public Class DistListItem
        Inherits ItemBase

        Public Sub New()
            MessageClass = "IPM.DistList"
        End Sub

        Friend Overrides Function DefaultFolder() As OlDefaultFolders
            Return OlDefaultFolders.olFolderContacts
        End Function

        <JsonProperty> Public Property DLName As String = ""
    End Class

    ''' <summary>Type is 1 for To (a required attendee), 2 for CC (optional), 3 for BCC (resource).</summary>
    <JsonObject(MemberSerialization.OptIn)>
    Public Class Recipient
        <JsonProperty> Public Property Name As String = ""
        <JsonProperty> Public Property Address As String = ""
        <JsonProperty> Public Property Type As Integer = 1
    End Class

    ''' <summary>
    ''' Unlike Outlook's Recipients collection, this stub offers no public Add, Item, Remove or
    ''' ResolveAll, only Count and For Each. Recipients are changed through the To, CC, BCC and
    ''' RequiredAttendees setters.
    ''' </summary>
    Public Class Recipients
        Inherits OutlookList(Of Recipient)

        Friend Sub New(ByVal list As List(Of Recipient))
            MyBase.New(list)
        End Sub

        Friend Function Names(ByVal type As Integer) As String
            Return String.Join("; ", list.Where(Function(r) r.Type = type).Select(Function(r) r.Name))
        End Function

        ''' <summary>Replaces the recipients of this type with the entries of a ";"-separated line.</summary>
        Friend Sub Replace(ByVal type As Integer, ByVal line As String)
            list.RemoveAll(Function(r) r.Type = type)
            For Each entry As String In If(line, "").Split(";"c)
                entry = entry.Trim()
                If entry = "" Then Continue For
                Dim m As Match = Regex.Match(entry, "^(?<name>.*?)\s*[(<](?<address>[^)>]*)[)>]$")
                If m.Success Then
                    Dim address As String = m.Groups("address").Value.Trim()
                    Dim name As String = m.Groups("name").Value.Trim()
                    list.Add(New Recipient With {.Name = If(name = "", address, name), .Address = address, .Type = type})
                Else
                    list.Add(New Recipient With {.Name = entry, .Address = entry, .Type = type})
                End If
            Next
        End Sub
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Public Class Attachment
        <JsonProperty("Data")> Friend Data As Byte() = {}

        <JsonProperty> Public Property FileName As String = ""
        <JsonProperty> Public Property DisplayName As String = ""
        <JsonProperty> Public Property Position As Integer

        ''' <summary>Writes the attachment's bytes to the file.</summary>
        Public Sub SaveAsFile(ByVal Path As String)
            File.WriteAllBytes(Path, Data)
        End Sub
    End Class

    Public Class Attachments
        Inherits OutlookList(Of Attachment)

        Friend Sub New(ByVal list As List(Of Attachment))
            MyBase.New(list)
        End Sub

        ''' <summary>Attaches a copy of the file's bytes; the name is the part after the last "\" or "/".</summary>
        Public Function Add(ByVal Source As Object, Optional ByVal Type As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal DisplayName As Object = Nothing) As Attachment
            ' Source is read only as a file path, and Type is ignored. Outlook also accepts an
            ' Outlook item as Source and uses Type to decide how the attachment is made.
            Dim path As String = CStr(Source)
            Dim name As String = path.Substring(path.LastIndexOfAny({"\"c, "/"c}) + 1)
            Dim attachment As New Attachment With {
                .Data = File.ReadAllBytes(path),
                .FileName = name,
                .DisplayName = If(DisplayName Is Nothing OrElse CStr(DisplayName) = "", name, CStr(DisplayName)),
                .Position = If(Position Is Nothing, 0, CInt(Position))
            }
            list.Add(attachment)
            Return attachment
        End Function
    End Class
    ''' <summary>What Outlook's small collections share: a count, and For Each over a copy of the items.</summary>
    Public MustInherit Class OutlookList(Of T)
        Implements IEnumerable

        Protected ReadOnly list As List(Of T)

        Friend Sub New(ByVal list As List(Of T))
            Me.list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.ToList().GetEnumerator()
        End Function
    End Class
End Namespace
