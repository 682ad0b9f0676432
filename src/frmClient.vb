Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.IO

Public Class frmClient
    ''' <summary>
    ''' The server's version number is compared with this value in CheckForUpdatesAsync: a reported
    ''' 1003 is greater than 1002, so the user is offered the update, while 1002 or lower leads to
    ''' no prompt.
    ''' </summary>
    Private ReadOnly currentVersion As Integer = 1002
    ''' <summary>
    ''' This shared reference is assigned to the running form in frmClient_Load and stays Nothing
    ''' until that handler runs.
    ''' </summary>
    Public Shared Instance As frmClient
    Private myGuid As Guid
    ''' <summary>
    ''' An empty or Nothing value means no session. It is set when a session is accepted in either
    ''' direction and cleared in Desconectar, and both clipboard and screen messages are addressed
    ''' to it.
    ''' </summary>
    Private supporterGuid As String
    ''' <summary>
    ''' ScreenLoop sets this to True on entry, and Desconectar and ScreenLoop's Finally set it to
    ''' False. The loop only continues while it is True and the token is not cancelled.
    ''' </summary>
    Private isTransmitting As Boolean = False

    ''' <summary>
    ''' Desconectar cancels this source and then replaces it. ScreenLoop reads cts.Token on every
    ''' pass, so after the swap it is the False isTransmitting flag that ends the old loop.
    ''' </summary>
    Private cts As New CancellationTokenSource()
    ''' <summary>
    ''' Because this is an AutoResetEvent, it releases a single WaitOne and then resets itself.
    ''' ScreenLoop waits on it after each frame is sent.
    ''' </summary>
    Private ackEvent As New AutoResetEvent(False)

    'Llamado cuando se recibe un Frame ACK
    Public Sub OnAckFrameReceived()
        ' If the ACK arrives while no frame is waiting, the event stays set, and the next WaitOne
        ' in ScreenLoop returns immediately.
        ackEvent.Set()
    End Sub

    ' Método para mostrar el diálogo de solicitud de soporte
    Public Sub OnSupportRequest(fromGuid As String)
        ' The modal dialog blocks until the user answers. Nothing is sent to the server before
        ' then.
        Dim result = MessageBox.Show($"Soporte ({fromGuid}) quiere conectarse. Aceptar?",
                                   "Solicitud de Soporte",
                                   MessageBoxButtons.YesNo)

        ' Only the Yes branch changes the buttons, keeps the GUID and starts streaming. The No
        ' branch just sends the rejection.
        If result = DialogResult.Yes Then
            ' Cambiar botones
            btnDesconectar.Visible = True
            btnCopiar.Visible = False
            btnWhatsapp.Visible = False
            btnWeb.Visible = False
            ' Guardamos el GUID del soporte para futuras transmisiones
            supporterGuid = fromGuid
            ' Notificamos al servidor que aceptamos la conexión
            Signal.SendSupportResponse(myGuid, fromGuid, True)
            ' Iniciamos la transmisión de imágenes hacia el soporte
            Task.Run(AddressOf ScreenLoop)
        Else
            ' Notificamos al servidor que rechazamos la conexión
            Signal.SendSupportResponse(myGuid, fromGuid, False)
        End If
    End Sub

    ' Confirmación de conexión aceptada
    Public Sub OnSupportAccepted(fromGuid As String)
        ' Unlike OnSupportRequest, this path shows no dialog and leaves the buttons unchanged
        ' before streaming starts.
        supporterGuid = fromGuid

        ' Iniciamos la transmisión de imágenes hacia el soporte
        Task.Run(AddressOf ScreenLoop)
    End Sub

    ' Recepción de data del portapapeles
    Public Sub OnClipboardDataReceived(format As String, data As Object)
        ' Clipboard access and dialogs need the UI thread, so the call is re-run there through
        ' Invoke, and Return keeps the body from running twice.
        If InvokeRequired Then
            Invoke(Sub() OnClipboardDataReceived(format, data))
            Return
        End If

        ' These format names are the same ones OnLocalClipboardChanged sends. Any other value is
        ' ignored.
        Select Case format
            Case "text"
                Clipboard.SetText(CStr(data))

            Case "image"
                ' The image arrives as base64 PNG bytes, the same encoding the local image branch
                ' produces.
                Dim bytesImg = Convert.FromBase64String(CStr(data))
                Using ms As New MemoryStream(bytesImg)
                    Clipboard.SetImage(Image.FromStream(ms))
                End Using

            Case "files"
                ' The data is expected to be a JArray of objects with fileName and content,
                ' matching the list built in OnLocalClipboardChanged.
                Dim arr As JArray = CType(data, JArray)

                ' 1. Elegir carpeta de destino
                Using fbd As New FolderBrowserDialog()
                    ' Cancelling the folder dialog discards every received file.
                    If fbd.ShowDialog() <> DialogResult.OK Then Return
                    Dim downloadFolder = fbd.SelectedPath

                    ' 2. Escribir cada archivo
                    For Each item As JToken In arr
                        Dim fileName As String = CStr(item("fileName"))
                        Dim base64Content As String = CStr(item("content"))
                        Dim fileBytes = Convert.FromBase64String(base64Content)

                        ' Guarda en la carpeta elegida
                        Dim outputPath = Path.Combine(downloadFolder, Path.GetFileName(fileName))
                        ' The trailing separator stops a sibling folder such as C:\DescargasX from
                        ' matching the prefix C:\Descargas. Any path that resolves outside the
                        ' chosen folder is skipped.
                        Dim baseFolder = Path.GetFullPath(downloadFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                        If Not Path.GetFullPath(outputPath).StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then Continue For
                        ' A file that already exists with the same name is overwritten.
                        File.WriteAllBytes(outputPath, fileBytes)
                    Next
                End Using

        End Select
    End Sub

    'Control de cambios del portapapeles
    Protected Overrides Sub OnLoad(e As EventArgs)
        ' MyBase.OnLoad raises the Load event, so frmClient_Load runs up to its first Await before
        ' clipboard monitoring starts.
        MyBase.OnLoad(e)
        ClipboardMonitor.StartMonitoring(Me)

        AddHandler ClipboardMonitor.ClipboardChanged, AddressOf OnLocalClipboardChanged
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' When this window message number arrives, ClipboardMonitor is told to raise
        ' ClipboardChanged. The base WndProc still handles every message.
        If m.Msg = &H31D Then
            ClipboardMonitor.RaiseClipboardChanged()
        End If
        MyBase.WndProc(m)
    End Sub

    ' Local: clipboard cambiado ? enviamos al supporterGuid (si existe)
    Private Sub OnLocalClipboardChanged()
        ' Without an active session, local clipboard changes are not forwarded.
        If String.IsNullOrEmpty(supporterGuid) Then Return

        Dim dataObj = Clipboard.GetDataObject()
        ' Text is checked before a bitmap, and a bitmap before a file list, so each change sends
        ' at most one format.
        If dataObj.GetDataPresent(DataFormats.Text) Then
            ' Enviar texto
            Dim txt As String = Clipboard.GetText()
            Signal.SendJson(New With {
                .type = "clipboard_data",
                .toGuid = supporterGuid,
                .fromGuid = myGuid,
                .format = "text",
                .data = txt
            })

        ElseIf dataObj.GetDataPresent(DataFormats.Bitmap) Then
            ' Enviar imagen
            Using img As Image = Clipboard.GetImage(), ms As New MemoryStream()
                ' The image is sent as PNG so the receiver's Image.FromStream can decode it.
                img.Save(ms, ImageFormat.Png)
                Dim b64 = Convert.ToBase64String(ms.ToArray())
                Signal.SendJson(New With {
                    .type = "clipboard_data",
                    .toGuid = supporterGuid,
                    .fromGuid = myGuid,
                    .format = "image",
                    .data = b64
                })
            End Using

        ElseIf dataObj.GetDataPresent(DataFormats.FileDrop) Then
            ' Enviar archivos copiados (base64)
            Dim filePaths() As String = CType(dataObj.GetData(DataFormats.FileDrop), String())
            ' This list is serialized as an array of {fileName, content} objects, the shape the
            ' receiving "files" case reads.
            Dim fileList As New List(Of Object)
            For Each path In filePaths
                Dim bytes As Byte()
                Try
                    ' Each file is read whole into memory, and base64 makes the payload about a
                    ' third larger than the file.
                    bytes = File.ReadAllBytes(path)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ' Una carpeta o un archivo que no se puede leer queda fuera
                    Continue For
                End Try
                fileList.Add(New With {
                    .fileName = System.IO.Path.GetFileName(path),
                    .content = Convert.ToBase64String(bytes)
                })
            Next
            ' If no path could be read, nothing is sent.
            If fileList.Count > 0 Then
                Signal.SendJson(New With {
                    .type = "clipboard_data",
                    .toGuid = supporterGuid,
                    .fromGuid = myGuid,
                    .format = "files",
                    .data = fileList
                })
            End If
        End If
    End Sub

    'Manejadores de eventos INICIO ####################################################################################
    Private Sub btnCopiar_Click(sender As Object, e As EventArgs) Handles btnCopiar.Click
        Clipboard.SetText(txtGuid.Text)
        MessageBox.Show("Código copiado al portapapeles.", "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub btnWhatsapp_Click(sender As Object, e As EventArgs) Handles btnWhatsapp.Click
        Dim texto As String = "Hola, este es mi código para asistencia remota: " & txtGuid.Text
        ' EscapeDataString encodes spaces, accents and the colon so the whole text survives as one
        ' query parameter.
        Dim mensaje As String = Uri.EscapeDataString(texto)
        Dim url As String = "https://wa.me/10000000000?text=" & mensaje
        AbrirURL(url)
    End Sub

    Private Sub btnWeb_Click(sender As Object, e As EventArgs) Handles btnWeb.Click
        Dim url As String = ServerSettings.WebSite
        AbrirURL(url)
    End Sub

    ''' <summary>
    ''' The plain Process.Start(url) call is tried first. If it throws, a second attempt turns on
    ''' shell execution, which lets the system hand the URL to its default handler. Only if both
    ''' fail is the error shown.
    ''' </summary>
    Public Sub AbrirURL(url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            Try
                Dim psi As New System.Diagnostics.ProcessStartInfo()
                psi.FileName = url
                psi.UseShellExecute = True
                Process.Start(psi)
            Catch ex2 As Exception
                MessageBox.Show("No se pudo abrir la página web.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Try
    End Sub

    Private Sub btnDesconectar_Click(sender As Object, e As EventArgs) Handles btnDesconectar.Click
        ' Call discards the Task returned by ConnectAsync, so the click handler returns without
        ' waiting for the reconnection.
        Desconectar()
        'Desconectar cierra el WebSocket: lo abrimos de nuevo para recibir otras solicitudes
        Call Signal.ConnectAsync(myGuid)
    End Sub

    Public Sub Desconectar()
        ' This is captured before supporterGuid is cleared, because it decides both whether the
        ' disconnect message is sent and whether the user is notified.
        Dim wasConnected As Boolean = Not String.IsNullOrEmpty(supporterGuid)
        'Frenamos la Transmision de Capturas
        isTransmitting = False
        ' Cancelling wakes ScreenLoop from Task.Delay with an OperationCanceledException.
        cts.Cancel()
        'Un token nuevo para la próxima sesión
        cts = New CancellationTokenSource()

        'Enviamos al server el comando
        If wasConnected Then
            ' The disconnect message goes out before CloseWebSocket, while the socket is still
            ' open.
            Signal.SendJson(New With {
                .type = "disconnect",
                .fromGuid = myGuid,
                .toGuid = supporterGuid
            })
        End If
        ' The socket is closed even when there was no session, which is what form closing relies
        ' on.
        Signal.CloseWebSocket()
        'Borramos el soporteGuid
        supporterGuid = Nothing
        'Cambiamos los botones
        btnDesconectar.Visible = False
        btnCopiar.Visible = True
        btnWhatsapp.Visible = True
        btnWeb.Visible = True
        'Damos un aviso si había una sesión
        If wasConnected Then MessageBox.Show("Desconectado del soporte técnico.", "Desconexión", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub


    ''' <summary>
    ''' The socket is closed and the session ended before the clipboard hook and handler are
    ''' removed.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        Desconectar()
        ClipboardMonitor.StopMonitoring(Me)
        RemoveHandler ClipboardMonitor.ClipboardChanged, AddressOf OnLocalClipboardChanged
        MyBase.OnFormClosing(e)
    End Sub

    'Manejadores de eventos FIN ####################################################################################

    Public Sub OnDisconnect()
        ' This may be called from a non-UI thread, so it is marshalled before any buttons or
        ' dialogs are touched.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() OnDisconnect())
        Else
            ' If a session was active, Desconectar shows its own notice, so the user sees it
            ' before the message below.
            Desconectar()
            MessageBox.Show("El soporte técnico se ha desconectado.",
                            "Desconexión",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            ' A new connection is opened so that later support requests can arrive.
            Call Signal.ConnectAsync(myGuid)
        End If
    End Sub

    'Configuraciones de inicio de Formulario
    Private Async Sub frmClient_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Instance is assigned first so the form can be reached while the awaits below are still
        ' pending.
        Instance = Me
        ' The GUID is shown in txtGuid so the user can copy or share it.
        myGuid = ClienteID.GetClientGUID()
        txtGuid.Text = myGuid.ToString()

        ' 1) Registramos la licencia antes de conectar
        Await LicenseManager.RegisterLicenseAsync(myGuid, Environment.MachineName)

        ' 2) Iniciamos la conexión WebSocket usando el GUID cliente
        Await Signal.ConnectAsync(myGuid)

        ' The update check only runs after license registration and the connection have both
        ' completed.
        Await CheckForUpdatesAsync()
    End Sub

    'Verificación de actualizaciones
    Private Async Function CheckForUpdatesAsync() As Task
        Try
            Using https As New Net.Http.HttpClient()
                ' The response is expected as JSON with ok, version and mejora fields.
                Dim resp = Await https.GetAsync(ServerSettings.DeskServer & "/version_api.php?action=latest")
                If resp.IsSuccessStatusCode Then
                    Dim jsonStr = Await resp.Content.ReadAsStringAsync()
                    Dim json = JObject.Parse(jsonStr)
                    ' When ok is false or missing, Value(Of Boolean) gives False and no update is
                    ' offered.
                    If json.Value(Of Boolean)("ok") Then
                        Dim onlineVersion As Integer = json.Value(Of Integer)("version")
                        Dim mejora As String = json.Value(Of String)("mejora")
                        If onlineVersion > currentVersion Then
                            Dim msg As String = $"Hay una nueva versión ({onlineVersion}) disponible:" & vbCrLf &
                                                 mejora & vbCrLf & "¿Descargar e instalar?"
                            Dim result = MessageBox.Show(msg, "Actualización disponible", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                            If result = DialogResult.Yes Then
                                ' The download is awaited inside the Try, so a failure there also
                                ' reaches the error message below.
                                Await DownloadAndInstallAsync(onlineVersion)
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Network, parse and download failures all lead to this same message.
            MessageBox.Show("No se pudo buscar o instalar la actualización.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    'Descarga de la Actualización
    Private Async Function DownloadAndInstallAsync(latest As Integer) As Task
        ' The file name embeds the version: for example, latest = 1003 gives setup_evlano1003.exe.
        ' It is saved under a different local temp name.
        Dim url = $"{ServerSettings.WebSite}/descargas/setup_evlano{latest}.exe"
        Dim tempPath = Path.Combine(Path.GetTempPath(), $"setup_lanrelin{latest}.exe")

        Using client As New Net.Http.HttpClient()
            Dim fileBytes = Await client.GetByteArrayAsync(url)
            File.WriteAllBytes(tempPath, fileBytes)
        End Using

        Dim psiUpdate = New ProcessStartInfo()
        psiUpdate.FileName = tempPath
        psiUpdate.UseShellExecute = True
        ' The runas verb asks Windows for elevation. If the user declines, Process.Start throws,
        ' the error is shown, and the app keeps running.
        psiUpdate.Verb = "runas"  ' Ejecutar como administrador

        Try
            Process.Start(psiUpdate)
            ' The app exits only after the installer process has been started.
            Application.Exit()
        Catch ex As Exception
            MessageBox.Show("No se pudo iniciar el instalador.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    'Bucle de Pantallas
    Private Async Sub ScreenLoop()
        ' Ponemos en true la variable de estado antes de entrar al bucle
        isTransmitting = True

        ' At 3 fps, 1000 / 3 = 333.33, which rounds to an interval of 333 ms.
        Dim fps As Integer = 3
        Dim intervalMs As Integer = CInt(Math.Round(1000 / fps))

        Try
            ' Both conditions are checked again before every frame.
            Do While Not cts.Token.IsCancellationRequested AndAlso isTransmitting
                Dim startTime As DateTime = DateTime.Now

                ' 1) Capturar comprimido
                Dim compressed = ScreenUtils.CaptureScreenCompressed(0.8F, 40)

                ' 2) Convertir a base64
                Dim base64Image = Convert.ToBase64String(compressed)

                ' 3) Enviar el JSON al supportGuid
                Signal.SendJson(New With {
                    .type = "screen_frame",
                    .toGuid = supporterGuid,
                    .fromGuid = myGuid,
                    .data = base64Image
                })
                ' Esperar ACK como máximo 2000 ms
                ackEvent.WaitOne(2000)

                ' 4) Chequear tiempo y esperar solo el resto que falta
                Dim elapsed = (DateTime.Now - startTime).TotalMilliseconds
                ' If a frame took 120 ms to capture, send and acknowledge, the wait is 333 - 120 =
                ' 213 ms. If the ACK timed out after 2000 ms, there is no wait and the next frame
                ' starts at once.
                If elapsed < intervalMs Then
                    Dim remaining As Integer = intervalMs - CInt(Math.Round(elapsed))
                    ' Delay uses the token, so a cancel during the wait ends the loop through the
                    ' OperationCanceledException handler below.
                    Await Task.Delay(remaining, cts.Token)
                End If
            Loop
        Catch ex As OperationCanceledException
            ' Se canceló a propósito
        Catch ex As Exception
            ' Manejar errores, mostrar mensaje o log
            Debug.WriteLine($"Error en ScreenLoop: {ex.Message}")
        Finally
            ' Al finalizar el bucle (o por error), marcamos la transmisión detenida
            isTransmitting = False
        End Try
    End Sub

End Class
