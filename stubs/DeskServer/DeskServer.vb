' Stand-in for the project's desk server, kept in memory: the version API, the licence API (which
' never licenses support mode), the web site's downloads and the WebSocket relay.
' Run: dotnet DeskServer.dll <port> [downloads folder]; it listens on 127.0.0.1 only.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports System.Web

Module DeskServer
    Private ReadOnly versions As New ConcurrentDictionary(Of Integer, String)()
    Private ReadOnly aliases As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly peers As New ConcurrentDictionary(Of String, Peer)(StringComparer.OrdinalIgnoreCase)
    Private downloads As String

    Private Class Peer
        Public ReadOnly Socket As WebSocket
        Public ReadOnly SendLock As New SemaphoreSlim(1)
        Public Sub New(socket As WebSocket)
            Me.Socket = socket
        End Sub
    End Class

    Sub Main(args As String())
        downloads = If(args.Length > 1, args(1), "descargas")
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"desk server stand-in on http://127.0.0.1:{args(0)}/, downloads from {Path.GetFullPath(downloads)}")
        Do
            Dim context = listener.GetContext()
            Task.Run(Function() HandleAsync(context))
        Loop
    End Sub

    Private Async Function HandleAsync(context As HttpListenerContext) As Task
        Dim request = context.Request
        Dim path = request.Url.AbsolutePath
        Try
            If path = "/relay" AndAlso request.IsWebSocketRequest Then
                Await RelayAsync(context)
                Return
            End If
            Dim form = HttpUtility.ParseQueryString(request.Url.Query)
            Using reader As New StreamReader(request.InputStream)
                form.Add(HttpUtility.ParseQueryString(reader.ReadToEnd()))
            End Using
            If path = "/version_api.php" Then
                Reply(context, 200, "application/json", Encoding.UTF8.GetBytes(VersionApi(form).ToJsonString()))
            ElseIf path = "/license_api.php" Then
                Reply(context, 200, "application/json", Encoding.UTF8.GetBytes(LicenseApi(form).ToJsonString()))
            ElseIf path.StartsWith("/descargas/") AndAlso File.Exists(IO.Path.Combine(downloads, IO.Path.GetFileName(path))) Then
                Reply(context, 200, "application/octet-stream", File.ReadAllBytes(IO.Path.Combine(downloads, IO.Path.GetFileName(path))))
            Else
                Reply(context, 404, "text/plain", Encoding.UTF8.GetBytes("not found"))
            End If
        Catch ex As Exception
            Console.Error.WriteLine($"{path}: {ex.Message}")
            context.Response.Abort()
        End Try
    End Function

    Private Sub Reply(context As HttpListenerContext, status As Integer, contentType As String, body As Byte())
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

    Private Function Failure(message As String) As JsonObject
        Return New JsonObject From {{"ok", False}, {"message", message}}
    End Function

    Private Function VersionApi(form As Specialized.NameValueCollection) As JsonObject
        Select Case form("action")
            Case "latest"
                If versions.IsEmpty Then Return Failure("No hay versiones registradas.")
                Dim latest = versions.Keys.Max()
                Return New JsonObject From {{"ok", True}, {"version", latest}, {"mejora", versions(latest)}}
            Case "register"
                Dim version As Integer
                If Not Integer.TryParse(form("version"), version) Then Return Failure("Falta el número de versión.")
                If String.IsNullOrWhiteSpace(form("mejora")) Then Return Failure("Falta la descripción de la mejora.")
                versions(version) = form("mejora")
                Return New JsonObject From {{"ok", True}}
        End Select
        Return Failure("Acción desconocida.")
    End Function

    Private Function LicenseApi(form As Specialized.NameValueCollection) As JsonObject
        Select Case form("action")
            Case "register"
                Dim guid As Guid
                If Not System.Guid.TryParse(form("guid"), guid) Then Return Failure("GUID no válido.")
                aliases(guid.ToString()) = If(form("alias"), "")
                Return New JsonObject From {{"ok", True}}
            Case "list"
                Dim list As New JsonArray()
                For Each entry In aliases
                    list.Add(New JsonObject From {{"clientGuid", entry.Key}, {"clientAlias", entry.Value}})
                Next
                Return New JsonObject From {{"ok", True}, {"licenses", list}}
            Case "check"
                ' A licence server's stand-in: no machine is ever licensed for support mode.
                Return New JsonObject From {{"ok", True}, {"licensed", False}}
        End Select
        Return Failure("Acción desconocida.")
    End Function

    ''' <summary>
    ''' One connection per GUID. Each text message goes, whole and unchanged, to the connection of
    ''' its "toGuid"; one for a GUID that is not connected is dropped.
    ''' </summary>
    Private Async Function RelayAsync(context As HttpListenerContext) As Task
        Dim guid = context.Request.QueryString("guid")
        Dim socket = (Await context.AcceptWebSocketAsync(Nothing)).WebSocket
        Dim self As New Peer(socket)
        peers(guid) = self
        Dim buffer(65535) As Byte
        Try
            Do
                Using message As New MemoryStream()
                    Dim result As WebSocketReceiveResult
                    Do
                        result = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None)
                        message.Write(buffer, 0, result.Count)
                    Loop Until result.EndOfMessage
                    If result.MessageType = WebSocketMessageType.Close Then Exit Do
                    If result.MessageType <> WebSocketMessageType.Text Then Continue Do

                    Dim target As Peer = Nothing
                    Dim toGuid = JsonNode.Parse(message.ToArray())?("toGuid")?.ToString()
                    If toGuid Is Nothing OrElse Not peers.TryGetValue(toGuid, target) Then Continue Do
                    Await target.SendLock.WaitAsync()
                    Try
                        Await target.Socket.SendAsync(New ArraySegment(Of Byte)(message.ToArray()), WebSocketMessageType.Text, True, CancellationToken.None)
                    Catch ex As Exception When TypeOf ex Is WebSocketException OrElse TypeOf ex Is ObjectDisposedException
                    Finally
                        target.SendLock.Release()
                    End Try
                End Using
            Loop
            Await socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
        Catch ex As Exception When TypeOf ex Is WebSocketException OrElse TypeOf ex Is JsonException
            ' The peer went away, or sent what is not JSON: its connection ends.
        Finally
            peers.TryRemove(New KeyValuePair(Of String, Peer)(guid, self))
            socket.Dispose()
        End Try
    End Function
End Module
