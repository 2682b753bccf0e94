' Stand-in for Outlook as the program that hosts the add-in: it starts the Outlook stand-in over a
' store file, loads ThisAddIn and raises its start-up, and opens an item in an inspector window with
' the add-in's ribbon buttons and form regions, as Outlook does. None of the add-in's logic is here.
' Usage: Host.exe <store.json> [<folder> <n>]   (folder as named in the store, n from 1)
Public Module Host

    ''' <summary>What the add-in threw in an event that Outlook raised; Outlook logs it and goes on.</summary>
    Public ReadOnly Errors As New List(Of Exception)

    Private Sub Raise(ByVal handler As Action)
        Try
            handler()
        Catch ex As Exception
            Errors.Add(ex)
            Console.Error.WriteLine(ex)
        End Try
    End Sub

    Public Sub Main(ByVal args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: Host.exe <store.json> [<folder> <n>]")
            Environment.Exit(2)
        End If
        Dim addIn As OutlookAddIn2.ThisAddIn = LoadAddIn(args(0))
        Dim explorer As New Form With {.Text = "Outlook - " & args(0), .Width = 480, .Height = 120}
        If args.Length >= 3 Then
            Dim item As Object = New Outlook.Application().Session.Folders(args(1)).Items(CInt(args(2)))
            AddHandler explorer.Shown, Sub() OpenInspector(addIn, item).Show()
        End If
        System.Windows.Forms.Application.Run(explorer)
        addIn.OnShutdown()
    End Sub

    ''' <summary>Starts the Outlook stand-in over the store, then loads the add-in and starts it.</summary>
    Public Function LoadAddIn(ByVal storePath As String) As OutlookAddIn2.ThisAddIn
        Outlook.Application.Start(storePath)
        Dim addIn As New OutlookAddIn2.ThisAddIn(New Factory())
        addIn.OnStartup()
        Return addIn
    End Function

    ''' <summary>
    ''' Makes an inspector window for the item (not yet shown): the ribbon's buttons for a mail
    ''' being written, and the form regions that want the item, shown below it.
    ''' </summary>
    Public Function OpenInspector(ByVal addIn As OutlookAddIn2.ThisAddIn, ByVal item As Object) As Form
        Dim inspector As Outlook.Inspector = New Outlook.Application().OpenInspector(item)
        Dim window As New Form With {.Text = item.Subject, .Width = 1220, .Height = 420}
        Dim compose As Boolean = TypeOf item Is Outlook.MailItem AndAlso Not item.Sent
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 40}
        window.Controls.Add(bar)
        If compose Then
            For Each ribbon As RibbonBase In addIn.CreateRibbonObjects()
                If ribbon.RibbonType <> "Microsoft.Outlook.Mail.Compose" Then Continue For
                ribbon.OnLoad()
                For Each tab As RibbonTab In ribbon.Tabs
                    For Each group As RibbonGroup In tab.Groups
                        For Each control As RibbonButton In group.Items.OfType(Of RibbonButton)()
                            Dim button As New Button With {.Text = control.Label, .Name = control.Name, .AutoSize = True}
                            AddHandler button.Click, Sub() Raise(AddressOf control.PerformClick)
                            bar.Controls.Add(button)
                        Next
                    Next
                Next
            Next
        End If
        Dim mode As Outlook.OlFormRegionMode = If(compose, Outlook.OlFormRegionMode.olFormRegionCompose, Outlook.OlFormRegionMode.olFormRegionRead)
        Dim regions As New List(Of FormRegionBase)
        For Each factory As IFormRegionFactory In addIn.CreateFormRegionFactories()
            If factory.IsDisplayedForItem(item, mode, Outlook.OlFormRegionSize.olFormRegionTypeAdjoining) Then
                Dim region As FormRegionBase = factory.CreateFormRegion(New Outlook.FormRegion(item, inspector))
                region.Dock = DockStyle.Bottom
                window.Controls.Add(region)
                regions.Add(region)
                Raise(AddressOf region.OnFormRegionShowing)
            End If
        Next
        Dim closed As Boolean = False
        AddHandler inspector.Closed, Sub()
                                         If Not closed Then window.Close()
                                     End Sub
        AddHandler window.FormClosed, Sub()
                                          closed = True
                                          regions.ForEach(Sub(r) r.OnFormRegionClosed())
                                          If New Outlook.Application().ActiveInspector() Is inspector Then inspector.Close(Outlook.OlInspectorClose.olDiscard)
                                      End Sub
        Return window
    End Function
End Module
