Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Public Class UpdateTests
    Implements IClassFixture(Of DeskServer)
    ''' <summary>
    ''' The fixture shared by these tests supplies the server's download folder.
    ''' </summary>
    Private ReadOnly server As DeskServer

    Public Sub New(server As DeskServer)
        Me.server = server
    End Sub

    Private Sub Register(version As Integer)
        ' The description is padded with spaces, and it must still be accepted.
        Dim form = VersionTests.OpenVersionForm(version, " Pantalla más rápida ")
        Post(AddressOf form.btnRegistrar.PerformClick)
        Assert.Equal("OK", Answer())
        ' On success the form shows OK and then closes itself.
        WaitFor(Function() form.IsDisposed, "the version form to close")
    End Sub

    <Fact>
    Public Sub OffersOnlyANewerRegisteredVersionAndDownloadsIt()
        ' As the check below notes, 1002 is the running program's own version, so no update may be
        ' offered for it.
        Register(1002)
        Dim form = Open(Of frmClient)()
        ' A missing dialog cannot be waited for, so the sleep gives the update check time to
        ' finish before the check.
        Thread.Sleep(1000)
        ' The same version as the program's is not offered.
        Assert.False(Run(Function() Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType().Name = "MessageBoxForm")))
        ClientTests.CloseClient(form)

        Register(1003)
        Dim installer = {CByte(1), CByte(2), CByte(3)}
        ' The three installer bytes are placed in the server's download folder under the name
        ' served for version 1003.
        File.WriteAllBytes(Path.Combine(server.Downloads, "setup_evlano1003.exe"), installer)
        form = Open(Of frmClient)()
        ' Answering Yes to the update prompt starts the download.
        Assert.Equal("Actualización disponible", Answer(DialogResult.Yes))
        ' The download is not a program that this machine can start.
        Assert.Equal("Error", Answer())
        ' The saved download must match the three bytes written, byte for byte.
        Assert.Equal(installer, File.ReadAllBytes(Path.Combine(Path.GetTempPath(), "setup_lanrelin1003.exe")))
        ClientTests.CloseClient(form)
    End Sub
End Class

Public Class VersionTests
    Implements IClassFixture(Of DeskServer)

    ''' <summary>
    ''' Shared so UpdateTests can register versions; the form is built, shown and filled on the UI
    ''' thread.
    ''' </summary>
    Public Shared Function OpenVersionForm(version As Integer, mejora As String) As frmVersion
        Return Run(Function()
                       Dim form As New frmVersion()
                       form.Show()
                       form.nudVersion.Value = version
                       form.txtMejora.Text = mejora
                       Return form
                   End Function)
    End Function

    <Fact>
    Public Sub RefusesABlankDescription()
        ' A description of only spaces counts as blank: the form warns and registers nothing, so
        ' the latest-version query still reports ok as false.
        Dim form = OpenVersionForm(7, "   ")
        Post(AddressOf form.btnRegistrar.PerformClick)
        Assert.Equal("Atención", Answer())
        Using client As New HttpClient()
            Dim latest = JObject.Parse(client.GetStringAsync(ServerSettings.DeskServer & "/version_api.php?action=latest").Result)
            Assert.False(latest.Value(Of Boolean)("ok"))
        End Using
        Run(AddressOf form.Close)
    End Sub

    <Fact>
    Public Sub KeepsTheFormOpenWhenTheServerRefuses()
        ' The server address is restored in Finally so the other tests reach the fixture again.
        Dim saved = ServerSettings.DeskServer
        Dim address = DeskServer.FreeAddress()
        ' A local listener answers the registration requests with replies chosen by the test.
        Using refusing As New Net.HttpListener()
            refusing.Prefixes.Add(address & "/")
            refusing.Start()
            Environment.SetEnvironmentVariable("EVLANO_SERVER", address)
            Try
                Dim form = OpenVersionForm(8, "Otra")
                Post(AddressOf form.btnRegistrar.PerformClick)
                ' GetContext blocks until the posted click sends its request, so each reply goes
                ' to that request.
                Dim context = refusing.GetContext()
                ' A JSON reply with ok false must show the error dialog and leave the form open
                ' for another try.
                Dim answer = Text.Encoding.UTF8.GetBytes("{""ok"":false,""message"":""Versión repetida""}")
                context.Response.OutputStream.Write(answer, 0, answer.Length)
                context.Response.Close()
                Assert.Equal("Error", Ui.Answer())
                Assert.True(Run(Function() form.Visible))
                ' An error page that is not JSON.
                Post(AddressOf form.btnRegistrar.PerformClick)
                context = refusing.GetContext()
                ' A 500 status with an HTML body must be handled the same way as a JSON refusal.
                context.Response.StatusCode = 500
                answer = Text.Encoding.UTF8.GetBytes("<html>Error</html>")
                context.Response.OutputStream.Write(answer, 0, answer.Length)
                context.Response.Close()
                Assert.Equal("Error", Ui.Answer())
                Assert.True(Run(Function() form.Visible))
                Run(AddressOf form.Close)
            Finally
                Environment.SetEnvironmentVariable("EVLANO_SERVER", saved)
            End Try
        End Using
    End Sub
End Class
