' What the tests share: the CRM stand-in on a free loopback port over a copy of its sample data,
' a fresh Outlook stand-in store, the add-in loaded as the host loads it, the add-in's settings,
' and the message boxes the add-in opens, answered and read.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports Outlook = Microsoft.Office.Interop.Outlook

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A CRM stand-in process; its data file starts as the sample data.</summary>
Public NotInheritable Class Crm
    Implements IDisposable

    Public ReadOnly Url As String
    Public ReadOnly DataPath As String = Path.GetTempFileName()
    Private ReadOnly server As Process

    ''' <summary>Starts the server; edit, when given, changes the sample data before it is read.</summary>
    Public Sub New(Optional ByVal edit As Action(Of JObject) = Nothing)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        File.Copy(Path.Combine(bin, "sample-data.json"), DataPath, True)
        If edit IsNot Nothing Then
            Dim sample As JObject = Data()
            edit(sample)
            File.WriteAllText(DataPath, sample.ToString())
        End If
        Dim port As Integer = FreePort()
        Url = "http://127.0.0.1:" & port
        server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(bin, "CrmServer.exe") & """ " & port & " """ & DataPath & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>The server's records as they are in its data file now.</summary>
    Public Function Data() As JObject
        Return JObject.Parse(File.ReadAllText(DataPath))
    End Function

    ''' <summary>The records of one collection whose field has the given value.</summary>
    Public Function Records(ByVal collection As String, ByVal field As String, ByVal value As String) As List(Of JToken)
        Return Data()(collection).Where(Function(r) CStr(r.SelectToken(field)) = value).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        File.Delete(DataPath)
    End Sub
End Class

Public Module AddIn

    Private ReadOnly addInSettings As ApplicationSettingsBase = StartSettings()

    ''' <summary>The add-in's My.Settings, kept in a folder of the test run's own.</summary>
    Public ReadOnly Property Settings As ApplicationSettingsBase
        Get
            Return addInSettings
        End Get
    End Property

    Private Function StartSettings() As ApplicationSettingsBase
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "OutlookAddIn2.Tests." & Process.GetCurrentProcess().Id))
        Dim type As Type = GetType(OutlookAddIn2.ThisAddIn).Assembly.GetType("OutlookAddIn2.MySettings")
        Return type.GetProperty("Default").GetValue(Nothing)
    End Function

    ''' <summary>Settings of a user who saved this server and the sample user, with no sync yet.</summary>
    Public Sub SignIn(ByVal crm As Crm)
        Settings.Reset()
        Settings("ServerUrl") = crm.Url
        Settings("UserName") = "super"
        Settings("Password") = "super123"
    End Sub

    ''' <summary>A new, empty Outlook store, running; fill it, then Load.</summary>
    Public Function NewStore() As String
        Dim storePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".json")
        Outlook.Application.Start(storePath)
        Return storePath
    End Function

    ''' <summary>Loads the add-in over the store as the host does, and starts it.</summary>
    Public Function Load(ByVal storePath As String) As OutlookAddIn2.ThisAddIn
        Dim addIn As OutlookAddIn2.ThisAddIn = Host.Host.LoadAddIn(storePath)
        addIn.frm2.Hide()
        Return addIn
    End Function

    ''' <summary>The control of that name on a form or form region.</summary>
    Public Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Runs the action, closing each message box it opens; returns their texts in order.</summary>
    Public Function Answer(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim field As FieldInfo = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim seen As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                           If seen.Add(box) Then
                                               texts.Add(field.GetValue(box))
                                               box.Close()
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function
End Module
