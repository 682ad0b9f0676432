Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Public Class frmSupport
    Public Shared Instance As frmSupport

    Private myGuid As Guid = ClienteID.GetClientGUID()
    Private selectedClientGuid As String
    Private ignoreClipboardChanges As Boolean = False

    Private latestFrameBytes As Byte() = Nothing
    Private frameProcessing As Boolean = False
    Private frameLock As New Object()

    Private Async Sub frmSupport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Instance = Me
        myGuid = ClienteID.GetClientGUID()
        Await Signal.ConnectAsync(myGuid)
        Await LoadClientListAsync()
    End Sub

    Private Async Function LoadClientListAsync() As Task
        ' The list is cleared before the await, so it stays empty until the licenses arrive.
        lvClients.Items.Clear()
        Dim list As List(Of LicenseRecord) = Await LicenseManager.GetAllLicensesAsync()
        For Each rec As LicenseRecord In list
            Dim [alias] As String = If(String.IsNullOrEmpty(rec.ClientAlias), "(sin alias)", rec.ClientAlias)
            Dim item As New ListViewItem([alias])
            item.SubItems.Add(rec.ClientGuid)
            lvClients.Items.Add(item)
        Next
    End Function

    Private Async Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        Await LoadClientListAsync()
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Dim target As String = Nothing
        ' A selected list row takes precedence over the typed GUID.
        If lvClients.SelectedItems.Count = 1 Then
            target = lvClients.SelectedItems(0).SubItems.Item(1).Text
        ElseIf Not String.IsNullOrWhiteSpace(txtTargetGuid.Text) Then
            target = txtTargetGuid.Text.Trim()
        End If

        If String.IsNullOrEmpty(target) Then
            MessageBox.Show("Selecciona un cliente o ingresa un GUID.", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Compared as text with the lowercase hyphenated GUID form, so only that spelling matches.
        If target = myGuid.ToString() Then
            MessageBox.Show("No puedes solicitar soporte a ti mismo.", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Stored before the client accepts. Mouse events go to this target straight away.
        selectedClientGuid = target
        Call Signal.RequestSupport(myGuid, target)
    End Sub

    Public Sub OnClientAccepted(fromGuid As String)
        If Me.InvokeRequired Then
            ' Calls itself again on the UI thread, where the dialog and focus change are allowed.
            Me.Invoke(Sub() OnClientAccepted(fromGuid))
        Else
            MessageBox.Show($"Cliente {fromGuid} aceptó tu solicitud.", "Conexión Aprobada",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)


            picScreen.Focus()
            btnDesconectar.Visible = True
        End If
    End Sub
    Public Sub OnClientRejected(fromGuid As String)
        ' The refused target is dropped, so mouse, keys and clipboard no longer go to it.
        selectedClientGuid = Nothing
        MessageBox.Show($"Cliente {fromGuid} rechazó tu solicitud.", "Conexión Rechazada", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
    Public Sub OnReceiveFrame(base64Image As String)
        Dim imgBytes As Byte() = Convert.FromBase64String(base64Image)
        ' A decoded image reads its stream for as long as it lives, so a copy is shown.
        Using ms As New MemoryStream(imgBytes), frame As Image = Image.FromStream(ms)
            Dim img As Image = New Bitmap(frame)
            If picScreen.InvokeRequired Then
                picScreen.Invoke(Sub()
                                     If picScreen.Image IsNot Nothing Then picScreen.Image.Dispose()
                                     picScreen.Image = img
                                 End Sub)
            Else
                If picScreen.Image IsNot Nothing Then picScreen.Image.Dispose()
                picScreen.Image = img
            End If
        End Using
        ' Acknowledges each displayed frame to the selected client.
        Call Signal.SendJson(New With {.type = "ack_frame", .toGuid = selectedClientGuid, .fromGuid = myGuid})
    End Sub

    Private Sub picScreen_MouseMove(sender As Object, e As MouseEventArgs) Handles picScreen.MouseMove
        Dim ancho As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim alto As Integer = Screen.PrimaryScreen.Bounds.Height
        ' Scales to the local primary screen's size. For example, with a width of 1920 and a box
        ' width of 867, e.X = 433 gives 433*1920/867 = 958.9, and CInt rounds that to 959.
        Dim x = CInt(e.X * ancho / picScreen.Width)
        Dim y = CInt(e.Y * alto / picScreen.Height)
        Call Signal.SendJson(New With {
                .type = "mouse_event", .toGuid = selectedClientGuid, .fromGuid = myGuid,
                .[event] = New With {.x = x, .y = y, .button = "none", .action = "move"}
            })
    End Sub


    ''' <summary>
    ''' Keeps only the newest undrawn frame, so frames that arrive while one is being decoded
    ''' replace each other. At most one worker loop runs at a time, and it exits once nothing is
    ''' pending.
    ''' </summary>
    Public Sub OnReceiveBinaryFrame(frameBytes As Byte())
        SyncLock frameLock
            latestFrameBytes = frameBytes
            ' Tested and set inside the lock, where the worker clears it as it leaves, so a frame
            ' stored after that starts a new worker.
            If frameProcessing Then Exit Sub
            frameProcessing = True
        End SyncLock

        Task.Run(Sub()
                     While True
                         Dim currentFrame As Byte() = Nothing
                         SyncLock frameLock
                             ' The frame is taken and cleared inside the lock, so a frame stored
                             ' meanwhile is never lost or drawn twice.
                             If latestFrameBytes Is Nothing Then
                                 frameProcessing = False
                                 Exit While
                             Else
                                 currentFrame = latestFrameBytes
                                 latestFrameBytes = Nothing
                             End If
                         End SyncLock

                         Try
                             Using ms As New MemoryStream(currentFrame), frame = Image.FromStream(ms)
                                 Dim img As Image = New Bitmap(frame)
                                 If picScreen.InvokeRequired Then
                                     picScreen.Invoke(Sub()
                                                          If picScreen.Image IsNot Nothing Then
                                                              ' The previous frame is disposed before it is
                                                              ' replaced, so one bitmap per frame is not left to
                                                              ' pile up.
                                                              picScreen.Image.Dispose()
                                                          End If
                                                          picScreen.Image = img
                                                      End Sub)
                                 Else
                                     If picScreen.Image IsNot Nothing Then
                                         picScreen.Image.Dispose()
                                     End If
                                     picScreen.Image = img
                                 End If
                             End Using
                         Catch ex As Exception

                         End Try
                         ' The 30 ms pause caps redraws at about 33 per second.
                         Thread.Sleep(30)
                     End While
                 End Sub)
    End Sub

    Private Sub picScreen_MouseDown(sender As Object, e As MouseEventArgs) Handles picScreen.MouseDown
        Dim ancho As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim alto As Integer = Screen.PrimaryScreen.Bounds.Height
        Dim x = CInt(e.X * ancho / picScreen.Width)
        Dim y = CInt(e.Y * alto / picScreen.Height)
        Call Signal.SendJson(New With {
                .type = "mouse_event", .toGuid = selectedClientGuid, .fromGuid = myGuid,
                .[event] = New With {.x = x, .y = y, .button = e.Button.ToString().ToLower(), .action = "down"}})
    End Sub

    Private Sub picScreen_MouseUp(sender As Object, e As MouseEventArgs) Handles picScreen.MouseUp
        Dim ancho As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim alto As Integer = Screen.PrimaryScreen.Bounds.Height
        Dim x = CInt(e.X * ancho / picScreen.Width)
        Dim y = CInt(e.Y * alto / picScreen.Height)
        Call Signal.SendJson(New With {
                .type = "mouse_event", .toGuid = selectedClientGuid, .fromGuid = myGuid,
                .[event] = New With {.x = x, .y = y, .button = e.Button.ToString().ToLower(), .action = "up"}})
    End Sub
    ''' <summary>
    ''' Same handling as OnClipboardDataReceived, but without setting ignoreClipboardChanges.
    ''' </summary>
    Private Sub ApplyClipboard(format As String, data As Object)
        Select Case format
            Case "text"
                Clipboard.SetText(CStr(data))
            Case "image"
                Dim b As Byte() = Convert.FromBase64String(CStr(data))
                Using ms As New MemoryStream(b)
                    Dim img As Image = Image.FromStream(ms)
                    Clipboard.SetImage(img)
                End Using
            Case "files"

                Dim fileItems As JArray = CType(data, JArray)
                Using dlg As New FolderBrowserDialog()
                    If dlg.ShowDialog() <> DialogResult.OK Then Return
                    For Each fileItem As JToken In fileItems
                        Dim fName As String = fileItem("fileName")
                        Dim fContent As String = fileItem("content")
                        Dim fileData As Byte() = Convert.FromBase64String(fContent)
                        Dim targetPath As String = ResolveInsideFolder(dlg.SelectedPath, fName)
                        If targetPath Is Nothing Then Continue For
                        File.WriteAllBytes(targetPath, fileData)
                    Next
                End Using
        End Select
    End Sub
    Private Shared Function ResolveInsideFolder(baseFolder As String, fileName As String) As String
        Dim root As String = Path.GetFullPath(baseFolder)
        ' The trailing separator stops a sibling such as "C:\Outbox" from passing the prefix check
        ' for "C:\Out".
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then root &= Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(Path.Combine(root, fileName))
        ' A name resolving to the folder itself or outside it is rejected. For example, root
        ' "C:\Out\" with "..\x.txt" gives "C:\x.txt", which is refused.
        If full.Length <= root.Length OrElse Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return full
    End Function
    Private Sub picScreen_KeyDown(sender As Object, e As KeyEventArgs) Handles picScreen.KeyDown
        If String.IsNullOrEmpty(selectedClientGuid) Then Exit Sub
        Signal.SendJson(New With {
        .type = "keyboard_event", .toGuid = selectedClientGuid, .fromGuid = myGuid, .[event] = New With {.keyCode = e.KeyValue, .action = "down"}})
    End Sub

    Private Sub picScreen_KeyUp(sender As Object, e As KeyEventArgs) Handles picScreen.KeyUp
        If String.IsNullOrEmpty(selectedClientGuid) Then Exit Sub
        Signal.SendJson(New With {
        .type = "keyboard_event", .toGuid = selectedClientGuid, .fromGuid = myGuid, .[event] = New With {.keyCode = e.KeyValue, .action = "up"}})
    End Sub


    Public Sub OnClipboardDataReceived(format As String, data As Object)
        ' Raised before the clipboard is written, so the local change event this causes is not
        ' sent back to the peer.
        ignoreClipboardChanges = True
        Try

            If Me.InvokeRequired Then
                Me.Invoke(Sub() OnClipboardDataReceived(format, data))
                Return
            End If

            Select Case format
                Case "text"
                    Clipboard.SetText(CStr(data))
                Case "image"
                    Dim b As Byte() = Convert.FromBase64String(CStr(data))
                    Using ms As New MemoryStream(b)
                        Dim img As Image = Image.FromStream(ms)
                        Clipboard.SetImage(img)
                    End Using
                Case "files"

                    Dim fileItems As JArray = CType(data, JArray)
                    Using dlg As New FolderBrowserDialog()
                        ' Cancelling the dialog drops the whole batch of files.
                        If dlg.ShowDialog() <> DialogResult.OK Then Return
                        For Each fileItem As JToken In fileItems
                            Dim fName As String = fileItem("fileName")
                            Dim fContent As String = fileItem("content")
                            Dim fileData As Byte() = Convert.FromBase64String(fContent)
                            Dim targetPath As String = ResolveInsideFolder(dlg.SelectedPath, fName)
                            ' Names that escape the chosen folder are skipped, and the rest are
                            ' still written. Existing files with the same name are overwritten.
                            If targetPath Is Nothing Then Continue For
                            File.WriteAllBytes(targetPath, fileData)
                        Next
                    End Using
            End Select
        Finally
            ' Cleared 1000 ms later even if the write fails. When the call was forwarded to the UI
            ' thread, both calls schedule this reset.
            Task.Delay(1000).ContinueWith(Sub() ignoreClipboardChanges = False)
        End Try
    End Sub
    ''' <summary>
    ''' MyBase.OnLoad raises Load, so frmSupport_Load runs up to its first Await before monitoring
    ''' starts.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ClipboardMonitor.StartMonitoring(Me)
        AddHandler ClipboardMonitor.ClipboardChanged, AddressOf OnLocalClipboardChanged
    End Sub
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' This window message is passed on as a clipboard change, and then base processing still
        ' runs.
        If m.Msg = &H31D Then
            ClipboardMonitor.RaiseClipboardChanged()
        End If
        MyBase.WndProc(m)
    End Sub

    Private Sub OnLocalClipboardChanged()


        If ignoreClipboardChanges Then Exit Sub

        If String.IsNullOrEmpty(selectedClientGuid) Then Exit Sub


        Dim dataObj As IDataObject = Clipboard.GetDataObject()
        ' Only one format is sent per change, in order of preference: text, then bitmap, then
        ' files.
        If dataObj.GetDataPresent(DataFormats.Text) Then
            Dim txt As String = Clipboard.GetText()
            Signal.SendJson(New With {
            .type = "clipboard_data", .toGuid = selectedClientGuid, .fromGuid = myGuid, .format = "text", .data = txt})
        ElseIf dataObj.GetDataPresent(DataFormats.Bitmap) Then
            Using img As Image = Clipboard.GetImage(), ms As New MemoryStream()
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                Dim b64 As String = Convert.ToBase64String(ms.ToArray())
                Signal.SendJson(New With {
                .type = "clipboard_data", .toGuid = selectedClientGuid, .fromGuid = myGuid, .format = "image", .data = b64})
            End Using
        ElseIf dataObj.GetDataPresent(DataFormats.FileDrop) Then
            Dim files As String() = CType(dataObj.GetData(DataFormats.FileDrop), String())
            Dim listFiles As New List(Of Object)()
            For Each f As String In files
                Dim fileBytes As Byte()
                Try
                    fileBytes = File.ReadAllBytes(f)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ' A folder or a file that can't be read is left out.
                    Continue For
                End Try
                Dim fileName As String = Path.GetFileName(f)
                ' Only the bare file name is sent, with the whole file base64-encoded in memory.
                listFiles.Add(New With {.fileName = fileName, .content = Convert.ToBase64String(fileBytes)})
            Next
            If listFiles.Count > 0 Then
                Signal.SendJson(New With {
                .type = "clipboard_data", .toGuid = selectedClientGuid, .fromGuid = myGuid, .format = "files", .data = listFiles})
            End If
        End If
    End Sub


    Private Sub btnNuevaVersion_Click(sender As Object, e As EventArgs) Handles btnNuevaVersion.Click
        Using f As New frmVersion()
            f.ShowDialog()
        End Using
    End Sub

    Private Sub btnDesconectar_Click(sender As Object, e As EventArgs) Handles btnDesconectar.Click
        Desconectar()
    End Sub
    ''' <summary>
    ''' Can run with no session: the disconnect message is skipped, but the target, image and button
    ''' are still reset.
    ''' </summary>
    Public Sub Desconectar()
        If Not String.IsNullOrEmpty(selectedClientGuid) Then
            Signal.SendJson(New With {.type = "disconnect", .fromGuid = myGuid, .toGuid = selectedClientGuid})
        End If
        ' Clearing the target stops the keyboard and clipboard handlers, which check it before
        ' sending.
        selectedClientGuid = Nothing
        picScreen.Image = Nothing
        btnDesconectar.Visible = False
    End Sub

    ''' <summary>
    ''' Disconnect runs before the clipboard monitor stops, so the peer is told while the form is
    ''' still live.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        Desconectar()
        ClipboardMonitor.StopMonitoring(Me)
        RemoveHandler ClipboardMonitor.ClipboardChanged, AddressOf OnLocalClipboardChanged

        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Desconectar still sends a disconnect message back while a target is
    ''' selected, and then the notice is shown.
    ''' </summary>
    Public Sub OnDisconnect()

        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf OnDisconnect))
        Else
            Desconectar()

            MessageBox.Show("El cliente se ha desconectado.", "Desconexión", MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
        End If
    End Sub

End Class
