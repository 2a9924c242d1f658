' Sends GET and POST calls to a wiki web API over one shared HttpClient and returns the parsed
' JSON body as a JToken. Both request paths add the same fixed format, maxlag, curtimestamp and
' errorformat parameters. They read the body with Json.NET and then pass it to ValidateResult,
' which turns an errors node into exceptions and logs a warnings node. Timeout, UserAgent and
' Cookies write straight through to the shared HttpClient and handler, so they affect every later
' request. Disposing the client also disposes the handler, including one passed in by the caller.
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' 表示一个 Wiki 客户端。
''' </summary>
Public Class WikiClient
    Implements IDisposable

    ''' <summary>
    ''' Created once per instance and reused for every request, so headers and the timeout set
    ''' through the properties apply to all calls.
    ''' </summary>
    Private client As HttpClient
    Private clientHandler As HttpClientHandler
    ''' <summary>
    ''' Appended to every GET query after the caller's parameters. PostAsync sends the same values
    ''' as form fields, so a change here has to be mirrored there.
    ''' </summary>
    Private Const DefaultApiString As String = "format=json&formatversion=2&maxlag=5&curtimestamp=&errorformat=plaintext"
    ''' <summary>
    ''' Within this class only PostAsync reads it. GET carries the literal formatversion=2 inside
    ''' DefaultApiString instead.
    ''' </summary>
    Public Const CurrentFormatVersion As Integer = 2

    ''' <summary>
    ''' 初始化 <see cref="WikiClient"/> 的新实例，并使用指定的 <see cref="HttpClientHandler"/>。
    ''' </summary>
    ''' <param name="clientHandler">要使用的 <see cref="HttpClientHandler"/>。</param>
    Public Sub New(clientHandler As HttpClientHandler)
        If clientHandler Is Nothing Then Throw New ArgumentNullException(NameOf(clientHandler))
        ' The caller's handler is owned from here on: Dispose disposes it together with the
        ' HttpClient.
        Me.client = New HttpClient(clientHandler)
        Me.clientHandler = clientHandler
        ' GZip is switched on only when the handler can decompress. The handler's other settings
        ' are left as the caller made them.
        If clientHandler.SupportsAutomaticDecompression Then
            clientHandler.AutomaticDecompression = DecompressionMethods.GZip
        End If
    End Sub

    ''' <summary>
    ''' 初始化 <see cref="WikiClient"/> 的新实例，并使用默认的 <see cref="HttpClientHandler"/> 设置。
    ''' </summary>
    Public Sub New()
        ' Cookies go into a fresh container and redirects are followed, so a cookie set by one
        ' response is sent again on later calls.
        clientHandler = New HttpClientHandler With {
            .AutomaticDecompression = DecompressionMethods.GZip,
            .CookieContainer = New CookieContainer,
            .UseCookies = True,
            .AllowAutoRedirect = True
        }
        client = New HttpClient(clientHandler)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' 检测冗余的调用

    ''' <summary>
    ''' 释放资源。
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call disposes anything. disposedValue turns repeat calls into no-ops.
        If (Not disposedValue) Then
            If (disposing) Then
                client.Dispose()
                clientHandler.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    ''' <summary>
    ''' 释放资源。
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
    End Sub
