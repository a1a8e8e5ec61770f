Imports System.IO
Imports Datacubist.Simplebim.Developer.Desktop.Players
Imports Datacubist.Simplebim.Editor.Core.Common
Imports Datacubist.Simplebim.Editor.Desktop.Common

''' <summary>
''' The calculation service stand-in on a free loopback port with SeltaDex.ini pointing at it, and one run of
''' the one-click command on the sample model, with anna's credentials kept as the host's options page does.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Property Service As CalculationService.Service
    Public ReadOnly Property Url As String
    Public ReadOnly Property Sample As ModelFile = Populate(SamplePath)
    Public ReadOnly Property View As New ModelView(Sample.Model)
    Public ReadOnly Property Dialogs As List(Of Form)
    Private ReadOnly _ini As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SeltaDex.ini")
    Private ReadOnly _shippedIni As String = File.ReadAllText(_ini)

    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Url = $"http://127.0.0.1:{port}/"
        Service = New CalculationService.Service(port, "anna", "secret")
        Service.Start()
        File.WriteAllText(_ini, _shippedIni.Replace("127.0.0.1:8765", "127.0.0.1:" & port))
        Settings.FilePath = Path.GetTempFileName()
        Dialogs = RunCommand(View, "secret")
    End Sub

    ''' <summary>Keeps the credentials, runs the command on the view and returns the dialogs it showed.</summary>
    Public Function RunCommand(view As ModelView, password As String) As List(Of Form)
        Dim node = Settings.GetOrAddAddonSettingsNode("SeltaDex®", Program.AddonGuid)
        node.SetOrAddValue("Username", "anna")
        node.SetOrAddValue("Password", password)
        Broker.Player = New SingleModelPlayer(view)
        Using watcher As New DialogWatcher
            Call New ToolOneClick().Apply(view)
            Return watcher.Dialogs
        End Using
    End Function

    Public Function Browser() As FormMaterialBrowser
        Return System.Windows.Forms.Application.OpenForms.OfType(Of FormMaterialBrowser)().Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form In System.Windows.Forms.Application.OpenForms.OfType(Of FormMaterialBrowser)().ToList()
            form.Close()
        Next
        Service.Stop()
        File.WriteAllText(_ini, _shippedIni)
    End Sub
End Class
