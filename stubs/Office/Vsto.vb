' Stand-in for the VSTO runtime (Microsoft.Office.Tools.Outlook, Microsoft.Office.Tools.Ribbon and
' Microsoft.VisualStudio.Tools.Applications.Runtime): the base classes, factories and attributes that
' the add-in's designer code uses. The real runtime only runs inside Outlook on Windows; here the host
' program in stubs/Host plays Outlook's part and calls the public members marked "host".
Imports System.ComponentModel
Imports System.Windows.Forms
Imports InteropOutlook = Microsoft.Office.Interop.Outlook

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute
        Public Sub New(ByVal index As Integer)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Outlook

    Public MustInherit Class OutlookAddInBase
        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(ByVal factory As Factory)
        End Sub

        ' host: what the add-in hands over to Outlook.
        Public Overridable Function CreateRibbonObjects() As Microsoft.Office.Tools.Ribbon.RibbonBase()
            Return New Microsoft.Office.Tools.Ribbon.RibbonBase() {}
        End Function

        Public Overridable Function CreateFormRegionFactories() As IFormRegionFactory()
            Return New IFormRegionFactory() {}
        End Function

        ' host: raised once the add-in is loaded, and when Outlook closes.
        Public Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Public Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Creates the runtime objects and keeps the form regions shown in each inspector.</summary>
    Public Class Factory
        Private ReadOnly regions As New Dictionary(Of InteropOutlook.Inspector, List(Of IFormRegion))
        Private ReadOnly ribbonFactory As New Microsoft.Office.Tools.Ribbon.RibbonFactory()

        Public Function GetRibbonFactory() As Microsoft.Office.Tools.Ribbon.RibbonFactory
            Return ribbonFactory
        End Function

        Public Function CreateFormRegionManifest() As FormRegionManifest
            Return New FormRegionManifest()
        End Function

        Public Function CreateFormRegionInitializingEventArgs(ByVal outlookItem As Object, ByVal formRegionMode As InteropOutlook.OlFormRegionMode, ByVal formRegionSize As InteropOutlook.OlFormRegionSize, ByVal cancel As Boolean) As FormRegionInitializingEventArgs
            Return New FormRegionInitializingEventArgs(outlookItem, formRegionMode, formRegionSize, cancel)
        End Function

        ''' <summary>The regions shown in this inspector, in the order they were created.</summary>
        Public Function GetFormRegions(ByVal inspector As InteropOutlook.Inspector) As IList(Of IFormRegion)
            Dim list As List(Of IFormRegion) = Nothing
            If inspector Is Nothing OrElse Not regions.TryGetValue(inspector, list) Then Return New List(Of IFormRegion)
            Return list
        End Function

        Friend Sub Register(ByVal inspector As InteropOutlook.Inspector, ByVal region As IFormRegion, ByVal shown As Boolean)
            If inspector Is Nothing Then Return
            If Not regions.ContainsKey(inspector) Then regions(inspector) = New List(Of IFormRegion)
            If shown Then regions(inspector).Add(region) Else regions(inspector).Remove(region)
        End Sub
    End Class

    Public Interface IFormRegion
    End Interface

    Public Enum FormRegionKindConstants
        Ofs = 0
        WindowsForms = 1
    End Enum

    Public Enum FormRegionType
        Separate = 0
        Adjoining = 1
        Replacement = 2
        ReplaceAll = 3
    End Enum

    Public Class FormRegionManifest
        Public Property FormRegionName As String
        Public Property FormRegionType As FormRegionType
    End Class

    Public Interface IFormRegionFactory
        ReadOnly Property Manifest As FormRegionManifest
        ReadOnly Property Kind As FormRegionKindConstants
        Function CreateFormRegion(ByVal formRegion As InteropOutlook.FormRegion) As IFormRegion
        Function GetFormRegionStorage(ByVal outlookItem As Object, ByVal formRegionMode As InteropOutlook.OlFormRegionMode, ByVal formRegionSize As InteropOutlook.OlFormRegionSize) As Byte()
        Function IsDisplayedForItem(ByVal outlookItem As Object, ByVal formRegionMode As InteropOutlook.OlFormRegionMode, ByVal formRegionSize As InteropOutlook.OlFormRegionSize) As Boolean
    End Interface

    Public Class FormRegionInitializingEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Property OutlookItem As Object
        Public ReadOnly Property FormRegionMode As InteropOutlook.OlFormRegionMode
        Public ReadOnly Property FormRegionSize As InteropOutlook.OlFormRegionSize

        Public Sub New(ByVal outlookItem As Object, ByVal formRegionMode As InteropOutlook.OlFormRegionMode, ByVal formRegionSize As InteropOutlook.OlFormRegionSize, ByVal cancel As Boolean)
            MyBase.New(cancel)
            Me.OutlookItem = outlookItem
            Me.FormRegionMode = formRegionMode
            Me.FormRegionSize = formRegionSize
        End Sub
    End Class

    Public Delegate Sub FormRegionInitializingEventHandler(ByVal sender As Object, ByVal e As FormRegionInitializingEventArgs)

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public NotInheritable Class FormRegionMessageClassAttribute
        Inherits Attribute
        Public ReadOnly Property MessageClass As String
        Public Sub New(ByVal messageClass As String)
            Me.MessageClass = messageClass
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class FormRegionNameAttribute
        Inherits Attribute
        Public ReadOnly Property Name As String
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A form region: a control that Outlook shows in an inspector beside the item.</summary>
    Public Class FormRegionBase
        Inherits UserControl
        Implements IFormRegion

        Public Event FormRegionShowing As EventHandler
        Public Event FormRegionClosed As EventHandler

        Private ReadOnly runtimeFactory As Factory

        Public Property Factory As IFormRegionFactory
        Public ReadOnly Property OutlookFormRegion As InteropOutlook.FormRegion

        Public ReadOnly Property OutlookItem As Object
            Get
                Return OutlookFormRegion.Item
            End Get
        End Property

        Public Sub New(ByVal factory As Factory, ByVal formRegion As InteropOutlook.FormRegion)
            runtimeFactory = factory
            OutlookFormRegion = formRegion
        End Sub

        ' host: the region is shown in its inspector, then closed with it.
        Public Sub OnFormRegionShowing()
            runtimeFactory.Register(OutlookFormRegion.Inspector, Me, True)
            RaiseEvent FormRegionShowing(Me, EventArgs.Empty)
        End Sub

        Public Sub OnFormRegionClosed()
            RaiseEvent FormRegionClosed(Me, EventArgs.Empty)
            runtimeFactory.Register(OutlookFormRegion.Inspector, Me, False)
        End Sub
    End Class

    Public Class FormRegionCollectionBase
        Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of IFormRegion)
        Public Sub New(ByVal list As IList(Of IFormRegion))
            MyBase.New(list)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Ribbon

    Public Enum RibbonControlIdType
        Custom = 0
        Office = 1
    End Enum

    Public Class RibbonControlId
        Public Property ControlIdType As RibbonControlIdType
        Public Property OfficeId As String
    End Class

    Public Class RibbonPosition
        Public ReadOnly Property OfficeId As String
        Public Sub New(ByVal officeId As String)
            Me.OfficeId = officeId
        End Sub
    End Class

    Public Class RibbonPositionFactory
        Public Function BeforeOfficeId(ByVal officeId As String) As RibbonPosition
            ' This stub keeps only the Office id, so the position no longer records that it is
            ' before that control; in VSTO the RibbonPosition also records whether it is before,
            ' after or the default position.
            Return New RibbonPosition(officeId)
        End Function
    End Class

    Public Class RibbonFactory
        Public ReadOnly Property RibbonPosition As New RibbonPositionFactory()

        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab()
        End Function

        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup()
        End Function

        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton()
        End Function
    End Class

    Public Class RibbonUIEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonControlEventArgs
        Inherits EventArgs
        Public ReadOnly Property Control As RibbonControl
        Public Sub New(ByVal control As RibbonControl)
            Me.Control = control
        End Sub
    End Class

    Public Class RibbonControl
        Inherits Component
        Public Property Name As String
        Public Property Label As String

        ''' <summary>
        ''' Empty in this stub, as are ResumeLayout and PerformLayout below; in VSTO these suspend
        ''' and resume the ribbon control's layout logic, but nothing is laid out here, so designer
        ''' code that calls them has no effect.
        ''' </summary>
        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(ByVal performLayout As Boolean)
        End Sub

        Public Sub PerformLayout()
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonControl
        Public ReadOnly Property ControlId As New RibbonControlId()
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonControl
        Public Property Position As RibbonPosition
        Public ReadOnly Property Items As New List(Of RibbonControl)
    End Class

    Public Class RibbonButton
        Inherits RibbonControl
        Public Event Click As EventHandler(Of RibbonControlEventArgs)
        Public Property ControlSize As Microsoft.Office.Core.RibbonControlSize
        Public Property Image As System.Drawing.Image
        Public Property ShowImage As Boolean

        ' host: the user pressed the button.
        Public Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs(Me))
        End Sub
    End Class

    ''' <summary>A ribbon: the tabs it adds to the window type named by RibbonType.</summary>
    Public Class RibbonBase
        Inherits Component
        Public Event Load As EventHandler(Of RibbonUIEventArgs)

        Public ReadOnly Property Factory As RibbonFactory
        Public Property Name As String
        Public Property RibbonType As String
        Public ReadOnly Property Tabs As New List(Of RibbonTab)

        Public Sub New(ByVal factory As RibbonFactory)
            Me.Factory = factory
        End Sub

        ' host: the ribbon is loaded into a window.
        Public Sub OnLoad()
            RaiseEvent Load(Me, New RibbonUIEventArgs())
        End Sub
    End Class
End Namespace
