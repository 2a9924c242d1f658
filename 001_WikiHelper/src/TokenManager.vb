' Keeps the MediaWiki API tokens of one initialized WikiSite in a dictionary keyed by names such
' as "csrftoken", and fetches, checks and refreshes them through the site's BaseClient.
' FetchTokenAsync must run before the indexer can return anything, because the dictionary starts
' empty and the fetch replaces it wholesale with the reply's tokens object. RefreshTokenAsync then
' rewrites single entries, and CheckTokenAsync reads one entry and asks the server whether it is
' still valid. Each overload without a CancellationToken passes CancellationToken.None.
Option Strict On

Imports System.ComponentModel
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' 提供获取一系列token的方法。
''' </summary>
Public Class TokenManager
    ''' <summary>
    ''' 初始化<see cref="TokenManager"/>的新实例。
    ''' </summary>
    ''' <param name="site">创建者。</param>
    ''' <exception cref="ArgumentNullException"><paramref name="site"/>为空引用（<see langword="Nothing"/>）。</exception>
    ''' <exception cref="SiteUnitalizedException">传入的site没有初始化。</exception>
    Friend Sub New(ByVal site As WikiSite)
        ' Both checks run before any field is set: a Nothing site gives ArgumentNullException, and
        ' ThrowIfUninitalized stops a site that is not yet initialized.
        If site Is Nothing Then
            Throw New ArgumentNullException(NameOf(site))
        End If
        site.ThrowIfUninitalized()
        ' Starts empty, so every indexer read throws KeyNotFoundException until a fetch or refresh
        ' has stored the key.
        tokendict = New Dictionary(Of String, String)
        mwsite = site
    End Sub

    Private mwsite As WikiSite
    ''' <summary>
    ''' 返回指定的token。
    ''' </summary>
    ''' <param name="mwTokenType">token类型。</param>
    ''' <returns>token。</returns>
    ''' <exception cref="InvalidEnumArgumentException"><paramref name="mwTokenType"/>不是<see cref="WikiTokenType"/>中定义的类型。</exception>
    Default Friend ReadOnly Property Token(ByVal mwTokenType As WikiTokenType) As String
        Get
            ' Undefined values, such as an integer cast to the enum, are rejected here, before a
            ' key is built from the member name.
            If Not [Enum].IsDefined(GetType(WikiTokenType), mwTokenType) Then
                Throw New InvalidEnumArgumentException(argumentName:=NameOf(mwTokenType),
                                                       invalidValue:=mwTokenType,
                                                       enumClass:=GetType(WikiTokenType))
            End If
            ' The key is the lowercased member name plus "token", so a member named Csrf reads
            ' "csrftoken", which matches the key names in the API's tokens object.
            Return tokendict(mwTokenType.ToString().ToLowerInvariant() & "token")
        End Get
    End Property

    Private tokendict As Dictionary(Of String, String)
    ''' <summary>
    ''' 获取全部类型的token。
    ''' </summary>
    ''' <param name="token">异步操作标记。</param>
    ''' <exception cref="SiteUnitalizedException">网站尚未通过<see cref="WikiSite.Init()"/>方法初始化。</exception>
    ''' <exception cref="WikiException">网站返回了API报错。</exception>
    Public Async Function FetchTokenAsync(ByVal token As CancellationToken) As Task
        ' The pipe separates several values in one MediaWiki parameter, so a single request
        ' returns all five token types.
        Dim query As New Dictionary(Of String, String) From {
            {"meta", "tokens"},
            {"type", "csrf|watch|patrol|userrights|login"}
        }
        My.Application.Log.WriteEntry("正在获取token...")
        Dim tokens As JToken = Await mwsite.BaseClient.GetAsync(mwsite.ApiUri, "fetch-token", "query", query.ToReadOnlyDictionary(), token)
        ' The dictionary is replaced, not merged, so entries that RefreshTokenAsync added for
        ' types outside the requested list are lost. If the reply lacks query or tokens, the
        ' indexing throws before the assignment and the old dictionary stays.
        tokendict = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(tokens("query")("tokens").ToString())
        My.Application.Log.WriteEntry("获取token完成。")
    End Function
    ''' <summary>
    ''' 用同步上下文获取全部类型的token。
    ''' </summary>'
    ''' <exception cref="SiteUnitalizedException">网站尚未通过<see cref="WikiSite.Init()"/>方法初始化。</exception>
    ''' <exception cref="WikiException">网站返回了API报错。</exception>
    Public Async Function FetchTokenAsync() As Task
        Await FetchTokenAsync(CancellationToken.None)
    End Function

    ''' <summary>
    ''' 检查指定类型的token是否有效。
    ''' </summary>
    ''' <param name="mwTokenType">token类型。</param>
    ''' <param name="token">异步操作标记。</param>
    ''' <returns>token有效则为<see langword="True"/>，否则为<see langword="False"/>。</returns>
    ''' <exception cref="InvalidEnumArgumentException">无效的<paramref name="mwTokenType"/>参数。</exception>
    ''' <exception cref="KeyNotFoundException"><paramref name="mwTokenType"/>对应的token尚未被取得。</exception>
    ''' <exception cref="SiteUnitalizedException">网站尚未通过<see cref="WikiSite.Init()"/>方法初始化。</exception>
    ''' <exception cref="WikiException">网站返回了API报错。</exception>
    Public Async Function CheckTokenAsync(ByVal mwTokenType As WikiTokenType, ByVal token As CancellationToken) As Task(Of Boolean)
        Dim tokenstr As String = mwTokenType.ToString().ToLowerInvariant()
        Dim value As String = tokendict(tokenstr & "token") '如果先获取，这样写可以在类型无效时引发KeyNotFoundException
        ' The type is sent without the "token" suffix, together with the stored value, so the
        ' server checks that value against that kind of token.
        Dim query As New Dictionary(Of String, String) From {
            {"type", tokenstr},
            {"token", value}
        }
        My.Application.Log.WriteEntry($"正在验证 {mwTokenType} token的有效性...")
        Dim result As JToken = Await mwsite.BaseClient.GetAsync(mwsite.ApiUri, "check-token", "checktoken", query.ToReadOnlyDictionary(), token)
        ' Only the exact string "valid" counts; any other result, or a missing one read as
        ' Nothing, returns False.
        Dim checkResult As String = CStr(result("checktoken")("result"))
        My.Application.Log.WriteEntry($"验证完成，结果：{checkResult}")
        Return checkResult = "valid"
    End Function
    ''' <summary>
    ''' 用同步上下文检查指定类型的token是否有效。
    ''' </summary>
    ''' <param name="mwTokenType">token类型。</param>
    ''' <returns>token有效则为<see langword="True"/>，否则为<see langword="False"/>。</returns>
    ''' <exception cref="InvalidEnumArgumentException">无效的<paramref name="mwTokenType"/>参数。</exception>
    ''' <exception cref="KeyNotFoundException"><paramref name="mwTokenType"/>对应的token尚未被取得。</exception>
    ''' <exception cref="SiteUnitalizedException">网站尚未通过<see cref="WikiSite.Init()"/>方法初始化。</exception>
    ''' <exception cref="WikiException">网站返回了API报错。</exception>
    Public Async Function CheckTokenAsync(ByVal mwTokenType As WikiTokenType) As Task(Of Boolean)
        Return Await CheckTokenAsync(mwTokenType, CancellationToken.None)
    End Function

    ''' <summary>
    ''' 更新指定类型的token。
    ''' </summary>
    ''' <param name="mwTokenType">token类型。</param>
    ''' <param name="token">异步操作标记。</param>
    ''' <exception cref="InvalidEnumArgumentException">无效的<paramref name="mwTokenType"/>参数。</exception>
    ''' <exception cref="SiteUnitalizedException">网站尚未通过<see cref="WikiSite.Init()"/>方法初始化。</exception>
    ''' <exception cref="WikiException">网站返回了API报错。</exception>
    Public Async Function RefreshTokenAsync(ByVal mwTokenType As WikiTokenType, ByVal token As CancellationToken) As Task
        ' No IsDefined check runs here, so an undefined value becomes a numeric string and is sent
        ' as the type.
        Dim tokenstr As String = mwTokenType.ToString().ToLowerInvariant()
        Dim query As New Dictionary(Of String, String) From {
            {"meta", "tokens"},
            {"type", tokenstr}
        }
        My.Application.Log.WriteEntry($"正在更新{tokenstr}token...")
        Dim tokens As JToken = Await mwsite.BaseClient.GetAsync(mwsite.ApiUri,
                                                                "refresh-token",
                                                                "query",
                                                                query.ToReadOnlyDictionary(), token)
        ' Only this one entry is written. The dictionary indexer adds a key that is absent, so a
        ' type outside the initial fetch list can be stored here. A reply without the key gives
        ' Nothing from CStr, and Nothing is what gets stored.
        tokendict(tokenstr & "token") = CStr(tokens("query")("tokens")(tokenstr & "token"))
        My.Application.Log.WriteEntry($"{tokenstr}token更新完成。")
    End Function
    ''' <summary>
    ''' 用同步上下文更新指定类型的token。
    ''' </summary>
    ''' <param name="mwTokenType">token类型。</param>
    ''' <exception cref="InvalidEnumArgumentException">无效的<paramref name="mwTokenType"/>参数。</exception>
    ''' <exception cref="SiteUnitalizedException">网站尚未通过<see cref="WikiSite.Init()"/>方法初始化。</exception>
    ''' <exception cref="WikiException">网站返回了API报错。</exception>
    Public Async Function RefreshTokenAsync(ByVal mwTokenType As WikiTokenType) As Task
        Await RefreshTokenAsync(mwTokenType, CancellationToken.None)
    End Function
End Class
