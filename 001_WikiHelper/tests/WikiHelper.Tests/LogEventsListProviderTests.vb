Imports WikiHelper.ListProviders

Public Class LogEventsListProviderTests
    <Fact>
    Public Async Function PagesThroughTheLogToItsLastPage() As Task
        Dim provider As New LogEventsListProvider(Await ConnectAsync()) With {.Limit = 2}
        Dim first = Await provider.QueryAsync()
        Assert.Equal(2, first.Count)
        Assert.True(provider.CanContinue)
        Dim second = Await provider.NextAsync()
        Assert.Equal(2, second.Count)
        Assert.True(first.Last().Id > second.First().Id)
        ' A changed filter no longer continues the last query.
        provider.LogType = "block"
        Assert.False(provider.CanContinue)
        provider.LogType = Nothing
        ' The seeded log fits on one page of 50, which has no continue object.
        provider.Limit = 50
        Dim all = Await provider.QueryAsync()
        Assert.False(provider.CanContinue)
        Assert.Contains(all, Function(entry) entry.LogType = "block" AndAlso entry.Title = "User:" & BlockedUser AndAlso entry.Executer = "Admin")
        ' A cancelled token stops the request.
        Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(Function() provider.QueryAsync(New Threading.CancellationToken(True)))
    End Function

    <Fact>
    Public Async Function TypeUserTitleAndStartFiltersReachTheQuery() As Task
        Dim site = Await ConnectAsync()
        Dim byType = Await New LogEventsListProvider(site) With {.LogType = "move"}.QueryAsync()
        Assert.Equal("NewName", CStr(Assert.Single(byType).Parameters("target_title")))
        Dim byUser = Await New LogEventsListProvider(site) With {.Executer = "Editor"}.QueryAsync()
        Assert.NotEmpty(byUser)
        Assert.All(byUser, Sub(entry) Assert.Equal("Editor", entry.Executer))
        Dim byTitle = Await New LogEventsListProvider(site) With {.Title = "Protected page"}.QueryAsync()
        Assert.Equal({"create", "protect"}, byTitle.Select(Function(entry) entry.LogType).OrderBy(Function(type) type))
        ' Listing starts at LogStart and goes back in time, so nothing is older than yesterday.
        Assert.Empty(Await New LogEventsListProvider(site) With {.LogStart = Date.Now.AddDays(-1)}.QueryAsync())
    End Function
End Class