#End Region

    ''' <summary>
    ''' 获取或设置用于异步操作的超时时间。
    ''' </summary>
    Public Property Timeout As TimeSpan
        Get
            Return client.Timeout
        End Get
        Set(value As TimeSpan)
            ' A short value is only logged as a warning and is still applied. HttpClient accepts a
            ' new Timeout only before it sends its first request.
            If value < TimeSpan.FromSeconds(15) Then
                My.Application.Log.WriteEntry("超时时间设置为小于15秒的值，这可能会导致DNS解析失败。", TraceEventType.Warning)
            End If
            client.Timeout = value
        End Set
    End Property

    ''' <summary>
    ''' 获取或设置默认的 UserAgent。
    ''' </summary>
    Public Property UserAgent As String
        Get
            ' Returns the whole header: the fixed product token first, then the value last set.
            Return client.DefaultRequestHeaders.UserAgent.ToString()
        End Get
        Set(ByVal value As String)
            ' Each set replaces the header. It is cleared, then a fixed product token is added
            ' ahead of the caller's value. ParseAdd throws FormatException if the value is not a
            ' valid user-agent string.
            client.DefaultRequestHeaders.UserAgent.Clear()
            ' RFC 1945
            client.DefaultRequestHeaders.UserAgent.ParseAdd("WikiHelper/0.1 (.NET CLR 4.6.2; weltania; http://wiki.example/User:weltania)")
            client.DefaultRequestHeaders.UserAgent.ParseAdd(value)
        End Set
    End Property

    ''' <summary>
    ''' 获取或设置此实例使用的 <see cref="CookieContainer"/>。
    ''' </summary>
    Public Property Cookies As CookieContainer
        Get
            Return clientHandler.CookieContainer
        End Get
        Set(ByVal value As CookieContainer)
            ' Nothing becomes an empty container, so the getter does not return Nothing after a
            ' set. The handler rejects the change once it has sent a request.
            clientHandler.CookieContainer = If(value, New CookieContainer())
        End Set
    End Property

    ''' <summary>
    ''' 将字典转换为查询字符串。
    ''' </summary>
    Private Shared Function ToQueryString(action As String, dict As ReadOnlyDictionary(Of String, String)) As String
        Dim sb As New Text.StringBuilder
        ' Only the values are URL-encoded; the action and the keys are not, and a null or blank
        ' value is sent empty. Example: action query with {titles: "A B"} gives
        ' action=query&titles=A+B& followed by DefaultApiString. The trailing & joins the two
        ' parts.
        sb.Append("action=" & action & "&")
        For Each item In dict
            sb.AppendFormat("{0}={1}&", item.Key, WebUtility.UrlEncode(If(String.IsNullOrWhiteSpace(item.Value), "", item.Value)))
        Next
        sb.Append(DefaultApiString)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Json.NET matches property names case-insensitively, so the API's lowercase code, text and
    ''' module fields fill these.
    ''' </summary>
    <JsonObject>
    Private Class JsonErrData
        Property Code As String
        Property Text As String
        Property [Module] As String
    End Class

    ''' <summary>
    ''' Shape of one item in a warnings array. Only its Text is logged.
    ''' </summary>
    <JsonObject>
    Private Class JsonWarningData
        Property Code As String
        Property Text As String
        Property [Module] As String
    End Class

    ''' <summary>
    ''' One errors entry becomes an ApiException carrying its text, code and module, and any other
    ''' count becomes an AggregateException of them. A JsonException, for example from an errors
    ''' node that is not an array, is logged at Verbose and swallowed, and the response then goes
    ''' back as if valid. ApiException and AggregateException are not JsonException, so they reach
    ''' the caller.
    ''' </summary>
    Private Shared Sub ValidateResult(resToken As JToken)
        Try
            Dim errorNode = resToken("errors")
            If errorNode IsNot Nothing Then
                ' 首先尝试作为包含多个错误的JsonArray解析
                Dim errList = JsonConvert.DeserializeObject(Of ReadOnlyCollection(Of JsonErrData))(errorNode.ToString())
                If errList.Count = 1 Then
                    Dim err = errList(0)
                    Throw New ApiException(err.Text, err.Code, err.Module)
                Else
                    Dim exList As New List(Of ApiException)
                    For Each item In errList
                        exList.Add(New ApiException(item.Text, item.Code, item.Module))
                    Next
                    Throw New AggregateException(exList)
                End If
            End If
            Dim warnNode = resToken("warnings")
            If warnNode IsNot Nothing Then
                My.Application.Log.WriteEntry("---- API 返回了下列警告 ----", TraceEventType.Warning)
                For Each item In warnNode
                    Dim data = JsonConvert.DeserializeObject(Of JsonWarningData)(item.ToString())
                    My.Application.Log.WriteEntry(data.Text, TraceEventType.Warning)
                Next
                My.Application.Log.WriteEntry("-------------------------------------", TraceEventType.Warning)
            End If
        Catch ex As JsonException
            My.Application.Log.WriteEntry(ex.Message, TraceEventType.Verbose)
        End Try
    End Sub

