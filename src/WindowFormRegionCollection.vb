' Wraps a list of Outlook form regions and gives typed access to the one of type FormRegion3.
Imports Microsoft.Office.Tools.Outlook

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Friend NotInheritable Class WindowFormRegionCollection
    Inherits FormRegionCollectionBase

    Friend ReadOnly Property FormRegion3() As FormRegion3
        Get
            ' Linear scan in enumeration order: if several match, only the first is returned, and
            ' Nothing if none match.
            For Each item As IFormRegion In Me
                If TypeOf item Is FormRegion3 Then
                    Return DirectCast(item, FormRegion3)
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Sub New(ByVal list As System.Collections.Generic.IList(Of Microsoft.Office.Tools.Outlook.IFormRegion))
        MyBase.New(list)
    End Sub
End Class
