''' <summary>
''' Tests WikiSite against the seeded test wiki: what CreateAsync reads on connect, logging in and
''' out with bot passwords, and the site's jobs of patrolling, comparing revisions and reading user
''' information. Each test makes its own client and site through ConnectAsync, so no session carries
''' over between tests. The seeded accounts, edits and block fix the expected names, groups and
''' dates. SiteJobTests shares a helper that pulls recent changes and keeps only the Sandbox edits,
''' which the patrol and diff tests work on.
''' </summary>
Public Class WikiSiteTests
    <Fact>
    Public Async Function CreateAsyncReadsSiteNamespacesStatisticsUserAndTokens() As Task
        Dim site = Await ConnectAsync()
        Assert.True(site.IsInitalized)
        Assert.Equal("TestWiki", site.CurrentSiteInfo.Name)
        Assert.StartsWith("MediaWiki 1.", site.CurrentSiteInfo.MediaWikiVersion)
        ' Ids 2 and 3 are the user and user talk namespaces; 4242 is no id the site reported, so
        ' the indexer throws.
        Assert.Equal("User", site(2).Name)
        Assert.Equal("User talk", site(3).DefaultName)
        Assert.Throws(Of InvalidNamespaceException)(Function() site(4242))
        Assert.True(site.Statstics.TotalEdits > 0)
        Assert.True(site.CurrentUserInfo.IsAnonymous)
        ' The csrf token fetched during CreateAsync belongs to the anonymous session and is
        ' checked as valid for it.
        Assert.True(Await site.TokenManager.CheckTokenAsync(WikiTokenType.Csrf))
    End Function
End Class

Public Class LoginTests
    <Fact>
    Public Async Function LoginWithBotPasswordThenLogOutGivesAnonymousUser() As Task
        Dim site = Await ConnectAsync(SysopBot, SysopPassword)
        Assert.False(site.CurrentUserInfo.IsAnonymous)
        ' Admin is the account that install.php made, a member of the sysop group.
        Assert.True(site.CurrentUserInfo.IsInGroup("sysop"))
        Await site.LogOutAsync()
        Assert.True(site.CurrentUserInfo.IsAnonymous)
    End Function

    <Fact>
    Public Async Function WrongPasswordThrowsLoginFailExceptionWithTheReason() As Task
        Dim site = Await ConnectAsync()
        ' A wrong bot password makes the server refuse the login; the exception ends with the
        ' server's reason, has no inner cause and leaves the site anonymous.
        Dim ex = Await Assert.ThrowsAsync(Of LoginFailException)(Function() site.LoginAsync(SysopBot, "not-the-password"))
        Assert.EndsWith("Incorrect username or password entered. Please try again.", ex.Message)
        Assert.Same(ex, ex.GetBaseException())
        Assert.True(site.CurrentUserInfo.IsAnonymous)
    End Function

    <Fact>
    Public Async Function NameMatchingTheInvalidNamePatternIsRefused() As Task
        Dim site = Await ConnectAsync()
        ' Putting the site's own invalid-name pattern inside the name makes it match, so
        ' LoginAsync refuses it with ArgumentException.
        Dim name = "Bad" & site.CurrentSiteInfo.InvalidUserNameExpression & "Name"
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() site.LoginAsync(name, "whatever"))
    End Function
End Class

Public Class SiteJobTests
    ''' <summary>
    ''' Pulls recent changes once and keeps only the edits of Sandbox, leaving out log actions and
    ''' other pages.
    ''' </summary>
    Private Shared Async Function SandboxEditsAsync(site As WikiSite) As Task(Of List(Of ListProviders.RecentChangeEntry))
        Dim changes = Await New ListProviders.RecentChangesListProvider(site).PullRecentChangesAsync()
        Return changes.OfType(Of ListProviders.RecentChangeEntry)().Where(Function(entry) entry.Title = "Sandbox").ToList()
    End Function

    <Fact>
    Public Async Function SysopPatrolsByRecentChangeIdAndByRevisionId() As Task
        Dim site = Await ConnectAsync(SysopBot, SysopPassword)
        ' Editor's seeded Sandbox edits are unpatrolled; the test patrols two of them, one by each
        ' kind of id.
        Dim edits = (Await SandboxEditsAsync(site)).Where(Function(entry) entry.IsUnpatrolled).ToList()
        Await site.PatrolAsync(edits(0).Id)
        ' True marks the number as a revision id rather than a recent-change id.
        Await site.PatrolAsync(edits(1).RevisionId, True)
        Dim after = Await SandboxEditsAsync(site)
        Assert.False(after.Single(Function(entry) entry.Id = edits(0).Id).IsUnpatrolled)
        Assert.False(after.Single(Function(entry) entry.Id = edits(1).Id).IsUnpatrolled)
    End Function

    <Fact>
    Public Async Function PlainUserPatrolThrowsSecurityException() As Task
        ' Editor is a plain user without the patrol right, so the server refuses and PatrolAsync
        ' throws SecurityException.
        Dim site = Await ConnectAsync(UserBot, UserPassword)
        Dim edit = (Await SandboxEditsAsync(site)).First()
        Await Assert.ThrowsAsync(Of Security.SecurityException)(Function() site.PatrolAsync(edit.Id))
    End Function

    <Fact>
    Public Async Function CompareAsyncGivesTheChangedText() As Task
        Dim site = Await ConnectAsync()
        ' Admin's Sandbox edit added the third line, so the diff between its old and new revision
        ' contains that text.
        Dim edit = (Await SandboxEditsAsync(site)).First(Function(entry) entry.User = "Admin")
        Assert.Contains("Third line.", Await site.CompareAsync(edit.OldRevisionId, edit.RevisionId))
    End Function

    <Fact>
    Public Async Function UserInfoShowsTheBlockAndRefreshRaisesPropertyChanged() As Task
        Dim site = Await ConnectAsync()
        ' Vandal was blocked by Admin with an expiry of 2 days, so that expiry lies between one
        ' and three days from now.
        Dim blocked = Await site.GetUserInfoAsync(BlockedUser)
        Assert.True(blocked.IsBlocked)
        Assert.Equal("Admin", blocked.BlockedBy)
        Assert.InRange(blocked.BlockExpiry, DateTimeOffset.Now.AddDays(1), DateTimeOffset.Now.AddDays(3))
        Assert.False((Await site.GetUserInfoAsync("Editor")).IsBlocked)
        Dim changed As New List(Of String)
        AddHandler site.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        ' A refresh raises PropertyChanged exactly once, for CurrentUserInfo.
        Await site.RefreshCurrentUserInfoAsync()
        Assert.Equal({"CurrentUserInfo"}, changed)
    End Function

    <Fact>
    Public Async Function AfterLoginARecentChangesPullRefreshesUserAndStatistics() As Task
        Dim site = Await ConnectAsync(SysopBot, SysopPassword)
        ' With AutoRefreshInfo on, a recent-changes pull also refreshes the current user and then
        ' the statistics, raising PropertyChanged once for each, in that order.
        Assert.True(site.AutoRefreshInfo)
        Dim changed As New List(Of String)
        AddHandler site.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        Await New ListProviders.RecentChangesListProvider(site).PullRecentChangesAsync()
        Assert.Equal({"CurrentUserInfo", "Statstics"}, changed)
        Assert.Equal("Admin", site.CurrentUserInfo.Name)
        Assert.True(site.Statstics.TotalEdits > 0)
    End Function
End Class