#Region "Get异步请求"
    ''' <summary>向指定 URI 发送 GET 请求，并异步返回以 <see cref="JToken"/> 表示的 JSON 响应内容。</summary>
    ''' <param name="uri">GET 请求将发送到的 URI。</param>
    ''' <param name="id">请求标识符。</param>
    ''' <param name="action">要请求的操作。</param>
    ''' <param name="parameters">请求参数字典。</param>
    ''' <returns>用于写入响应正文的异步任务。</returns>
    Public Async Function GetAsync(uri As Uri, id As String, action As String, parameters As ReadOnlyDictionary(Of String, String), token As CancellationToken) As Task(Of JToken)
        If uri Is Nothing Then Throw New ArgumentNullException(NameOf(uri))
        If uri.IsAbsoluteUri = False Then Throw New ArgumentException("Uri 为相对 Uri。")
        If String.IsNullOrWhiteSpace(action) Then Throw New ArgumentNullException(NameOf(action))
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))

        Dim strBase As String
        If uri.OriginalString.EndsWith("?", StringComparison.InvariantCulture) = False Then
            strBase = uri.ToString & "?" & ToQueryString(action, parameters)
        Else
            strBase = uri.ToString & ToQueryString(action, parameters)
        End If
        ' A joined string that is not a valid URI throws UriFormatException here. This happens
        ' before the Try, so nothing is logged.
        Dim uriProcessed As New Uri(strBase)
        My.Application.Log.WriteEntry("正在处理请求" & id & "...", TraceEventType.Verbose)
        Try
            ' Each request has its own stopwatch, so requests running at once time only themselves.
            Dim requestsw = Stopwatch.StartNew()
            Dim result As JToken
            Using resp = Await client.GetAsync(uriProcessed, token)
                If resp.IsSuccessStatusCode = False Then
                    ' 此处 "遇到" 并不表示语句已被执行，只是说明着到达了该代码处
                    My.Application.Log.WriteEntry($"处理请求{id}时遇到网络错误（HTTP {resp.StatusCode}）。", TraceEventType.Error)
                End If
                ' This throws HttpRequestException. Neither Catch handles it, so it reaches the
                ' caller.
                resp.EnsureSuccessStatusCode()
                ' A cancellation that arrives after the response headers still stops the call
                ' before the body is read.
                token.ThrowIfCancellationRequested()
                ' The body is parsed straight from the stream. A non-JSON body fails here with a
                ' JsonReaderException, which is a JsonException, and is rethrown below as
                ' InvalidJsonException.
                Using sr As New IO.StreamReader(Await resp.Content.ReadAsStreamAsync())
                    Using jr As New JsonTextReader(sr)
                        result = Await JToken.LoadAsync(jr, token)
                    End Using
                End Using
            End Using
            ' An API error thrown here skips Stop and the completion log.
            ValidateResult(result)
            requestsw.Stop()
            My.Application.Log.WriteEntry("处理请求" & id & "完成。用时" & requestsw.Elapsed.ToString(), TraceEventType.Verbose)
            Return result
        Catch ex As JsonException
            ' 此处 "API" 即可以是直接进行的HTTP请求，亦可以是封装过的候选
            ' 无论如何，这本身不是由用户引起的错误，因此理应与无效数据（用户问题）相区别
            My.Application.Log.WriteEntry("处理请求" & id & "失败：" & ex.Message, TraceEventType.Error)
            ' The parser's message goes only to the log. The thrown exception carries a fixed
            ' message and no inner exception.
            Throw New InvalidJsonException("API返回了无效的JSON文本。")
        Catch ex As OperationCanceledException
            My.Application.Log.WriteEntry(id & "请求已被用户取消。")
            Throw
        End Try
    End Function

    ''' <summary>向指定 URI 发送 GET 请求，并异步返回以 <see cref="JToken"/> 表示的 JSON 响应内容。</summary>
    ''' <param name="uri">GET 请求将发送到的 URI。</param>
    ''' <param name="id">请求标识符。</param>
    ''' <param name="action">要请求的操作。</param>
    ''' <param name="parameters">请求参数字典。</param>
    ''' <returns>用于写入响应正文的异步任务。</returns>
    Public Async Function GetAsync(uri As Uri, id As String, action As String, parameters As ReadOnlyDictionary(Of String, String)) As Task(Of JToken)
        ' Waits with no cancellation token, so only the HttpClient Timeout can end a stalled call
        ' early.
        Return Await GetAsync(uri, id, action, parameters, CancellationToken.None)
    End Function
#End Region

