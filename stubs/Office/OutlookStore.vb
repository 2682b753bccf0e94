' Stand-in for Outlook's mail store behind the object model (Microsoft.Office.Interop.Outlook): one
' JSON file, read when Application.Start opens it and written on every Save, Send and
' Categories.Add, so a run can be read back. Outlook's own store (a PST/OST behind COM) could not be
' had here.
'
' Format:
' {
'   "Categories": [ { "CategoryID": "{GUID}", "Name": "...", "Color": 24, "ShortcutKey": 0 } ],
'   "Folders": {
'     "Inbox": [ ... ], "Sent Items": [ ... ], "Drafts": [ ... ],
'     "Calendar": [ ... ], "Contacts": [ ... ], "Tasks": [ ... ]
'   }
' }
' Each item is an object whose "Type" is ContactItem, AppointmentItem, TaskItem, MailItem,
' MeetingItem or DistListItem, followed by its properties under their Outlook names (EntryID, Subject, Body,
' Categories, LastModificationTime, MessageClass, ...), "Recipients": [ { "Name", "Address", "Type" } ]
' and "Attachments": [ { "FileName", "DisplayName", "Position", "Data" (the bytes, base64) } ].
' Dates are local times (ISO 8601; a time without offset is read as local).
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>The running Outlook: its folders, categories and open windows.</summary>
    Friend NotInheritable Class Store
        Private Shared ReadOnly Settings As New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .DateTimeZoneHandling = DateTimeZoneHandling.Local,
            .NullValueHandling = NullValueHandling.Ignore,
            .ConstructorHandling = ConstructorHandling.AllowNonPublicDefaultConstructor
        }

        Private ReadOnly path As String
        Friend ReadOnly Folders As New Dictionary(Of OlDefaultFolders, MAPIFolder)
        Friend ReadOnly Categories As New List(Of Category)
        Friend ReadOnly Inspectors As New List(Of Inspector)
        Friend ReadOnly Session As [NameSpace]
        Friend ReadOnly Explorer As Explorer

        Private Sub New(ByVal path As String)
            Me.path = path
            Folders(OlDefaultFolders.olFolderInbox) = New MAPIFolder(Me, "Inbox")
            Folders(OlDefaultFolders.olFolderSentMail) = New MAPIFolder(Me, "Sent Items")
            Folders(OlDefaultFolders.olFolderDrafts) = New MAPIFolder(Me, "Drafts")
            Folders(OlDefaultFolders.olFolderCalendar) = New MAPIFolder(Me, "Calendar")
            Folders(OlDefaultFolders.olFolderContacts) = New MAPIFolder(Me, "Contacts")
            Folders(OlDefaultFolders.olFolderTasks) = New MAPIFolder(Me, "Tasks")
            Session = New [NameSpace](Me)
            Explorer = New Explorer(Me)
        End Sub

        ''' <summary>Reads the store file; a missing or empty one gives an empty store, written at once.</summary>
        Friend Shared Function Open(ByVal path As String) As Store
            Dim store As New Store(path)
            If Not File.Exists(path) OrElse File.ReadAllText(path).Trim() = "" Then
                store.Write()
                Return store
            End If

            Dim serializer As JsonSerializer = JsonSerializer.Create(Settings)
            Dim root As JObject
            Using reader As New JsonTextReader(New StreamReader(path)) With {.DateTimeZoneHandling = DateTimeZoneHandling.Local}
                root = JObject.Load(reader)
            End Using
            If root("Categories") IsNot Nothing Then store.Categories.AddRange(root("Categories").ToObject(Of List(Of Category))(serializer))
            Dim missingIds As Boolean = False
            If root("Folders") IsNot Nothing Then
                For Each folderProperty As JProperty In DirectCast(root("Folders"), JObject).Properties()
                    Dim folder As MAPIFolder = store.Session.Folders(folderProperty.Name)
                    For Each data As JObject In folderProperty.Value
                        Dim item As ItemBase = NewItem(CStr(data("Type")))
                        serializer.Populate(data.CreateReader(), item)
                        item.Store = store
                        If item.entryIdValue = "" Then
                            item.entryIdValue = Guid.NewGuid().ToString("N").ToUpperInvariant()
                            missingIds = True
                        End If
                        folder.Add(item)
                    Next
                Next
            End If
            ' Entry ids given now are kept, so the same item has the same id in the next run.
            If missingIds Then store.Write()
            Return store
        End Function

        Private Shared Function NewItem(ByVal type As String) As ItemBase
            Select Case type
                Case "ContactItem" : Return New ContactItem()
                Case "AppointmentItem" : Return New AppointmentItem()
                Case "TaskItem" : Return New TaskItem()
                Case "MailItem" : Return New MailItem()
                Case "MeetingItem" : Return New MeetingItem()
                Case "DistListItem" : Return New DistListItem()
            End Select
            Throw New InvalidDataException("Unknown item type in the store: " & type)
        End Function

        Friend Sub Write()
            Dim serializer As JsonSerializer = JsonSerializer.Create(Settings)
            Dim folderData As New JObject()
            For Each folder As MAPIFolder In Folders.Values
                Dim items As New JArray()
                For Each item As ItemBase In folder.Contents
                    Dim data As JObject = JObject.FromObject(item, serializer)
                    data.AddFirst(New JProperty("Type", item.GetType().Name))
                    items.Add(data)
                Next
                folderData(folder.Name) = items
            Next
            Dim root As New JObject(
                New JProperty("Categories", JArray.FromObject(Categories, serializer)),
                New JProperty("Folders", folderData))
            File.WriteAllText(path, JsonConvert.SerializeObject(root, Settings))
        End Sub
    End Class
End Namespace
