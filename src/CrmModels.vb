''' <summary>
''' The typed models that Convert_to_Json parses the CRM's replies into. Every reply has the same
''' envelope: a status ("SUCCESS" or "FAILURE") and data holding the count of all matches and the
''' items of the page asked for.
''' </summary>
Public Class CrmReply(Of TItem)
    Public Property status As String
    Public Property data As CrmReplyData(Of TItem)
End Class

''' <summary>
''' totalCount can be larger than items. With 250 matches and a page size of 100, totalCount is 250
''' while items holds at most 100 entries, so any loop bounded by totalCount must be capped at the
''' page length.
''' </summary>
Public Class CrmReplyData(Of TItem)
    Public Property totalCount As Integer
    Public Property items As List(Of TItem)
End Class

Public Class CrmInfoModel
    ''' <summary>
    ''' The nested class gives the deserializer a non-generic name for a reply whose items are
    ''' contacts.
    ''' </summary>
    Public Class RootObject
        Inherits CrmReply(Of Contact)
    End Class

    Public Class Contact
        Public Property id As String
        Public Property firstName As String
        Public Property lastName As String
        Public Property primaryEmail As Email
        Public Property mobilePhone As String
        Public Property officePhone As String
        Public Property primaryAddress As Address
        Public Property companyName As String
        Public Property website As String
        Public Property officeFax As String
        ''' <summary>
        ''' title is an object with a value inside, matching the data[n][title][value] pairs that
        ''' the contact push sends.
        ''' </summary>
        Public Property title As CustomValue
        Public Property description As String
        Public Property jobTitle As String
        ''' <summary>
        ''' state holds only an id. The push sets it to 5, and the pull searches for ids 5, 6 and 7.
        ''' </summary>
        Public Property state As Reference
    End Class

    Public Class Email
        Public Property emailAddress As String
    End Class

    Public Class Address
        Public Property street1 As String
        Public Property city As String
        ''' <summary>
        ''' This state is plain address text, separate from Contact.state, which is a Reference.
        ''' </summary>
        Public Property state As String
        Public Property postalCode As String
        Public Property country As String
    End Class

    Public Class CustomValue
        Public Property value As String
    End Class

    Public Class Reference
        Public Property id As String
    End Class
End Class

Public Class Modcalendarappo
    Public Class AppointmentRootObject
        Inherits CrmReply(Of Meeting)
    End Class

    Public Class Meeting
        Public Property id As String
        Public Property name As String
        Public Property description As String
        Public Property location As String
        ''' <summary>
        ''' Both times stay strings here; the meeting methods convert them to dates with the current
        ''' culture.
        ''' </summary>
        Public Property startDateTime As String
        Public Property endDateTime As String
        Public Property attendees As Attendees
        Public Property category As CrmInfoModel.CustomValue
    End Class

    Public Class Attendees
        ''' <summary>
        ''' The property is named Contact to match the key under attendees in the reply.
        ''' </summary>
        Public Property Contact As List(Of Attendee)
    End Class

    Public Class Attendee
        Public Property email As String
        Public Property firstName As String
        Public Property lastName As String
    End Class
End Class

Public Class Modtasks
    Public Class TasksRootObject
        Inherits CrmReply(Of Task)
    End Class

    Public Class Task
        Public Property id As String
        Public Property name As String
        Public Property description As String
        Public Property createdDateTime As String
        Public Property dueDateTime As String
        ''' <summary>
        ''' This is the task's own status, not the reply envelope's status.
        ''' </summary>
        Public Property status As String
    End Class
End Class

Public Class ModDocuments
    ''' <summary>
    ''' Items are typed as Object, so each one is read by key at run time.
    ''' </summary>
    Public Class DocumentRootObject
        Inherits CrmReply(Of Object)
    End Class
End Class

Public Class ModCategory
    Public Class CategoryRootObject
        Inherits CrmReply(Of Object)
    End Class
End Class

Public Class Config
    Public Class ConfigRootObject
        Inherits CrmReply(Of Object)
    End Class
End Class