#Region "Post异步请求"
    ''' <summary>向指定 URI 发送 POST 请求，并异步返回以 <see cref="JToken"/> 表示的 JSON 响应内容。</summary>
    ''' <param name="uri">POST 请求将发送到的 URI。</param>
    ''' <param name="id">请求标识符。</param>
    ''' <param name="action">要请求的操作。</param>
    ''' <param name="parameters">POST 数据字典。</param>
    ''' <returns>用于写入响应正文的异步任务。</returns>
    Public Async Function PostAsync(uri As Uri, id As String, action As String, parameters As ReadOnlyDictionary(Of String, String), token As CancellationToken) As Task(Of JToken)
        If uri Is Nothing Then Throw New ArgumentNullException(NameOf(uri))
        If uri.IsAbsoluteUri = False Then Throw New ArgumentException("Uri 为相对 Uri。")
        If String.IsNullOrWhiteSpace(action) Then Throw New ArgumentNullException(NameOf(action))
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))

        Dim strBase As String
        If uri.OriginalString.EndsWith("?", StringComparison.InvariantCulture) = False Then
            strBase = uri.ToString & "?" & "action=" & action
        Else
            strBase = uri.ToString & "action=" & action
        End If
        Dim uriProcessed As New Uri(strBase)
        My.Application.Log.WriteEntry("正在处理请求" & id & "...", TraceEventType.Verbose)
        Try
            Dim requestsw = Stopwatch.StartNew()
            ' Copies the caller's parameters, then adds action and the fixed format fields with
            ' Add. If the caller's dictionary already holds any of these keys, such as format, Add
            ' throws ArgumentException before anything is sent. Neither Catch takes that
            ' exception.
            Dim finalParams As New Dictionary(Of String, String)(parameters) From {
                {"action", action},
                {"format", "json"},
                {"formatversion", CStr(CurrentFormatVersion)},
                {"maxlag", "5"},
                {"curtimestamp", ""},
                {"errorformat", "plaintext"}
            }
            Dim result As JToken
            ' FormUrlEncodedContent encodes both keys and values in the body, unlike GET, where
            ' only the values are encoded.
            Using content As New FormUrlEncodedContent(finalParams)
                Using resp = Await client.PostAsync(uri, content, token)
                    If resp.IsSuccessStatusCode = False Then
                        My.Application.Log.WriteEntry($"处理请求{id}失败，服务器返回错误代码{resp.StatusCode}")
                    End If
                    resp.EnsureSuccessStatusCode()
                    token.ThrowIfCancellationRequested()
                    Using sr As New IO.StreamReader(Await resp.Content.ReadAsStreamAsync())
                        Using jr As New JsonTextReader(sr)
                            result = Await JToken.ReadFromAsync(jr, token)
                        End Using
                    End Using
                End Using
            End Using
            ' Runs after every Using block has closed, so the response is already disposed when an
            ' API error is raised.
            ValidateResult(result)
            requestsw.Stop()
            My.Application.Log.WriteEntry("处理请求 " & id & " 完成。用时 " & requestsw.Elapsed.ToString(), TraceEventType.Verbose)
            Return result
        Catch ex As JsonException
            ' 此处 "API" 即可以是直接进行的HTTP请求，亦可以是封装过的候选
            ' 无论如何，这本身不是由用户引起的错误，因此理应与无效数据（用户问题）相区别
            My.Application.Log.WriteEntry("处理请求" & id & "失败。解析JSON时出现了错误：" & ex.Message, TraceEventType.Error)
            Throw New InvalidJsonException("返回的数据不是有效的JSON。")
        Catch ex As OperationCanceledException
            My.Application.Log.WriteEntry(id & "请求已被用户取消。")
            Throw
        End Try
    End Function

    ''' <summary>向指定 URI 发送 POST 请求，并异步返回以 <see cref="JToken"/> 表示的 JSON 响应内容。</summary>
    ''' <param name="uri">POST 请求将发送到的 URI。</param>
    ''' <param name="id">请求标识符。</param>
    ''' <param name="action">要请求的操作。</param>
    ''' <param name="parameters">POST 数据字典。</param>
    ''' <returns>用于写入响应正文的异步任务。</returns>
    Public Async Function PostAsync(uri As Uri, id As String, action As String, parameters As ReadOnlyDictionary(Of String, String)) As Task(Of JToken)
        ' Same as the GET overload: no token is passed, so only the Timeout bounds the call.
        Return Await PostAsync(uri, id, action, parameters, CancellationToken.None)
    End Function
#End Region
End Class
