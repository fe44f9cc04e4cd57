' Stand-in for CefSharp.WinForms, which is not served here and whose Chromium cannot load under
' Mono: a plain control that drives Debian's Chromium, headless, over the DevTools protocol, with
' only the members that MyCefSharp calls. When STUB_WEB_SERVER is set (e.g. http://127.0.0.1:8080)
' every request goes to that server in place of the host the page names, hidden from the page.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

Public Class LoadingStateChangedEventArgs
    Inherits EventArgs
    Public Property IsLoading As Boolean
End Class

Public Class JavascriptResponse
    Public Property Success As Boolean
    Public Property Result As Object
End Class

Public Class Cef
    Friend Shared ReadOnly Browsers As New List(Of Process)

    ''' <summary>Ends every Chromium that a ChromiumWebBrowser started.</summary>
    Public Shared Sub Shutdown()
        SyncLock Browsers
            For Each chromium In Browsers
                If Not chromium.HasExited Then chromium.Kill()
            Next
            Browsers.Clear()
        End SyncLock
    End Sub
End Class

Namespace WinForms
    Public Class ChromiumWebBrowser
        Inherits Control

        Private ReadOnly socket As New ClientWebSocket
        Private ReadOnly replies As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of JObject))
        Private ReadOnly server As String = Environment.GetEnvironmentVariable("STUB_WEB_SERVER")
        Private lastId As Integer

        Public Property Address As String
        ''' <summary>Raised, as CefSharp does, off the UI thread.</summary>
        Public Event LoadingStateChanged As EventHandler(Of LoadingStateChangedEventArgs)

        Public Sub New(url As String)
            Dim profile = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
            Dim chromium = Process.Start(New ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --no-first-run --disable-background-networking --remote-debugging-port=0 --remote-allow-origins=* --user-data-dir=" & profile & " about:blank") With {.UseShellExecute = False, .RedirectStandardError = True})
            SyncLock Cef.Browsers
                Cef.Browsers.Add(chromium)
            End SyncLock
            Dim line As String
            Do
                line = chromium.StandardError.ReadLine()
            Loop Until line.StartsWith("DevTools listening on ")
            ' Chromium blocks once its stderr is full, so the rest is read and dropped.
            Call New Thread(Sub() chromium.StandardError.ReadToEnd()) With {.IsBackground = True}.Start()
            Dim port = New Uri(line.Substring(22)).Port
            Dim targets = JArray.Parse(New WebClient().DownloadString("http://127.0.0.1:" & port & "/json/list"))
            Dim page = targets.Where(Function(target) target("type").ToString() = "page").First()
            socket.ConnectAsync(New Uri(page("webSocketDebuggerUrl").ToString()), CancellationToken.None).Wait()
            Dim reader As New Thread(AddressOf Receive) With {.IsBackground = True}
            reader.Start()
            ' Chromium may drop the page's events until Page.enable has answered.
            Send("Page.enable", New JObject).Wait()
            If server <> "" Then Send("Fetch.enable", New JObject)
            Load(url)
        End Sub

        Public Sub Load(url As String)
            Address = url
            Send("Page.navigate", New JObject From {{"url", url}})
        End Sub

        ' This browser has one frame, so the control stands for CefSharp's browser and its frame.
        Public Function GetBrowser() As ChromiumWebBrowser
            Return Me
        End Function

        Public ReadOnly Property MainFrame As ChromiumWebBrowser
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The script's value; the task completes off the calling thread, which may wait on it.</summary>
        Public Function EvaluateScriptAsync(script As String, scriptUrl As String) As Task(Of JavascriptResponse)
            Return Send("Runtime.evaluate", New JObject From {{"expression", script}, {"returnByValue", True}}).ContinueWith(
                Function(reply) New JavascriptResponse With {
                    .Success = reply.Result("result")("exceptionDetails") Is Nothing,
                    .Result = TryCast(reply.Result("result")("result")("value"), JValue)?.Value}, TaskScheduler.Default)
        End Function

        Private Function Send(method As String, params As JObject) As Task(Of JObject)
            Dim id = Interlocked.Increment(lastId)
            Dim reply As New TaskCompletionSource(Of JObject)
            replies(id) = reply
            Dim message = New JObject From {{"id", id}, {"method", method}, {"params", params}}
            SyncLock socket
                socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(message.ToString())), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
            End SyncLock
            Return reply.Task
        End Function

        Private Sub Receive()
            Dim buffer(65535) As Byte
            Try
                While True
                    Dim data As New IO.MemoryStream
                    Dim result As WebSocketReceiveResult
                    Do
                        result = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
                        data.Write(buffer, 0, result.Count)
                    Loop Until result.EndOfMessage
                    Dim message = JObject.Parse(Encoding.UTF8.GetString(data.ToArray()))
                    Dim reply As TaskCompletionSource(Of JObject) = Nothing
                    If message("id") IsNot Nothing AndAlso replies.TryRemove(CInt(message("id")), reply) Then
                        reply.SetResult(message)
                    ElseIf message("method").ToString() = "Page.frameStartedLoading" Then
                        RaiseEvent LoadingStateChanged(Me, New LoadingStateChangedEventArgs With {.IsLoading = True})
                    ElseIf message("method").ToString() = "Page.frameStoppedLoading" Then
                        ' Not Page.loadEventFired: that of a page left while loading can come after the next Load.
                        RaiseEvent LoadingStateChanged(Me, New LoadingStateChangedEventArgs With {.IsLoading = False})
                    ElseIf message("method").ToString() = "Fetch.requestPaused" Then
                        Dim request = New Uri(message("params")("request")("url").ToString())
                        Send("Fetch.continueRequest", New JObject From {{"requestId", message("params")("requestId")}, {"url", server & request.PathAndQuery}})
                    End If
                End While
            Catch ex As Exception
                ' The socket closes when Cef.Shutdown ends Chromium.
            End Try
        End Sub
    End Class
End Namespace
