Imports WikiHelper.ListProviders

Public Class RecentChangesListProviderTests
    <Fact>
    Public Async Function EditsAndLogActionsComeAsTheirOwnEntries() As Task
        Dim changes = Await New RecentChangesListProvider(Await ConnectAsync()).PullRecentChangesAsync()
        ' Apple was seeded by a single edit of Editor, so exactly one edit entry carries that
        ' title.
        Dim apple = changes.OfType(Of RecentChangeEntry)().Single(Function(entry) entry.Title = "Apple")
        Assert.Equal("Editor", apple.User)
        Assert.True(apple.IsNewPageCreated)
        ' The seeded text "An apple a day." has 15 characters and the page had none before, so the
        ' size change reads +15.
        Assert.Equal("+15", apple.LengthChangedString)
        ' The seeded move of OldName to NewName is a log action, so it comes as a log entry under
        ' the old title, with the new title in its parameters.
        Dim move = changes.OfType(Of RecentChangeLogEntry)().Single(Function(entry) entry.LogType = "move")
        Assert.Equal("move", move.Action)
        Assert.Equal("OldName", move.Title)
        Assert.Equal("NewName", CStr(move.Parameters("target_title")))
    End Function

    <Fact>
    Public Async Function UserFiltersAndLimitChangeWhatComesBack() As Task
        ' The sysop session is logged in, which IsMyEditsExcluded needs in order to have a current
        ' user to leave out.
        Dim sysop = Await ConnectAsync(SysopBot, SysopPassword)
        Dim onlyEditor = Await New RecentChangesListProvider(sysop) With {.IncludeOnly = "Editor"}.PullRecentChangesAsync()
        Assert.NotEmpty(onlyEditor)
        Assert.All(onlyEditor, Sub(entry) Assert.Equal("Editor", entry.User))
        Dim notEditor = Await New RecentChangesListProvider(sysop) With {.ExcludeUser = "Editor"}.PullRecentChangesAsync()
        Assert.NotEmpty(notEditor)
        Assert.DoesNotContain(notEditor, Function(entry) entry.User = "Editor")
        ' Here the current user is Admin, so Admin's seeded edits and log actions all drop out.
        Dim mine As New RecentChangesListProvider(sysop) With {.IsMyEditsExcluded = True}
        Dim notMine = Await mine.PullRecentChangesAsync()
        Assert.NotEmpty(notMine)
        Assert.DoesNotContain(notMine, Function(entry) entry.User = "Admin")
        ' With the flag cleared, the same provider no longer excludes the current user.
        mine.IsMyEditsExcluded = False
        mine.IncludeOnly = "Admin"
        Dim onlyMine = Await mine.PullRecentChangesAsync()
        Assert.NotEmpty(onlyMine)
        Assert.All(onlyMine, Sub(entry) Assert.Equal("Admin", entry.User))

        ' Limit caps the entries of one pull; the checks below show that 0 and 501 are refused at
        ' the setter.
        Dim provider As New RecentChangesListProvider(sysop) With {.Limit = 3}
        Assert.Equal(3, (Await provider.PullRecentChangesAsync()).Count)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() provider.Limit = 0)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() provider.Limit = 501)
    End Function

    <Fact>
    Public Sub TagStringListsTheTagNames()
        ' TagString writes each tag name followed by a space, so two tags give a trailing space.
        Dim entry = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RecentChangeEntry)("{""type"": ""edit"", ""tags"": [""mw-replace"", ""mw-undo""]}")
        Assert.Equal("mw-replace mw-undo ", entry.TagString)
    End Sub

    <Fact>
    Public Async Function UnpatrolledOnlyGivesAPatrollerTheUnpatrolledEdits() As Task
        ' The sysop's bot password has the patrol grant, so this session sees patrol state and may
        ' ask for unpatrolled changes only.
        Dim sysop = Await ConnectAsync(SysopBot, SysopPassword)
        Dim all = Await New RecentChangesListProvider(sysop).PullRecentChangesAsync()
        Dim unpatrolled = Await New RecentChangesListProvider(sysop) With {.IncludeUnpatrolledOnly = True}.PullRecentChangesAsync()
        Assert.NotEmpty(unpatrolled)
        Assert.All(unpatrolled, Sub(entry) Assert.True(entry.IsUnpatrolled))
        ' The sysop's log actions are patrolled as they are made.
        Assert.Equal(all.Where(Function(entry) entry.IsUnpatrolled).Select(Function(entry) entry.Id), unpatrolled.Select(Function(entry) entry.Id))
        ' The full list also holds patrolled entries, so it must be strictly longer than the
        ' unpatrolled one.
        Assert.True(all.Count > unpatrolled.Count)
    End Function
End Class
