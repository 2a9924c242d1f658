' Connects to a wiki's web API and keeps what it learns about the site: general site info,
' namespaces, statistics, the current user and a token manager. Instances come only from the
' shared CreateAsync, which sends one query, deserializes each part, marks the site initialized
' and then fetches tokens. Later operations (login, logout, user lookup, revision diff, patrol)
' reuse the same WikiClient and API URI. Login and logout refresh the stored user info and raise
' PropertyChanged. With AutoRefreshInfo on, FillWithInfoParams adds request fields and
' ManuallyUpdateInfo reads the matching response fields.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Net.Http
Imports System.Security
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
<JsonObject(MemberSerialization.OptIn)>
Public Class WikiSite
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' These fields are all set once by CreateAsync; stat and uinfo may be replaced later by the
    ''' refresh paths, while the rest stay fixed for the life of the instance.
    ''' </summary>
    Private sinfo As SiteInfo
    Private stat As WikiStatistic
    Private ns As ReadOnlyDictionary(Of Integer, NamespaceInfo)
    Private auri As Uri
    Private t_manager As TokenManager
    Public ReadOnly Property CurrentSiteInfo As SiteInfo
        Get
            Return sinfo
        End Get
    End Property
    Public ReadOnly Property Statstics As WikiStatistic
        Get
            Return stat
        End Get
    End Property

    ''' <summary>
    ''' Default indexer keyed by namespace id. A missing key is turned into
    ''' InvalidNamespaceException, so site(5) on a wiki whose namespace list has no id 5 throws that
    ''' instead of KeyNotFoundException.
    ''' </summary>
    Default Public ReadOnly Property [Namespace](id As Integer) As NamespaceInfo
        Get
            Try
                Return ns(id)
            Catch ex As KeyNotFoundException
                Throw New InvalidNamespaceException
            End Try
        End Get
    End Property
    Public ReadOnly Property TokenManager As TokenManager
        Get
            Return t_manager
        End Get
    End Property
    Private inited As Boolean
    Public ReadOnly Property IsInitalized As Boolean
        Get
            Return inited
        End Get
    End Property
    Public ReadOnly Property ApiUri As Uri
        Get
            Return auri
        End Get
    End Property
    Private uinfo As UserInfo
    Public ReadOnly Property CurrentUserInfo As UserInfo
        Get
            Return uinfo
        End Get
    End Property
    Private autorefresh As Boolean
    Private siteClient As WikiClient
    Friend Property BaseClient As WikiClient
        Get
            Return siteClient
        End Get
        Private Set(value As WikiClient)
            siteClient = value
        End Set
    End Property
    ''' <summary>
    ''' The setter is silently ignored unless the site is initialized and the current user is not
    ''' anonymous. Setting True before login therefore leaves it False, which is why LoginAsync
    ''' refreshes user info before turning it on.
    ''' </summary>
    Public Property AutoRefreshInfo As Boolean
        Get
            Return autorefresh
        End Get
        Set(value As Boolean)
            If IsInitalized AndAlso Not uinfo.IsAnonymous Then autorefresh = value
        End Set
    End Property
    Private sersetting As JsonSerializerSettings
    ''' <summary>
    ''' Shared with later deserialization so dates are read as DateTimeOffset and written in ISO
    ''' form; CreateAsync creates it.
    ''' </summary>
    Friend ReadOnly Property DefaultSerializerSettings As JsonSerializerSettings
        Get
            Return sersetting
        End Get
    End Property
    ''' <summary>
    ''' Private so that a site can only be built through CreateAsync, which fills every field before
    ''' returning.
    ''' </summary>
    Private Sub New()
    End Sub
    Friend Sub ThrowIfUninitalized()
        If Not inited Then Throw New SiteUnitalizedException
    End Sub

    ''' <summary>
    ''' Expects a response produced with the fields from FillWithInfoParams and reads query.userinfo
    ''' and query.statistics from it. Any exception is swallowed; if userinfo parses but statistics
    ''' fails, uinfo is already replaced and no PropertyChanged is raised.
    ''' </summary>
    Friend Sub ManuallyUpdateInfo(infoToken As JToken)
        If AutoRefreshInfo AndAlso infoToken IsNot Nothing Then
            Try
                uinfo = JsonConvert.DeserializeObject(Of UserInfo)(infoToken.Item("query").Item("userinfo").ToString)
                stat = JsonConvert.DeserializeObject(Of WikiStatistic)(infoToken.Item("query").Item("statistics").ToString)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentUserInfo"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Statstics"))
            Catch ex As Exception
                'do nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Uses Dictionary.Add, so a param that already holds meta, siprop or uiprop makes this throw.
    ''' Only statistics is requested here, unlike CreateAsync, which also asks for general info and
    ''' namespaces.
    ''' </summary>
    Friend Sub FillWithInfoParams(ByRef param As Dictionary(Of String, String))
        If AutoRefreshInfo AndAlso param IsNot Nothing Then
            param.Add("meta", "siteinfo|userinfo")
            param.Add("siprop", "statistics")
            param.Add("uiprop", "groups|blockinfo|hasmsg|editcount|registrationdate|unreadcount|centralids|rights")
        End If
    End Sub

    ''' <summary>
    ''' Errors of any kind, including the argument checks, are logged at Error level and rethrown
    ''' with Throw, which keeps the original stack trace.
    ''' </summary>
    Public Shared Async Function CreateAsync(client As WikiClient, apiUri As Uri, token As CancellationToken) As Task(Of WikiSite)
        Try
            If client Is Nothing Then Throw New ArgumentNullException(NameOf(client))
            If apiUri Is Nothing Then Throw New ArgumentNullException(NameOf(apiUri))
            Dim param As New Dictionary(Of String, String) From {
                {"meta", "siteinfo|userinfo"},
                {"siprop", "general|namespaces|statistics"},
                {"uiprop", "groups|blockinfo|hasmsg|editcount|registrationdate|unreadcount|centralids|rights"}
            }
            My.Application.Log.WriteEntry("正在连接 " & apiUri.ToString & " ...")
            Dim result = Await client.GetAsync(apiUri, "connect-wiki", "query", ToReadOnlyDictionary(param), token)

            ' The site is built only after the request succeeds, so a failed connection never
            ' yields a half-filled instance to the caller.
            Dim site As New WikiSite()
            Dim serSetting As New JsonSerializerSettings With {
                .DateFormatHandling = DateFormatHandling.IsoDateFormat,
                .DateParseHandling = DateParseHandling.DateTimeOffset
            }
            site.sersetting = serSetting
            site.sinfo = JsonConvert.DeserializeObject(Of SiteInfo)(result.Item("query").Item("general").ToString, serSetting)
            site.ns = Await Task.Run(Function() JsonConvert.DeserializeObject(Of ReadOnlyDictionary(Of Integer, NamespaceInfo))(result.Item("query").Item("namespaces").ToString))
            site.stat = JsonConvert.DeserializeObject(Of WikiStatistic)(result.Item("query").Item("statistics").ToString)
            site.BaseClient = client
            site.auri = apiUri
            site.uinfo = JsonConvert.DeserializeObject(Of UserInfo)(result.Item("query").Item("userinfo").ToString, serSetting)
            ' inited becomes true only after every part is deserialized. The token manager is
            ' created and fetches tokens after this, so ThrowIfUninitalized already passes once it
            ' starts using the site.
            site.inited = True
            site.t_manager = New TokenManager(site)
            Await site.TokenManager.FetchTokenAsync(token)

            My.Application.Log.WriteEntry("成功连接 " & site.sinfo.Name & " (" & site.sinfo.Id & ") [版本：" &
                                          site.sinfo.MediaWikiVersion & "]。")
            My.Application.Log.WriteEntry(If(site.uinfo.IsAnonymous, "当前未登录。", "当前登录：" & site.uinfo.Name))
            Return site
        Catch ex As Exception
            My.Application.Log.WriteEntry("连接失败，" & ex.Message, Diagnostics.TraceEventType.Error)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' This overload and the others below that omit a token simply pass CancellationToken.None.
    ''' </summary>
    Public Shared Async Function CreateAsync(client As WikiClient, apiUri As Uri) As Task(Of WikiSite)
        Return Await CreateAsync(client, apiUri, CancellationToken.None)
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Requests only userinfo, replaces uinfo with the result and notifies listeners. Statistics
    ''' are left unchanged.
    ''' </summary>
    Public Async Function RefreshCurrentUserInfoAsync(token As CancellationToken) As Task
        Dim param As New Dictionary(Of String, String) From {
            {"meta", "userinfo"},
            {"uiprop", "groups|blockinfo|hasmsg|editcount|registrationdate|unreadcount|centralids|rights"}
        }
        My.Application.Log.WriteEntry("正在刷新当前用户信息...")
        Dim resultToken = Await BaseClient.GetAsync(ApiUri, "refresh-current-user-info",
                                                    "query", ToReadOnlyDictionary(param), token)
        uinfo = JsonConvert.DeserializeObject(Of UserInfo)(resultToken.Item("query").Item("userinfo").ToString, sersetting)
        My.Application.Log.WriteEntry("刷新完成。")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentUserInfo"))
    End Function

    Public Async Function RefreshCurrentUserInfoAsync() As Task
        Await RefreshCurrentUserInfoAsync(CancellationToken.None)
    End Function

    ''' <summary>
    ''' InvalidUserNameExpression describes invalid names, so a match means rejection. The login
    ''' token is checked first and refreshed only when the check fails.
    ''' </summary>
    Public Async Function LoginAsync(botName As String, botPassword As String, token As CancellationToken) As Task
        Dim r As New Regex(sinfo.InvalidUserNameExpression)
        If r.IsMatch(botName) Then Throw New ArgumentException(NameOf(botName))
        My.Application.Log.WriteEntry("正在进行登录前的准备...")
        If Await TokenManager.CheckTokenAsync(WikiTokenType.Login, token) = False Then Await TokenManager.RefreshTokenAsync(WikiTokenType.Login, token)


        My.Application.Log.WriteEntry("正在登录" & botName & "...")
        Dim param As New Dictionary(Of String, String) From {
            {"lgtoken", TokenManager(WikiTokenType.Login)},
            {"lgname", botName},
            {"lgpassword", botPassword}
        }
        Dim resultToken = Await BaseClient.PostAsync(ApiUri, "login", "login", ToReadOnlyDictionary(param), token)
        ' Any result other than "Success" reads login.reason.text and includes it in the
        ' LoginFailException message.
        If resultToken.Item("login").Item("result") <> "Success" Then
            Dim reason As String = resultToken.Item("login").Item("reason").Item("text")
            My.Application.Log.WriteEntry("登录失败，机器人的名称或密码有误。", Diagnostics.TraceEventType.Error)
            Throw New LoginFailException("登录" & botName & "失败，请检查是否创建了对应名称的机器人，是否键入了错误的密码。" & reason)
        Else
            My.Application.Log.WriteEntry("登录成功。")
        End If
        ' After a successful login uinfo is refreshed so it is no longer anonymous. Only then can
        ' the AutoRefreshInfo setter accept True.
        Await RefreshCurrentUserInfoAsync(token)
        AutoRefreshInfo = True
    End Function

    Public Async Function LoginAsync(botName As String, botPassword As String) As Task
        Await LoginAsync(botName, botPassword, CancellationToken.None)

    End Function

    Public Async Function LogOutAsync(token As CancellationToken) As Task
        ' Done while the user is still logged in, because the setter ignores changes once the user
        ' is anonymous.
        AutoRefreshInfo = False
        ' Logging out is POSTed with a csrf token, checked and refreshed first as in PatrolAsync.
        If Not Await TokenManager.CheckTokenAsync(WikiTokenType.Csrf, token) Then Await TokenManager.RefreshTokenAsync(WikiTokenType.Csrf, token)
        Dim param As New Dictionary(Of String, String) From {{"token", TokenManager(WikiTokenType.Csrf)}}
        Await BaseClient.PostAsync(ApiUri, "logout", "logout", ToReadOnlyDictionary(param), token)
        ' Re-reads user info so CurrentUserInfo reflects the logged-out state and PropertyChanged
        ' fires.
        Await RefreshCurrentUserInfoAsync(token)
    End Function

    Public Async Function LogOutAsync() As Task
        Await LogOutAsync(CancellationToken.None)
    End Function

    ''' <summary>
    ''' Rejects names that match the site's invalid-name pattern before any request. Only one name
    ''' is sent in ususers, so the first element of the returned users array is the answer.
    ''' </summary>
    Public Async Function GetUserInfoAsync(userName As String, token As CancellationToken) As Task(Of UserInfo)
        Dim r As New Regex(sinfo.InvalidUserNameExpression)
        If r.IsMatch(userName) Then
            Throw New ArgumentException("用户名无效。")
        End If
        Dim param As New Dictionary(Of String, String) From {
            {"list", "users"},
            {"usprop", "blockinfo|rights|editcount|registration|emailable"},
            {"ususers", userName}
        }
        My.Application.Log.WriteEntry("正在获取" & userName & "的用户信息...")
        Dim resultToken = Await BaseClient.GetAsync(auri, "get-user-info",
                                                    "query", ToReadOnlyDictionary(param), token)
        My.Application.Log.WriteEntry("信息获取完成。")
        Return JsonConvert.DeserializeObject(Of ReadOnlyCollection(Of UserInfo))(resultToken.Item("query").Item("users").ToString,
                                                                               sersetting).Item(0)
    End Function


    Public Async Function GetUserInfoAsync(userName As String) As Task(Of UserInfo)
        Return Await GetUserInfoAsync(userName, CancellationToken.None)
    End Function

    Public Async Function CompareAsync(fromRev As Integer, toRev As Integer, token As CancellationToken) As Task(Of String)
        ' Invariant culture keeps the ids as plain digits whatever the thread culture. For
        ' revisions 12 and 15 the request id becomes "compare-12-15".
        Dim sf = fromRev.ToString(CultureInfo.InvariantCulture)
        Dim st = toRev.ToString(CultureInfo.InvariantCulture)
        Dim param As New Dictionary(Of String, String) From {
            {"fromrev", sf},
            {"torev", st}
        }
        Dim resultToken = Await BaseClient.GetAsync(ApiUri, "compare-" & sf & "-" & st, "compare", ToReadOnlyDictionary(param), token)
        ' The JToken holding the diff body is converted to String on return.
        Return resultToken.Item("compare").Item("body")

    End Function

    Public Async Function CompareAsync(fromRev As Integer, toRev As Integer) As Task(Of String)
        Return Await CompareAsync(fromRev, toRev, CancellationToken.None)
    End Function

    ''' <summary>
    ''' isRevId chooses which id the API receives: revid for a revision id, otherwise rcid for a
    ''' recent-changes id.
    ''' </summary>
    Public Async Function PatrolAsync(id As Integer, isRevId As Boolean, token As CancellationToken) As Task
        Dim param As New Dictionary(Of String, String)
        If isRevId Then
            param.Add("revid", id)
        Else
            param.Add("rcid", id)
        End If
        Try
            My.Application.Log.WriteEntry("正在检查patrol token是否有效...")
            If Not Await TokenManager.CheckTokenAsync(WikiTokenType.Patrol, token) Then
                My.Application.Log.WriteEntry("patrol token已失效，正在获取新token...")
                Await TokenManager.RefreshTokenAsync(WikiTokenType.Patrol, token)
            End If
            param.Add("token", TokenManager(WikiTokenType.Patrol))
            Await BaseClient.PostAsync(ApiUri, "patrol", "patrol", ToReadOnlyDictionary(param), token)
        Catch ex As ApiException
            If ex.ErrorCode = "permissiondenied" Then
                Throw New SecurityException("权限不足，请确保已为登录用户分配了巡查权限。")
            Else
                Throw
            End If
        End Try
    End Function


    Public Async Function PatrolAsync(id As Integer, isRevId As Boolean) As Task
        Await PatrolAsync(id, isRevId, CancellationToken.None)
    End Function

    ''' <summary>
    ''' This overload and the next treat the id as a recent-changes id by passing isRevId False.
    ''' </summary>
    Public Async Function PatrolAsync(rcId As Integer, token As CancellationToken) As Task

        Await PatrolAsync(rcId, False, token)
    End Function

    Public Async Function PatrolAsync(rcId As Integer) As Task
        Await PatrolAsync(rcId, CancellationToken.None)

    End Function
End Class
