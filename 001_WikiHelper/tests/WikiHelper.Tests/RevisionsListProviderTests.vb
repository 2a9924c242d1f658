Imports System.Threading
Imports WikiHelper.ListProviders

Public Class RevisionsListProviderTests
    <Fact>
    Public Async Function RevisionsOfOnePageComeNewestFirstAndPageOnWithNextAsync() As Task
        Dim provider As New RevisionsListProvider(Await ConnectAsync())
        Dim all = Await provider.GetRevisionsAsync(CancellationToken.None, "Sandbox")
        ' Sandbox was seeded with three edits by Editor and then one by Admin; newest first puts
        ' Admin at the front.
        Assert.Equal({"Admin", "Editor", "Editor", "Editor"}, all.Select(Function(rev) rev.Editor))
        Assert.Equal(all.Select(Function(rev) rev.Id).OrderByDescending(Function(id) id), all.Select(Function(rev) rev.Id))
        ' Each revision's ParentId is the id of the revision before it, so the newest points to
        ' the second.
        Assert.Equal(all(1).Id, all(0).ParentId)

        ' With a limit of 3, Sandbox's four revisions split into a first page of 3 and a
        ' continuation of 1.
        provider.Limit = 3
        Dim first = Await provider.GetRevisionsAsync(CancellationToken.None, "Sandbox")
        Assert.True(provider.CanContinue)
        ' A changed filter no longer continues the last query.
        provider.IncludeUser = "Admin"
        Assert.False(provider.CanContinue)
        provider.IncludeUser = Nothing
        ' Once the filter is back as it was, NextAsync goes on from where the first page stopped;
        ' after the last revision there is nothing left to continue.
        Dim rest = Await provider.NextAsync(CancellationToken.None)
        Assert.False(provider.CanContinue)
        Assert.Equal(all.Select(Function(rev) rev.Id), first.Concat(rest).Select(Function(rev) rev.Id))
    End Function

    <Fact>
    Public Async Function SeveralTitlesAndRevisionIdsGiveThoseRevisions() As Task
        Dim provider As New RevisionsListProvider(Await ConnectAsync())
        ' Several titles give only the latest revision of each existing page; the missing page
        ' adds nothing, so two revisions come back.
        Dim latest = Await provider.GetRevisionsAsync(CancellationToken.None, "Sandbox", "Apple", "No such page")
        Assert.Equal({"Admin", "Editor"}, latest.Select(Function(rev) rev.Editor).OrderBy(Function(name) name))
        Dim sandbox = Await provider.GetRevisionsAsync(CancellationToken.None, "Sandbox")
        Assert.Contains(sandbox(0).Id, latest.Select(Function(rev) rev.Id))

        ' Revision ids instead of titles give exactly those revisions, here Sandbox's second and
        ' fourth newest.
        Dim byIds = Await provider.GetRevisionsAsync(CancellationToken.None, sandbox(1).Id, sandbox(3).Id)
        Assert.Equal({sandbox(1).Id, sandbox(3).Id}, byIds.Select(Function(rev) rev.Id).OrderByDescending(Function(id) id))
    End Function

    <Fact>
    Public Async Function UserAndDateFiltersReachTheQuery() As Task
        Dim site = Await ConnectAsync()
        ' Of Sandbox's four revisions, Admin made one and Editor the other three.
        Dim onlyAdmin = Await New RevisionsListProvider(site) With {.IncludeUser = "Admin"}.GetRevisionsAsync(CancellationToken.None, "Sandbox")
        Assert.Equal("Admin", Assert.Single(onlyAdmin).Editor)
        Dim notAdmin = Await New RevisionsListProvider(site) With {.ExcludeUser = "Admin"}.GetRevisionsAsync(CancellationToken.None, "Sandbox")
        Assert.Equal(3, notAdmin.Count)
        Assert.All(notAdmin, Sub(rev) Assert.Equal("Editor", rev.Editor))
        ' Revisions are listed newest first, from RevisionStart back to RevisionEnd, so an end of
        ' yesterday keeps all four seeded revisions.
        Dim sinceYesterday = Await New RevisionsListProvider(site) With {.RevisionEnd = Date.Now.AddDays(-1)}.GetRevisionsAsync(CancellationToken.None, "Sandbox")
        Assert.Equal(4, sinceYesterday.Count)
        ' A filter that matches no revision of an existing page gives an empty result.
        Dim beforeLastYear = Await New RevisionsListProvider(site) With {.RevisionStart = Date.Now.AddYears(-1)}.GetRevisionsAsync(CancellationToken.None, "Sandbox")
        Assert.Empty(beforeLastYear)
    End Function
End Class
