' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): the application, its
' session, explorer and inspectors. The real interop assembly is not served by the registry here, and
' a COM Outlook could not run on this machine anyway. The mail store behind it is a JSON file
' (OutlookStore.vb); the host program in stubs/Host plays the user's part and calls the public
' members marked "host".
Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
    End Enum

    Public Enum OlDefaultFolders
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderTasks = 13
        olFolderDrafts = 16
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlFormRegionMode
        olFormRegionRead = 0
        olFormRegionCompose = 1
        olFormRegionPreview = 2
    End Enum

    Public Enum OlFormRegionSize
        olFormRegionTypeSeparate = 0
        olFormRegionTypeAdjoining = 1
    End Enum

    Public Enum OlCategoryColor
        olCategoryColorNone = 0
        olCategoryColorDarkPurple = 24
    End Enum

    Public Enum OlCategoryShortcutKey
        olCategoryShortcutKeyNone = 0
    End Enum

    Public Interface _Application
        ReadOnly Property Session As [NameSpace]
    End Interface

    ''' <summary>
    ''' Outlook runs as one instance: New Application attaches to the one that Start made running.
    ''' </summary>
    Public Class Application
        Implements _Application

        Private Shared running As Store
        Private ReadOnly store As Store

        Public Sub New()
            If running Is Nothing Then Throw New InvalidOperationException("Outlook is not running: Application.Start(storePath) starts it.")
            store = running
        End Sub

        ''' <summary>host: opens the store file (an empty store when there is none) and makes it the running Outlook.</summary>
        Public Shared Function Start(ByVal storePath As String) As Application
            running = Store.Open(storePath)
            Return New Application()
        End Function

        Public ReadOnly Property Session As [NameSpace] Implements _Application.Session
            Get
                Return store.Session
            End Get
        End Property

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            If Not String.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Unknown namespace: " & Type)
            Return store.Session
        End Function

        Public Function ActiveExplorer() As Explorer
            Return store.Explorer
        End Function

        Public Function ActiveInspector() As Inspector
            Return store.Inspectors.LastOrDefault()
        End Function

        ''' <summary>The open inspector, else the explorer.</summary>
        Public Function ActiveWindow() As Object
            Dim inspector As Inspector = ActiveInspector()
            If inspector IsNot Nothing Then Return inspector
            Return store.Explorer
        End Function

        Public Function CreateItem(ByVal ItemType As OlItemType) As Object
            Select Case ItemType
                Case OlItemType.olContactItem : Return New ContactItem() With {.Store = store}
                Case OlItemType.olAppointmentItem : Return New AppointmentItem() With {.Store = store}
                Case OlItemType.olTaskItem : Return New TaskItem() With {.Store = store}
                Case OlItemType.olMailItem : Return New MailItem() With {.Store = store}
            End Select
            Throw New ArgumentException("Unknown item type: " & ItemType)
        End Function

        ''' <summary>host: opens an inspector on the item; it becomes the active window and the item the explorer's selection.</summary>
        Public Function OpenInspector(ByVal item As Object) As Inspector
            Dim inspector As New Inspector(store, item)
            store.Inspectors.Add(inspector)
            store.Explorer.Selected.Clear()
            store.Explorer.Selected.Add(item)
            Return inspector
        End Function
    End Class

    Public Interface _NameSpace
        Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
    End Interface

    Public Class [NameSpace]
        Implements _NameSpace

        Private ReadOnly store As Store

        Friend Sub New(ByVal store As Store)
            Me.store = store
        End Sub

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder Implements _NameSpace.GetDefaultFolder
            Return store.Folders(FolderType)
        End Function

        ''' <summary>host: a default folder by its display name ("Inbox", "Drafts", "Sent Items", "Contacts", "Calendar", "Tasks").</summary>
        Public Function Folders(ByVal name As String) As MAPIFolder
            For Each folder As MAPIFolder In store.Folders.Values
                If String.Equals(folder.Name, name, StringComparison.OrdinalIgnoreCase) Then Return folder
            Next
            Throw New ArgumentException("No folder named " & name)
        End Function

        Public ReadOnly Property Categories As Categories
            Get
                Return New Categories(store)
            End Get
        End Property

        ''' <summary>The store is open from the start, so logging on changes nothing.</summary>
        Public Sub Logon(Optional ByVal Profile As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal ShowDialog As Object = Nothing, Optional ByVal NewSession As Object = Nothing)
        End Sub
    End Class

    Public Class Categories
        Implements IEnumerable

        Private ReadOnly store As Store

        Friend Sub New(ByVal store As Store)
            Me.store = store
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return store.Categories.Count
            End Get
        End Property

        ''' <summary>By position (from 1) or by name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Category
            Get
                If TypeOf Index Is String Then Return store.Categories.FirstOrDefault(Function(c) String.Equals(c.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return store.Categories(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Adds the category to the master list and writes the store.</summary>
        Public Function Add(ByVal Name As String, Optional ByVal Color As OlCategoryColor = OlCategoryColor.olCategoryColorNone, Optional ByVal ShortcutKey As OlCategoryShortcutKey = OlCategoryShortcutKey.olCategoryShortcutKeyNone) As Category
            If Item(Name) IsNot Nothing Then Throw New ArgumentException("A category named " & Name & " already exists.")
            Dim category As New Category(Name, Color, ShortcutKey)
            store.Categories.Add(category)
            store.Write()
            Return category
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return store.Categories.ToList().GetEnumerator()
        End Function
    End Class

    <Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
    Public Class Category
        <Newtonsoft.Json.JsonProperty("CategoryID")> Private idValue As String

        <Newtonsoft.Json.JsonProperty> Public Property Name As String
        <Newtonsoft.Json.JsonProperty> Public Property Color As OlCategoryColor
        <Newtonsoft.Json.JsonProperty> Public Property ShortcutKey As OlCategoryShortcutKey

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal name As String, ByVal color As OlCategoryColor, ByVal shortcutKey As OlCategoryShortcutKey)
            idValue = "{" & Guid.NewGuid().ToString().ToUpperInvariant() & "}"
            Me.Name = name
            Me.Color = color
            Me.ShortcutKey = shortcutKey
        End Sub

        Public ReadOnly Property CategoryID As String
            Get
                Return idValue
            End Get
        End Property
    End Class

    ''' <summary>The main window: a folder view with the items the user selected.</summary>
    Public Class Explorer
        Private ReadOnly store As Store
        Friend ReadOnly Selected As New List(Of Object)

        Friend Sub New(ByVal store As Store)
            Me.store = store
        End Sub

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return store.Session
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return New Selection(Selected.ToList())
            End Get
        End Property
    End Class

    Public Class Selection
        Inherits OutlookList(Of Object)

        Friend Sub New(ByVal list As List(Of Object))
            MyBase.New(list)
        End Sub

        ''' <summary>The selected item at this position, from 1.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
            Get
                Return list(Index - 1)
            End Get
        End Property
    End Class

    ''' <summary>A window showing one item.</summary>
    Public Class Inspector
        Private ReadOnly store As Store

        ''' <summary>host: raised when the inspector is closed, so the host can close its window.</summary>
        Public Event Closed As EventHandler

        Friend Sub New(ByVal store As Store, ByVal item As Object)
            Me.store = store
            CurrentItem = item
        End Sub

        Public ReadOnly Property CurrentItem As Object

        ''' <summary>olSave saves the item first; the inspector stops being the active one.</summary>
        Public Sub Close(ByVal SaveMode As OlInspectorClose)
            If Not store.Inspectors.Contains(Me) Then Return
            If SaveMode = OlInspectorClose.olSave Then DirectCast(CurrentItem, ItemBase).Save()
            store.Inspectors.Remove(Me)
            RaiseEvent Closed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>The region Outlook makes for an item shown in an inspector; a VSTO form region wraps it.</summary>
    Public Class FormRegion
        Public Sub New(ByVal item As Object, ByVal inspector As Inspector)
            Me.Item = item
            Me.Inspector = inspector
        End Sub

        Public ReadOnly Property Item As Object
        Public ReadOnly Property Inspector As Inspector
    End Class
End Namespace
