''' <summary>
''' Drives the support window on the UI thread against the fixture server, with a Peer playing the
''' remote client through the relay. Connect types the peer's GUID, clicks connect, waits for the
''' support_request and replies with an accepted support_response, so tests start from an approved
''' session. The tests then check the list of registered clients, how requests are routed, screen
''' frames, scaled mouse and key input, and clipboard sharing in both directions. myId is this
''' machine's client GUID, the address every peer reply is sent to, and each test closes its form at
''' the end.
''' </summary>
Public Class SupportTests
    Implements IClassFixture(Of DeskServer)

    Private ReadOnly myId As String = ClienteID.GetClientGUID().ToString()

    Private Function Connect(form As frmSupport) As Peer
        Dim client As New Peer()
        Run(Sub() form.txtTargetGuid.Text = client.Id.ToString())
        Run(AddressOf form.btnConnect.PerformClick)
        client.Expect("support_request")
        client.Send(New With {.type = "support_response", .fromGuid = client.Id, .toGuid = myId, .accepted = True})
        ' Connect returns only after the approval dialog, so callers can send frames at once.
        Assert.Equal("Conexión Aprobada", Answer())
        Return client
    End Function

    <Fact>
    Public Sub ListsRegisteredClients()
        ' Opening and closing the client window once is expected to leave this machine registered
        ' under its machine name.
        ClientTests.CloseClient(Open(Of frmClient)())
        Dim unnamed = Guid.NewGuid()
        ' A client registered with an empty alias is listed with a placeholder in the first
        ' column.
        LicenseManager.RegisterLicenseAsync(unnamed, "").Wait()
        Dim form = Open(Of frmSupport)()
        Run(AddressOf form.btnRefresh.PerformClick)
        ' Other tests may have registered more clients, so the rows are checked with Contains
        ' rather than as an exact list.
        WaitFor(Function() form.lvClients.Items.Count >= 2)
        Dim rows = Run(Function() form.lvClients.Items.Cast(Of ListViewItem)().Select(Function(row) row.Text & " " & row.SubItems(1).Text).ToList())
        Assert.Contains(Environment.MachineName & " " & myId, rows)
        Assert.Contains("(sin alias) " & unnamed.ToString(), rows)
        Run(AddressOf form.Close)
    End Sub

    <Fact>
    Public Sub RequestsSupportFromTheChosenClient()
        Dim client As New Peer()
        LicenseManager.RegisterLicenseAsync(client.Id, "peer").Wait()
        Dim form = Open(Of frmSupport)()
        ' An empty target, and then this machine's own GUID, each give a warning dialog; Post is
        ' used because the dialog blocks the click.
        Post(AddressOf form.btnConnect.PerformClick)
        Assert.Equal("Atención", Answer())
        Run(Sub() form.txtTargetGuid.Text = myId)
        Post(AddressOf form.btnConnect.PerformClick)
        Assert.Equal("Atención", Answer())

        ' Spaces around the GUID are trimmed, so the request still reaches the peer.
        Run(Sub() form.txtTargetGuid.Text = " " & client.Id.ToString() & " ")
        Run(AddressOf form.btnConnect.PerformClick)
        Dim request = client.Receive()
        Assert.Equal("support_request", request.Value(Of String)("type"))
        Assert.Equal(myId, request.Value(Of String)("fromGuid"))

        ' A selected row wins over the typed GUID.
        Run(Sub() form.txtTargetGuid.Text = Guid.NewGuid().ToString())
        Run(AddressOf form.btnRefresh.PerformClick)
        WaitFor(Function() form.lvClients.Items.Cast(Of ListViewItem)().Any(Function(row) row.SubItems(1).Text = client.Id.ToString()))
        Run(Sub()
                form.lvClients.Items.Cast(Of ListViewItem)().First(Function(row) row.SubItems(1).Text = client.Id.ToString()).Selected = True
                form.btnConnect.PerformClick()
            End Sub)
        client.Expect("support_request")
        ' After a refusal there is no session, so the key press that follows must send nothing
        ' within one second.
        client.Send(New With {.type = "support_response", .fromGuid = client.Id, .toGuid = myId, .accepted = False})
        Assert.Equal("Conexión Rechazada", Answer())
        Raise(form.picScreen, "OnKeyDown", New KeyEventArgs(Keys.A))
        Assert.Null(client.Receive(1000))
        Run(AddressOf form.Close)
    End Sub

    <Fact>
    Public Sub ShowsTheClientsScreen()
        Dim form = Open(Of frmSupport)()
        Dim client = Connect(form)
        ' The frame arrives as a base64 PNG; once it is shown, the form answers with ack_frame.
        client.Send(New With {.type = "screen_frame", .fromGuid = client.Id, .toGuid = myId, .data = Convert.ToBase64String(Png(40, 30))})
        WaitFor(Function() form.picScreen.Image IsNot Nothing AndAlso form.picScreen.Image.Width = 40)
        client.Expect("ack_frame")
        ' A reference to the first image is kept so the check below can see that replacing it
        ' disposed it.
        Dim first = Run(Function() form.picScreen.Image)
        client.Send(New With {.type = "screen_frame", .fromGuid = client.Id, .toGuid = myId, .data = Convert.ToBase64String(Png(41, 30))})
        WaitFor(Function() form.picScreen.Image.Width = 41)
        ' The frame that was replaced is released.
        Assert.Throws(Of ArgumentException)(Function() first.Width)

        Run(Sub()
                ' Binary frames are passed as raw PNG bytes; after three in a row, only the last
                ' one, 13 pixels wide, remains shown.
                For width = 11 To 13
                    form.OnReceiveBinaryFrame(Png(width, 10))
                Next
            End Sub)
        WaitFor(Function() form.picScreen.Image.Width = 13)
        ' Disconnecting tells the peer, clears the picture and hides the button.
        Run(AddressOf form.btnDesconectar.PerformClick)
        client.Expect("disconnect")
        Assert.True(Run(Function() form.picScreen.Image Is Nothing AndAlso Not form.btnDesconectar.Visible))
        Run(AddressOf form.Close)
    End Sub

    <Fact>
    Public Sub SendsMouseAndKeysScaledToTheScreen()
        Dim form = Open(Of frmSupport)()
        Dim client = Connect(form)
        Dim box = Run(Function() form.picScreen.Size)
        ' Leaves out the moves of the real pointer over the new window.
        Do While client.Receive(500) IsNot Nothing
        Loop
        ' Positions are scaled from the picture box to the primary screen, so the bottom-right
        ' corner maps to the screen's full size; for example, x = 640 in a 640-wide box becomes
        ' 1920 on a 1920-wide screen.
        Raise(form.picScreen, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, box.Width, box.Height, 0))
        Dim move = client.Receive()("event")
        Assert.Equal({Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height}, {move.Value(Of Integer)("x"), move.Value(Of Integer)("y")})
        Raise(form.picScreen, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Dim down = client.Receive()("event")
        Assert.Equal({"left", "down"}, {down.Value(Of String)("button"), down.Value(Of String)("action")})
        Raise(form.picScreen, "OnKeyDown", New KeyEventArgs(Keys.A))
        Dim key = client.Receive()
        Assert.Equal("keyboard_event", key.Value(Of String)("type"))
        ' Keys.A has the value 65 and is sent unchanged as keyCode.
        Assert.Equal(65, key("event").Value(Of Integer)("keyCode"))
        Run(AddressOf form.Close)
    End Sub

    <Fact>
    Public Sub SharesTheClipboardBothWays()
        Dim form = Open(Of frmSupport)()
        Dim client = Connect(form)
        Run(Sub()
                Clipboard.SetText("desde soporte")
                ' The change is raised by hand so the test need not wait for a system
                ' notification.
                ClipboardMonitor.RaiseClipboardChanged()
            End Sub)
        Assert.Equal("desde soporte", client.Expect("clipboard_data").Value(Of String)("data"))
        CopyFolderAndNote()
        ' Only one entry is sent for the copied files, and its name is nota.txt.
        Assert.Equal("nota.txt", client.Expect("clipboard_data")("data").Single().Value(Of String)("fileName"))

        client.Send(New With {.type = "clipboard_data", .fromGuid = client.Id, .toGuid = myId, .format = "text", .data = "desde el cliente"})
        WaitFor(Function() Clipboard.GetText() = "desde el cliente")
        client.Send(New With {.type = "clipboard_data", .fromGuid = client.Id, .toGuid = myId, .format = "image", .data = Convert.ToBase64String(Png(8, 8))})
        WaitFor(Function() Clipboard.ContainsImage())

        Dim content = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("hola"))
        client.Send(New With {.type = "clipboard_data", .fromGuid = client.Id, .toGuid = myId, .format = "files",
                    .data = {New With {.fileName = "nota.txt", .content = content}, New With {.fileName = "../fuera.txt", .content = content}}})
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Dim folder = ChooseFolder()
        WaitFor(Function() File.Exists(Path.Combine(folder, "nota.txt")))
        ' Only nota.txt is written; the escaping name leaves nothing in the parent folder.
        Assert.False(File.Exists(Path.Combine(folder, "..", "fuera.txt")))
        Run(AddressOf form.Close)
    End Sub
End Class
