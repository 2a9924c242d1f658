Imports WikiHelper
Imports WikiHelper.ListProviders

''' <summary>
''' Connects to the wiki whose api.php address is the first argument, logs in when a bot name and
''' password follow, and prints the site, the current user and the latest recent changes.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 1 AndAlso args.Length <> 3 Then
            Console.Error.WriteLine("usage: Example API_URL [BOT_NAME BOT_PASSWORD]")
            Return 2
        End If
        RunAsync(args).GetAwaiter().GetResult()
        Return 0
    End Function

    Private Async Function RunAsync(args As String()) As Task
        Using client As New WikiClient()
            Dim site = Await WikiSite.CreateAsync(client, New Uri(args(0)))
            If args.Length = 3 Then Await site.LoginAsync(args(1), args(2))
            Console.WriteLine($"Site: {site.CurrentSiteInfo.Name} ({site.CurrentSiteInfo.MediaWikiVersion})")
            Console.WriteLine("User: " & If(site.CurrentUserInfo.IsAnonymous, "anonymous", site.CurrentUserInfo.Name))
            Dim provider As New RecentChangesListProvider(site) With {.Limit = 10}
            For Each entry In Await provider.PullRecentChangesAsync()
                Dim kind As String
                If TypeOf entry Is RecentChangeLogEntry Then
                    kind = "log:" & DirectCast(entry, RecentChangeLogEntry).LogType
                Else
                    kind = If(DirectCast(entry, RecentChangeEntry).IsNewPageCreated, "new", "edit")
                End If
                Console.WriteLine($"{kind}{vbTab}{entry.Title}{vbTab}{entry.User}")
            Next
        End Using
    End Function
End Module
