Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports calvovio.library
Imports calvovio.library.ClinicalAPI
Imports EvvovelToolbar.Services
Imports Newtonsoft.Json.Linq

''' <summary>
''' One clinical connection for all tests, joined as the desktop client joins it (App.OnStartup,
''' Bootstrap, StartupService), with the user's settings choosing the Mock clinical system.
''' </summary>
Public Class ClinicalFixture
    Implements IDisposable
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "zallevel.Tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Manager As ClinicalUIInteractionManager
    Public ReadOnly Page As Object
    Public ReadOnly States As New List(Of StateChangeEventArgs)

    Public Sub New()
        ' The user's settings folder (MyFolders.UserApplicationData) goes to a folder of the tests' own.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        SaveApi(identifiers.Mock)
        configuration.application.SetAppSettings(New NameValueCollection From {{"devaids", "true"}})
        Manager = New ClinicalUIInteractionManager(New StaThread(New CancellationTokenSource()))
        AddHandler Manager.StateChanged, Sub(s, e) States.Add(e)
        Call New StartupService().InitialiseClinicalManager(Manager, HostScript.GetInstance())
        Page = HostScript.GetInstance().Current
        Result(Page.IsClinicalConnected(True))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Manager.RaiseEvents = False
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>The Mock the connection set up, holding the data the page functions report.</summary>
    Public ReadOnly Property Mock As Mock_API
        Get
            Return GetType(ClinicalUIInteractionManager).GetField("_theAPI", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Manager)
        End Get
    End Property

    ''' <summary>Saves the choice of clinical system as the settings dialog saves it on OK.</summary>
    Public Shared Sub SaveApi(api As identifiers)
        Dim u As New configuration.user() With {.API = api}
        u.ConnectionParameters.Clear()
        u.Store.Clear()
        u.Persist()
    End Sub

    ''' <summary>The "result" of the JSON a page function returns.</summary>
    Public Shared Function Result(json As Task) As JToken
        Return JObject.Parse(CStr(CObj(json).Result))("result")
    End Function

    Public Shared Function Ids(list As JToken, Optional name As String = "Id") As String()
        Return list.Select(Function(t) CStr(t(name))).ToArray()
    End Function

    ''' <summary>
    ''' Waits on another thread for a message box with this title and presses its OK button, as a
    ''' user would. The task's result tells whether a box was found.
    ''' </summary>
    Public Shared Function PressOk(title As String) As Task(Of Boolean)
        Return Task.Run(Function()
                            For i = 1 To 200
                                Thread.Sleep(50)
                                Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = title)
                                If box IsNot Nothing Then
                                    Dim ok = box.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK")
                                    box.BeginInvoke(New Action(AddressOf ok.PerformClick))
                                    Return True
                                End If
                            Next
                            Return False
                        End Function)
    End Function
End Class

<CollectionDefinition("zallevel")>
Public Class ZallevelCollection
    Implements ICollectionFixture(Of ClinicalFixture)
End Class
