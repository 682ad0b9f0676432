Imports System.Reflection

Public Class StartTests
    Implements IClassFixture(Of DeskServer)

    <Fact>
    Public Sub StartsInClientModeWhenSupportIsNotLicensed()
        ' Main is expected to open the client window only when this machine's GUID has no support
        ' licence, so the test asserts that first instead of timing out later.
        Assert.False(LicenseManager.IsSupportLicensedAsync(ClienteID.GetClientGUID()).Result)
        ' The window that exists now is kept so the wait can tell the one Main creates apart from
        ' a window left by an earlier test.
        Dim before = frmClient.Instance
        Dim main As New Thread(AddressOf Program.Main)
        ' WinForms windows and the clipboard need a single-threaded apartment on the thread that
        ' creates them.
        main.SetApartmentState(ApartmentState.STA)
        main.Start()
        WaitFor(Function() frmClient.Instance IsNot before AndAlso frmClient.Instance.Visible, "the client window")
        ' Close must run on the window's own thread, so it is queued with BeginInvoke; closing it
        ' should let Main return, which the ten-second Join checks.
        frmClient.Instance.BeginInvoke(New Action(AddressOf frmClient.Instance.Close))
        Assert.True(main.Join(10000))
    End Sub

    <Fact>
    Public Sub MainStopsWhenTheLicenceCheckFails()
        Dim saved = ServerSettings.DeskServer
        ' The variable is pointed at the address FreeAddress returns, and Main is expected to let
        ' the resulting HttpRequestException escape instead of opening a window.
        Environment.SetEnvironmentVariable("EVLANO_SERVER", DeskServer.FreeAddress())
        Try
            Assert.ThrowsAny(Of Net.Http.HttpRequestException)(AddressOf Program.Main)
        Finally
            ' The saved address is restored even on failure so later tests reach the fixture
            ' server again.
            Environment.SetEnvironmentVariable("EVLANO_SERVER", saved)
        End Try
    End Sub

    <Fact>
    Public Sub SelectorOpensEachMode()
        For Each mode In {"btnCliente", "btnSoporte"}
            Dim selector = Run(Function()
                                   Dim form As New frmSelector()
                                   form.Show()
                                   Return form
                               End Function)
            ' Closing the socket first means the wait on Connected passes only once the mode
            ' opened by the click has connected again.
            Signal.CloseWebSocket()
            ' Post, not Run, because the click does not return while the chosen mode's dialog is
            ' open.
            Post(AddressOf CType(selector.Controls(mode), Button).PerformClick)
            WaitFor(AddressOf Connected, mode)
            If mode = "btnCliente" Then
                ClientTests.CloseClient(frmClient.Instance)
            Else
                Run(AddressOf frmSupport.Instance.Close)
            End If
            ' The selector goes away only after the mode it opened has closed.
            WaitFor(Function() selector.IsDisposed, mode)
            ' A dialog's form stays undisposed after closing, and Mono fails to finalize one.
            Run(Sub()
                    frmClient.Instance?.Dispose()
                    frmSupport.Instance?.Dispose()
                End Sub)
        Next
    End Sub
End Class

Public Class RuleTests
    Implements IClassFixture(Of DeskServer)

    <Fact>
    Public Sub ResolveInsideFolderKeepsNamesInsideTheFolder()
        Dim resolve = GetType(frmSupport).GetMethod("ResolveInsideFolder", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim folder = Path.Combine(Path.GetTempPath(), "Out")
        ' A trailing separator on the folder must not change the joined path.
        Assert.Equal(Path.Combine(folder, "a.txt"), resolve.Invoke(Nothing, {folder & "/", "a.txt"}))
        ' Each of these gets Nothing: a parent step, a sibling folder whose name starts with
        ' "Out", an empty or "." name that resolves to the folder itself, and an absolute path.
        For Each escaping In {"../a.txt", "../Outbox/a.txt", "", ".", "/etc/passwd"}
            Assert.Null(resolve.Invoke(Nothing, {folder, escaping}))
        Next
    End Sub

    <Fact>
    Public Sub RelayPassesWholeMessagesToTheirTargetOnly()
        Dim sender As New Peer(), target As New Peer()
        ' A message for an unknown GUID goes first, and the target must still receive its own
        ' message as the next one.
        sender.Send(New With {.type = "lost", .toGuid = Guid.NewGuid()})
        Dim big = New String("x"c, 600000)
        sender.Send(New With {.type = "screen_frame_big", .toGuid = target.Id, .data = big})
        Dim received = target.Receive()
        Assert.Equal("screen_frame_big", received.Value(Of String)("type"))
        ' The 600000-character payload must arrive equal to what was sent, in one message.
        Assert.Equal(big, received.Value(Of String)("data"))
    End Sub
End Class
