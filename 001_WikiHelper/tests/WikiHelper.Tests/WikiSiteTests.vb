Public Class WikiSiteTests
    <Fact>
    Public Async Function CreateAsyncReadsSiteNamespacesStatisticsUserAndTokens() As Task
        Dim site = Await ConnectAsync()
        Assert.True(site.IsInitalized)
        Assert.Equal("TestWiki", site.CurrentSiteInfo.Name)
        Assert.StartsWith("MediaWiki 1.", site.CurrentSiteInfo.MediaWikiVersion)
        Assert.Equal("User", site(2).Name)
        Assert.Equal("User talk", site(3).DefaultName)
        Assert.Throws(Of InvalidNamespaceException)(Function() site(4242))
        Assert.True(site.Statstics.TotalEdits > 0)
        Assert.True(site.CurrentUserInfo.IsAnonymous)
        Assert.True(Await site.TokenManager.CheckTokenAsync(WikiTokenType.Csrf))
    End Function
End Class

Public Class LoginTests
    <Fact>
    Public Async Function LoginWithBotPasswordThenLogOutGivesAnonymousUser() As Task
        Dim site = Await ConnectAsync(SysopBot, SysopPassword)
        Assert.False(site.CurrentUserInfo.IsAnonymous)
        Assert.True(site.CurrentUserInfo.IsInGroup("sysop"))
        Await site.LogOutAsync()
        Assert.True(site.CurrentUserInfo.IsAnonymous)
    End Function

    <Fact>
    Public Async Function WrongPasswordThrowsLoginFailExceptionWithTheReason() As Task
        Dim site = Await ConnectAsync()
        Dim ex = Await Assert.ThrowsAsync(Of LoginFailException)(Function() site.LoginAsync(SysopBot, "not-the-password"))
        Assert.EndsWith("Incorrect username or password entered. Please try again.", ex.Message)
        Assert.True(site.CurrentUserInfo.IsAnonymous)
    End Function

    <Fact>
    Public Async Function NameMatchingTheInvalidNamePatternIsRefused() As Task
        Dim site = Await ConnectAsync()
        Dim name = "Bad" & site.CurrentSiteInfo.InvalidUserNameExpression & "Name"
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() site.LoginAsync(name, "whatever"))
    End Function
End Class
