Public Class ClientTests
    Implements IClassFixture(Of DeskServer)

    ''' <summary>
    ''' Read once per test; after the first call GetClientGUID returns the value stored in its file,
    ''' so every read gives the code the form shows.
    ''' </summary>
    Private ReadOnly code As String = ClienteID.GetClientGUID().ToString()

    ''' <summary>Closes the client, which confirms with a message box when a session was open.</summary>
    Public Shared Sub CloseClient(form As frmClient, Optional inSession As Boolean = False)
        ' Posted, not run, because closing may show a modal box that would block the UI thread
        ' until Answer closes it.
        Post(AddressOf form.Close)
        If inSession Then Assert.Equal("Desconexión", Answer())
        WaitFor(Function() Not form.Visible, "the client to close")
    End Sub

    Private Function Accept(form As frmClient) As Peer
        Dim support As New Peer()
        support.Send(New With {.type = "support_request", .fromGuid = support.Id, .toGuid = code})
        Assert.Equal("Solicitud de Soporte", Answer(DialogResult.Yes))
        Assert.True(support.Expect("support_response").Value(Of Boolean)("accepted"))
        Return support
    End Function

    <Fact>
    Public Sub ShowsTheSameCodeEveryTime()
        Assert.Equal(code, ClienteID.GetClientGUID().ToString())
        Dim form = Open(Of frmClient)()
        Assert.Equal(code, Run(Function() form.txtGuid.Text))
        CloseClient(form)
    End Sub

    <Fact>
    Public Sub CopiesTheCode()
        Dim form = Open(Of frmClient)()
        Post(AddressOf form.btnCopiar.PerformClick)
        Assert.Equal("Listo", Answer())
        Assert.Equal(code, Run(Function() Clipboard.GetText()))
        CloseClient(form)
    End Sub

    <Fact>
    Public Sub OpensTheWhatsappAndWebAddresses()
        Dim form = Open(Of frmClient)()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim opened = Path.Combine(folder, "opened")
        Environment.CurrentDirectory = folder
        ' The code is escaped with Uri.EscapeDataString, so its spaces become %20 and the colon
        ' %3A.
        Dim whatsapp = "https://wa.me/10000000000?text=" & Uri.EscapeDataString("Hola, este es mi código para asistencia remota: " & code)
        For Each pair In {(whatsapp, form.btnWhatsapp), (ServerSettings.WebSite, form.btnWeb)}
            ' Mono opens an address by running the file of that name under the working folder, so a
            ' program there stands in for the browser.
            Dim browser = Path.Combine(folder, pair.Item1)
            Directory.CreateDirectory(Path.GetDirectoryName(browser))
            ' The script only creates the marker file, which tells the test that the address was
            ' opened.
            File.WriteAllText(browser, "#!/bin/sh" & vbLf & "touch " & opened & vbLf)
            Process.Start("chmod", "+x """ & browser & """").WaitForExit()
            Post(AddressOf pair.Item2.PerformClick)
            WaitFor(Function() File.Exists(opened), pair.Item1)
            File.Delete(opened)
            File.Delete(browser)
            ' With the script gone the address cannot be opened, and the form reports it in a box
            ' captioned Error.
            Post(AddressOf pair.Item2.PerformClick)
            Assert.Equal("Error", Answer())
        Next
        CloseClient(form)
    End Sub

    <Fact>
    Public Sub AnswersASupportRequest()
        Dim form = Open(Of frmClient)()
        Dim refused As New Peer()
        refused.Send(New With {.type = "support_request", .fromGuid = refused.Id, .toGuid = code})
        Assert.Equal("Solicitud de Soporte", Answer(DialogResult.No))
        Assert.False(refused.Expect("support_response").Value(Of Boolean)("accepted"))

        Dim support = Accept(form)
        Assert.True(Run(Function() form.btnDesconectar.Visible AndAlso Not form.btnCopiar.Visible AndAlso Not form.btnWhatsapp.Visible))
        Dim frame = support.Expect("screen_frame")
        Using stream As New MemoryStream(Convert.FromBase64String(frame.Value(Of String)("data"))), picture = Image.FromStream(stream)
            ' Frames are scaled to 80% of the primary screen's width: a 1920-pixel screen gives
            ' 1536.
            Assert.Equal(CInt(Screen.PrimaryScreen.Bounds.Width * 0.8F), picture.Width)
        End Using
        ' Another frame must follow the ack; Expect discards messages of other types while it
        ' waits.
        support.Send(New With {.type = "ack_frame", .fromGuid = support.Id, .toGuid = code})
        support.Expect("screen_frame")

        ' After the user disconnects, a later session gets the screen again.
        Post(AddressOf form.btnDesconectar.PerformClick)
        Assert.Equal("Desconexión", Answer())
        support.Expect("disconnect")
        ' Connected reads Signal's private ws field, so this waits until the client has opened a
        ' new relay connection before the second request.
        WaitFor(AddressOf Connected, "the relay again")
        support = Accept(form)
        support.Expect("screen_frame")
        CloseClient(form, True)
        Assert.NotNull(support.Expect("disconnect"))
    End Sub

    <Fact>
    Public Sub StopsWhenTheSupportDisconnects()
        Dim form = Open(Of frmClient)()
        Dim support = Accept(form)
        support.Expect("screen_frame")
        support.Send(New With {.type = "disconnect", .fromGuid = support.Id, .toGuid = code})
        Assert.Equal("Desconexión", Answer())
        ' The client shows two boxes with this caption; both are answered before its state is
        ' checked.
        Assert.Equal("Desconexión", Answer())
        Assert.NotNull(support.Expect("disconnect"))
        Assert.True(Run(Function() Not form.btnDesconectar.Visible AndAlso form.btnCopiar.Visible AndAlso form.btnWeb.Visible))
        ' Receive skips screen frames, so Nothing here means no other message, such as a second
        ' disconnect, came within 1.5 seconds.
        Assert.Null(support.Receive(1500))
        WaitFor(AddressOf Connected, "the relay again")
        CloseClient(form)
    End Sub

    <Fact>
    Public Sub SharesTheClipboardBothWays()
        Dim form = Open(Of frmClient)()
        Dim support = Accept(form)
        CopyFolderAndNote()
        Dim sent = support.Expect("clipboard_data")
        Assert.Equal("files", sent.Value(Of String)("format"))
        ' Entry 0 is nota.txt, not the folder listed before it on the clipboard, and its content
        ' is base64.
        Assert.Equal("nota.txt", sent("data")(0).Value(Of String)("fileName"))
        Assert.Equal("hola", Text.Encoding.UTF8.GetString(Convert.FromBase64String(sent("data")(0).Value(Of String)("content"))))

        support.Send(New With {.type = "clipboard_data", .fromGuid = support.Id, .toGuid = code, .format = "text", .data = "desde soporte"})
        WaitFor(Function() Clipboard.GetText() = "desde soporte")
        CloseClient(form, True)
    End Sub

    <DllImport("libc", EntryPoint:="open")> Private Shared Function OpenFile(path As String, flags As Integer, mode As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function dup(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function dup2(fd As Integer, fd2 As Integer) As Integer
    End Function

    <Fact>
    Public Sub AppliesRemoteInputThroughUser32()
        Dim form = Open(Of frmClient)()
        Dim support As New Peer()
        ' The user32 stand-in reports each call on standard error, which is read from a file here.
        Dim report = Path.GetTempFileName()
        Dim saved = dup(2)
        ' Descriptor 2 is saved with dup, pointed at the report file and restored in Finally.
        dup2(OpenFile(report, &H241, &O644), 2)
        Try
            support.Send(New With {.type = "mouse_event", .fromGuid = support.Id, .toGuid = code, .[event] = New With {.x = 12, .y = 34, .button = "right", .action = "up"}})
            support.Send(New With {.type = "keyboard_event", .fromGuid = support.Id, .toGuid = code, .[event] = New With {.keyCode = 65, .action = "down"}})
            ' The keyboard event is sent last, so once its call is reported all three calls are in
            ' the file.
            WaitFor(Function() File.ReadAllText(report).Contains("keybd_event"))
        Finally
            dup2(saved, 2)
        End Try
        ' Right button up: the flag is 8 for right-down, doubled to 16, shown as 0x10; the key's
        ' "down" action gives flag 0.
        Assert.Equal({"user32: SetCursorPos 12 34", "user32: mouse_event 0x10", "user32: keybd_event 65 0x0"}, File.ReadAllLines(report))
        CloseClient(form)
    End Sub
End Class
