Imports System.Collections.Concurrent
Imports System.Net.WebSockets
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Starts the stand-in desk server from stubs/ on a free port for one test class, and points
''' the program at it as EVLANO_SERVER and EVLANO_WEB.
''' </summary>
Public Class DeskServer
    Implements IDisposable
    Public ReadOnly Downloads As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Public ReadOnly Url As String
    Private ReadOnly server As Process

    Public Shared Function FreeAddress() As String
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return "http://127.0.0.1:" & port
    End Function

    Public Sub New()
        Url = FreeAddress()
        Dim dll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/DeskServer/bin/Debug/net10.0/DeskServer.dll")
        server = Process.Start(New ProcessStartInfo("dotnet", $"""{dll}"" {Url.Split(":"c)(2)} ""{Downloads}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine() ' printed once it listens
        Environment.SetEnvironmentVariable("EVLANO_SERVER", Url)
        Environment.SetEnvironmentVariable("EVLANO_WEB", Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

''' <summary>The other end of a session: a plain relay connection under a GUID of its own.</summary>
Public Class Peer
    Public ReadOnly Id As Guid = Guid.NewGuid()
    Private ReadOnly socket As New ClientWebSocket()
    Private ReadOnly inbox As New BlockingCollection(Of JObject)()

    Public Sub New()
        socket.ConnectAsync(New Uri(ServerSettings.DeskServer.Replace("http", "ws") & "/relay?guid=" & Id.ToString()), CancellationToken.None).Wait()
        Task.Run(Async Function()
                     Dim buffer(1 << 20) As Byte
                     While True
                         Using message As New MemoryStream()
                             Dim result As WebSocketReceiveResult
                             Do
                                 result = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None)
                                 message.Write(buffer, 0, result.Count)
                             Loop Until result.EndOfMessage
                             inbox.Add(JObject.Parse(Text.Encoding.UTF8.GetString(message.ToArray())))
                         End Using
                     End While
                 End Function)
    End Sub

    Public Sub Send(message As Object)
        Dim bytes = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(message))
        socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
    End Sub

    ''' <summary>The next message other than a screen frame, or Nothing when none comes in time.</summary>
    Public Function Receive(Optional milliseconds As Integer = 10000) As JObject
        Dim message As JObject = Nothing
        Do While inbox.TryTake(message, milliseconds)
            If message.Value(Of String)("type") <> "screen_frame" Then Return message
        Loop
        Return Nothing
    End Function

    Public Function Expect(type As String) As JObject
        Dim message As JObject = Nothing
        Do
            Assert.True(inbox.TryTake(message, 10000), "no " & type)
        Loop Until message.Value(Of String)("type") = type
        Return message
    End Function
End Class

''' <summary>
''' One UI thread with its own message loop, as the program has, where the forms are made and
''' driven, and answers to the dialogs that they show.
''' </summary>
Public Module Ui
    Private ReadOnly context As SynchronizationContext = StartLoop()

    Private Function StartLoop() As SynchronizationContext
        Dim ready As New ManualResetEventSlim()
        Dim loopContext As SynchronizationContext = Nothing
        Dim uiThread As New Thread(Sub()
                                       loopContext = New WindowsFormsSynchronizationContext()
                                       SynchronizationContext.SetSynchronizationContext(loopContext)
                                       ready.Set()
                                       Application.Run()
                                   End Sub) With {.IsBackground = True}
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        ready.Wait()
        Return loopContext
    End Function

    Public Function Run(Of T)(f As Func(Of T)) As T
        Dim result As T
        Dim failure As Exception = Nothing
        context.Send(Sub(state)
                         Try
                             result = f()
                         Catch ex As Exception
                             failure = ex
                         End Try
                     End Sub, Nothing)
        If failure IsNot Nothing Then Throw New TargetInvocationException(failure)
        Return result
    End Function

    Public Sub Run(action As Action)
        Run(Function()
                action()
                Return True
            End Function)
    End Sub

    ''' <summary>Starts an action that may show a dialog, without waiting for it.</summary>
    Public Sub Post(action As Action)
        context.Post(Sub(state) action(), Nothing)
    End Sub

    Public Sub WaitFor(condition As Func(Of Boolean), Optional what As String = "condition")
        Dim deadline = DateTime.Now.AddSeconds(15)
        Do Until Run(condition)
            Assert.True(DateTime.Now < deadline, "timed out waiting for " & what)
            Thread.Sleep(50)
        Loop
    End Sub

    Private Function OpenDialog(typeName As String) As Form
        Dim dialog As Form = Nothing
        WaitFor(Function()
                    dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = typeName)
                    Return dialog IsNot Nothing
                End Function, typeName)
        Return dialog
    End Function

    ''' <summary>Answers the message box that is open or next opens, and returns its caption.</summary>
    Public Function Answer(Optional result As DialogResult = DialogResult.OK) As String
        Dim box = OpenDialog("MessageBoxForm")
        Return Run(Function()
                       box.DialogResult = result
                       Return box.Text
                   End Function)
    End Function

    ''' <summary>Chooses the first folder that the folder dialog offers and returns its path.</summary>
    Public Function ChooseFolder() As String
        Dim dialog = OpenDialog("DialogForm")
        Run(Sub()
                Dim tree = dialog.Controls.Cast(Of Control)().OfType(Of TreeView)().Single()
                tree.SelectedNode = tree.Nodes(0)
                dialog.Controls.Cast(Of Control)().OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
            End Sub)
        Return Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
    End Function

    Public Function Connected() As Boolean
        Dim socket = CType(GetType(Signal).GetField("ws", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), ClientWebSocket)
        Return socket IsNot Nothing AndAlso socket.State = WebSocketState.Open
    End Function

    ''' <summary>Makes and shows a form, and waits until it is connected to the relay.</summary>
    Public Function Open(Of T As {Form, New})() As T
        Dim form = Run(Function()
                           Signal.CloseWebSocket()
                           Dim f As New T()
                           f.Show()
                           Return f
                       End Function)
        WaitFor(AddressOf Connected, "the relay")
        Return form
    End Function

    ''' <summary>Copies a folder and the file nota.txt ("hola") as a local clipboard change.</summary>
    Public Sub CopyFolderAndNote()
        Dim note = Path.Combine(Path.GetTempPath(), "nota.txt")
        File.WriteAllText(note, "hola")
        Run(Sub()
                Clipboard.SetData(DataFormats.FileDrop, New String() {Path.GetTempPath(), note})
                ClipboardMonitor.RaiseClipboardChanged()
            End Sub)
    End Sub

    Public Function Png(width As Integer, height As Integer) As Byte()
        Using picture As New Bitmap(width, height), stream As New MemoryStream()
            picture.Save(stream, Imaging.ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>Calls a control's protected On... method, as a user's input would.</summary>
    Public Sub Raise(control As Control, method As String, e As EventArgs)
        Run(Sub() control.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {e}))
    End Sub
End Module
