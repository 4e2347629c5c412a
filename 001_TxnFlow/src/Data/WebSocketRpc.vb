' Provides one shared client that sends JSON requests over a single WebSocket and matches each
' reply to its caller by a numeric id. RequestAsync connects on demand through
' EnsureConnectedAsync, registers a completion source in _pending, encrypts and sends the
' envelope, then waits up to 30 seconds. ReceiveLoopAsync runs on its own task, and HandleMessage
' decrypts each complete message and completes the matching source. When the loop ends, it fails
' each request still pending. The other public methods wrap RequestAsync for email requests and
' for database-session requests keyed by a server-issued connection id.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports TxnFlow.Resources

Namespace Data
    Public NotInheritable Class WebSocketRpc
        ''' <summary>
        ''' Reached through Instance and Configure, so all callers share one socket, pending table
        ''' and id counter.
        ''' </summary>
        Private Shared ReadOnly _instance As New WebSocketRpc()
        Private _url As String = "ws://172.30.3.254:8765"
        Private _token As String = ""
        Private _heartbeatSeconds As Integer = 15
        Private _socket As ClientWebSocket
        Private _receiveTask As Task
        Private ReadOnly _connectLock As New SemaphoreSlim(1, 1)
        Private ReadOnly _sendLock As New SemaphoreSlim(1, 1)
        ''' <summary>
        ''' Maps a request id to the source awaiting its reply. An entry leaves on its reply, on
        ''' timeout or on disconnect.
        ''' </summary>
        Private ReadOnly _pending As New ConcurrentDictionary(Of Long, TaskCompletionSource(Of JsonElement))()
        ''' <summary>
        ''' Incremented with Interlocked so concurrent requests get distinct ids, starting from 1.
        ''' </summary>
        Private _nextId As Long
        ''' <summary>
        ''' Set on connect and on each complete message, and read by IsConnected to spot a silent
        ''' link.
        ''' </summary>
        Private _lastReceived As Date = Date.MinValue
        Private _closed As Boolean

        Public Shared ReadOnly Property Instance As WebSocketRpc
            Get
                Return _instance
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                ' The staleness window is three heartbeats with a 10-second floor. A heartbeat of
                ' 15 gives max(10, 45) = 45 seconds, and the floor value 5 from Configure gives 15
                ' seconds.
                Return _socket IsNot Nothing AndAlso _socket.State = WebSocketState.Open AndAlso (DateTime.Now - _lastReceived).TotalSeconds < Math.Max(10, _heartbeatSeconds * 3)
            End Get
        End Property

        Public Shared Sub Configure(url As String, token As String, heartbeatSeconds As Integer)
            _instance.ConfigureInternal(url, token, heartbeatSeconds)
        End Sub

        Private Sub ConfigureInternal(url As String, token As String, heartbeatSeconds As Integer)
            ' The comparison uses the arguments as passed, before any trimming, and ignores case
            ' only for the URL.
            Dim changed = Not String.Equals(_url, url, StringComparison.OrdinalIgnoreCase) OrElse
                          Not String.Equals(_token, token, StringComparison.Ordinal)
            ' A blank URL keeps the current one, and a Nothing token becomes empty.
            _url = If(String.IsNullOrWhiteSpace(url), _url, url.Trim())
            _token = If(token, "").Trim()
            ' Values below 5 are raised, for example 2 becomes 5.
            _heartbeatSeconds = Math.Max(5, heartbeatSeconds)
            ' Aborting makes the old receive loop's ReceiveAsync fail, which fails its pending
            ' requests. Clearing the field makes the next EnsureConnectedAsync build a fresh
            ' socket with the new URL and token.
            If changed AndAlso _socket IsNot Nothing Then
                Try
                    _socket.Abort()
                Catch
                End Try
                _socket = Nothing
            End If
        End Sub

        Private Function BuildUri() As Uri
            Dim separator = If(_url.Contains("?"), "&", "?")
            Return New Uri(_url & separator & "token=" & Uri.EscapeDataString(_token))
        End Function

        ''' <summary>
        ''' The token is the key in both directions, so both ends must hold the same token.
        ''' </summary>
        Private Function EncryptPayload(json As String) As String
            Return ResourceCodec.Encrypt(json, _token)
        End Function

        Private Function DecryptPayload(text As String) As String
            Return ResourceCodec.Decrypt(text, _token)
        End Function

        Private Sub HandleMessage(text As String)
            Dim json As String
            ' A message that fails to decrypt is dropped, and its caller waits until RequestAsync
            ' times out.
            Try
                json = DecryptPayload(text)
            Catch
                Return
            End Try
            Using document = JsonDocument.Parse(json)
                Dim root = document.RootElement
                Dim idValue As JsonElement
                ' Replies without a numeric id, or with an id no longer pending (for example after
                ' a timeout), are ignored.
                If root.TryGetProperty("id", idValue) AndAlso idValue.ValueKind = JsonValueKind.Number Then
                    Dim id = idValue.GetInt64()
                    Dim source As TaskCompletionSource(Of JsonElement) = Nothing
                    If _pending.TryRemove(id, source) Then
                        ' The clone is needed because root belongs to document, which is disposed
                        ' at End Using before the waiting caller reads it.
                        source.TrySetResult(root.Clone())
                    End If
                End If
            End Using
        End Sub

        Public Async Function EnsureConnectedAsync() As Task
            ' Fast path without the lock. The repeat check under _connectLock stops callers that
            ' queued behind a connect from opening a second socket.
            If IsConnected Then Return
            Await _connectLock.WaitAsync().ConfigureAwait(False)
            Try
                If IsConnected Then Return
                If _socket IsNot Nothing Then
                    Try
                        _socket.Dispose()
                    Catch
                    End Try
                End If
                _socket = New ClientWebSocket()
                ' Pings keep idle links alive at the heartbeat interval, never under 5 seconds.
                _socket.Options.KeepAliveInterval = TimeSpan.FromSeconds(Math.Max(5, _heartbeatSeconds))
                Await _socket.ConnectAsync(BuildUri(), Threading.CancellationToken.None).ConfigureAwait(False)
                ' Without this reset, _lastReceived could still be Date.MinValue, IsConnected
                ' would report False right after connecting, and the next call would reconnect
                ' again.
                _lastReceived = DateTime.Now
                _closed = False
                ' The loop starts only after ConnectAsync succeeds. A failed connect throws to the
                ' caller with no loop running.
                _receiveTask = Task.Run(AddressOf ReceiveLoopAsync)
            Finally
                _connectLock.Release()
            End Try
        End Function

        Private Async Function ReceiveLoopAsync() As Task
            ' The buffer is 65536 bytes. Longer messages arrive in several frames and are joined
            ' in the stream until EndOfMessage.
            Dim buffer(65535) As Byte
            ' Reads from the socket captured at start, so a later replacement of _socket does not
            ' redirect this loop.
            Dim socket = _socket
            Try
                Using stream As New MemoryStream()
                    While socket IsNot Nothing AndAlso socket.State = WebSocketState.Open
                        Dim result = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), Threading.CancellationToken.None).ConfigureAwait(False)
                        If result.MessageType = WebSocketMessageType.Close Then Exit While
                        stream.Write(buffer, 0, result.Count)
                        If result.EndOfMessage Then
                            Dim text = Encoding.UTF8.GetString(stream.ToArray())
                            ' Empties the stream so the next message starts clean.
                            stream.SetLength(0)
                            _lastReceived = DateTime.Now
                            HandleMessage(text)
                        End If
                    End While
                End Using
            Catch
            Finally
                ' Runs on close, on error or on normal exit. Pending callers fail at once with the
                ' shared IOException instead of waiting 30 seconds.
                _closed = True
                Dim disconnectError = New IOException("与服务器的 WebSocket 连接已断开。")
                For Each item In _pending.Keys
                    Dim source As TaskCompletionSource(Of JsonElement) = Nothing
                    If _pending.TryRemove(item, source) Then source.TrySetException(disconnectError)
                Next
            End Try
        End Function

        Public Async Function RequestAsync(requestType As String, payload As Dictionary(Of String, Object)) As Task(Of JsonElement)
            Await EnsureConnectedAsync().ConfigureAwait(False)
            Dim id = Interlocked.Increment(_nextId)
            ' Completions come from the receive loop, and running continuations asynchronously
            ' keeps callers' code off that loop so it can keep reading.
            Dim source As New TaskCompletionSource(Of JsonElement)(TaskCreationOptions.RunContinuationsAsynchronously)
            ' Registered before sending so that a fast reply already finds its entry.
            _pending(id) = source
            ' Copying leaves the caller's dictionary unchanged. Then id and type overwrite any
            ' keys of the same name.
            Dim envelope = New Dictionary(Of String, Object)(payload)
            envelope("id") = id
            envelope("type") = requestType
            Dim data = Encoding.UTF8.GetBytes(EncryptPayload(JsonSerializer.Serialize(envelope)))
            ' ClientWebSocket allows one send at a time, so concurrent requests take turns here.
            Await _sendLock.WaitAsync().ConfigureAwait(False)
            Try
                Await _socket.SendAsync(New ArraySegment(Of Byte)(data), WebSocketMessageType.Text, True, Threading.CancellationToken.None).ConfigureAwait(False)
            Finally
                _sendLock.Release()
            End Try
            ' On timeout the entry is removed, and a late reply is then ignored by HandleMessage.
            Dim finished = Await Task.WhenAny(source.Task, Task.Delay(TimeSpan.FromSeconds(30))).ConfigureAwait(False)
            If finished IsNot source.Task Then
                Dim stale As TaskCompletionSource(Of JsonElement) = Nothing
                _pending.TryRemove(id, stale)
                Throw New TimeoutException("服务器响应超时。")
            End If
            Dim response = Await source.Task.ConfigureAwait(False)
            Dim okValue As JsonElement
            ' Only an ok of literal true counts as success. A reply of
            ' {"ok":false,"error":{"number":1062,"message":"x"}} raises MySqlException(1062, "x").
            ' With no error object, it carries 0 and the default message.
            If Not response.TryGetProperty("ok", okValue) OrElse okValue.ValueKind <> JsonValueKind.True Then
                Dim number = 0
                Dim message = "服务器返回错误。"
                Dim errorValue As JsonElement
                If response.TryGetProperty("error", errorValue) Then
                    Dim numberValue As JsonElement
                    If errorValue.TryGetProperty("number", numberValue) AndAlso numberValue.ValueKind = JsonValueKind.Number Then number = numberValue.GetInt32()
                    Dim messageValue As JsonElement
                    If errorValue.TryGetProperty("message", messageValue) Then message = messageValue.GetString()
                End If
                Throw New MySqlException(number, message)
            End If
            Return response
        End Function

        Public Async Function SendUsernameEmailAsync(email As String, username As String) As Task
            Await RequestAsync("send_username_email", New Dictionary(Of String, Object) From {{"email", email}, {"username", username}}).ConfigureAwait(False)
        End Function

        Public Async Function SendEmailCodeAsync(email As String) As Task
            Await RequestAsync("send_email_code", New Dictionary(Of String, Object) From {{"email", email}}).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Only server-reported errors map to False. Timeouts and disconnects still throw.
        ''' </summary>
        Public Async Function VerifyEmailCodeAsync(email As String, code As String) As Task(Of Boolean)
            Try
                Await RequestAsync("verify_email_code", New Dictionary(Of String, Object) From {{"email", email}, {"code", code}}).ConfigureAwait(False)
                Return True
            Catch ex As MySqlException
                Return False
            End Try
        End Function

        Public Async Function OpenConnectionAsync() As Task(Of String)
            Dim response = Await RequestAsync("open", New Dictionary(Of String, Object)()).ConfigureAwait(False)
            Dim value As JsonElement
            ' This id names the server-side session passed to begin, commit, rollback, execute and
            ' close.
            If Not response.TryGetProperty("connectionId", value) Then Throw New IOException("服务器未返回连接标识。")
            Return value.GetString()
        End Function

        Public Async Function CloseConnectionAsync(connectionId As String) As Task
            ' Skipped when there is nothing to close or the link is down. Errors from the request
            ' are swallowed.
            If String.IsNullOrWhiteSpace(connectionId) OrElse Not IsConnected Then Return
            Try
                Await RequestAsync("close", New Dictionary(Of String, Object) From {{"connectionId", connectionId}}).ConfigureAwait(False)
            Catch
            End Try
        End Function

        Public Async Function BeginAsync(connectionId As String) As Task
            Await RequestAsync("begin", New Dictionary(Of String, Object) From {{"connectionId", connectionId}}).ConfigureAwait(False)
        End Function

        Public Async Function CommitAsync(connectionId As String) As Task
            Await RequestAsync("commit", New Dictionary(Of String, Object) From {{"connectionId", connectionId}}).ConfigureAwait(False)
        End Function

        Public Async Function RollbackAsync(connectionId As String) As Task
            Await RequestAsync("rollback", New Dictionary(Of String, Object) From {{"connectionId", connectionId}}).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Parameters go nested under "params", and mode is passed through unchanged. The whole
        ''' reply, including ok, is returned.
        ''' </summary>
        Public Async Function ExecuteAsync(connectionId As String, sql As String, parameters As Dictionary(Of String, Object), mode As String) As Task(Of JsonElement)
            Return Await RequestAsync("execute", New Dictionary(Of String, Object) From {
                {"connectionId", connectionId},
                {"sql", sql},
                {"params", parameters},
                {"mode", mode}
            })
        End Function
    End Class
End Namespace
