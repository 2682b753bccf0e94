Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Public Class Convert_to_Json
    ''' <summary>
    ''' Each function here parses a JSON reply into a typed model object rather than producing JSON.
    ''' Malformed JSON throws a JsonReaderException that is not caught here, so callers must handle
    ''' it.
    ''' </summary>
    Public Shared Function Convert_contact_To_Json(ByVal json As String) As CrmInfoModel.RootObject
        ' Contact info IN JSON FORMATE
        Return JsonConvert.DeserializeObject(Of CrmInfoModel.RootObject)(json)
    End Function

    Public Shared Function Convert_Appointment_To_Json(ByVal json As String) As Modcalendarappo.AppointmentRootObject
        ' Appointments info IN JSON FORMATE
        Return JsonConvert.DeserializeObject(Of Modcalendarappo.AppointmentRootObject)(json)
    End Function
    Public Shared Function Convert_Task_To_Json(ByVal json As String) As Modtasks.TasksRootObject
        ' Tasks info IN JSON FORMATE
        Return JsonConvert.DeserializeObject(Of Modtasks.TasksRootObject)(json)
    End Function

    Public Shared Function Convert_Document_To_Json(ByVal json As String) As ModDocuments.DocumentRootObject
        ' Documents info In JSON FORMATE
        Return JsonConvert.DeserializeObject(Of ModDocuments.DocumentRootObject)(json)
    End Function

    Public Shared Function Convert_Category_To_Json(ByVal json As String) As ModCategory.CategoryRootObject
        ' Category info In JSON FORMATE
        Return JsonConvert.DeserializeObject(Of ModCategory.CategoryRootObject)(json)
    End Function
    ''' <summary>
    ''' Fields absent from the reply keep their default values and unknown fields are ignored, so a
    ''' server adding fields does not break parsing.
    ''' </summary>
    Public Shared Function Convert_Config_To_Json(ByVal json As String) As Config.ConfigRootObject
        ' Config info In JSON FORMATE
        Return JsonConvert.DeserializeObject(Of Config.ConfigRootObject)(json)
    End Function
End Class
