Partial Class ThisAddIn
    Inherits Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ''' <summary>The Outlook application the add-in runs in.</summary>
    Friend Application As Microsoft.Office.Interop.Outlook.Application

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Outlook.Factory)
        MyBase.New(factory)
        Globals.Factory = factory
        Globals.ThisAddIn = Me
        Me.Application = New Microsoft.Office.Interop.Outlook.Application()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Overrides Function CreateRibbonObjects() As Global.Microsoft.Office.Tools.Ribbon.RibbonBase()
        Return New Global.Microsoft.Office.Tools.Ribbon.RibbonBase() {New Ribbon1()}
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Overrides Function CreateFormRegionFactories() As Global.Microsoft.Office.Tools.Outlook.IFormRegionFactory()
        Return New Global.Microsoft.Office.Tools.Outlook.IFormRegionFactory() {New FormRegion3.FormRegion3Factory()}
    End Function
End Class

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class Globals

    Friend Shared ThisAddIn As ThisAddIn

    Friend Shared Factory As Global.Microsoft.Office.Tools.Outlook.Factory

    ''' <summary>The form regions shown in the given inspector window.</summary>
    Friend Shared ReadOnly Property FormRegions(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As WindowFormRegionCollection
        Get
            Return New WindowFormRegionCollection(Factory.GetFormRegions(inspector))
        End Get
    End Property
End Class
