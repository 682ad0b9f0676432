Imports System.IO
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The one WebSocket connection to the desk server's relay. Every message is JSON text with a
''' "type", "fromGuid" and "toGuid"; the relay passes it to the connection of "toGuid".
''' </summary>
Public Module Signal
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = &H2
    Private Const MOUSEEVENTF_RIGHTDOWN As Integer = &H8
    Private Const MOUSEEVENTF_MIDDLEDOWN As Integer = &H20
    Private Const KEYEVENTF_KEYUP As Integer = &H2

    Private Declare Function SetCursorPos Lib "user32" (x As Integer, y As Integer) As Boolean
    Private Declare Sub mouse_event Lib "user32" (flags As Integer, dx As Integer, dy As Integer, data As Integer, extraInfo As IntPtr)
    Private Declare Sub keybd_event Lib "user32" (vk As Byte, scan As Byte, flags As Integer, extraInfo As IntPtr)

    Private ws As ClientWebSocket
    Private receiveCts As CancellationTokenSource
    Private uiContext As SynchronizationContext
    ' The screen loop sends from a worker thread while the form sends events: one send at a time.
    Private ReadOnly sendLock As New Object()

    ''' <summary>
    ''' Connects as myGuid and returns once connected; messages are received in the background
    ''' and handed to the open form on the caller's (UI) thread.
    ''' </summary>
    Public Async Function ConnectAsync(myGuid As Guid) As Task
        CloseWebSocket()
        uiContext = SynchronizationContext.Current
        Dim socket As New ClientWebSocket()
        Dim cancel As New CancellationTokenSource()
        ws = socket
        receiveCts = cancel
        ' http:// becomes ws:// and https:// becomes wss://.
        Dim relayUrl = "ws" & ServerSettings.DeskServer.Substring(4) & "/relay?guid=" & myGuid.ToString()
        Await socket.ConnectAsync(New Uri(relayUrl), cancel.Token)
        ' Receives in the background until the connection closes.
        Dim receiving = Task.Run(Function() ReceiveLoop(socket, cancel.Token))
    End Function

    Public Sub SendJson(obj As Object)
        Dim bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(obj))
        SyncLock sendLock
            If ws Is Nothing OrElse ws.State <> WebSocketState.Open Then Return
            ws.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None).GetAwaiter().GetResult()
        End SyncLock
    End Sub

    Public Sub RequestSupport(myGuid As Guid, target As String)
        SendJson(New With {.type = "support_request", .fromGuid = myGuid, .toGuid = target})
    End Sub

    Public Sub SendSupportResponse(myGuid As Guid, toGuid As String, accepted As Boolean)
        SendJson(New With {.type = "support_response", .fromGuid = myGuid, .toGuid = toGuid, .accepted = accepted})
    End Sub

    Public Sub CloseWebSocket()
        SyncLock sendLock
            If ws Is Nothing Then Return
            Try
                If ws.State = WebSocketState.Open Then
                    ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).Wait(2000)
                End If
            Catch ex As Exception
            End Try
            receiveCts.Cancel()
            ws.Dispose()
            ws = Nothing
        End SyncLock
    End Sub

    Private Async Function ReceiveLoop(socket As ClientWebSocket, token As CancellationToken) As Task
        Dim buffer(65535) As Byte
        Try
            Do
                ' A message may span many fragments: they are joined before it is handled.
                Using message As New MemoryStream()
                    Dim result As WebSocketReceiveResult
                    Do
                        result = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), token)
                        message.Write(buffer, 0, result.Count)
                    Loop Until result.EndOfMessage
                    If result.MessageType = WebSocketMessageType.Close Then Exit Do

                    Dim bytes = message.ToArray()
                    Dim handle As SendOrPostCallback
                    If result.MessageType = WebSocketMessageType.Binary Then
                        handle = Sub(state) frmSupport.Instance?.OnReceiveBinaryFrame(bytes)
                    Else
                        Dim json = JObject.Parse(Encoding.UTF8.GetString(bytes))
                        handle = Sub(state) Dispatch(json)
                    End If
                    If uiContext Is Nothing Then handle(Nothing) Else uiContext.Post(handle, Nothing)
                End Using
            Loop
        Catch ex As Exception When TypeOf ex Is OperationCanceledException OrElse TypeOf ex Is WebSocketException OrElse TypeOf ex Is ObjectDisposedException
            ' Closed by CloseWebSocket or by the server.
        End Try
    End Function

    Private Sub Dispatch(msg As JObject)
        Dim fromGuid = msg.Value(Of String)("fromGuid")
        ' Clipboard data and disconnects go to the support form while it is open, else to the client.
        Dim supportOpen = frmSupport.Instance IsNot Nothing AndAlso frmSupport.Instance.Visible
        Select Case msg.Value(Of String)("type")
            Case "support_request"
                frmClient.Instance?.OnSupportRequest(fromGuid)
            Case "support_response"
                If msg.Value(Of Boolean)("accepted") Then
                    frmSupport.Instance?.OnClientAccepted(fromGuid)
                Else
                    frmSupport.Instance?.OnClientRejected(fromGuid)
                End If
            Case "screen_frame"
                frmSupport.Instance?.OnReceiveFrame(msg.Value(Of String)("data"))
            Case "ack_frame"
                frmClient.Instance?.OnAckFrameReceived()
            Case "clipboard_data"
                If supportOpen Then
                    frmSupport.Instance.OnClipboardDataReceived(msg.Value(Of String)("format"), msg("data"))
                Else
                    frmClient.Instance?.OnClipboardDataReceived(msg.Value(Of String)("format"), msg("data"))
                End If
            Case "disconnect"
                If supportOpen Then frmSupport.Instance.OnDisconnect() Else frmClient.Instance?.OnDisconnect()
            Case "mouse_event"
                ApplyMouse(msg("event"))
            Case "keyboard_event"
                Dim flags = If(msg("event").Value(Of String)("action") = "up", KEYEVENTF_KEYUP, 0)
                keybd_event(CByte(msg("event").Value(Of Integer)("keyCode")), 0, flags, IntPtr.Zero)
        End Select
    End Sub

    ''' <summary>Moves the pointer to (x, y), then presses or releases the named button.</summary>
    Private Sub ApplyMouse(e As JToken)
        SetCursorPos(e.Value(Of Integer)("x"), e.Value(Of Integer)("y"))
        Dim flags As Integer
        Select Case e.Value(Of String)("button")
            Case "left" : flags = MOUSEEVENTF_LEFTDOWN
            Case "right" : flags = MOUSEEVENTF_RIGHTDOWN
            Case "middle" : flags = MOUSEEVENTF_MIDDLEDOWN
            Case Else : Return
        End Select
        ' Each button's "up" flag is twice its "down" flag.
        Select Case e.Value(Of String)("action")
            Case "down" : mouse_event(flags, 0, 0, 0, IntPtr.Zero)
            Case "up" : mouse_event(flags * 2, 0, 0, 0, IntPtr.Zero)
        End Select
    End Sub
End Module
