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
