' Stand-in for the Core part of Microsoft's WebView2 package, whose Edge runtime runs only on Windows.
' A CoreWebView2 here is Debian's chromium, started headless in the environment's user-data folder and
' driven over its DevTools socket; the page's network is answered by Servers.vb, as chromium here is
' offline.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
    End Class

    Public Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDefaultScriptDialogsEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property UserAgent As String
    End Class

    Public Class CoreWebView2Environment

        Friend UserDataFolder As String

        ''' <summary>
        ''' chromium is taken from the PATH, whatever browserExecutableFolder says. As in WebView2, the
        ''' task completes through the calling thread's message loop.
        ''' </summary>
        Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String) As Task(Of CoreWebView2Environment)
            Dim created As New TaskCompletionSource(Of CoreWebView2Environment)()
            SynchronizationContext.Current.Post(Sub(state) created.SetResult(New CoreWebView2Environment With {.UserDataFolder = userDataFolder}), Nothing)
            Return created.Task
        End Function

    End Class

    Public Class CoreWebView2

        Private ReadOnly socket As New ClientWebSocket()
        Private ReadOnly waiting As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of JObject))
        Private ReadOnly loadEventFired As Action
        Private lastId As Integer
        Private navigation As String

        Public ReadOnly Property Settings As New CoreWebView2Settings()

        ''' <summary>
        ''' Starts chromium, which ends with this process, and attaches to its page. loadEventFired is
        ''' called, off the form's thread, when the load event of the newest navigation fires.
        ''' </summary>
        Friend Sub New(environment As CoreWebView2Environment, loadEventFired As Action)

            Me.loadEventFired = loadEventFired
            Directory.CreateDirectory(environment.UserDataFolder)
            Dim portFile As String = Path.Combine(environment.UserDataFolder, "DevToolsActivePort")
            File.Delete(portFile)

            Dim browser As Process = Process.Start("chromium", "--log-level=3 --headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking --disable-component-update --disable-sync --remote-debugging-port=0 --user-data-dir=""" & environment.UserDataFolder & """")
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                                browser.Kill()
                                                                browser.WaitForExit()
                                                            End Sub

            ' The file's first line is the port that chromium chose.
            Dim port As String() = {}
            Do While port.Length < 2
                Thread.Sleep(50)
                If File.Exists(portFile) Then port = File.ReadAllLines(portFile)
            Loop

            Dim page As JToken = Nothing
            Do While page Is Nothing
                page = JArray.Parse(New WebClient().DownloadString("http://127.0.0.1:" & port(0) & "/json/list")).FirstOrDefault(Function(target) CStr(target("type")) = "page")
            Loop
            socket.ConnectAsync(New Uri(CStr(page("webSocketDebuggerUrl"))), CancellationToken.None).Wait()

            Receive()
            ' Until Page.enable is answered the new page may still be loading, and a navigation sent
            ' then can fire no load event.
            Send("Page.enable").Wait()
            Send("Page.setLifecycleEventsEnabled", JObject.FromObject(New With {.enabled = True})).Wait()
            Send("Fetch.enable").Wait()

        End Sub

        ''' <summary>
        ''' Gives the method's result as JSON text; an error answer faults the task.
        ''' </summary>
        Public Async Function CallDevToolsProtocolMethodAsync(methodName As String, parametersAsJson As String) As Task(Of String)
            Return (Await Send(methodName, JObject.Parse(parametersAsJson))).ToString(Newtonsoft.Json.Formatting.None)
        End Function

        Friend Sub Navigate(url As String)
            Send("Page.navigate", JObject.FromObject(New With {.url = url}))
        End Sub

        Friend Function Send(method As String, Optional parameters As JObject = Nothing) As Task(Of JObject)

            Dim id As Integer = Interlocked.Increment(lastId)
            Dim answer As New TaskCompletionSource(Of JObject)(TaskCreationOptions.RunContinuationsAsynchronously)
            waiting(id) = answer
            Dim message As Byte() = Encoding.UTF8.GetBytes(JObject.FromObject(New With {.id = id, .method = method, .params = If(parameters, New JObject())}).ToString())

            SyncLock socket
                socket.SendAsync(New ArraySegment(Of Byte)(message), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
            End SyncLock
            Return answer.Task

        End Function

        ''' <summary>
        ''' Runs off the form's thread, so the page's requests are answered while the form waits.
        ''' </summary>
        Private Async Sub Receive()

            Dim buffer(65535) As Byte

            Do
                Dim text As New MemoryStream()
                Dim part As WebSocketReceiveResult
                Do
                    Try
                        part = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None)
                    Catch ex As WebSocketException
                        ' chromium ends with this process, and the socket with it.
                        Return
                    End Try
                    text.Write(buffer, 0, part.Count)
                Loop Until part.EndOfMessage

                Dim message As JObject = JObject.Parse(Encoding.UTF8.GetString(text.ToArray()))
                Dim answer As TaskCompletionSource(Of JObject) = Nothing

                If message("id") IsNot Nothing AndAlso waiting.TryRemove(CInt(message("id")), answer) Then
                    If message("error") IsNot Nothing Then
                        answer.SetException(New InvalidOperationException(CStr(message("error")("message"))))
                    Else
                        ' Taken before the next message is read, so that the load event of an earlier
                        ' page is not counted as this navigation's.
                        If message("result")("loaderId") IsNot Nothing Then navigation = CStr(message("result")("loaderId"))
                        answer.SetResult(message("result"))
                    End If
                ElseIf CStr(message("method")) = "Fetch.requestPaused" Then
                    Serve(message("params"))
                ElseIf CStr(message("method")) = "Page.lifecycleEvent" AndAlso CStr(message("params")("name")) = "load" AndAlso CStr(message("params")("loaderId")) = navigation Then
                    loadEventFired()
                End If
            Loop

        End Sub

        Private Sub Serve(request As JToken)

            Dim requestId As String = CStr(request("requestId"))
            Dim reply As Tuple(Of String, Byte()) = Servers.Answer(CStr(request("request")("url")))

            If reply Is Nothing Then
                Send("Fetch.failRequest", JObject.FromObject(New With {requestId, .errorReason = "InternetDisconnected"}))
            Else
                ' A page loaded from a string has no origin, so its fetch needs the open CORS header.
                Send("Fetch.fulfillRequest", JObject.FromObject(New With {requestId, .responseCode = 200,
                    .responseHeaders = {New With {.name = "Content-Type", .value = reply.Item1}, New With {.name = "Access-Control-Allow-Origin", .value = "*"}},
                    .body = Convert.ToBase64String(reply.Item2)}))
            End If

        End Sub

    End Class

End Namespace
